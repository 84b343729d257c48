' Lets the title number, year and date of invoices be edited, then applies the edits to TitreMuse
' records. FactureMajTitre keeps its own editable copy of the three values, seeded from the stored
' title when a row is loaded. SaveAction compares that copy with the base values to choose detach,
' modify, replace, attach or nothing. FactureMajTitreCollection is loaded for a DemandeFacturation
' or a Bordereau. Its SaveToDatabase gathers every affected TitreMuse in a cache keyed by title
' label, applies removals, date changes and additions, then saves new, modified and deleted titles
' in that order.
Imports GallaTor.Data
Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports Lordaren.Data
Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Objets.Import
Imports Lordaren.InterServices.Objets
Imports System

Namespace Objets
    <Serializable()>
    Partial Public NotInheritable Class FactureMajTitre
        Inherits FacturePaiementMuse


#Region " Constructor "
        ''' <summary>
        ''' Sets no title field itself; the row goes to the base, and the editable title fields are
        ''' assigned only in the FillEntityFromDataRow override.
        ''' </summary>
        Private Sub New(ByVal dRow As System.Data.DataRow, ByVal rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub
#End Region

#Region " Serialization "
        ''' <summary>
        ''' ISerializable deserialization constructor; it reads nothing itself and leaves the stream
        ''' to the base.
        ''' </summary>
        Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub
#Disable Warning BC42117 ' Le type dérivé 'FactureMajTitre' ne peut pas implémenter GetObjectData car elle remplace l'implémentation héritée avec SecurityCriticalAttribute. Marquez la méthode dérivée avec SecurityCriticalAttribute pour la marquer transparente ou critique.
        ''' <summary>
        ''' Writes nothing beyond what the base writes.
        ''' </summary>
        <System.Security.SecurityCritical()> Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub
#Enable Warning BC42117 ' Le type dérivé 'FactureMajTitre' ne peut pas implémenter GetObjectData car elle remplace l'implémentation héritée avec SecurityCriticalAttribute. Marquez la méthode dérivée avec SecurityCriticalAttribute pour la marquer transparente ou critique.
#End Region

#Region " Serialization "
        ''' <summary>Serialization.</summary>
        ''' <remarks>Apply <see cref="Serializer.WriteOptimized"/> for performance and stream size optimization</remarks>
        Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As SerializationWriter, ByVal context As Object)
            If (writer Is Nothing) Then Throw New ArgumentNullException("writer")
            MyBase.InternalSerializeOwnedData(writer, context)
            ' The three editable title values are written after the base data as date, number,
            ' then year; InternalDeserializeOwnedData must read them back in that order and with
            ' matching types.
            writer.WriteOptimized(_DtTitre)
            writer.WriteOptimized(_NumTitre)
            writer.WriteObject(_AnneeTitre)
        End Sub

        ''' <summary>Serialization.</summary>
        ''' <remarks>Apply <see cref="Serializer.ReadOptimizedXXX"/> for performance and stream size optimization</remarks>
        Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As SerializationReader, ByVal context As Object)
            If (reader Is Nothing) Then Throw New ArgumentNullException("reader")
            MyBase.InternalDeserializeOwnedData(reader, context)
            With reader
                ' Reads back in the exact order written; changing one of the two methods without
                ' the other misaligns the stream.
                _DtTitre = .ReadOptimizedDateOnly()
                _NumTitre = .ReadOptimizedInt32()
                ' The year was written with WriteObject, so it is read with ReadObject and cast
                ' back to Annee.
                _AnneeTitre = CType(.ReadObject(), GallaTor.Objets.References.Annee)
            End With
        End Sub
#End Region

#Region " Duplication "
        Public Overloads Function Copy() As FactureMajTitre
            ' CType throws InvalidCastException if CopyCore returns an object of another type.
            Return CType(Me.CopyCore(), FactureMajTitre)
        End Function
#End Region

#Region " Hydrate from datarow "
        ''' <summary>
        ''' The base fill runs first so that TitreMuse and the base title values are available, and
        ''' only then are the editable copies seeded from them.
        ''' </summary>
        Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As System.Data.DataRow, ByVal rowPosition As Integer)
            MyBase.FillEntityFromDataRow(dRow, rowPosition)

            ' Without an attached TitreMuse the copies start empty (default date, 0, Nothing),
            ' which is the all-cleared state SaveAction recognises.
            If (Me.TitreMuse Is Nothing) Then
                _DtTitre = New DateOnly()
                _NumTitre = 0
                _AnneeTitre = Nothing
            Else
                ' The copies now equal the base values, so SaveAction, which compares against
                ' those same values, sees no difference until one of them is edited.
                _DtTitre = MyBase.DateTitre
                _NumTitre = MyBase.NumeroTitre
                _AnneeTitre = MyBase.AnneeTitre
            End If
        End Sub
#End Region

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Facture pour maj d'un titre"
            End Get
        End Property

        Public Function SaveToDatabase() As Boolean
            ' Single items are never written here; edits reach the database through
            ' FactureMajTitreCollection.SaveToDatabase, which saves the affected TitreMuse
            ' records. False is returned only if the call above returns instead of throwing.
            Me.ThrowNoSaveToDatabaseSupportException()
            Return False
        End Function


#Region " Propriétés supplémentaires liées au titre de la facture importé "

#Region " Date de valeur "
        ''' <summary>
        ''' Nullable view of DateTitre: the default DateOnly maps to Nothing in both directions, and
        ''' the setter goes through DateTitre so that its notifications and year syncing still
        ''' apply.
        ''' </summary>
        <GallaTor.Objets.Core.SortTypeAttribute(GallaTor.Objets.Core.SortType.SortByDate)>
        Public Property DateTitreNullable() As DateOnly?
            Get
                ' Comparing with Nothing compares against default(DateOnly), that is
                ' DateOnly.MinValue; throughout this class that value means no date.
                If (_DtTitre = Nothing) Then Return Nothing
                Return _DtTitre
            End Get
            Set(ByVal value As DateOnly?)
                Dim dt As DateOnly
                If (Not value.HasValue) Then
                    dt = Nothing
                Else
                    dt = value.Value
                End If
                Me.DateTitre = dt
            End Set
        End Property

        Public Property DateTitre() As DateOnly
            Get
                Return _DtTitre
            End Get
            Set(ByVal value As DateOnly)
                ' Object.Equals compares the two date values, so assigning an unchanged date
                ' raises no notification.
                If (Object.Equals(_DtTitre, value)) Then Exit Property
                ' All four members are notified because each of them reads the date.
                Me.OnPropertyChanging("DateTitre", "DateTitreNullable", "LibelleDateTitre", "HasTitre")
                _DtTitre = value

                If (_DtTitre <> Nothing) Then
                    _DtTitre = _DtTitre
                End If

                ' Keeps the year consistent with the date: a first date fills in a missing year,
                ' clearing the date clears the year, and any other change leaves the year alone.
                ' Example: with a year already set, changing the date to 2024-03-01 keeps that
                ' year; with no year, the same date sets the year to New Annee(2024-03-01).
                If (_AnneeTitre Is Nothing) Then
                    If (value <> Nothing) Then
                        ' Goes through the AnneeTitre setter so its own notifications are raised,
                        ' nested inside this setter's changing/changed pair.
                        Me.AnneeTitre = New Annee(value)
                    End If
                Else
                    If (value = Nothing) Then
                        Me.AnneeTitre = Nothing
                    End If
                End If

                Me.OnPropertyChanged("DateTitre", "DateTitreNullable", "LibelleDateTitre", "HasTitre")
            End Set
        End Property

        <GallaTor.Objets.Core.SortTypeAttribute(GallaTor.Objets.Core.SortType.SortByDate)>
        Public ReadOnly Property LibelleDateTitre() As String
            Get
                ' Empty for the no-date value; otherwise the short date pattern of the current
                ' culture.
                If (_DtTitre = Nothing) Then Return String.Empty
                Return _DtTitre.ToShortDateString()
            End Get
        End Property

        ''' <summary>
        ''' Reflects the edited date only, not the stored title, and a date alone makes it True even
        ''' with no number; SaveAction reads the stored state through MyBase.HasTitre.
        ''' </summary>
        Public ReadOnly Property HasTitre() As Boolean
            Get
                Return (Me.DateTitre <> Nothing)
            End Get
        End Property
#End Region

#Region " Numéro de titre "
        Public Property NumeroTitre() As Integer
            Get
                Return _NumTitre
            End Get
            Set(ByVal value As Integer)
                ' An unchanged value exits early without notifications; both labels are notified
                ' because they depend on _NumTitre.
                If (Object.Equals(_NumTitre, value)) Then Exit Property
                Me.OnPropertyChanging("NumeroTitre", "LibelleNumeroTitre", "LibelleNumeroTitreComplet")
                _NumTitre = value
                Me.OnPropertyChanged("NumeroTitre", "LibelleNumeroTitre", "LibelleNumeroTitreComplet")
            End Set
        End Property

        Public Property LibelleNumeroTitre() As String
            Get
                ' 0 means no number and shows as empty; any other value is formatted by
                ' ToNumberFixedString with a width of 7.
                If (_NumTitre = 0) Then Return String.Empty
                Return _NumTitre.ToNumberFixedString(7)
            End Get
            Set(ByVal value As String)
                Dim i As Integer
                If (String.IsNullOrEmpty(value)) Then i = 0
                ' Text that does not parse as an Integer, including empty or null text, becomes 0,
                ' which clears the number. Example: "42" sets 42, while "abc" sets 0.
                If Not (Integer.TryParse(value, i)) Then i = 0

                ' Same early exit and notifications as the NumeroTitre setter, done inline instead
                ' of calling it.
                If (Object.Equals(_NumTitre, i)) Then Exit Property
                Me.OnPropertyChanging("NumeroTitre", "LibelleNumeroTitre", "LibelleNumeroTitreComplet")
                _NumTitre = i
                Me.OnPropertyChanged("NumeroTitre", "LibelleNumeroTitre", "LibelleNumeroTitreComplet")
            End Set
        End Property

        Public ReadOnly Property LibelleNumeroTitreComplet() As String
            Get
                Dim s As String = Me.LibelleNumeroTitre
                ' Appends the four-digit year notation when a year is set; with number 0 and a
                ' year, the result starts with " - ". The collection uses this string as its cache
                ' key, so items naming the same number and year share one TitreMuse.
                If (_AnneeTitre IsNot Nothing) Then s = String.Concat(s, " - ", _AnneeTitre.Notation4Chiffres)
                Return s
            End Get
        End Property
#End Region

#Region " Année de titre "
        Public Property AnneeTitre() As Annee
            Get
                Return _AnneeTitre
            End Get
            Set(ByVal value As Annee)
                ' Equality goes through Object.Equals and so depends on Annee's Equals; both year
                ' labels are notified because they read _AnneeTitre.
                If (Object.Equals(_AnneeTitre, value)) Then Exit Property
                Me.OnPropertyChanging("AnneeTitre", "CodeAnneeTitre", "LibelleAnneeTitre")
                _AnneeTitre = value
                Me.OnPropertyChanged("AnneeTitre", "CodeAnneeTitre", "LibelleAnneeTitre")
            End Set
        End Property

        Public ReadOnly Property LibelleAnneeTitre() As String
            Get
                If (_AnneeTitre Is Nothing) Then Return String.Empty
                Return _AnneeTitre.Notation4Chiffres
            End Get
        End Property

        Public Property CodeAnneeTitre() As String
            Get
                If (_AnneeTitre Is Nothing) Then Return String.Empty
                Return _AnneeTitre.Notation2Chiffres
            End Get
            Set(ByVal value As String)
                ' This is a no-op when the two-digit code already matches; otherwise a new Annee
                ' is built from the text, so the value must be one the Annee constructor accepts.
                If (_AnneeTitre IsNot Nothing AndAlso Object.Equals(_AnneeTitre.Notation2Chiffres, value)) Then Exit Property
                Me.AnneeTitre = New Annee(value)
            End Set
        End Property

#End Region

#Region " Informations supplémentaires "
        ''' <summary>
        ''' Chooses what the collection's save does to the TitreMuse records by comparing the edited
        ''' copies with the stored base values. Only two states act: all three copies empty (default
        ''' date, no year, number 0) or all three filled (date set, year set, number above 0). Any
        ''' partial mix yields RienFaire and is ignored on save.
        ''' </summary>
        Public ReadOnly Property SaveAction() As ActionFactureTitreMuse
            Get
                Dim action As ActionFactureTitreMuse
                ' All cleared: detach from the stored title if there is one; otherwise there is
                ' nothing to do.
                If (_DtTitre = Nothing And _AnneeTitre Is Nothing And _NumTitre = 0) Then
                    action = If(MyBase.HasTitre = True, ActionFactureTitreMuse.DetacherTitreMuse, ActionFactureTitreMuse.RienFaire)
                ElseIf (_DtTitre <> Nothing And _AnneeTitre IsNot Nothing And _NumTitre > 0) Then
                    If (MyBase.HasTitre = True) Then
                        ' Example with a stored title 123, year 2023, dated 2023-05-10: changing
                        ' only the date to 2023-06-01 gives ModifierTitreMuse. Changing the number
                        ' to 124 or the year gives RemplacerTitreMuse. Leaving all three equal
                        ' gives RienFaire.
                        If (_DtTitre <> MyBase.DateTitre Or _AnneeTitre <> MyBase.AnneeTitre Or (Not _NumTitre = MyBase.NumeroTitre)) Then
                            If (_AnneeTitre = MyBase.AnneeTitre And _NumTitre = MyBase.NumeroTitre) Then
                                action = ActionFactureTitreMuse.ModifierTitreMuse
                            Else
                                action = ActionFactureTitreMuse.RemplacerTitreMuse
                            End If
                        Else
                            action = ActionFactureTitreMuse.RienFaire
                        End If
                    Else
                        ' Complete values with no stored title attach the item to the title they
                        ' name.
                        action = ActionFactureTitreMuse.RattacherTitreMuse
                    End If
                Else
                    action = ActionFactureTitreMuse.RienFaire
                End If
                Return action
            End Get
        End Property

        ''' <summary>
        ''' Label of the stored title, read from the base class; the collection uses it as the cache
        ''' key of the title to detach from or modify.
        ''' </summary>
        Public ReadOnly Property PreviousIdTitre() As String
            Get
                Return MyBase.LibelleNumeroTitreComplet
            End Get
        End Property

        ''' <summary>
        ''' Label of the edited title in the same format, used as the cache key of the target title.
        ''' </summary>
        Public ReadOnly Property NewIdTitre() As String
            Get
                Return Me.LibelleNumeroTitreComplet
            End Get
        End Property
#End Region

#End Region

        Public Function FillTitre() As Boolean
            Throw New NotImplementedException("Le remplissage des titres n'est pas encore fonctionnel depuis la mise en place de QUALIAC.")
        End Function

    End Class


#Region " Liste métier "
    ''' <summary>
    ''' Collection of FactureMajTitre whose SaveToDatabase writes title edits by updating TitreMuse
    ''' records, not the items themselves; instances are created through the shared NewInstance and
    ''' Load members.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class FactureMajTitreCollection
        Inherits GallaTor.Objets.Core.BaseUpdatableDataEntityCollection(Of FactureMajTitre)

#Region " Constructeurs "

        Private Sub New()
            MyBase.New()
        End Sub
#End Region

        ''' <summary>
        ''' Worker the base collection uses for updates, taken from
        ''' NewInterServicesDataWorker.NewInstance on every read of the property.
        ''' </summary>
        Protected Overrides ReadOnly Property UpdateDataWorker As DBWorker
            Get
                Return NewInterServicesDataWorker.NewInstance()
            End Get
        End Property

        ''' <summary>
        ''' The result is that of saving the affected titles; this path does not write the items
        ''' themselves.
        ''' </summary>
        Public Function SaveToDatabase() As Boolean
            Return Me.InternalSaveTitres()
        End Function

#Region " Serialization "
        Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub
#Disable Warning BC42117 ' Le type dérivé 'FactureMajTitreCollection' ne peut pas implémenter GetObjectData car elle remplace l'implémentation héritée avec SecurityCriticalAttribute. Marquez la méthode dérivée avec SecurityCriticalAttribute pour la marquer transparente ou critique.
        <System.Security.SecurityCritical()> Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub
#Enable Warning BC42117 ' Le type dérivé 'FactureMajTitreCollection' ne peut pas implémenter GetObjectData car elle remplace l'implémentation héritée avec SecurityCriticalAttribute. Marquez la méthode dérivée avec SecurityCriticalAttribute pour la marquer transparente ou critique.
#End Region

        ''' <summary>
        ''' Collects the TitreMuse changes for all items, then saves them together in one
        ''' TitreMuseCollection. Titles are cached by label, so several items touching the same
        ''' title all change one shared instance. If a title cannot be loaded, an exception stops
        ''' the method before anything is saved.
        ''' </summary>
        Private Function InternalSaveTitres() As Boolean
            Dim cacheTitres As New Dictionary(Of String, TitreMuse)
            Dim titresToSave As TitreMuseCollection

            For Each factMaj As FactureMajTitre In Me
                Dim actionTitre As ActionFactureTitreMuse = factMaj.SaveAction
                ' Items whose SaveAction is RienFaire, including partially filled ones, are
                ' skipped entirely.
                If (actionTitre = ActionFactureTitreMuse.RienFaire) Then Continue For

                ' Récupérer le titre
                Dim compta As Lordaren.InterServices.Objets.Comptabilite = Nothing
                ' The Comptabilite used to find titles comes from the item's DemandeFacturation if
                ' it has one, otherwise from its Bordereau, otherwise from its Organisme.
                If (factMaj.HasDemandeFacturation = True) Then
                    compta = factMaj.DemandeFacturation.Comptabilite
                ElseIf (factMaj.HasBordereau = True) Then
                    compta = factMaj.Bordereau.Comptabilite
                Else
                    compta = factMaj.Organisme.Comptabilite
                End If

                ' Detach and replace both remove the item from its previous title. That title is
                ' found from the year and number of a Facture freshly obtained by Facture.Load,
                ' not from the in-memory copies, and is cached under PreviousIdTitre.
                If (actionTitre = ActionFactureTitreMuse.DetacherTitreMuse Or actionTitre = ActionFactureTitreMuse.RemplacerTitreMuse) Then
                    Dim factureDb As Facture = Facture.Load(factMaj.IdFacture)
                    Dim key As String = factMaj.PreviousIdTitre
                    Dim titreRetire As TitreMuse = TitreMuse.Load(compta, factureDb.AnneeTitre, factureDb.NumeroTitre)
                    ' TitreMuse.Load runs for every item, but only the first instance loaded for a
                    ' key is kept, so earlier changes to that title are not lost.
                    If Not (cacheTitres.ContainsKey(key)) Then cacheTitres.Add(key, titreRetire)

                    ' A Nothing cache entry means the previous title could not be loaded; the
                    ' exception aborts the whole save, because titles are saved only after the
                    ' loop.
                    If (cacheTitres(key) Is Nothing) Then Throw New InvalidOperationException($"Impossible de charger le titre '{key}' qui devrait se voir retirer la facture n°{factMaj.IdFacture} !")
                    cacheTitres(key).RetirerFacture(factMaj)
                End If

                ' Only the date changed: the stored title keeps its items and just takes the new
                ' date.
                If (actionTitre = ActionFactureTitreMuse.ModifierTitreMuse) Then
                    Dim factureDb As Facture = Facture.Load(factMaj.IdFacture)
                    Dim key As String = factMaj.PreviousIdTitre
                    Dim titreModifie As TitreMuse = TitreMuse.Load(compta, factureDb.AnneeTitre, factureDb.NumeroTitre)
                    If Not (cacheTitres.ContainsKey(key)) Then cacheTitres.Add(key, titreModifie)

                    If (cacheTitres(key) Is Nothing) Then Throw New InvalidOperationException($"Impossible de charger le titre '{key}' qui devrait être modifié !")
                    cacheTitres(key).DateTitre = factMaj.DateTitre
                End If

                ' Attach and replace both add the item to the title named by the edited year and
                ' number; for replace, this runs after the removal above.
                If (actionTitre = ActionFactureTitreMuse.RattacherTitreMuse Or actionTitre = ActionFactureTitreMuse.RemplacerTitreMuse) Then
                    ' Récupérer ou créer le titre cible
                    Dim titreCible As TitreMuse = TitreMuse.Load(compta, factMaj.AnneeTitre, factMaj.NumeroTitre)
                    If Not (cacheTitres.ContainsKey(factMaj.NewIdTitre)) Then cacheTitres.Add(factMaj.NewIdTitre, titreCible)

                    ' With no existing title under that label, a new TitreMuse is built from this
                    ' item and stored in the cache, so a later item naming the same number and
                    ' year is added to it. Example: two items both set to number 500 in a year
                    ' that has no such title; the first creates it and the second goes through
                    ' AjouterFacture.
                    If (cacheTitres(factMaj.NewIdTitre) Is Nothing) Then
                        Dim newTitre As New TitreMuse(compta, factMaj, factMaj.DateTitre, factMaj.NumeroTitre)
                        cacheTitres(factMaj.NewIdTitre) = newTitre
                    Else
                        cacheTitres(factMaj.NewIdTitre).AjouterFacture(factMaj)
                    End If
                End If

            Next

            ' Titles are queued by state: new ones first, then modified, then deleted; a title in
            ' any other state is not saved.
            titresToSave = TitreMuseCollection.NewInstance()
            For Each titre As TitreMuse In cacheTitres.Values
                If (titre.DataState = DataState.IsNew) Then
                    titresToSave.Add(titre)
                End If
            Next
            For Each titre As TitreMuse In cacheTitres.Values
                If (titre.DataState = DataState.IsModified) Then
                    titresToSave.Add(titre)
                End If
            Next
            For Each titre As TitreMuse In cacheTitres.Values
                If (titre.DataState = DataState.WasDeleted) Then
                    titresToSave.Add(titre)
                End If
            Next

            ' The method returns the result of saving that collection.
            Return titresToSave.SaveToDatabase()
        End Function

#Region " CTOR partagés "
        Public Shared Function NewInstance() As FactureMajTitreCollection
            Return New FactureMajTitreCollection()
        End Function

        Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of FactureMajTitre)) As FactureMajTitreCollection
            Dim col As FactureMajTitreCollection = FactureMajTitreCollection.NewInstance()
            col.InitializeCollection(queryResult)
            Return col
        End Function
#End Region

#Region " Charger par demandefacturation "
        ''' <summary>
        ''' Both DemandeFacturation overloads delegate to LoadDemFact; this one passes no progress
        ''' handler.
        ''' </summary>
        Public Overloads Shared Function Load(ByVal demFact As DemandeFacturation) As FactureMajTitreCollection
            Return FactureMajTitreCollection.LoadDemFact(demFact, Nothing)
        End Function

        Public Overloads Shared Function Load(ByVal demFact As DemandeFacturation, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As FactureMajTitreCollection
            Return FactureMajTitreCollection.LoadDemFact(demFact, handler)
        End Function

        ''' <summary>Charge la collection d'objets Facture pour les titres du bordereau.</summary>
        ''' <param name="bord">Bordereau</param>
        ''' <returns>FactureMajTitreCollection</returns>
        ''' <remarks>Aucun filtre n'est à appliquer comme pour la demande de facturation ou les prélèvements automatiques. Toutes les factures du bordereau envoyé sont à facturer (liées à un titre ou à une erreur) c'est le principe même du bordereau.</remarks>
        Public Overloads Shared Function Load(ByVal bord As Bordereau) As FactureMajTitreCollection
            ' Delegates to LoadBord with no progress handler.
            Return FactureMajTitreCollection.LoadBord(bord, Nothing)
        End Function

        ''' <summary>Charge la collection d'objets Facture pour les titres du bordereau.</summary>
        ''' <param name="bord">Bordereau</param>
        ''' <returns>FactureMajTitreCollection</returns>
        ''' <remarks>Aucun filtre n'est à appliquer comme pour la demande de facturation ou les prélèvements automatiques. Toutes les factures du bordereau envoyé sont à facturer (liées à un titre ou à une erreur) c'est le principe même du bordereau.</remarks>
        Public Overloads Shared Function Load(ByVal bord As Bordereau, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As FactureMajTitreCollection
            Return FactureMajTitreCollection.LoadBord(bord, handler)
        End Function

        ''' <summary>
        ''' Reuses the FactureCollection query for the DemandeFacturation and fills each row in as a
        ''' FactureMajTitre. Returns Nothing rather than an empty collection when the id is 0 or
        ''' negative or when no data table comes back, so callers must check for Nothing.
        ''' </summary>
        Private Shared Function LoadDemFact(ByVal demFact As DemandeFacturation, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As FactureMajTitreCollection
            If (demFact Is Nothing) Then Throw New ArgumentNullException("demFact")
            If (demFact.IdDemandeFacturation <= 0) Then Return Nothing

            Dim myDataWorker As Lordaren.Core.Data.NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim myCollection As FactureMajTitreCollection = FactureMajTitreCollection.NewInstance()
            ' The connect and disconnect calls enclose both the query and the Fill; any new
            ' loading step belongs between them.
            BaseDataEntityCollection(Of FactureMajTitre).ConnectDataProcessingEvents(myCollection, myDataWorker, handler)
            Dim data As DataTable = FactureCollection.LoadDemFactDataTable(myDataWorker, demFact, handler)
            If (data Is Nothing) Then
                myCollection = Nothing
            Else
                myCollection.Fill(True, False, data)
            End If
            BaseDataEntityCollection(Of FactureMajTitre).DisconnectDataProcessingEvents(myCollection, myDataWorker, handler)
            Return myCollection
        End Function

        ''' <summary>
        ''' Same pattern as LoadDemFact, using the Bordereau query; an IdBordereau of 0 or less
        ''' returns Nothing.
        ''' </summary>
        Private Shared Function LoadBord(ByVal bord As Bordereau, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As FactureMajTitreCollection
            If (bord Is Nothing) Then Throw New ArgumentNullException("bord")
            If (bord.IdBordereau <= 0) Then Return Nothing

            Dim myDataWorker As Lordaren.Core.Data.NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim myCollection As FactureMajTitreCollection = FactureMajTitreCollection.NewInstance()
            BaseDataEntityCollection(Of FactureMajTitre).ConnectDataProcessingEvents(myCollection, myDataWorker, handler)
            Dim data As DataTable = FactureCollection.LoadBordDataTable(myDataWorker, bord, handler)
            If (data Is Nothing) Then
                myCollection = Nothing
            Else
                myCollection.Fill(True, False, data)
            End If
            BaseDataEntityCollection(Of FactureMajTitre).DisconnectDataProcessingEvents(myCollection, myDataWorker, handler)
            Return myCollection
        End Function

#End Region



    End Class
#End Region

End Namespace
