Imports System.Runtime.Serialization
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Core.Entities
Imports Lordaren.InterServices.Objets
Imports Microsoft.Extensions.DependencyInjection

Namespace Editions
    ''' <summary>
    ''' Objet métier édition/historisation du module Facturation : un courrier (lettre, reçu, avis, bon...) imprimé
    ''' d'après un modèle pour un tiers, rattaché le cas échéant à une facture ou une commande, avec ses
    ''' <see cref="EditHistoSuiviFact">suivis</see> (rang 0 : l'envoi initial, puis un rang par relance).
    ''' </summary>
    ''' <remarks>
    ''' Table FAC_EDI_HISTO : IdEditHisto (identité), CdModele, TypeEdition, ExtLinkID, ExtLinkType, TypeTiers,
    ''' NumeroTiers, NumDetenteur, CdAnnee (deux chiffres), CdOrganisme. Lecture par dbo.sp_get_FAC_EDI_HISTO,
    ''' écriture par dbo.Action_FAC_EDI_HISTO (@MODE A/U/D, l'ajout renvoyant le nouvel identifiant). Les suivis
    ''' sont enregistrés avec l'édition : après l'ajout (ils reçoivent alors son identifiant), avant une
    ''' modification, et supprimés avant la suppression de l'édition.
    ''' </remarks>
    <Serializable()>
    Public NotInheritable Class EditHistoFact
        Inherits GallaTor.Objets.Editions.SqlServer.SqlServerBaseEditHisto
        Implements IEditHisto
        Implements ICopyable(Of EditHistoFact)

#Region " Champs privés "

        ' No field initialisers: the base constructor fills the fields from the row (FillEntityFromDataRow) before
        ' the initialisers of this class would run, and they would wipe the values read.
        Private _CodeModele As Integer
        ''' <summary>
        ''' Code of the edition model, stored in CdModele; 0 when the column is null. Modele casts
        ''' it to IdPublipostage to find the model.
        ''' </summary>
        Private _TypeEdition As ModeEdition
        ''' <summary>
        ''' Linked object, as an id and type pair. It is never left as Nothing: the constructor, the
        ''' row reader, the deserializer and the ExternalLink setter all put in a no-link pair (0,
        ''' NoLink) when there is nothing to link.
        ''' </summary>
        Private _ExternalLink As EditLinkedObjectFact
        ''' <summary>
        ''' Identifier read from the row, set by the Tiers setter or deserialized. While a tiers
        ''' object is loaded, the NumeroTiers property returns that object's identifier instead of
        ''' this field.
        ''' </summary>
        Private _NumeroTiers As IdentifiantTiers
        ''' <summary>
        ''' Year of the edition. The database holds it on two digits (CdAnnee), while the fast
        ''' serializer writes it on four.
        ''' </summary>
        Private _Annee As Annee
        Private _CodeOrganisme As String
        Private _Suivis As EditHistoSuiviFactCollection

        ''' <summary>
        ''' Cached recipient. It is not serialized, and after deserialization or a row read it is
        ''' looked up again through the registered ITiersLoader.
        ''' </summary>
        <NonSerialized()> Private _Tiers As Tiers
        ''' <summary>
        ''' True once _Tiers holds the final answer, even when that answer is Nothing, so the loader
        ''' is asked at most once per load.
        ''' </summary>
        <NonSerialized()> Private _Loaded_Tiers As Boolean

#End Region

#Region " Méthodes New "

        ''' <summary>
        ''' A brand-new edition starts with no link, an empty organisme code and an empty suivi
        ''' list. Its Id is 0 until the first save assigns one.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            _TypeEdition = ModeEdition.NonDefini
            _ExternalLink = New EditLinkedObjectFact(0, LinkedObject.NoLink)
            _CodeOrganisme = String.Empty
            _Suivis = EditHistoSuiviFactCollection.NewInstance()
            ' Marked as loaded so that the Tiers getter returns Nothing straight away for a new
            ' edition, without resolving the loader for a missing identifier.
            _Loaded_Tiers = True
        End Sub

        ''' <summary>
        ''' Used only by Load. The base constructor fills the fields from the row through
        ''' FillEntityFromDataRow below.
        ''' </summary>
        Private Sub New(ByVal dRow As System.Data.DataRow, ByVal rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

#End Region

#Region " Sérialisation "

        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        <System.Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

        ''' <summary>
        ''' This method and InternalDeserializeOwnedData must stay in step: every value written here
        ''' is read back in the same position, so adding a field means changing both.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As GallaTor.FastSerializer.SerializationWriter, ByVal context As Object)
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            ' Read back in the same order by InternalDeserializeOwnedData. The tiers itself is not written: it is
            ' loaded again from its identifier when needed.
            writer.WriteOptimized(_CodeModele)
            writer.WriteOptimized(CInt(_TypeEdition))
            writer.WriteOptimized(_ExternalLink.Id)
            writer.WriteOptimized(CInt(_ExternalLink.TypeObjet))
            ' Uses the property rather than the field, so a tiers loaded or set since the last
            ' read supplies the identifier that gets written.
            Dim numero As IdentifiantTiers = Me.NumeroTiers
            ' A presence flag comes first; the three tiers values follow only when it is True.
            writer.Write(numero IsNot Nothing)
            If numero IsNot Nothing Then
                writer.WriteOptimized(numero.Numero)
                writer.WriteOptimized(CInt(numero.TypeTiers))
                ' A null detenteur is written as an empty string, and the reader turns an empty
                ' string back into Nothing, so "" and Nothing both come back as Nothing.
                writer.WriteOptimized(If(numero.NumeroDetenteur, String.Empty))
            End If
            ' Written on four digits, for example "2024"; an empty string stands for a missing
            ' year and is read back as Nothing.
            writer.WriteOptimized(If(_Annee Is Nothing, String.Empty, _Annee.Notation4Chiffres))
            writer.WriteOptimized(_CodeOrganisme)
            ' If the suivis were never read, _Suivis is Nothing and is written as such. After
            ' deserialization the Suivis getter then loads them from the database on first use.
            writer.WriteObject(_Suivis)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As GallaTor.FastSerializer.SerializationReader, ByVal context As Object)
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)
            _CodeModele = reader.ReadOptimizedInt32()
            ' The enum and link-type values travel as plain integers and are cast back here; the
            ' integer values of ModeEdition and LinkedObject must therefore keep their meaning
            ' between writer and reader.
            _TypeEdition = CType(reader.ReadOptimizedInt32(), ModeEdition)
            Dim linkId As Integer = reader.ReadOptimizedInt32()
            _ExternalLink = New EditLinkedObjectFact(linkId, CType(reader.ReadOptimizedInt32(), LinkedObject))
            If reader.ReadBoolean() Then
                Dim numero As String = reader.ReadOptimizedString()
                Dim typeTiers As TypeTiersEnum = CType(reader.ReadOptimizedInt32(), TypeTiersEnum)
                Dim detenteur As String = reader.ReadOptimizedString()
                _NumeroTiers = New IdentifiantTiers(numero, typeTiers, If(String.IsNullOrEmpty(detenteur), Nothing, detenteur))
            Else
                _NumeroTiers = Nothing
            End If
            Dim annee As String = reader.ReadOptimizedString()
            ' The serialized year has four digits, so it goes straight into Annee. Rows from the
            ' database need the "20" prefix instead.
            _Annee = If(String.IsNullOrEmpty(annee), Nothing, New Annee(annee))
            _CodeOrganisme = reader.ReadOptimizedString()
            _Suivis = DirectCast(reader.ReadObject(), EditHistoSuiviFactCollection)
            ' The tiers is not part of the stream. Clearing the cache and the loaded flag makes
            ' the next Tiers read fetch it again from the restored identifier.
            _Tiers = Nothing
            _Loaded_Tiers = False
        End Sub

#End Region

#Region " Duplication "

        ''' <summary>
        ''' Shadows the base Copy to give a typed result. The copy itself is produced by the base
        ''' CopyCore.
        ''' </summary>
        Public Shadows Function Copy() As EditHistoFact Implements ICopyable(Of EditHistoFact).Copy
            Return DirectCast(MyBase.CopyCore(), EditHistoFact)
        End Function

#End Region

#Region " Implémentation de GallaTor.Objets.Editions.SqlServer.SqlServerBaseEditHisto "

        ''' <summary>
        ''' Re-reads this edition's row by its current Id, through the same stored procedure that
        ''' Load uses.
        ''' </summary>
        Protected Overrides ReadOnly Property ReloadDataRow() As System.Data.DataRow
            Get
                Return EditHistoFact.ReadData(Me.Id)
            End Get
        End Property

        Protected Overrides ReadOnly Property UpdateDataWorker() As GallaTor.Data.DBWorker
            Get
                Return Data.NewInterServicesDataWorker.NewInstance
            End Get
        End Property

        ''' <summary>
        ''' Enregistre l'en-tête de l'édition par dbo.Action_FAC_EDI_HISTO. Sur un ajout, le nouvel identifiant
        ''' renvoyé devient celui de l'édition.
        ''' </summary>
        Protected Overrides Function InternalSaveEntityToDatabase(ByVal mode As String) As Boolean
            ' Parameter sizes follow the columns: one character for the mode letter, 16 for the
            ' tiers number and detenteur, two for the year, five for the organisme code.
            Dim spMODE As New Microsoft.Data.SqlClient.SqlParameter("@MODE", SqlDbType.Char, 1)
            Dim spIDEDITHISTO As New Microsoft.Data.SqlClient.SqlParameter("@IdEditHisto", SqlDbType.Int)
            Dim spCDMODELE As New Microsoft.Data.SqlClient.SqlParameter("@CdModele", SqlDbType.Int)
            Dim spTYPEEDITION As New Microsoft.Data.SqlClient.SqlParameter("@TypeEdition", SqlDbType.Int)
            Dim spEXTLINKID As New Microsoft.Data.SqlClient.SqlParameter("@ExtLinkID", SqlDbType.Int)
            Dim spEXTLINKTYPE As New Microsoft.Data.SqlClient.SqlParameter("@ExtLinkType", SqlDbType.Int)
            Dim spTYPETIERS As New Microsoft.Data.SqlClient.SqlParameter("@TypeTiers", SqlDbType.Int)
            Dim spNUMEROTIERS As New Microsoft.Data.SqlClient.SqlParameter("@NumeroTiers", SqlDbType.VarChar, 16)
            Dim spNUMDETENTEUR As New Microsoft.Data.SqlClient.SqlParameter("@NumDetenteur", SqlDbType.VarChar, 16)
            Dim spCDANNEE As New Microsoft.Data.SqlClient.SqlParameter("@CdAnnee", SqlDbType.Char, 2)
            Dim spCDORGANISME As New Microsoft.Data.SqlClient.SqlParameter("@CdOrganisme", SqlDbType.Char, 5)
            spMODE.Value = MyBase.FillParameter(mode)
            ' On an add the Id is still 0. The new identity comes back from the procedure and is
            ' applied by ProcessEntityWithUpdateResults.
            spIDEDITHISTO.Value = MyBase.FillParameter(Me.Id)
            spCDMODELE.Value = _CodeModele
            spTYPEEDITION.Value = CInt(_TypeEdition)
            spEXTLINKID.Value = _ExternalLink.Id
            spEXTLINKTYPE.Value = CInt(_ExternalLink.TypeObjet)
            Dim numero As IdentifiantTiers = Me.NumeroTiers
            ' Without a tiers identifier, all three tiers columns are sent as NULL together, which
            ' matches the reader: it builds an identifier only when both NumeroTiers and TypeTiers
            ' are non-null.
            spTYPETIERS.Value = If(numero Is Nothing, CObj(DBNull.Value), CInt(numero.TypeTiers))
            spNUMEROTIERS.Value = If(numero Is Nothing, CObj(DBNull.Value), MyBase.FillParameter(numero.Numero))
            spNUMDETENTEUR.Value = If(numero Is Nothing, CObj(DBNull.Value), MyBase.FillParameter(numero.NumeroDetenteur))
            ' Only the last two digits are stored, for example 2024 is sent as "24".
            ' FillEntityFromDataRow puts "20" back in front when reading.
            spCDANNEE.Value = If(_Annee Is Nothing, CObj(DBNull.Value), _Annee.Notation2Chiffres)
            spCDORGANISME.Value = MyBase.FillParameter(_CodeOrganisme)
            Dim qr As GallaTor.Data.QueryResult = MyBase.ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_EDI_HISTO",
                                                                         spMODE, spIDEDITHISTO, spCDMODELE, spTYPEEDITION, spEXTLINKID, spEXTLINKTYPE,
                                                                         spTYPETIERS, spNUMEROTIERS, spNUMDETENTEUR, spCDANNEE, spCDORGANISME)
            Return MyBase.ProcessEntityWithUpdateResults(qr)
        End Function

        ''' <summary>
        ''' Enregistre l'édition et ses suivis. Une édition enregistrée et inchangée dont seuls des suivis ont changé
        ''' (réponse saisie, relance ajoutée) enregistre ces seuls suivis.
        ''' </summary>
        Public Overrides Function SaveToDatabase() As Boolean
            ' A saved header with no changes skips the base save entirely, so no header UPDATE
            ' runs when only a reply or a relance changed.
            If Me.DataState = GallaTor.Objets.Core.DataState.Ready AndAlso Not Me.IsDirty Then
                Return SaveSuivis()
            End If
            ' Any other state (new, modified, marked deleted) goes through the base save. The
            ' DependanceUpdate overrides below then handle the suivis around the header's own
            ' write.
            Return MyBase.SaveToDatabase()
        End Function

        ''' <summary>
        ''' Enregistre les suivis modifiés ou ajoutés ; ceux ajoutés reçoivent l'identifiant de l'édition.
        ''' </summary>
        Private Function SaveSuivis() As Boolean
            ' Nothing means the suivis were never read. None can have changed, and checking the
            ' field instead of the property avoids a database load just to save.
            If _Suivis Is Nothing Then Return True
            ' Loops over a snapshot, so the loop does not rely on the collection staying unchanged
            ' while each suivi is saved.
            For Each suivi As EditHistoSuiviFact In _Suivis.ToList()
                ' A suivi added before the edition had an Id still carries 0 or less. It picks up
                ' the edition's Id here, just before its save.
                If suivi.CodeEditHisto <= 0 Then suivi.CodeEditHisto = Me.Id
                ' Only dirty suivis are written. The first failure stops the loop and returns
                ' False, leaving any later suivis unsaved.
                If suivi.IsDirty AndAlso Not suivi.SaveToDatabase() Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Les suivis ajoutés avec l'édition reçoivent son nouvel identifiant, puis sont enregistrés.
        ''' </summary>
        Protected Overrides Function DependanceUpdateAfterAdding() As Boolean
            ' Runs once the header INSERT has produced the Id. Every suivi not marked deleted is
            ' stamped with that Id and saved, whether or not it is dirty.
            For Each suivi As EditHistoSuiviFact In Me.Suivis.ToList()
                If suivi.DataState <> GallaTor.Objets.Core.DataState.Deleted Then
                    suivi.CodeEditHisto = Me.Id
                    If Not suivi.SaveToDatabase() Then Return False
                End If
            Next
            Return MyBase.DependanceUpdateAfterAdding()
        End Function

        ''' <summary>
        ''' Les suivis modifiés, ajoutés (relance) ou supprimés sont enregistrés avec l'édition.
        ''' </summary>
        Protected Overrides Function DependanceUpdateBeforeModifying() As Boolean
            ' Suivis are saved before the header update, and a failure here returns False before
            ' the base hook runs.
            If Not SaveSuivis() Then Return False
            Return MyBase.DependanceUpdateBeforeModifying()
        End Function

        ''' <summary>
        ''' Les suivis enregistrés sont supprimés avant l'édition.
        ''' </summary>
        Protected Overrides Function DependanceUpdateBeforeDeleting() As Boolean
            ' Suivis never saved (New) or already marked Deleted are skipped; only rows that exist
            ' in the database are deleted.
            For Each suivi As EditHistoSuiviFact In Me.Suivis.ToList()
                If suivi.DataState <> GallaTor.Objets.Core.DataState.[New] AndAlso suivi.DataState <> GallaTor.Objets.Core.DataState.Deleted Then
                    If Not suivi.Delete() Then Return False
                    ' A suivi still dirty after Delete is saved here, so its change is written
                    ' before the edition's own row is deleted.
                    If suivi.IsDirty AndAlso Not suivi.SaveToDatabase() Then Return False
                End If
            Next
            Return MyBase.DependanceUpdateBeforeDeleting()
        End Function

        ''' <summary>
        ''' Colonnes lues : IdEditHisto, CdModele, TypeEdition, ExtLinkID, ExtLinkType, TypeTiers, NumeroTiers,
        ''' NumDetenteur, CdAnnee, CdOrganisme ; les suivis sont lus à la première demande.
        ''' </summary>
        Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As System.Data.DataRow, ByVal rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
            MyBase.FillEntityFromDataRow(dRow, rowPosition)
            ' Sets the primary key from IdEditHisto; the Id property reads it back from there.
            MyBase.SetObjectDatabasePrimaryKeyValue(CInt(dRow.Item("IdEditHisto")))
            ' Null columns fall back to the same defaults a new edition gets: model 0, NonDefini,
            ' and a (0, NoLink) link.
            _CodeModele = If(dRow.IsNull("CdModele"), 0, CInt(dRow.Item("CdModele")))
            _TypeEdition = If(dRow.IsNull("TypeEdition"), ModeEdition.NonDefini, CType(CInt(dRow.Item("TypeEdition")), ModeEdition))
            _ExternalLink = New EditLinkedObjectFact(If(dRow.IsNull("ExtLinkID"), 0, CInt(dRow.Item("ExtLinkID"))),
                                                     If(dRow.IsNull("ExtLinkType"), LinkedObject.NoLink, CType(CInt(dRow.Item("ExtLinkType")), LinkedObject)))
            ' An identifier needs both the number and the type; the detenteur is optional and
            ' becomes Nothing when null. Text values are trimmed of padding.
            If dRow.IsNull("NumeroTiers") OrElse dRow.IsNull("TypeTiers") Then
                _NumeroTiers = Nothing
            Else
                _NumeroTiers = New IdentifiantTiers(dRow.Item("NumeroTiers").ToString().Trim(), CType(CInt(dRow.Item("TypeTiers")), TypeTiersEnum),
                                                    If(dRow.IsNull("NumDetenteur"), Nothing, dRow.Item("NumDetenteur").ToString().Trim()))
            End If
            ' The year is stored on two digits, e.g. "24" for 2024.
            _Annee = If(dRow.IsNull("CdAnnee"), Nothing, New Annee("20" & dRow.Item("CdAnnee").ToString().Trim()))
            ' A null organisme becomes an empty string, which the Organisme property treats as
            ' having no organisme.
            _CodeOrganisme = If(dRow.IsNull("CdOrganisme"), String.Empty, dRow.Item("CdOrganisme").ToString().Trim())
            ' Suivis and tiers are cleared so that each is read again on first demand, after a
            ' reload as well as on first load.
            _Suivis = Nothing
            _Tiers = Nothing
            _Loaded_Tiers = False
        End Sub

        ''' <summary>
        ''' The Id as invariant-culture text, for example 42 gives "42", and 0 for an unsaved
        ''' edition.
        ''' </summary>
        Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
            Get
                Return Me.Id.ToString(Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier() As String
            Get
                Return "Edition historisée (Facturation)"
            End Get
        End Property

#End Region

#Region " IEditHisto "

        ''' <summary>Identifiant de l'édition (0 tant qu'elle n'est pas enregistrée).</summary>
        Public ReadOnly Property Id As Integer Implements IEditHisto.Id
            Get
                ' No key yet, whether Nothing or DBNull, reads as 0. That is the value SaveSuivis
                ' and AddSuivi test to decide whether a suivi can be given the edition's Id.
                Dim pk As Object = MyBase.DatabasePrimaryKeyValue
                If pk Is Nothing OrElse pk Is DBNull.Value Then Return 0
                Return CInt(pk)
            End Get
        End Property

        ''' <summary>Les suivis de l'édition, par rang croissant.</summary>
        Public ReadOnly Property Suivis As EditHistoSuiviFactCollection
            Get
                ' Lazy load. A Nothing result from Load is replaced by an empty collection, so
                ' callers never get Nothing from this property.
                If _Suivis Is Nothing Then
                    _Suivis = If(EditHistoSuiviFactCollection.Load(Me.Id), EditHistoSuiviFactCollection.NewInstance())
                End If
                Return _Suivis
            End Get
        End Property

        ''' <summary>
        ''' Exposes the same collection instance through the interface, untyped, so adding through
        ''' either view changes the same list.
        ''' </summary>
        Private ReadOnly Property IEditHisto_Suivis As IList Implements IEditHisto.Suivis
            Get
                Return Me.Suivis
            End Get
        End Property

        ''' <summary>
        ''' Ajoute un suivi (envoi initial ou relance) à l'édition ; il est enregistré avec elle.
        ''' </summary>
        Public Sub AddSuivi(ByVal suivi As IEditHistoSuivi) Implements IEditHisto.AddSuivi
            ArgumentNullException.ThrowIfNull(suivi)
            ' Only the Facturation suivi type is accepted, because saving needs its CodeEditHisto
            ' and DataState; any other IEditHistoSuivi throws.
            Dim suiviFact As EditHistoSuiviFact = TryCast(suivi, EditHistoSuiviFact)
            If suiviFact Is Nothing Then
                Throw New ArgumentException("Seul un suivi <EditHistoSuiviFact> peut être ajouté à une édition <EditHistoFact>.", NameOf(suivi))
            End If
            ' Before the first save the Id is 0 and the suivi keeps its own code. SaveSuivis or
            ' DependanceUpdateAfterAdding stamps it later.
            If Me.Id > 0 Then suiviFact.CodeEditHisto = Me.Id
            ' DernierSuivi is announced as changed too, because it is computed from the list.
            OnPropertyChanging(NameOf(Suivis), NameOf(DernierSuivi))
            Me.Suivis.Add(suiviFact)
            OnPropertyChanged(NameOf(Suivis), NameOf(DernierSuivi))
        End Sub

#End Region

#Region " Suivis "

        ''' <summary>Le suivi de rang le plus élevé (la dernière relance), Nothing sans suivi.</summary>
        Public ReadOnly Property DernierSuivi As EditHistoSuiviFact
            Get
                ' Deleted suivis are ignored. For example, ranks 0, 1 and 2 with rank 2 marked
                ' deleted give the suivi of rank 1; an empty list gives Nothing.
                Return Me.Suivis.Where(Function(s As EditHistoSuiviFact) s.DataState <> GallaTor.Objets.Core.DataState.Deleted) _
                                .OrderByDescending(Function(s As EditHistoSuiviFact) s.Rang).FirstOrDefault()
            End Get
        End Property

        ''' <summary>
        ''' Supprime de la base le suivi de rang <paramref name="rng"/> et le retire de l'édition. Renvoie False si le
        ''' rang n'existe pas ou si la suppression échoue.
        ''' </summary>
        Public Function DeleteSuivi(ByVal rng As Byte) As Boolean
            ' The first suivi with that rank is taken, whatever its state.
            Dim suivi As EditHistoSuiviFact = Me.Suivis.FirstOrDefault(Function(s As EditHistoSuiviFact) s.Rang = rng)
            If suivi Is Nothing Then Return False
            ' A suivi that was never saved has no row to delete, so it is only removed from the
            ' list.
            If suivi.DataState <> GallaTor.Objets.Core.DataState.[New] Then
                If Not suivi.Delete() Then Return False
                If suivi.IsDirty AndAlso Not suivi.SaveToDatabase() Then Return False
            End If
            OnPropertyChanging(NameOf(Suivis), NameOf(DernierSuivi))
            ' Removed from the list only after the database step succeeded. On failure the suivi
            ' stays and False is returned.
            Me.Suivis.Remove(suivi)
            OnPropertyChanged(NameOf(Suivis), NameOf(DernierSuivi))
            Return True
        End Function

        ''' <summary>Une vue par rang de l'édition.</summary>
        Public ReadOnly Property EditHistoViewCollection As EditHistoViewFactCollection
            Get
                ' A new view collection is built on every read, so it reflects the suivis as they
                ' are at that moment.
                Return EditHistoViewFactCollection.NewInstance(Me)
            End Get
        End Property

#End Region

#Region " Propriétés exposées "

        ''' <summary>Code du modèle d'édition (valeur de <see cref="IdPublipostage"/>).</summary>
        Public Property CodeModele As Integer
            Get
                Return _CodeModele
            End Get
            Set(value As Integer)
                ' Setting the same value raises no change notifications and does not make the
                ' edition dirty.
                If value = _CodeModele Then Return
                OnPropertyChanging(NameOf(CodeModele), NameOf(Modele))
                _CodeModele = value
                OnPropertyChanged(NameOf(CodeModele), NameOf(Modele))
            End Set
        End Property

        ''' <summary>Le modèle d'édition, Nothing si le code modèle n'est pas enregistré.</summary>
        Public ReadOnly Property Modele As FacturationModeleEdition
            Get
                ' Looked up on every read from the integer code; nothing is cached in this object.
                Return FacturationModeleEdition.GetModele(CType(_CodeModele, IdPublipostage))
            End Get
        End Property

        ''' <summary>Mode de l'édition (ponctuelle, de masse...).</summary>
        Public Property TypeEdition As ModeEdition
            Get
                Return _TypeEdition
            End Get
            Set(value As ModeEdition)
                If value = _TypeEdition Then Return
                OnPropertyChanging(NameOf(TypeEdition))
                _TypeEdition = value
                OnPropertyChanged(NameOf(TypeEdition))
            End Set
        End Property

        ''' <summary>L'objet documenté (facture, commande ou aucun).</summary>
        Public Property ExternalLink As EditLinkedObjectFact
            Get
                Return _ExternalLink
            End Get
            Set(value As EditLinkedObjectFact)
                ' Nothing is normalised to the no-link pair, so _ExternalLink is never Nothing and
                ' the getters below can read it without a check.
                If value Is Nothing Then value = New EditLinkedObjectFact(0, LinkedObject.NoLink)
                ' Equality is whatever EditLinkedObjectFact.Equals compares. An equal link raises
                ' no notifications.
                If value.Equals(_ExternalLink) Then Return
                OnPropertyChanging(NameOf(ExternalLink), NameOf(LinkedFacture), NameOf(LinkedCommande))
                _ExternalLink = value
                OnPropertyChanged(NameOf(ExternalLink), NameOf(LinkedFacture), NameOf(LinkedCommande))
            End Set
        End Property

        ''' <summary>La facture documentée, Nothing si l'édition n'est pas liée à une facture.</summary>
        Public ReadOnly Property LinkedFacture As Objets.Facture
            Get
                ' Needs both the Facture type and a positive id; each read calls Facture.Load
                ' again, and the result is not kept here.
                If _ExternalLink.TypeObjet <> LinkedObject.Facture OrElse _ExternalLink.Id <= 0 Then Return Nothing
                Return Objets.Facture.Load(_ExternalLink.Id)
            End Get
        End Property

        ''' <summary>La commande documentée, Nothing si l'édition n'est pas liée à une commande.</summary>
        Public ReadOnly Property LinkedCommande As Objets.Commande
            Get
                ' Same rule as LinkedFacture: the Commande type and a positive id, reloaded on
                ' each read.
                If _ExternalLink.TypeObjet <> LinkedObject.Commande OrElse _ExternalLink.Id <= 0 Then Return Nothing
                Return Objets.Commande.Load(_ExternalLink.Id)
            End Get
        End Property

        ''' <summary>Identifiant du tiers destinataire.</summary>
        Public ReadOnly Property NumeroTiers As IdentifiantTiers
            Get
                ' A loaded or assigned tiers takes precedence over the stored identifier, so the
                ' identifier follows the Tiers setter even before a save.
                If _Loaded_Tiers AndAlso _Tiers IsNot Nothing Then Return _Tiers.NumeroTiers
                Return _NumeroTiers
            End Get
        End Property

        ''' <summary>Le tiers destinataire du courrier.</summary>
        Public Property Tiers As Tiers
            Get
                ' The first read resolves ITiersLoader from the application's service provider.
                ' GetRequiredService throws if no loader is registered; without an identifier,
                ' Nothing is returned and no loader is resolved.
                If Not _Loaded_Tiers Then
                    ' The tiers loader is the one the application registered in its services.
                    _Tiers = If(_NumeroTiers Is Nothing, Nothing, Global.Lordaren.Core.ApplicationServices.Services.GetRequiredService(Of ITiersLoader)().LoadTiers(_NumeroTiers))
                    _Loaded_Tiers = True
                End If
                Return _Tiers
            End Get
            Set(value As Tiers)
                ' No equality check: every assignment raises notifications for the tiers and the
                ' four values derived from it.
                OnPropertyChanging(NameOf(Tiers), NameOf(DenominationTiers), NameOf(DenominationCourteTiers), NameOf(CommuneTiers), NameOf(IdentifiantTiers))
                _Tiers = value
                ' Keeps the stored identifier in step with the object, so saving and serializing
                ' use the new tiers' identifier.
                _NumeroTiers = If(value Is Nothing, Nothing, value.NumeroTiers)
                _Loaded_Tiers = True
                OnPropertyChanged(NameOf(Tiers), NameOf(DenominationTiers), NameOf(DenominationCourteTiers), NameOf(CommuneTiers), NameOf(IdentifiantTiers))
            End Set
        End Property

        Public ReadOnly Property DenominationTiers As String
            Get
                ' Reading any of these derived values may trigger the one-time tiers load; a
                ' missing tiers yields an empty string rather than Nothing.
                Dim ti As Tiers = Me.Tiers
                Return If(ti Is Nothing, String.Empty, ti.DenominationTiers)
            End Get
        End Property

        Public ReadOnly Property DenominationCourteTiers As String
            Get
                Dim ti As Tiers = Me.Tiers
                Return If(ti Is Nothing, String.Empty, ti.DenominationCourteTiers)
            End Get
        End Property

        Public ReadOnly Property CommuneTiers As String
            Get
                Dim ti As Tiers = Me.Tiers
                Return If(ti Is Nothing, String.Empty, ti.Commune)
            End Get
        End Property

        ''' <summary>Identifiant du tiers mis en forme (par exemple "67123456").</summary>
        Public ReadOnly Property IdentifiantTiers As String
            Get
                Dim numero As IdentifiantTiers = Me.NumeroTiers
                ' Empty string when there is no identifier; otherwise the identifier's own
                ' formatted text.
                Return If(numero Is Nothing, String.Empty, numero.IdentifiantTiersFormatted)
            End Get
        End Property

        ''' <summary>Année de l'édition.</summary>
        Public Property Annee As Annee
            Get
                Return _Annee
            End Get
            Set(value As Annee)
                ' No equality check, so assigning the same year still raises the change events.
                OnPropertyChanging(NameOf(Annee))
                _Annee = value
                OnPropertyChanged(NameOf(Annee))
            End Set
        End Property

        ''' <summary>Code de l'organisme d'édition.</summary>
        Public Property CodeOrganisme As String
            Get
                Return _CodeOrganisme
            End Get
            Set(value As String)
                ' Nothing is stored as an empty string. The field thus never holds Nothing, and
                ' FillParameter always gets a string.
                value = If(value, String.Empty)
                If value = _CodeOrganisme Then Return
                OnPropertyChanging(NameOf(CodeOrganisme), NameOf(Organisme), NameOf(LibelleOrganismeNomCourt), NameOf(LibelleOrganismeNomLong))
                _CodeOrganisme = value
                OnPropertyChanged(NameOf(CodeOrganisme), NameOf(Organisme), NameOf(LibelleOrganismeNomCourt), NameOf(LibelleOrganismeNomLong))
            End Set
        End Property

        ''' <summary>L'organisme d'édition, Nothing s'il n'existe pas.</summary>
        Public ReadOnly Property Organisme As Organisme
            Get
                ' An empty or unknown code returns Nothing after the existence check, without
                ' calling GetOrganisme.
                If String.IsNullOrEmpty(_CodeOrganisme) OrElse Not Global.Lordaren.InterServices.Objets.Organisme.OrganismeExists(_CodeOrganisme) Then Return Nothing
                Return Global.Lordaren.InterServices.Objets.Organisme.GetOrganisme(_CodeOrganisme)
            End Get
        End Property

        Public ReadOnly Property LibelleOrganismeNomCourt As String
            Get
                Dim orga As Organisme = Me.Organisme
                Return If(orga Is Nothing, String.Empty, orga.Libelle)
            End Get
        End Property

        Public ReadOnly Property LibelleOrganismeNomLong As String
            Get
                Dim orga As Organisme = Me.Organisme
                Return If(orga Is Nothing, String.Empty, orga.LibelleLong)
            End Get
        End Property

#End Region

#Region " Méthodes de Fabrique "

        Private Shared Function ReadData(ByVal idEditHisto As Integer) As System.Data.DataRow
            ' Cast to the SQL Server worker because GetDataRow is called on that type.
            Dim wrk As GallaTor.Data.SqlServer.SqlServerWorker = CType(Data.NewInterServicesDataWorker.NewInstance, GallaTor.Data.SqlServer.SqlServerWorker)
            Return wrk.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_EDI_HISTO",
                                  New Microsoft.Data.SqlClient.SqlParameter("@IdEditHisto", idEditHisto))
        End Function

        ''' <summary>
        ''' Renvoie l'édition d'identifiant donné, Nothing si elle n'existe pas.
        ''' </summary>
        Public Shared Function Load(ByVal idEditHisto As Integer) As EditHistoFact
            ' Zero or negative ids, including an unsaved edition's 0, return Nothing without
            ' querying the database.
            If idEditHisto <= 0 Then Return Nothing
            Dim dr As DataRow = ReadData(idEditHisto)
            If (dr IsNot Nothing) Then
                ' Row position 1 is passed for this single-row read; the constructor's base fills
                ' the object from the row.
                Return New EditHistoFact(dr, 1)
            Else
                Return Nothing
            End If
        End Function

#End Region

    End Class
End Namespace
