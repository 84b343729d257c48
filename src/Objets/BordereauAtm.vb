Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core
Imports Lordaren.Core.Objets
Imports Microsoft.Data.SqlClient

Namespace Objets

    '''<remarks>
    '''
    '''Table/Vue : FAC_BORDEREAU_ATM
    '''CLE : IdBordereauAtm INT
    '''Colonnes : IdBordereauAtm, CdOrganisme, AnneeCompta ('YY'), NumOrdre, DtCreation,
    '''           DtClotureCompte, DtValidation, Description
    '''
    '''</remarks>
    '''<summary>
    ''' Bordereau de reversement A.T.M : regroupe des titres (factures) et des bordereaux de
    ''' paiement dont la C.V.O est reversée, avec son détail par année (BordereauAtmDetail).
    ''' </summary>
    <Serializable>
    Public NotInheritable Class BordereauAtm
        Inherits BaseLordarenUpdatableDataEntity
        Implements ICopyable(Of BordereauAtm)
        Implements ITotauxCvo

#Region "Constructeurs"

        ''' <summary>
        ''' Constructeur pour nouveau bordereau ATM, créé à la date du jour.
        ''' </summary>
        Public Sub New()
            MyBase.New(RegleAutorisationEntite.Grantee, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor)
            _DtCreation = GallaTor.TimeDateHelpers.DateOnlyHelper.Now
        End Sub

        Private Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(RegleAutorisationEntite.Grantee, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor, dRow, rowPosition)
        End Sub

        Private Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

#End Region

#Region "Sérialisation"

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

        ''' <summary>
        ''' L'ordre d'écriture doit rester celui de InternalDeserializeOwnedData.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            ' Writes the fields declared here after the base data. Fixed-size values use the
            ' optimized writers, and reference values use WriteObject, so each one is read back in
            ' InternalDeserializeOwnedData by the matching reader at the same position.
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            With writer
                ' The year is a reference object that stays Nothing until it is set or loaded, so
                ' it goes through WriteObject rather than an optimized writer.
                .WriteObject(_AnneeCompta)
                .WriteOptimized(_NumOrdre)
                .WriteOptimized(_DtCreation)
                .WriteOptimized(_DtClotureCompte)
                .WriteOptimized(_DtValidation)
                .WriteOptimized(_Description)
                ' Each loaded flag is written just before its collection, so a restored instance
                ' knows whether the collection was already read. A false flag makes the matching
                ' property reload from the database on first access, whatever collection object
                ' was restored.
                .Write(_Loaded_Factures)
                .WriteObject(_Factures)
                .Write(_Loaded_Bordereaux)
                .WriteObject(_Bordereaux)
                .Write(_Loaded_Details)
                .WriteObject(_Details)
            End With
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)
            With reader
                ' Reads must keep the exact order and types of the writes. Swapping two of the
                ' three DateOnly reads would not throw; it would quietly exchange the dates, for
                ' example turning the closing date into the validation date.
                _AnneeCompta = DirectCast(.ReadObject(), GallaTor.Objets.References.Annee)
                ' Read as Int16 to match the Short field written by WriteOptimized(_NumOrdre).
                _NumOrdre = .ReadOptimizedInt16
                _DtCreation = .ReadOptimizedDateOnly
                _DtClotureCompte = .ReadOptimizedDateOnly
                _DtValidation = .ReadOptimizedDateOnly
                _Description = .ReadOptimizedString
                _Loaded_Factures = .ReadBoolean
                _Factures = DirectCast(.ReadObject(), BilanCvoFactureCollection)
                _Loaded_Bordereaux = .ReadBoolean
                _Bordereaux = DirectCast(.ReadObject(), BilanCvoBordereauCollection)
                _Loaded_Details = .ReadBoolean
                _Details = DirectCast(.ReadObject(), BordereauAtmDetailCollection)
            End With
        End Sub

#End Region

#Region "Copie"

        Public Function Copy() As BordereauAtm Implements ICopyable(Of BordereauAtm).Copy
            ' The cast relies on the base returning an instance of this same runtime type.
            Return DirectCast(MyBase.CopyCore(), BordereauAtm)
        End Function

#End Region

#Region "Champs privés"

        ''' <summary>
        ''' Stays Nothing on a new bordereau until set. It is sent to the database as its two-digit
        ''' notation, or as DBNull while missing.
        ''' </summary>
        Private _AnneeCompta As GallaTor.Objets.References.Annee
        ''' <summary>
        ''' Zero means no number has been assigned yet. InternalSaveEntityToDatabase rereads it
        ''' after an add, and both labels show "N/A" while it is 0.
        ''' </summary>
        Private _NumOrdre As Short
        ''' <summary>
        ''' DateOnly.MinValue stands for "no date" in the three date fields. OnValidating rejects it
        ''' for creation and closing dates, and HasValidation tests the validation date against it.
        ''' </summary>
        Private _DtCreation As DateOnly
        Private _DtClotureCompte As DateOnly
        Private _DtValidation As DateOnly
        Private _Description As String

        ''' <summary>
        ''' Each loaded flag pairs with the collection below it. When the flag is false, the next
        ''' property access rereads the collection, even if a collection object is still held.
        ''' </summary>
        Private _Loaded_Factures As Boolean
        Private _Factures As BilanCvoFactureCollection

        Private _Loaded_Bordereaux As Boolean
        Private _Bordereaux As BilanCvoBordereauCollection

        Private _Loaded_Details As Boolean
        Private _Details As BordereauAtmDetailCollection

#End Region

#Region "Accès aux données"

        Protected Overrides ReadOnly Property ReloadDataRow As DataRow
            Get
                ' Rereads this bordereau by its key through the same stored procedure as Load.
                Return ReadData(Me.IdBordereauAtm)
            End Get
        End Property

        Protected Overrides ReadOnly Property UpdateDataWorker As GallaTor.Data.DBWorker
            Get
                ' Each save asks for a new worker instance rather than keeping one on the entity.
                Return Lordaren.Data.NewInterServicesDataWorker.NewInstance
            End Get
        End Property

        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
            ' The key is set first, so IdBordereauAtm is valid for anything read after the fill.
            MyBase.SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdBordereauAtm")))
            CodeOrganisme = dRow("CdOrganisme").ToString.Trim
            ' The year column holds two-character text, which is trimmed before the Annee is
            ' built.
            _AnneeCompta = New GallaTor.Objets.References.Annee(dRow("AnneeCompta").ToString.Trim)
            _NumOrdre = CShort(dRow("NumOrdre"))
            _DtCreation = GallaTor.TimeDateHelpers.DateOnlyHelper.FromDB(dRow, "DtCreation")
            _DtClotureCompte = GallaTor.TimeDateHelpers.DateOnlyHelper.FromDB(dRow, "DtClotureCompte")
            _DtValidation = GallaTor.TimeDateHelpers.DateOnlyHelper.FromDB(dRow, "DtValidation")
            ' A null description becomes an empty string, so a freshly loaded bordereau never
            ' exposes Nothing here.
            _Description = If(dRow.IsNull("Description"), String.Empty, dRow("Description").ToString.Trim)
            ' Clearing all three flags drops any collections held from before. They are reread on
            ' demand for the row just loaded.
            _Loaded_Factures = False
            _Loaded_Bordereaux = False
            _Loaded_Details = False
        End Sub

        ''' <summary>
        ''' Ajout, modification ou suppression par dbo.Action_FAC_BORDEREAU_ATM (@MODE A, U ou D).
        ''' Le numéro d'ordre 0 est attribué par la base à l'ajout.
        ''' </summary>
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            ' Parameter sizes follow the table columns: one character for the mode, five for the
            ' organisme, two for the year and 255 for the description.
            Dim parMode As New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)}
            Dim parId As New SqlParameter("@IdBordereauAtm", SqlDbType.Int) With {.Value = FillParameter(IdBordereauAtm)}
            Dim parOrga As New SqlParameter("@CdOrganisme", SqlDbType.Char, 5) With {.Value = FillParameter(CodeOrganisme)}
            ' A missing year is sent as DBNull directly, because Notation2Chiffres cannot be read
            ' on Nothing.
            Dim parAnnee As New SqlParameter("@AnneeCompta", SqlDbType.Char, 2) With {.Value = If(_AnneeCompta Is Nothing, DBNull.Value, CObj(_AnneeCompta.Notation2Chiffres))}
            ' Sent as is, so a new bordereau passes 0 and the procedure assigns the number.
            Dim parNum As New SqlParameter("@NumOrdre", SqlDbType.SmallInt) With {.Value = _NumOrdre}
            Dim parCreation As New SqlParameter("@DtCreation", SqlDbType.DateTime) With {.Value = FillParameter(_DtCreation)}
            Dim parCloture As New SqlParameter("@DtClotureCompte", SqlDbType.DateTime) With {.Value = FillParameter(_DtClotureCompte)}
            Dim parValidation As New SqlParameter("@DtValidation", SqlDbType.DateTime) With {.Value = FillParameter(_DtValidation)}
            Dim parDescription As New SqlParameter("@Description", SqlDbType.VarChar, 255) With {.Value = FillParameter(_Description)}

            Dim queryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_BORDEREAU_ATM",
                                              parMode, parId, parOrga, parAnnee, parNum, parCreation, parCloture, parValidation, parDescription)

            ' Success is decided by the base from the procedure result. Only a successful add goes
            ' on to reread the number.
            Dim result As Boolean = ProcessEntityWithUpdateResults(queryResult)
            ' Le numéro est attribué par la base à l'ajout : il est relu de la ligne créée.
            If result AndAlso mode = "A" AndAlso _NumOrdre = 0 Then
                Dim dRow As DataRow = ReadData(Me.IdBordereauAtm)
                If dRow IsNot Nothing AndAlso Not dRow.IsNull("NumOrdre") Then
                    ' The number change is announced with OnPropertyChangedWithKeepDatastate, as
                    ' CalculerTotaux does for reloaded data.
                    OnPropertyChanging(NameOf(NumeroOrdre))
                    _NumOrdre = CShort(dRow("NumOrdre"))
                    OnPropertyChangedWithKeepDatastate(NameOf(NumeroOrdre))
                End If
            End If
            Return result
        End Function

        Protected Overrides Function DependanceUpdateBeforeModifying() As Boolean
            ' Seules les lignes de détail déjà chargées et modifiées sont enregistrées.
            If _Loaded_Details AndAlso _Details IsNot Nothing AndAlso _Details.IsDirty Then
                ' A failed detail save stops the update before the base step runs.
                If Not _Details.SaveToDatabase() Then Return False
            End If
            Return MyBase.DependanceUpdateBeforeModifying
        End Function

        Protected Overrides Function DependanceUpdateBeforeDeleting() As Boolean
            ' Les lignes de détail sont supprimées avant le bordereau.
            If Me.Details IsNot Nothing Then
                ' Iterating over a copy keeps the loop valid if a deletion changes the collection.
                For Each d As BordereauAtmDetail In Me.Details.ToList()
                    ' Lines still New have no row to remove and are skipped. Any refused deletion
                    ' aborts deleting the bordereau.
                    If d.DataState <> DataState.[New] AndAlso Not d.Delete() Then Return False
                Next
                ' Pending line deletions are written before the bordereau itself is deleted by the
                ' base.
                If Me.Details.IsDirty AndAlso Not Me.Details.SaveToDatabase() Then Return False
            End If
            Return MyBase.DependanceUpdateBeforeDeleting
        End Function

        Protected Overrides Sub OnValidating(e As ValidatingEventArgs)
            ArgumentNullException.ThrowIfNull(e, NameOf(e))
            MyBase.OnValidating(e)

            ' The checks run in order, and only the first failing one is reported. Each failure
            ' shows a warning and sets Validated to False.
            If Organisme Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'organisme émetteur de ce bordereau ATM est obligatoire !")
                e.Validated = False
            ElseIf Organisme.HasComptabilite = False Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "L'organisme rattaché à ce bordereau ATM n'est pas valide car il n'a pas de comptabilité définie !")
                e.Validated = False
            ElseIf _AnneeCompta Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'année comptable de ce bordereau ATM est obligatoire !")
                e.Validated = False
            ElseIf _DtCreation = DateOnly.MinValue Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date de création de ce bordereau ATM est obligatoire !")
                e.Validated = False
            ElseIf _DtClotureCompte = DateOnly.MinValue Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date de clôture des comptes de ce bordereau ATM est obligatoire !")
                e.Validated = False
            ElseIf _DtClotureCompte > _DtCreation Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La date de clôture des comptes de ce bordereau ATM ne peut être postérieure à sa date de création !")
                e.Validated = False
            ElseIf HasValidation AndAlso Me.DataState <> DataState.[New] AndAlso NombreElements = 0 Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Ce bordereau ATM, s'il est validé, doit comporter au moins un élément !")
                e.Validated = False
            End If
        End Sub

        ''' <summary>
        ''' Refusée pour un bordereau validé ou qui contient encore des titres ou des bordereaux.
        ''' </summary>
        Public Overrides Function Delete() As Boolean
            ' The validation check comes first, so a validated bordereau reports that reason even
            ' when it also contains elements.
            If HasValidation Then
                UserMessage.MessageCritical(WarnTitleSuppressionImpossible, "Ce bordereau ATM ne peut être supprimé car il est validé !")
                Return False
            End If
            ' A New bordereau skips the count and avoids loading collections it cannot have in the
            ' database. A stored one loads factures and bordereaux to count them.
            If Me.DataState <> DataState.[New] AndAlso NombreElements > 0 Then
                UserMessage.MessageCritical(WarnTitleSuppressionImpossible, "Le bordereau ATM '{0}' ne peut être supprimé car il contient encore des éléments reversés !", LibelleNumeroBordereauAtmComplet)
                Return False
            End If
            Return MyBase.Delete
        End Function

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                ' Formatted as an invariant number string, so the identity does not vary with the
                ' current culture.
                Return Me.IdBordereauAtm.ToNumberInvariantString()
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Bordereau de reversement ATM"
            End Get
        End Property

#End Region

#Region "Propriétés"

        Public ReadOnly Property IdBordereauAtm As Integer
            Get
                ' Taken from the base primary key. The collection properties only query the
                ' database when it is greater than 0.
                Return CInt(MyBase.DatabasePrimaryKeyValue)
            End Get
        End Property

        Public Property AnneeComptable As GallaTor.Objets.References.Annee
            Get
                Return _AnneeCompta
            End Get
            Set(value As GallaTor.Objets.References.Annee)
                ' The shared Equals also handles Nothing on either side. Both notifications name
                ' the full label because it embeds the year.
                If Not Equals(_AnneeCompta, value) Then
                    OnPropertyChanging(NameOf(AnneeComptable), NameOf(LibelleNumeroBordereauAtmComplet))
                    _AnneeCompta = value
                    OnPropertyChanged(NameOf(AnneeComptable), NameOf(LibelleNumeroBordereauAtmComplet))
                End If
            End Set
        End Property

        Public ReadOnly Property NumeroOrdre As Short
            Get
                ' There is no setter: the number only comes from a row, from deserialization or
                ' from the reread after an add.
                Return _NumOrdre
            End Get
        End Property

        Public ReadOnly Property LibelleNumeroOrdre As String
            Get
                ' Zero shows "N/A" instead of a formatted number.
                If _NumOrdre <> 0 Then Return _NumOrdre.ToNumberFixedString(3)
                Return "N/A"
            End Get
        End Property

        ''' <summary>
        ''' "ATM" + numéro d'ordre + "-" + code comptabilité + année sur 2 chiffres ; "N/A" quand un
        ''' élément manque.
        ''' </summary>
        Public ReadOnly Property LibelleNumeroBordereauAtmComplet As String
            Get
                ' An organisme without an accounting code counts as missing, just like a missing
                ' organisme, a missing year or number 0.
                If Me.Organisme IsNot Nothing AndAlso Me.Organisme.HasComptabilite AndAlso _AnneeCompta IsNot Nothing AndAlso _NumOrdre <> 0 Then
                    Return "ATM{0}-{1}{2}".ToFormatInvariant(LibelleNumeroOrdre, Me.Organisme.CodeComptabilite, _AnneeCompta.Notation2Chiffres)
                End If
                Return "N/A"
            End Get
        End Property

        Public ReadOnly Property DateCreation As DateOnly
            Get
                ' There is no setter, so the date changes only through the constructor, a load or
                ' deserialization.
                Return _DtCreation
            End Get
        End Property

        ''' <summary>
        ''' Date de clôture des comptes : seuls les éléments antérieurs peuvent être reversés.
        ''' </summary>
        Public Property DateClotureCompte As DateOnly
            Get
                Return _DtClotureCompte
            End Get
            Set(value As DateOnly)
                ' A change here is not checked on the spot. OnValidating later requires the date
                ' to be set and no later than the creation date.
                If Not Equals(_DtClotureCompte, value) Then
                    OnPropertyChanging(NameOf(DateClotureCompte))
                    _DtClotureCompte = value
                    OnPropertyChanged(NameOf(DateClotureCompte))
                End If
            End Set
        End Property

        Public ReadOnly Property DateValidation As DateOnly
            Get
                Return _DtValidation
            End Get
        End Property

        Public ReadOnly Property HasValidation As Boolean
            Get
                ' The validation state is derived entirely from this date, which MajValidation
                ' sets to today or clears back to MinValue.
                Return _DtValidation <> DateOnly.MinValue
            End Get
        End Property

        Public Property Description As String
            Get
                Return _Description
            End Get
            Set(value As String)
                ' The shared Equals treats Nothing and an empty string as different, so replacing
                ' one with the other still raises change notifications.
                If Not Equals(_Description, value) Then
                    OnPropertyChanging(NameOf(Description))
                    _Description = value
                    OnPropertyChanged(NameOf(Description))
                End If
            End Set
        End Property

        ''' <summary>Titres (factures) reversés dans le bordereau, avec leur bilan C.V.O.</summary>
        Public ReadOnly Property Factures As BilanCvoFactureCollection
            Get
                ' On first read, a stored bordereau loads its titres. A new one, or a Load that
                ' returns Nothing, gets an empty collection, so the property never returns
                ' Nothing. The flag then keeps the result cached.
                If Not _Loaded_Factures Then
                    _Factures = If(Me.IdBordereauAtm > 0, BilanCvoFactureCollection.Load(Me), Nothing)
                    If _Factures Is Nothing Then _Factures = BilanCvoFactureCollection.NewInstance()
                    _Loaded_Factures = True
                End If
                Return _Factures
            End Get
        End Property

        ''' <summary>Bordereaux de paiement reversés dans le bordereau, avec leur bilan C.V.O.</summary>
        Public ReadOnly Property Bordereaux As BilanCvoBordereauCollection
            Get
                If Not _Loaded_Bordereaux Then
                    ' Same lazy pattern as Factures: the database is only queried when the key is
                    ' positive.
                    _Bordereaux = If(Me.IdBordereauAtm > 0, BilanCvoBordereauCollection.Load(Me), Nothing)
                    If _Bordereaux Is Nothing Then _Bordereaux = BilanCvoBordereauCollection.NewInstance()
                    _Loaded_Bordereaux = True
                End If
                Return _Bordereaux
            End Get
        End Property

        ''' <summary>Lignes de détail annuelles du bordereau.</summary>
        Public ReadOnly Property Details As BordereauAtmDetailCollection
            Get
                If Not _Loaded_Details Then
                    ' Same lazy pattern. DependanceUpdateBeforeModifying checks the flag so that
                    ' it does not trigger this load itself.
                    _Details = If(Me.IdBordereauAtm > 0, BordereauAtmDetailCollection.Load(Me), Nothing)
                    If _Details Is Nothing Then _Details = BordereauAtmDetailCollection.NewInstance()
                    _Loaded_Details = True
                End If
                Return _Details
            End Get
        End Property

        Public ReadOnly Property NombreFactures As Integer
            Get
                ' Reading the count loads the collection if needed.
                Return Me.Factures.Count
            End Get
        End Property

        Public ReadOnly Property NombreBordereaux As Integer
            Get
                Return Me.Bordereaux.Count
            End Get
        End Property

        Public ReadOnly Property NombreElements As Integer
            Get
                ' Both collections are loaded by this sum, as used by OnValidating and Delete.
                Return NombreFactures + NombreBordereaux
            End Get
        End Property

        ''' <summary>
        ''' Cumul C.V.O des titres et des bordereaux reversés, recalculé à chaque lecture.
        ''' </summary>
        Public ReadOnly Property BilanCvo As TotalCvo
            Get
                ' A new total is built on every read. Each ITotauxCvo property below calls this,
                ' so reading CvoBovin and then CvoTotal walks both lists twice.
                Dim total As New TotalCvo()
                For Each f As BilanCvoFacture In Me.Factures
                    total.AddMontants(f.CvoBovin, f.CvoForfaitBovin, f.CvoOvin, f.CvoCaprin, f.CvoOvinCaprin, f.CvoForfaitOC,
                                      f.CvoEquin, f.CvoVolaille, f.CvoTotal, f.EspeceDictionary)
                Next
                For Each b As BilanCvoBordereau In Me.Bordereaux
                    total.AddMontants(b.CvoBovin, b.CvoForfaitBovin, b.CvoOvin, b.CvoCaprin, b.CvoOvinCaprin, b.CvoForfaitOC,
                                      b.CvoEquin, b.CvoVolaille, b.CvoTotal, b.EspeceDictionary)
                Next
                Return total
            End Get
        End Property

#End Region

#Region "ITotauxCvo"

        Public ReadOnly Property HasCvo As Boolean Implements ITotauxCvo.HasCvo
            Get
                ' Each ITotauxCvo member recomputes the whole bilan rather than reading a cached
                ' total.
                Return BilanCvo.HasCvo
            End Get
        End Property

        Public ReadOnly Property CvoBovin As MontantCvo Implements ITotauxCvo.CvoBovin
            Get
                Return BilanCvo.CvoBovin
            End Get
        End Property

        Public ReadOnly Property CvoForfaitBovin As MontantCvo Implements ITotauxCvo.CvoForfaitBovin
            Get
                Return BilanCvo.CvoForfaitBovin
            End Get
        End Property

        Public ReadOnly Property CvoOvin As MontantCvo Implements ITotauxCvo.CvoOvin
            Get
                Return BilanCvo.CvoOvin
            End Get
        End Property

        Public ReadOnly Property CvoCaprin As MontantCvo Implements ITotauxCvo.CvoCaprin
            Get
                Return BilanCvo.CvoCaprin
            End Get
        End Property

        Public ReadOnly Property CvoOvinCaprin As MontantCvo Implements ITotauxCvo.CvoOvinCaprin
            Get
                Return BilanCvo.CvoOvinCaprin
            End Get
        End Property

        Public ReadOnly Property CvoForfaitOC As MontantCvo Implements ITotauxCvo.CvoForfaitOC
            Get
                Return BilanCvo.CvoForfaitOC
            End Get
        End Property

        Public ReadOnly Property CvoEquin As MontantCvo Implements ITotauxCvo.CvoEquin
            Get
                Return BilanCvo.CvoEquin
            End Get
        End Property

        Public ReadOnly Property CvoVolaille As MontantCvo Implements ITotauxCvo.CvoVolaille
            Get
                Return BilanCvo.CvoVolaille
            End Get
        End Property

        Public ReadOnly Property CvoTotal As MontantCvo Implements ITotauxCvo.CvoTotal
            Get
                Return BilanCvo.CvoTotal
            End Get
        End Property

        Public ReadOnly Property CvoNombreEspeces As Integer Implements ITotauxCvo.CvoNombreEspeces
            Get
                Return BilanCvo.CvoNombreEspeces
            End Get
        End Property

        Public ReadOnly Property EspeceDictionary As EspeceCvoDictionary Implements ITotauxCvo.EspeceDictionary
            Get
                ' Returns the dictionary of a freshly built total on each call.
                Return BilanCvo.EspeceDictionary
            End Get
        End Property

#End Region

#Region "Méthodes"

        ''' <summary>
        ''' Relit les éléments reversés et les lignes de détail, puis rafraîchit le bilan C.V.O de
        ''' chaque ligne.
        ''' </summary>
        Public Sub CalculerTotaux()
            ' Clearing the flags before the loop makes Me.Details reload its lines from the
            ' database. Factures and Bordereaux are reread on their next access, so BilanCvo then
            ' reflects stored data.
            _Loaded_Factures = False
            _Loaded_Bordereaux = False
            _Loaded_Details = False
            For Each d As BordereauAtmDetail In Me.Details
                ' Each reloaded line refreshes its own C.V.O bilan.
                d.RefreshBilanCvo()
            Next
            ' Listeners are told that the collections and totals changed, without treating the
            ' recount as a user edit of the fields.
            OnPropertyChangedWithKeepDatastate(NameOf(Factures), NameOf(Bordereaux), NameOf(Details), NameOf(CvoTotal), NameOf(HasCvo))
        End Sub

        Public Function ValiderBordereauAtm() As Boolean
            If HasValidation Then
                UserMessage.MessageCritical("Action interdite", "Il n'est pas possible d'enregistrer la validation du bordereau ATM car celui-ci est déjà validé !")
                Return False
            End If
            ' The validation date becomes today and is saved at once through MajValidation.
            Return MajValidation(GallaTor.TimeDateHelpers.DateOnlyHelper.Now)
        End Function

        Public Function OterValidationBordereauAtm() As Boolean
            If Not HasValidation Then
                UserMessage.MessageCritical("Action interdite", "Il n'est pas possible d'ôter la validation du bordereau ATM car celui-ci n'est pas validé !")
                Return False
            End If
            ' Clearing means going back to MinValue, which turns HasValidation false.
            Return MajValidation(DateOnly.MinValue)
        End Function

        Private Function MajValidation(dt As DateOnly) As Boolean
            ' The previous date is kept so a failed save can be undone.
            Dim ancienne As DateOnly = _DtValidation
            OnPropertyChanging(NameOf(DateValidation), NameOf(HasValidation))
            _DtValidation = dt
            OnPropertyChanged(NameOf(DateValidation), NameOf(HasValidation))
            ' The whole entity is saved right away rather than waiting for a later save.
            If MyBase.SaveToDatabase() Then Return True
            OnPropertyChanging(NameOf(DateValidation), NameOf(HasValidation))
            ' On failure the old date is restored with the same notifications, so the object and
            ' bound views match what the database still holds.
            _DtValidation = ancienne
            OnPropertyChanged(NameOf(DateValidation), NameOf(HasValidation))
            Return False
        End Function

#End Region

#Region "Connexion à la base de données"

        Private Shared Function ReadData(idBordereauAtm As Integer) As DataRow
            ' A new worker is used on each call, and the single row for the key is returned. Load
            ' treats a Nothing result as a missing bordereau.
            Return Lordaren.Data.NewInterServicesDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_BORDEREAU_ATM_Id",
                                                                                     New SqlParameter("@IdBordereauAtm", idBordereauAtm))
        End Function

        ''' <summary>
        ''' Un code de 0 ou moins renvoie Nothing sans requête ; une ligne absente aussi.
        ''' </summary>
        Public Shared Function Load(cdBordereauATM As Integer) As BordereauAtm
            If cdBordereauATM <= 0 Then Return Nothing
            Dim dRow As DataRow = ReadData(cdBordereauATM)
            If dRow Is Nothing Then Return Nothing
            ' Row position 1, since the procedure returns only the row for this key.
            Return New BordereauAtm(dRow, 1)
        End Function

#End Region

    End Class

End Namespace
