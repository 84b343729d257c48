' Models one request that groups a set of Facture invoices for an organisation and year, and
' loads, validates, saves and deletes it through stored procedures. The invoices load lazily
' through Factures. LoadRelatedStats then derives the regrouped invoices, the totals, the discount
' checks and the counters, and may save the entity right away when they change. The serialization
' writer and reader must handle the fields in the same order. BuildEchantillon splits the invoices
' into two partial DemandeFacturation objects, which live only in memory and feed the
' IExportableFacturation export members; the ITotauxCvo members delegate to a TotalCvo rebuilt
' from the invoices.
Option Explicit On
Option Infer On
Imports GallaTor.Extensions

Namespace Objets

<System.Serializable()> _
Public NotInheritable Class DemandeFacturation
    Inherits Lordaren.Core.Objets.BaseLordarenUpdatableDataEntity
    Implements GallaTor.Objets.Core.ICopyable(Of DemandeFacturation)
    Implements ITotauxCvo
    Implements IExportableFacturation

#Region " Déclarations "
    '
    'Attributes
    '
    Private _Annee As GallaTor.Objets.References.Annee
    ''' <summary>
    ''' Read-only from outside: set from the data row, copied for partial requests, and read back
    ''' from the database after an add, because the stored procedure assigns it.
    ''' </summary>
    Private _NumDemande As Short
    Private _DtCreation As DateOnly
    Private _DtValidation As DateOnly
    Private _TypeFacture As String
    Private _DtEcheance As DateOnly
    Private _DtReglement As DateOnly
    Private _LibelleObjet As String
    Private _Observations As String
    ''' <summary>
    ''' A full Date rather than a DateOnly; the default value (Nothing) means the request has not
    ''' been transmitted, which HasTransmission tests.
    ''' </summary>
    Private _DtTransmission As Date
    Private _ModeTransmission As String
    Private _UserTransmission As String
    ''' <summary>
    ''' Grouping mode code: LoadRelatedStats accepts "COMP", "CHEP" and "NORG" and throws on
    ''' anything else, while BuildEchantillon accepts only "COMP" and "CHEP".
    ''' </summary>
    Private _ModeRegroupementFactures As String
    ''' <summary>
    ''' These three counters come from the data row and are refreshed by LoadRelatedStats. The
    ''' completeness properties compare them without loading the invoices.
    ''' </summary>
    Private _NbFactures As Integer
    Private _NbTitresRenseignes As Integer
    Private _NbCdeOctagriValides As Integer
    '
    'Design / Sub elements
    '
    Private _Loaded_Factures As Boolean
    ''' <summary>
    ''' Filled lazily by LoadRelatedFactures whenever _Loaded_Factures is False; while this entity
    ''' listens to it, its ListChanged events go to HandleSubCollectionsListChanged.
    ''' </summary>
    Private _Factures As FactureCollection
    '
    Private _Loaded_Stats As Boolean
    ''' <summary>
    ''' One FactureRegroupementMuse entry per grouping key (customer code, herd number or invoice
    ''' id), rebuilt on each stats load. The totals, Tarifications and ImputationsComptables are
    ''' read from it.
    ''' </summary>
    Private _FacturesRegroupementMuse As FactureCollection
    ''' <summary>
    ''' Cached results of LoadRelatedStats, valid only while _Loaded_Stats is True; the public
    ''' properties reach them only through LoadRelatedStats.
    ''' </summary>
    Private _TotalHT As Decimal
    Private _TotalTVA As Decimal
    Private _TotalTTC As Decimal
    Private _NbTiers As Integer
    ''' <summary>
    ''' True when there are zero or one invoices, or when every invoice's own articles share one
    ''' discount rate.
    ''' </summary>
    Private _HasSameRemise As Boolean
    Private _TauxRemiseMax As Decimal
    '
    Private _TypeDemandeFact As ModeDemandeFacturation
    ''' <summary>
    ''' Set only by BuildEchantillon and never serialized, so after deserialization HasEchantillon
    ''' is False and NombreEchantillon is 0 until BuildEchantillon runs again.
    ''' </summary>
    <NonSerialized()> Private _DemFactEchantillon As DemandeFacturation 'objet volatil (non sérialisé)
    <NonSerialized()> Private _DemFactReste As DemandeFacturation       'objet volatil (non sérialisé)
    <NonSerialized()> Private _NbEchantillon As Integer                 'objet volatil (non sérialisé)
#End Region

#Region " Constructeurs / Sérilization "
    ''' <summary>
    ''' New requests start dated today and in Complete mode; the four RegleAutorisationEntite values
    ''' go to the base entity unchanged.
    ''' </summary>
    Public Sub New()
        MyBase.New( _
                    Lordaren.Core.Objets.RegleAutorisationEntite.Grantee, _
                    Lordaren.Core.Objets.RegleAutorisationEntite.NeedEditor, _
                    Lordaren.Core.Objets.RegleAutorisationEntite.NeedEditor, _
                    Lordaren.Core.Objets.RegleAutorisationEntite.NeedEditor _
                  )
        With Me
            _DtCreation = GallaTor.TimeDateHelpers.DateOnlyHelper.Now
        End With
        ' Only LoadPourDemandePartielle switches a request to Partielle mode.
        _TypeDemandeFact = ModeDemandeFacturation.Complete
    End Sub
    ''' <summary>
    ''' Used only by Load; the base constructor gets the row and its position.
    ''' </summary>
    Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
        MyBase.New( _
                    Lordaren.Core.Objets.RegleAutorisationEntite.Grantee, _
                    Lordaren.Core.Objets.RegleAutorisationEntite.NeedEditor, _
                    Lordaren.Core.Objets.RegleAutorisationEntite.NeedEditor, _
                    Lordaren.Core.Objets.RegleAutorisationEntite.NeedEditor, _
                    dRow, rowPosition _
                  )
        _TypeDemandeFact = ModeDemandeFacturation.Complete
    End Sub
    ''' <summary>
    ''' Sets no field itself: the base constructor restores the state, and _TypeDemandeFact is read
    ''' back by InternalDeserializeOwnedData.
    ''' </summary>
    Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
    <System.Security.SecurityCritical()> _
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub
    ''' <summary>
    ''' The write order here is the format: InternalDeserializeOwnedData reads the same fields in
    ''' the same order and with matching types, so any field added, removed or reordered must change
    ''' in both methods together.
    ''' </summary>
    Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As GallaTor.FastSerializer.SerializationWriter, ByVal context As System.Object)
        If (writer Is Nothing) Then
            Throw New ArgumentNullException("writer")
        End If
        '
        MyBase.InternalSerializeOwnedData(writer, context)
        '
        With writer
            ' Object references go through WriteObject, which lets Nothing be written and read
            ' back for the year and both collections.
            .WriteObject(_Annee) 'Sérialization d'une interface ObjectData
            .WriteOptimized(_NumDemande)
            .WriteOptimized(_DtCreation)
            .WriteOptimized(_DtValidation)
            .WriteOptimized(_TypeFacture)
            .WriteOptimized(_DtEcheance)
            .WriteOptimized(_DtReglement)
            .WriteOptimized(_LibelleObjet)
            .WriteOptimized(_Observations)
            .WriteOptimized(_DtTransmission)
            .WriteOptimized(_ModeTransmission)
            .WriteOptimized(_UserTransmission)
            .WriteOptimized(_ModeRegroupementFactures)
            .WriteOptimized(_NbFactures)
            .WriteOptimized(_NbTitresRenseignes)
            .WriteOptimized(_NbCdeOctagriValides)
            ' The load flags travel with the collections. A deserialized copy therefore keeps its
            ' loaded invoices and stats and does not query the database again.
            .Write(_Loaded_Factures)
            .WriteObject(_Factures) 'Sérialization d'une interface ObjectData
            .Write(_Loaded_Stats)
            .WriteObject(_FacturesRegroupementMuse) 'Sérialization d'une interface ObjectData
            .WriteOptimized(_TotalHT)
            .WriteOptimized(_TotalTVA)
            .WriteOptimized(_TotalTTC)
            .WriteOptimized(_NbTiers)
            .Write(_HasSameRemise)
            .WriteOptimized(_TauxRemiseMax)
            ' Stored as an Int32 so that the matching ReadOptimizedInt32 can restore the enum.
            .WriteOptimized(CInt(_TypeDemandeFact))
        End With
    End Sub
    ''' <summary>
    ''' Mirrors InternalSerializeOwnedData field by field; reading one type out of step shifts every
    ''' later field.
    ''' </summary>
    Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As GallaTor.FastSerializer.SerializationReader, ByVal context As Object)
        If (reader Is Nothing) Then
            Throw New ArgumentNullException("reader")
        End If
        '
        MyBase.InternalDeserializeOwnedData(reader, context)
        '
        With reader
            _Annee = .ReadObject
            _NumDemande = .ReadOptimizedInt16
            _DtCreation = .ReadOptimizedDateOnly
            _DtValidation = .ReadOptimizedDateOnly
            _TypeFacture = .ReadOptimizedString
            _DtEcheance = .ReadOptimizedDateOnly
            _DtReglement = .ReadOptimizedDateOnly
            _LibelleObjet = .ReadOptimizedString
            _Observations = .ReadOptimizedString
            _DtTransmission = .ReadOptimizedDateTime
            _ModeTransmission = .ReadOptimizedString
            _UserTransmission = .ReadOptimizedString
            _ModeRegroupementFactures = .ReadOptimizedString
            _NbFactures = .ReadOptimizedInt32
            _NbTitresRenseignes = .ReadOptimizedInt32
            _NbCdeOctagriValides = .ReadOptimizedInt32
            _Loaded_Factures = .ReadBoolean
            _Factures = .ReadObject
            _Loaded_Stats = .ReadBoolean
            _FacturesRegroupementMuse = .ReadObject
            _TotalHT = .ReadOptimizedDecimal
            _TotalTVA = .ReadOptimizedDecimal
            _TotalTTC = .ReadOptimizedDecimal
            _NbTiers = .ReadOptimizedInt32
            _HasSameRemise = .ReadBoolean
            _TauxRemiseMax = .ReadOptimizedDecimal
            ' Relies on the implicit conversion from Integer to the enum allowed under the file's
            ' options.
            _TypeDemandeFact = .ReadOptimizedInt32
        End With
    End Sub
    ''' <summary>
    ''' Shadows the base Copy so that callers get a typed DemandeFacturation from the base CopyCore.
    ''' </summary>
    Public Shadows Function Copy() As DemandeFacturation Implements GallaTor.Objets.Core.ICopyable(Of DemandeFacturation).Copy
        Return DirectCast(MyBase.CopyCore, DemandeFacturation)
    End Function
#End Region

#Region " ITotauxCvo "
    '
    Public ReadOnly Property HasCvo() As Boolean Implements ITotauxCvo.HasCvo
        Get
            ' Each ITotauxCvo member reads BilanCvo, which builds a new TotalCvo from every
            ' invoice on each access; code that reads several totals should hold one BilanCvo
            ' result.
            Return BilanCvo.HasCvo
        End Get
    End Property
    '
    Public ReadOnly Property CvoBovin() As MontantCvo Implements ITotauxCvo.CvoBovin
        Get
            Return BilanCvo.CvoBovin
        End Get
    End Property
    '
    Public ReadOnly Property CvoForfaitBovin() As MontantCvo Implements ITotauxCvo.CvoForfaitBovin
        Get
            Return BilanCvo.CvoForfaitBovin
        End Get
    End Property
    '
    Public ReadOnly Property CvoOvin() As MontantCvo Implements ITotauxCvo.CvoOvin
        Get
            Return BilanCvo.CvoOvin
        End Get
    End Property
    '
    Public ReadOnly Property CvoCaprin() As MontantCvo Implements ITotauxCvo.CvoCaprin
        Get
            Return BilanCvo.CvoCaprin
        End Get
    End Property
    '
    Public ReadOnly Property CvoOvinCaprin() As MontantCvo Implements ITotauxCvo.CvoOvinCaprin
        Get
            Return BilanCvo.CvoOvinCaprin
        End Get
    End Property
    '
    Public ReadOnly Property CvoForfaitOC() As MontantCvo Implements ITotauxCvo.CvoForfaitOC
        Get
            Return BilanCvo.CvoForfaitOC
        End Get
    End Property
    '
    Public ReadOnly Property CvoEquin() As MontantCvo Implements ITotauxCvo.CvoEquin
        Get
            Return BilanCvo.CvoEquin
        End Get
    End Property
    '
    Public ReadOnly Property CvoVolaille() As MontantCvo Implements ITotauxCvo.CvoVolaille
        Get
            Return BilanCvo.CvoVolaille
        End Get
    End Property
    '
    Public ReadOnly Property CvoTotal() As MontantCvo Implements ITotauxCvo.CvoTotal
        Get
            Return BilanCvo.CvoTotal
        End Get
    End Property
    '
    Public ReadOnly Property CvoNombreEspeces() As Integer Implements ITotauxCvo.CvoNombreEspeces
        Get
            Return BilanCvo.CvoNombreEspeces
        End Get
    End Property
    '
    Public ReadOnly Property EspeceDictionary() As Lordaren.Facturation.Objets.EspeceCvoDictionary Implements ITotauxCvo.EspeceDictionary
        Get
            Return BilanCvo.EspeceDictionary
        End Get
    End Property
#End Region

#Region " IExportableFacturation "
    '
    Friend ReadOnly Property TypeBaseLot() As TypeLotExportFacturation Implements IExportableFacturation.TypeBaseLot
        Get
            ' The export members map this request's own data onto the lot contract; the lot title
            ' is LibelleObjet, the lot date is the creation date, and the full label is
            ' LibelleNumeroDemandeComplet.
            Return Lordaren.Facturation.Objets.TypeLotExportFacturation.DemandeFacturation
        End Get
    End Property
    Friend ReadOnly Property ComptabiliteLot() As Lordaren.InterServices.Objets.Comptabilite Implements IExportableFacturation.ComptabiliteLot
        Get
            Return Comptabilite
        End Get
    End Property
    Friend ReadOnly Property AnneeComptable() As GallaTor.Objets.References.Annee Implements IExportableFacturation.AnneeComptable
        Get
            Return Annee
        End Get
    End Property
    Friend ReadOnly Property TypeFactureLot() As String Implements IExportableFacturation.TypeFactureLot
        Get
            Return TypeFacture
        End Get
    End Property
    Friend ReadOnly Property LibelleTypeLot() As String Implements IExportableFacturation.LibelleTypeLot
        Get
            ' A request has no lot type label, so exporters always get an empty string here.
            Return String.Empty
        End Get
    End Property
    Friend ReadOnly Property Titre() As String Implements IExportableFacturation.Titre
        Get
            Return LibelleObjet
        End Get
    End Property
    Friend ReadOnly Property FacturesLot() As FactureCollection Implements IExportableFacturation.FacturesLot
        Get
            Return Factures
        End Get
    End Property
    Friend ReadOnly Property DateLotMuse() As DateOnly Implements IExportableFacturation.DateLotMuse
        Get
            Return DateCreation
        End Get
    End Property
    Friend ReadOnly Property LibelleCompletLot() As String Implements IExportableFacturation.LibelleCompletLot
        Get
            Return LibelleNumeroDemandeComplet
        End Get
    End Property
    ''' <summary>
    ''' Returns the one Octagri prefix shared by the categories of all invoices. For example,
    ''' invoices whose categories all carry prefix "X" give "X", while a mix of "X" and "Y" raises
    ''' AmbigusOctagriPrefixException.
    ''' </summary>
    Friend Function GivePrefixeOctagriLot() As String Implements IExportableFacturation.GivePrefixeOctagriLot
        ' Reading Factures loads the invoices first, so these guards cover a collection that is
        ' absent or empty even after loading.
        If (Factures Is Nothing) Then
            Return String.Empty
        End If
        If (Factures.Count = 0) Then
            Return String.Empty
        End If
        '
        Dim colCodeOctagri As IEnumerable(Of String) = ( _
            From f As Facture In Factures _
            Let Categorie As CategoriePrestation = f.Prestation.Categorie _
            Group By PrefixeCategorieOctagri = Categorie.PrefixeCategorieOctagri Into GroupFacture = Group _
            Select PrefixeCategorieOctagri _
        )
        ' The grouping yields one element per distinct prefix, so Count is the number of different
        ' prefixes.
        If (colCodeOctagri.Any = False) Then
            Return String.Empty
        ElseIf (colCodeOctagri.Count = 1) Then
            Return colCodeOctagri.First
        Else
            Throw New AmbigusOctagriPrefixException(Me)
        End If
    End Function
    Friend ReadOnly Property OrganismeLot() As Lordaren.InterServices.Objets.Organisme Implements IExportableFacturation.OrganismeLot
        Get
            Return Organisme
        End Get
    End Property
    '
    Friend ReadOnly Property Echantillon() As Lordaren.Facturation.Objets.IExportableFacturation Implements IExportableFacturation.Echantillon
        Get
            ' Empty until BuildEchantillon finds invoices left over after the sample, so
            ' HasEchantillon is True only when both partial requests exist.
            Return _DemFactEchantillon
        End Get
    End Property
    Friend ReadOnly Property ResteEchantillon() As Lordaren.Facturation.Objets.IExportableFacturation Implements IExportableFacturation.ResteEchantillon
        Get
            Return _DemFactReste
        End Get
    End Property
    Friend ReadOnly Property NombreEchantillon() As Integer Implements IExportableFacturation.NombreEchantillon
        Get
            Return _NbEchantillon
        End Get
    End Property
    Friend ReadOnly Property HasEchantillon() As Boolean Implements IExportableFacturation.HasEchantillon
        Get
            Return (_DemFactEchantillon IsNot Nothing)
        End Get
    End Property
    ''' <summary>
    ''' Groups the invoices by customer code ("COMP") or herd number ("CHEP"), sorts the groups by
    ''' key, and sends every invoice of the first nbEchantillon groups to the sample and the rest to
    ''' the remainder. For example, keys B, A, A, C with nbEchantillon = 2 give a sample of A's two
    ''' invoices plus B's, and a remainder with C's.
    ''' </summary>
    Friend Sub BuildEchantillon(ByVal nbEchantillon As Integer) Implements IExportableFacturation.BuildEchantillon
        ' Earlier results are cleared first, so a call that builds no sample leaves HasEchantillon
        ' False rather than a stale split.
        _DemFactEchantillon = Nothing
        _DemFactReste = Nothing
        _NbEchantillon = 0
        '
        If (nbEchantillon <= 0) Then
            ' A count of zero or less means no sample, and the fields stay cleared.
            Return
        End If
        '
        Dim objDict As New Dictionary(Of String, FactureCollection)
        ' Any other grouping mode, including "NORG", throws before any sample is built. A Nothing
        ' key makes the dictionary throw.
        For Each f As Facture In Factures
            Dim strKey As String
            '
            Select Case (_ModeRegroupementFactures)
                Case "COMP" : strKey = f.Tiers.CodeOctagri
                Case "CHEP" : strKey = f.NumeroCheptel
                Case Else : Throw New InvalidOperationException("Le mode de regroupement des factures '{0}' n'est pas géré pour la constitution d'un échantillon.".ToFormatInvariant(_ModeRegroupementFactures))
            End Select
            '
            If (objDict.ContainsKey(strKey)) Then
                objDict(strKey).Add(f)
            Else
                ' The key is stored in Tag because the sort below orders the groups by Tag.
                objDict.Add(strKey, FactureCollection.NewInstance)
                objDict(strKey).Tag = strKey
                objDict(strKey).Add(f)
            End If
        Next
        '
        Dim colFactTier As IOrderedEnumerable(Of FactureCollection) = ( _
            From colF As FactureCollection In objDict.Values _
            Order By CType(colF.Tag, String) Ascending _
        )
        '
        Dim objEchant As FactureCollection = FactureCollection.NewInstance
        Dim objReste As FactureCollection = FactureCollection.NewInstance
        '
        Dim n As Integer = 0
        ' n counts groups, not invoices, so a sample of 2 takes every invoice of the first two
        ' keys, however many invoices that is.
        For Each colF As FactureCollection In colFactTier
            n = n + 1
            For Each Fact As Facture In colF
                If (nbEchantillon > 0) Then
                    If (n <= nbEchantillon) Then
                        objEchant.Add(Fact)
                    Else
                        objReste.Add(Fact)
                    End If
                End If
            Next
        Next
        '
        If (objReste.Count) Then
            ' The Integer count acts as a Boolean: when the sample already takes every group, the
            ' remainder is empty and no split is built.
            _DemFactEchantillon = New DemandeFacturation
            _DemFactEchantillon.LoadPourDemandePartielle(Me, objEchant)
            '
            _DemFactReste = New DemandeFacturation
            _DemFactReste.LoadPourDemandePartielle(Me, objReste)
            '
            _NbEchantillon = nbEchantillon
        End If
    End Sub
    ''' <summary>
    ''' Copies the source's header onto this new request and gives it the chosen invoices. The
    ''' number and the creation and validation dates go straight into the fields because those
    ''' properties are read-only; the other values go through the setters, which raise change
    ''' notifications.
    ''' </summary>
    Private Sub LoadPourDemandePartielle(ByVal demFactSource As DemandeFacturation, ByVal factures As FactureCollection)
        If (demFactSource Is Nothing) Then Throw New ArgumentNullException("demFactSource")
        If (factures Is Nothing) Then Throw New ArgumentNullException("factures")
        '
        With demFactSource
            ' The token from LockDateStateValue is handed back to UnlockDataStateValue once
            ' copying ends, so the lock and unlock must stay paired around the reads.
            Dim lockGuid As Guid = .LockDateStateValue
            '
            Me.Organisme = .Organisme
            Me.Annee = .Annee
            _NumDemande = .NumeroDemande
            _DtCreation = .DateCreation
            _DtValidation = .DateValidation
            Me.TypeFacture = .TypeFacture
            Me.DateEcheance = .DateEcheance
            Me.DateReglement = .DateReglement
            Me.LibelleObjet = .LibelleObjet
            Me.Observations = .Observations
            Me.DateTransmission = .DateTransmission
            Me.ModeTransmission = .ModeTransmission
            Me.UtilisateurTransmission = .UtilisateurTransmission
            Me.ModeRegroupementFactures = .ModeRegroupementFactures
            '
            _Factures = factures
            _Loaded_Factures = True
            ' Called on the source, not on this partial request; False uses the source's cached
            ' statistics when they are already loaded.
            .LoadStatitiques(False)
            '
            .UnlockDataStateValue(lockGuid)
            '
        End With
        '
        _TypeDemandeFact = ModeDemandeFacturation.Partielle
    End Sub
#End Region

#Region " UpdatableDataEntity "
    ''' <summary>
    ''' Reloads by the current primary key through the same stored procedure that Load uses.
    ''' </summary>
    Protected Overrides ReadOnly Property ReloadDataRow() As System.Data.DataRow
        Get
            Return ReadData(Me.IdDemandeFacturation)
        End Get
    End Property
    '
    Protected Overrides ReadOnly Property UpdateDataWorker() As GallaTor.Data.DBWorker
        Get
            ' A new worker is created on each access.
            Return Lordaren.Data.NewInterServicesDataWorker.NewInstance
        End Get
    End Property
    '
    Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As System.Data.DataRow, ByVal rowPosition As Integer)
        ' Maps the columns onto the fields. Nullable text columns become empty strings, and a null
        ' transmission date becomes Nothing, which HasTransmission reads as not transmitted.
        If (dRow Is Nothing) Then Throw New ArgumentNullException("dRow")
        '
        Me.SetObjectDatabasePrimaryKeyValue(CType(dRow("IdDemFact"), Integer))
        ' Set through the code so that the organisation itself can be resolved from it by the base
        ' entity.
        Me.CodeOrganisme = dRow("CdOrganisme").ToString
        _Annee = New GallaTor.Objets.References.Annee(dRow("Annee").ToString)
        _NumDemande = CType(dRow("NumDemande"), Int16)
        _DtCreation = GallaTor.TimeDateHelpers.DateOnlyHelper.FromDB(dRow, "DtCreation")
        _DtValidation = GallaTor.TimeDateHelpers.DateOnlyHelper.FromDB(dRow, "DtValidation")
        ' Not null-checked: a null column converts to an empty string through DBNull.ToString, and
        ' OnValidating then reports the type as missing.
        _TypeFacture = dRow("TypeFacture").ToString.Trim
        _DtEcheance = GallaTor.TimeDateHelpers.DateOnlyHelper.FromDB(dRow, "DtEcheance")
        _DtReglement = GallaTor.TimeDateHelpers.DateOnlyHelper.FromDB(dRow, "DtReglement")
        _LibelleObjet = If(dRow.IsNull("LibelleObjet") = True, String.Empty, dRow("LibelleObjet").ToString.Trim)
        _Observations = If(dRow.IsNull("Observations") = True, String.Empty, dRow("Observations").ToString.Trim)
        ' Nothing here is Date.MinValue, the same value HasTransmission compares against.
        _DtTransmission = If(dRow.IsNull("DtTransmission") = True, Nothing, CType(dRow("DtTransmission"), Date))
        _ModeTransmission = If(dRow.IsNull("ModeTransmission") = True, String.Empty, dRow("ModeTransmission").ToString.Trim)
        _UserTransmission = If(dRow.IsNull("UserTransmission") = True, String.Empty, dRow("UserTransmission").ToString.Trim)
        _ModeRegroupementFactures = dRow("ModeRegroupementFact").ToString.Trim
        _NbFactures = CType(dRow("NbFactures"), Integer)
        _NbTitresRenseignes = CType(dRow("NbTitresRenseignes"), Integer)
        _NbCdeOctagriValides = CType(dRow("NbCdeOctagriValides"), Integer)
        '
        _Loaded_Factures = False
        ' Both flags are cleared, so after any fill the invoices and statistics load again on
        ' their next access.
        _Loaded_Stats = False
    End Sub

    ''' <inheritdoc />
    Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
        ' The procedure adds (A), updates (U) or deletes (D) the row, and gives the new key on an add.
        Dim queryResult As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_DEMANDE_FACTURATION",
            New Microsoft.Data.SqlClient.SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
            New Microsoft.Data.SqlClient.SqlParameter("@IdDemFact", SqlDbType.Int) With {.Value = FillParameter(DatabasePrimaryKeyValue)},
            New Microsoft.Data.SqlClient.SqlParameter("@CdOrganisme", SqlDbType.VarChar) With {.Value = FillParameter(CodeOrganisme)},
            New Microsoft.Data.SqlClient.SqlParameter("@Annee", SqlDbType.VarChar) With {.Value = FillParameter(_Annee.Notation2Chiffres)},
            New Microsoft.Data.SqlClient.SqlParameter("@NumDemande", SqlDbType.SmallInt) With {.Value = FillParameter(_NumDemande)},
            New Microsoft.Data.SqlClient.SqlParameter("@DtCreation", SqlDbType.Date) With {.Value = FillParameter(_DtCreation)},
            New Microsoft.Data.SqlClient.SqlParameter("@DtValidation", SqlDbType.Date) With {.Value = FillParameter(_DtValidation)},
            New Microsoft.Data.SqlClient.SqlParameter("@TypeFacture", SqlDbType.VarChar) With {.Value = FillParameter(_TypeFacture)},
            New Microsoft.Data.SqlClient.SqlParameter("@DtEcheance", SqlDbType.Date) With {.Value = FillParameter(_DtEcheance)},
            New Microsoft.Data.SqlClient.SqlParameter("@DtReglement", SqlDbType.Date) With {.Value = FillParameter(_DtReglement)},
            New Microsoft.Data.SqlClient.SqlParameter("@LibelleObjet", SqlDbType.VarChar) With {.Value = FillParameter(_LibelleObjet)},
            New Microsoft.Data.SqlClient.SqlParameter("@Observations", SqlDbType.VarChar) With {.Value = FillParameter(_Observations)},
            New Microsoft.Data.SqlClient.SqlParameter("@DtTransmission", SqlDbType.DateTime) With {.Value = FillParameter(_DtTransmission)},
            New Microsoft.Data.SqlClient.SqlParameter("@ModeTransmission", SqlDbType.VarChar) With {.Value = FillParameter(_ModeTransmission)},
            New Microsoft.Data.SqlClient.SqlParameter("@UserTransmission", SqlDbType.VarChar) With {.Value = FillParameter(_UserTransmission)},
            New Microsoft.Data.SqlClient.SqlParameter("@ModeRegroupementFact", SqlDbType.VarChar) With {.Value = FillParameter(_ModeRegroupementFactures)})
        ' On failure nothing is read back and the result is False.
        If Not ProcessEntityWithUpdateResults(queryResult) Then Return False
        ' The procedure numbers a new request within its organisation and year: the number is read back.
        If mode = "A" Then
            ' The re-read runs only on an add. If the row cannot be found, the number stays as it
            ' was (0 for a new request).
            Dim dRow As DataRow = ReadData(IdDemandeFacturation)
            If dRow IsNot Nothing Then _NumDemande = CShort(dRow("NumDemande"))
        End If
        Return True
    End Function
    '
    Protected Overrides Function DependanceUpdateAfterAdding() As Boolean
        ' New invoices get the key only once the request row exists, so each invoice not in the
        ' Ready state is stamped with the new id and saved; the first failed save stops the loop
        ' and fails the add.
        For Each Fact As Facture In Factures
            If (Fact.DataState <> GallaTor.Objets.Core.DataState.Ready) Then
                Fact.SetCodeDemandeFacturation(Me.IdDemandeFacturation)
                If (Fact.SaveToDatabase = False) Then Return False
            End If
        Next
        Return MyBase.DependanceUpdateAfterAdding
    End Function
    '
    Protected Overrides Function DependanceUpdateBeforeModifying() As Boolean
        ' Checking _Loaded_Factures first avoids loading the invoices only to find them unchanged;
        ' only a loaded, dirty collection is saved before the request row.
        If (_Loaded_Factures AndAlso Factures IsNot Nothing AndAlso Factures.IsDirty AndAlso Factures.SaveToDatabase = False) Then Return False
        Return MyBase.DependanceUpdateBeforeModifying
    End Function
    '
    Protected Overrides Function DependanceUpdateBeforeDeleting() As Boolean
        ' With no _Loaded_Factures check, reading Factures here can load the invoices from the
        ' database before the delete.
        If (Factures IsNot Nothing AndAlso Factures.IsDirty AndAlso Factures.SaveToDatabase = False) Then Return False
        Return MyBase.DependanceUpdateBeforeDeleting
    End Function
    '
    Protected Overrides Sub OnValidating(ByVal e As GallaTor.Objets.Core.ValidatingEventArgs)
        ' Checks run in a fixed order and stop at the first failure: each shows one warning, sets
        ' Validated to False and returns, so a user sees one problem at a time.
        If (e Is Nothing) Then Throw New ArgumentNullException("e")
        MyBase.OnValidating(e)
        '
        If (Me.Organisme Is Nothing) Then
            ' The base checks run first; these rules add to them.
            GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "L'organisme émetteur de cette demande de facturation est obligatoire !")
            e.Validated = False
            Return
        End If
        '
        If (_Annee Is Nothing) Then
            GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "L'année de cette demande de facturation est obligatoire !")
            e.Validated = False
            Return
        End If
        '
        If (_DtCreation = Nothing) Then
            GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "La date de création de cette demande de facturation est obligatoire !")
            e.Validated = False
            Return
        End If
        '
        If (String.IsNullOrEmpty(_ModeRegroupementFactures)) Then
            GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "Le mode de regroupement des factures de cette demande de facturation est obligatoire !")
            e.Validated = False
            Return
        End If
        '
        If (String.IsNullOrEmpty(_LibelleObjet) And _DtCreation > New DateOnly(2008, 3, 9)) Then
            ' A missing label blocks only requests created after the fixed cutoff date in this
            ' test; older requests may keep an empty LibelleObjet.
            GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "Le libelle objet de cette demande de facturation est obligatoire !")
            e.Validated = False
            Return
        End If
        '
        If (Factures.Count = 0) Then
            ' Reading Factures loads the invoices here if needed.
            GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "Une demande de facturation doit comporter au moins une facture !")
            e.Validated = False
            Return
        End If
        '
        If (Me.Annee >= 2010 And Me.Annee <= 2020 And _TypeFacture <> "P") Then
            ' Within the year range tested, a request of any type but "P" must hold no
            ' tarification whose TypeSpecial starts with "CVO" (ordinal, case-sensitive).
            For Each OldTarif As TarifArticleForStats In Factures.Tarifications.Values
                If (String.IsNullOrEmpty(OldTarif.TypeSpecial) = False AndAlso OldTarif.TypeSpecial.StartsWith("CVO", StringComparison.Ordinal)) Then
                    GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide, "A compter de 2010 et jusqu'en 2020 inclus, une demande de facturation ne doit plus comporter de C.V.O, sauf s'il s'agit de prélèvements automatiques !")
                    e.Validated = False
                    Return
                End If
            Next
        End If
        '
        Select Case (_TypeFacture)
            '
            Case "F", "O"
                ' Types "F" and "O" must carry neither a due date nor a payment date.
                If (_DtEcheance <> Nothing) Then
                    GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide, "Aucune date d'échéance ne doit être fournie pour une demande de facturation de type 'Facture' !")
                    e.Validated = False
                    Return
                End If
                If (_DtReglement <> Nothing) Then
                    GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide, "Aucune date de reglement ne doit être fournie pour une demande de facturation de type 'Facture' !")
                    e.Validated = False
                    Return
                End If
            '
            Case "P"
                ' For type "P", both dates become required only once the request has a validation
                ' date; an unvalidated "P" request may leave them empty.
                If (_DtEcheance = Nothing And _DtValidation <> Nothing) Then
                    GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "Une date d'échéance est obligatoire pour une demande de facturation de type 'Prél. auto.' validée pour la comptabilité !")
                    e.Validated = False
                    Return
                End If
                If (_DtReglement = Nothing And _DtValidation <> Nothing) Then
                    GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "Une date de réglement est obligatoire pour une demande de facturation de type 'Prél. auto.' validée pour la comptabilité !")
                    e.Validated = False
                    Return
                End If
                ' Each date given must fall strictly after the validation date. An unvalidated
                ' request has the default validation date, so these two tests rarely block it.
                If (_DtEcheance <> Nothing And _DtEcheance <= _DtValidation) Then
                    GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide, "Une date d'échéance pour une demande de facturation de type 'Prél. auto.' ne peut être inférieure ou égale à la date de validation !")
                    e.Validated = False
                    Return
                End If
                If (_DtReglement <> Nothing And _DtReglement <= _DtValidation) Then
                    GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide, "Une date de réglement pour une demande de facturation de type 'Prél. auto.' ne peut être inférieure ou égale à la date de validation !")
                    e.Validated = False
                    Return
                End If
                ' The due date must come strictly before the payment date. For example, validation
                ' on day D, due date D+5 and payment date D+3 fail here, while due D+3 and payment
                ' D+5 pass.
                If (_DtEcheance <> Nothing And _DtReglement <> Nothing And _DtEcheance >= _DtReglement) Then
                    GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide, "Une date d'échange pour une demande de facturation de type 'Prél. auto.' ne peut être supérieure ou égale à la date de réglement !")
                    e.Validated = False
                    Return
                End If
            '
            Case String.Empty
                ' VB string comparison treats Nothing as equal to an empty string, so a type that
                ' was never set also lands here.
                GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "Le type de demande de facturation est obligatoire !")
                e.Validated = False
                Return
            '
            Case Else
                ' Any code other than "F", "O" and "P" is rejected.
                GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "Le type de demande de facturation <{0}> n'est pas valide !", _TypeFacture)
                e.Validated = False
                Return
        End Select
        '
        If (Me.DataState <> GallaTor.Objets.Core.DataState.Ready) Then
            '
            If (Me.Factures Is Nothing OrElse Me.Factures.Count = 0) Then
                ' These last checks run only when the entity is not Ready. The discount check
                ' reads FacturesHaveSameRemise, which loads the statistics if needed.
                GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "Cette demande de facturation doit comporter au moins une facture à faire !")
                e.Validated = False
                Return
            End If
            '
            If (Me.FacturesHaveSameRemise = False) Then
                ' Being last, this check needs no Return; any check added below it must allow for
                ' Validated already being False.
                GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide, "Le taux de remise appliqué au niveau des articles de certaines des factures de cette demande doit être uniforme.")
                e.Validated = False
            '
            End If
            '
        End If
    End Sub
    '
    Public Overrides Function Delete() As Boolean
        ' A validated request cannot be deleted, whatever its transmission state.
        If (_DtValidation <> Nothing) Then
            GallaTor.UI.Core.UserMessage.MessageCritical(Me.WarnTitleSuppressionImpossible, "Cette demande de facturation ne peut être supprimée car elle possède une date de transmission à la comptabilité !")
            Return False
        End If
        '
        If (Me.Factures.Count > 0) Then
            'Retrait des factures de la demande de facturation avant de la supprimer
            For Each Fact As Facture In Factures
                ' Each invoice is detached from the request before the base delete removes the
                ' request row.
                Fact.OterDemandeFacturationCA67()
            Next Fact
        End If
        '
        Return MyBase.Delete
    End Function
    '
    Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
        Get
            ' The primary key, as an invariant number string, identifies the entity.
            Return Me.IdDemandeFacturation.ToNumberInvariantString
        End Get
    End Property
    '
    Public Overrides ReadOnly Property TypeEntiteMetier() As String
        Get
            Return "Demande de facturation"
        End Get
    End Property
#End Region

#Region " Attributes "
#Region " Identification "
    Public ReadOnly Property IdDemandeFacturation() As Integer
        Get
            ' Stays at its default until the request has been saved or loaded.
            Return CType(Me.DatabasePrimaryKeyValue, Integer)
        End Get
    End Property
    Public Property Annee() As GallaTor.Objets.References.Annee
        Get
            Return _Annee
        End Get
        Set(ByVal Value As GallaTor.Objets.References.Annee)
            ' Setters in this class raise change notifications only when the value really differs,
            ' as tested by Object.Equals.
            If (Object.Equals(_Annee, Value) = False) Then
                Me.OnPropertyChanging("Annee")
                _Annee = Value
                Me.OnPropertyChanged("Annee")
            End If
        End Set
    End Property
    Public ReadOnly Property NumeroDemande() As Short
        Get
            Return _NumDemande
        End Get
    End Property
    Public ReadOnly Property LibelleNumeroDemande() As String
        Get
            If (_NumDemande <> 0) Then
                ' A request not yet numbered (0) shows "N/A"; otherwise the number is rendered as
                ' a three-wide fixed string.
                Return _NumDemande.ToNumberFixedString(3)
            Else
                Return "N/A"
            End If
        End Get
    End Property
    Public ReadOnly Property LibelleNumeroDemandeComplet() As String
        Get
            If (Me.Organisme IsNot Nothing AndAlso Me.Organisme.HasComptabilite AndAlso _Annee IsNot Nothing AndAlso _NumDemande <> 0) Then
                ' For example, a number label "012", accounting code "AB" and two-digit year "09"
                ' give "DF012-AB09". Without an organisation that has accounting, a year and a
                ' number, the label is "N/A".
                Return "DF{0}-{1}{2}".ToFormatInvariant(Me.LibelleNumeroDemande, Me.Organisme.CodeComptabilite, _Annee.Notation2Chiffres)
            Else
                Return "N/A"
            End If
        End Get
    End Property
    Public ReadOnly Property DateValidation() As DateOnly
        Get
            Return _DtValidation
        End Get
    End Property
    Public ReadOnly Property DateCreation() As DateOnly
        Get
            Return _DtCreation
        End Get
    End Property
#End Region
    '
    Public Property TypeFacture() As String
        Get
            Return _TypeFacture
        End Get
        Set(ByVal Value As String)
            If (Object.Equals(_TypeFacture, Value) = False) Then
                ' The derived labels and type flags are announced together with the type, so bound
                ' views refresh them too.
                Me.OnPropertyChanging("TypeFacture", "LibelleTypeFacture", "EstDemandeTitres", "EstDemandePrelevement", "EstDemandeOctagri")
                _TypeFacture = Value
                Me.OnPropertyChanged("TypeFacture", "LibelleTypeFacture", "EstDemandeTitres", "EstDemandePrelevement", "EstDemandeOctagri")
            End If
        End Set
    End Property
    '
    Public ReadOnly Property LibelleTypeFacture() As String
        Get
            If (String.IsNullOrEmpty(_TypeFacture) = False) Then
                ' No ContainsKey guard here, unlike the transmission and grouping labels, so an
                ' unknown code gets whatever the dictionary's Item does with it.
                Return DictionarySpecialized.TypeFactureDictionary.NewInstance.Item(_TypeFacture).LibRef
            Else
                Return String.Empty
            End If
        End Get
    End Property
    '
    Public Property DateEcheance() As DateOnly
        Get
            Return _DtEcheance
        End Get
        Set(ByVal Value As DateOnly)
            If (Object.Equals(_DtEcheance, Value) = False) Then
                Me.OnPropertyChanging("DateEcheance")
                _DtEcheance = Value
                Me.OnPropertyChanged("DateEcheance")
            End If
        End Set
    End Property
    Public Property DateReglement() As DateOnly
        Get
            Return _DtReglement
        End Get
        Set(ByVal Value As DateOnly)
            If (Object.Equals(_DtReglement, Value) = False) Then
                Me.OnPropertyChanging("DateReglement")
                _DtReglement = Value
                Me.OnPropertyChanged("DateReglement")
            End If
        End Set
    End Property
    '
    Public Property LibelleObjet() As String
        Get
            Return _LibelleObjet
        End Get
        Set(ByVal Value As String)
            If (Object.Equals(_LibelleObjet, Value) = False) Then
                Me.OnPropertyChanging("LibelleObjet")
                _LibelleObjet = Value
                Me.OnPropertyChanged("LibelleObjet")
            End If
        End Set
    End Property
    '
    Public Property Observations() As String
        Get
            Return _Observations
        End Get
        Set(ByVal Value As String)
            If (Object.Equals(_Observations, Value) = False) Then
                Me.OnPropertyChanging("Observations")
                _Observations = Value
                Me.OnPropertyChanged("Observations")
            End If
        End Set
    End Property
    '
    Public ReadOnly Property HasTransmission() As Boolean
        Get
            ' Compares with the default Date, the value a null column and OterValidationDemande
            ' both leave.
            Return (_DtTransmission <> Nothing)
        End Get
    End Property
    '
    Public Property DateTransmission() As Date
        Get
            Return _DtTransmission
        End Get
        Set(ByVal Value As Date)
            If (Object.Equals(_DtTransmission, Value) = False) Then
                ' HasTransmission and IconeTransmission derive from this date, so they are
                ' announced with it.
                Me.OnPropertyChanging("DateTransmission", "HasTransmission", "IconeTransmission")
                _DtTransmission = Value
                Me.OnPropertyChanged("DateTransmission", "HasTransmission", "IconeTransmission")
            End If
        End Set
    End Property
    '
    <GallaTor.Objets.Core.SortTypeAttribute(GallaTor.Objets.Core.SortType.Euh2, "HasTransmission")> _
    Public ReadOnly Property IconeTransmission() As Integer
        Get
            ' Warning while not transmitted, Ok once a transmission date exists.
            Return If(Me.HasTransmission = False, GallaTor.UI.Core.BasicIcons.Warning, GallaTor.UI.Core.BasicIcons.Ok)
        End Get
    End Property
    '
    Public Property ModeTransmission() As String
        Get
            Return _ModeTransmission
        End Get
        Set(ByVal Value As String)
            If (Object.Equals(_ModeTransmission, Value) = False) Then
                Me.OnPropertyChanging("ModeTransmission", "LibelleModeTransmission")
                _ModeTransmission = Value
                Me.OnPropertyChanged("ModeTransmission", "LibelleModeTransmission")
            End If
        End Set
    End Property
    '
    Public ReadOnly Property LibelleModeTransmission() As String
        Get
            Dim DictModeTrans As DictionarySpecialized.ModeTransmissionDictionary = DictionarySpecialized.ModeTransmissionDictionary.NewInstance
            ' An empty or unknown code gives an empty label instead of a lookup failure.
            If (_ModeTransmission Is Nothing OrElse DictModeTrans.ContainsKey(_ModeTransmission) = False) Then
                Return String.Empty
            Else
                Return DictModeTrans(_ModeTransmission).LibRef
            End If
        End Get
    End Property
    '
    Public Property UtilisateurTransmission() As String
        Get
            Return _UserTransmission
        End Get
        Set(ByVal Value As String)
            If (Object.Equals(_UserTransmission, Value) = False) Then
                Me.OnPropertyChanging("UtilisateurTransmission")
                _UserTransmission = Value
                Me.OnPropertyChanged("UtilisateurTransmission")
            End If
        End Set
    End Property
    '
    Public Property ModeRegroupementFactures() As String
        Get
            Return _ModeRegroupementFactures
        End Get
        Set(ByVal Value As String)
            If (Object.Equals(_ModeRegroupementFactures, Value) = False) Then
                Me.OnPropertyChanging("ModeRegroupementFactures", "LibelleModeRegroupementFactures")
                _ModeRegroupementFactures = Value
                Me.OnPropertyChanged("ModeRegroupementFactures", "LibelleModeRegroupementFactures")
            End If
        End Set
    End Property
    '
    Public ReadOnly Property LibelleModeRegroupementFactures() As String
        Get
            Dim DictModeRegroup As DictionarySpecialized.ModeRegroupementFacturesDictionary = DictionarySpecialized.ModeRegroupementFacturesDictionary.NewInstance
            If (_ModeRegroupementFactures Is Nothing OrElse DictModeRegroup.ContainsKey(_ModeRegroupementFactures) = False) Then
                Return String.Empty
            Else
                Return DictModeRegroup(_ModeRegroupementFactures).LibRef
            End If
        End Get
    End Property
#End Region

#Region " Factures "
    '
    Public Shadows Property Organisme() As Lordaren.InterServices.Objets.Organisme
        Get
            ' Shadows the base members to expose them here; reads and writes pass straight to the
            ' base.
            Return MyBase.Organisme
        End Get
        Set(ByVal value As Lordaren.InterServices.Objets.Organisme)
            MyBase.Organisme = value
        End Set
    End Property
    Public Shadows Property CodeOrganisme() As String
        Get
            Return MyBase.CodeOrganisme
        End Get
        Set(ByVal value As String)
            MyBase.CodeOrganisme = value
        End Set
    End Property
    Public ReadOnly Property Factures() As FactureCollection
        Get
            ' Each read first makes sure the invoices are loaded, so the first access can hit the
            ' database.
            Me.LoadRelatedFactures()
            Return _Factures
        End Get
    End Property
    Public ReadOnly Property NombreFactures() As Integer
        Get
            ' The stored counter, refreshed only by invoice and stats loads; it does not force a
            ' load.
            Return _NbFactures
        End Get
    End Property
    Public ReadOnly Property NombreCommandesOctagriValides() As Integer
        Get
            Return _NbCdeOctagriValides
        End Get
    End Property
    Public ReadOnly Property LibelleNombreCommandesOctagriValides() As String
        Get
            If (EstDemandeOctagri = False) Then
                Return String.Empty
            Else
                Return _NbCdeOctagriValides.ToNumberString
            End If
        End Get
    End Property
    Public ReadOnly Property HasFactureWithCommandeOctagri() As Boolean
        Get
            ' Reflects the counter as of the last stats load or data row; OterValidationDemande
            ' relies on it.
            Return (Me.NombreCommandesOctagriValides > 0)
        End Get
    End Property
    Public ReadOnly Property CommandesOctagriCompletes() As Boolean
        Get
            ' Compares stored counters: 0 commands for 0 invoices counts as complete, and 3 of 4
            ' does not.
            Return (Me.NombreCommandesOctagriValides = Me.NombreFactures)
        End Get
    End Property
    <GallaTor.Objets.Core.SortTypeAttribute(GallaTor.Objets.Core.SortType.Euh2, "CommandesOctagriCompletes")> _
    Public ReadOnly Property IconeCommandesOctagriCompletes() As Integer
        Get
            If (EstDemandeOctagri = False) Then
                Return GallaTor.UI.Core.BasicIcons.NoIcon
            Else
                Return If(Me.CommandesOctagriCompletes = True, GallaTor.UI.Core.BasicIcons.Ok, GallaTor.UI.Core.BasicIcons.Warning)
            End If
        End Get
    End Property
    '
    Public ReadOnly Property NombreTitresRenseignes() As Integer
        Get
            Return _NbTitresRenseignes
        End Get
    End Property
    Public ReadOnly Property HasFactureWithTitre() As Boolean
        Get
            Return (Me.NombreTitresRenseignes > 0)
        End Get
    End Property
    Public ReadOnly Property TitresCompletes() As Boolean
        Get
            ' An empty request counts as complete, so its icon shows Ok; 4 titles for 4 invoices
            ' also gives True, and 3 of 4 gives False.
            If (Me.NombreFactures = 0) Then
                Return True
            ElseIf (Me.NombreFactures = Me.NombreTitresRenseignes) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    <GallaTor.Objets.Core.SortTypeAttribute(GallaTor.Objets.Core.SortType.Euh2, "TitresCompletes")> _
    Public ReadOnly Property IconeTitresCompletes() As Integer
        Get
            Return If(Me.TitresCompletes = False, GallaTor.UI.Core.BasicIcons.Warning, GallaTor.UI.Core.BasicIcons.Ok)
        End Get
    End Property
#End Region

#Region " Validation "
    Public ReadOnly Property HasValidation() As Boolean
        Get
            ' Any non-default validation date counts as validated.
            Return _DtValidation <> Nothing
        End Get
    End Property
#End Region

#Region " Typology "
    Public ReadOnly Property EstDemandePrelevement() As Boolean
        Get
            ' The three type flags are exclusive tests on the one-letter code, and all are False
            ' for an empty or unknown code.
            Return (_TypeFacture = "P")
        End Get
    End Property
    '
    Public ReadOnly Property EstDemandeTitres() As Boolean
        Get
            Return (_TypeFacture = "F")
        End Get
    End Property
    '
    Public ReadOnly Property EstDemandeOctagri() As Boolean
        Get
            Return (_TypeFacture = "O")
        End Get
    End Property
#End Region

#Region " Statistiques "
    Public ReadOnly Property FacturesHaveSameRemise() As Boolean
        Get
            ' Each statistics property triggers LoadRelatedStats, so the first read may load
            ' invoices, run the whole computation and save the entity.
            LoadRelatedStats()
            Return _HasSameRemise
        End Get
    End Property
    '
    Public ReadOnly Property TauxRemiseMaximumFactures() As Decimal
        Get
            LoadRelatedStats()
            Return _TauxRemiseMax
        End Get
    End Property
    Public ReadOnly Property NombreTiers() As Integer
        Get
            LoadRelatedStats()
            Return _NbTiers
        End Get
    End Property
    Public ReadOnly Property TotalHT() As Decimal
        Get
            LoadRelatedStats()
            Return _TotalHT
        End Get
    End Property
    Public ReadOnly Property TotalTva() As Double
        Get
            LoadRelatedStats()
            ' Kept as Decimal internally; only this property converts it to Double.
            Return Convert.ToDouble(_TotalTVA)
        End Get
    End Property
    Public ReadOnly Property TotalTtc() As Double
        Get
            LoadRelatedStats()
            Return Convert.ToDouble(_TotalTTC)
        End Get
    End Property
    Public ReadOnly Property LibelleTotalTtc() As String
        Get
            ' Formatted from the Double TTC total with two decimals.
            Return Me.TotalTtc.ToCurrencyString(2)
        End Get
    End Property
    '
    Friend ReadOnly Property FacturesRegroupementMuse() As FactureCollection
        Get
            ' Friend access that triggers the stats load, so the regrouped collection is built
            ' before it is returned.
            LoadRelatedStats()
            Return _FacturesRegroupementMuse
        End Get
    End Property
    '
    Friend ReadOnly Property TypeDemandeFacturation() As ModeDemandeFacturation
        Get
            Return _TypeDemandeFact
        End Get
    End Property
#End Region

#Region " Bilans "
    Public ReadOnly Property BilanCvo() As Lordaren.Facturation.Objets.ITotauxCvo
        Get
            ' A fresh TotalCvo is built on each read, adding every invoice with True, so changes
            ' to the invoices show at once.
            Dim colTotalCvo As New TotalCvo
            '
            For Each f As Facture In Factures
                colTotalCvo.AddCvo(f, True)
            Next
            '
            Return colTotalCvo
        End Get
    End Property
    '
    Public ReadOnly Property Tarifications() As TarifArticleForStatsDictionary
        Get
            ' Built from the regrouped collection, so reading it runs the stats load first.
            Return FacturesRegroupementMuse.Tarifications
        End Get
    End Property
    '
    Public ReadOnly Property ImputationsComptables() As Lordaren.Facturation.Objets.BilanImputationComptaDictionary
        Get
            Return FacturesRegroupementMuse.ImputationsComptables
        End Get
    End Property
#End Region

#Region " Load "
    Public Sub LoadFactures()
        Me.LoadRelatedFactures()
    End Sub
    Private Sub LoadRelatedFactures()
        ' Loads once per fill or reset. Before the collection is replaced, the handler on the old
        ' one is removed so that its events no longer reach this entity.
        If (_Loaded_Factures = False) Then
            If (_Factures IsNot Nothing) Then RemoveHandler _Factures.ListChanged, AddressOf Me.HandleSubCollectionsListChanged
            _Factures = FactureCollection.Load(Me)
            ' A failed load gives an empty collection, so later code can enumerate it without a
            ' null check.
            If (_Factures Is Nothing) Then _Factures = FactureCollection.NewInstance
            AddHandler _Factures.ListChanged, AddressOf Me.HandleSubCollectionsListChanged
            '
            _NbFactures = _Factures.Count
            _Loaded_Factures = True
        End If
    End Sub
    '
    Public Sub RecalculateBilan()
        ' Marks the invoices unloaded, reloads them, and then forces the stats to recompute, with
        ' the changes announced around the two bilan properties.
        Me.OnPropertyChanging("ImputationsComptables", "Tarifications")
        _Loaded_Factures = False
        Me.LoadFactures()
        LoadStatitiques(True)
        Me.OnPropertyChanged("ImputationsComptables", "Tarifications")
    End Sub
    '
    Public Sub LoadStatitiques(ByVal bForceReload As Boolean)
        ' Passing False reuses cached statistics when they are loaded; True discards them first.
        If (bForceReload = True) Then
            _Loaded_Stats = False
        End If
        LoadRelatedStats()
    End Sub
    Private Sub LoadRelatedStats()
        ' The _IsLoadingStats flag makes this method non-reentrant: a nested call made while it
        ' runs, for example through a property read or the save at its end, skips the work and
        ' sees the old fields.
        If (_Loaded_Stats = False AndAlso _IsLoadingStats = False AndAlso Me.Factures IsNot Nothing) Then
            ' If anything below throws, the flag is not reset, so keep new steps free of unhandled
            ' failures or reset the flag in a Finally.
            _IsLoadingStats = True
            '
            'Contrôles sur le décompte des factures
            If (Not Object.Equals(_NbFactures, Me.Factures.Count)) Then
                ' Keeps the stored invoice count in step with the loaded collection.
                Me.OnPropertyChanging("NombreFactures")
                _NbFactures = Me.Factures.Count
                Me.OnPropertyChanged("NombreFactures")
            End If
            '
            'Regroupement des factures par Tiers Octagri
            Dim dictTiers As New Dictionary(Of String, FactureRegroupementMuse)
            '
            For Each Fact As Facture In Me.Factures
                ' Builds one FactureRegroupementMuse per key: the first invoice of a key seeds the
                ' entry, and later invoices with the same key are merged into it.
                Select Case _ModeRegroupementFactures
                    '
                    Case "COMP"
                        If (dictTiers.ContainsKey(Fact.CodeOctagri) = True) Then
                            ' The overloaded + operator merges the invoice into the existing entry
                            ' and returns the result, which is stored back under the same key.
                            dictTiers(Fact.CodeOctagri) += Fact
                        Else
                            ' The Tiers number comes from the entity loaded by customer code, or
                            ' from the invoice's own Tiers when that load returns Nothing; the
                            ' entry is stored under that entity's code.
                            Dim OctEnt As Lordaren.InterServices.Objets.Tiers = Lordaren.Octagri.Objets.EntrepriseOctagri.LoadCodeOctagri(Fact.CodeOctagri)
                            If (OctEnt Is Nothing) Then OctEnt = Fact.Tiers
                            '
                            Dim NewFact As New FactureRegroupementMuse(Fact)
                            NewFact.NumeroTiers = OctEnt.NumeroTiers
                            dictTiers.Add(OctEnt.CodeOctagri, NewFact)
                        End If
                    '
                    Case "CHEP"
                        If (dictTiers.ContainsKey(Fact.NumeroCheptel) = True) Then
                            dictTiers(Fact.NumeroCheptel) += Fact 'Incrémentation à partir de l'opérateur surchargé
                        Else
                            Dim NewFact As New FactureRegroupementMuse(Fact)
                            NewFact.NumeroTiers = Fact.NumeroTiers
                            dictTiers.Add(Fact.NumeroCheptel, NewFact)
                        End If
                    '
                    Case "NORG"
                        ' No grouping: each invoice gets its own entry keyed by its id, so a
                        ' repeated id makes Add throw.
                        dictTiers.Add(Fact.IdFacture.ToString, New FactureRegroupementMuse(Fact))
                    '
                    Case Else
                        Throw New InvalidOperationException("Le mode de regroupement des factures '{0}' n'est pas géré.".ToFormatInvariant(_ModeRegroupementFactures))
                    '
                End Select
            Next
            '
            'Reconstitution de l'essentielle de la collection de factures
            _FacturesRegroupementMuse = FactureCollection.NewInstance
            ' The regrouped collection is rebuilt from scratch on each load, in dictionary order.
            For Each FactTiers As Facture In dictTiers.Values
                _FacturesRegroupementMuse.Add(FactTiers)
            Next
            '
            'Montants globaux de la demande
            Me.OnPropertyChanging("TotalHT", "TotalTva", "TotalTtc", "LibelleTotalTtc")
            _TotalHT = 0D
            _TotalTVA = 0D
            _TotalTTC = 0D
            ' The totals come from the regrouped entries, not from the raw invoices. Grouping by
            ' request and adding every group sums all entries; for example, two entries with HT
            ' 100 and 50 give TotalHT 150.
            Dim colTotHT = ( _
                From fact As Facture In _FacturesRegroupementMuse _
                Group By CodeDemandeFacturation = fact.CodeDemandeFacturation _
                Into TotHT = Sum(fact.Net.HT), TotTVA = Sum(fact.Net.Tva), TotTTC = Sum(fact.Net.Ttc) _
                Select TotHT, TotTVA, TotTTC _
            )
            For Each ht In colTotHT
                _TotalHT += ht.TotHT
                _TotalTVA += ht.TotTVA
                _TotalTTC += ht.TotTTC
            Next
            ' The totals are announced through the keep-datastate variant, while the counters
            ' below use plain OnPropertyChanged.
            Me.OnPropertyChangedWithKeepDatastate("TotalHT", "TotalTva", "TotalTtc", "LibelleTotalTtc")
            'Vérification de la present d'articles avec des remise marchés différentes.
            If (_Factures.Count = 0) Then
                'précaution pour ne pas avoir une exception
                _HasSameRemise = True
            ElseIf (_Factures.Count = 1) Then
                'cas d'une seule facture pour laquelle on ne connait pas en soi le taux de la remise "marché".
                _HasSameRemise = True
            Else
                ' With two or more invoices, the request is uniform only when no invoice reports
                ' mixed discounts among its own articles; differing rates between invoices are not
                ' compared here.
                Dim colFactureRemiseVariable As IEnumerable(Of Integer) = ( _
                    From fact As Facture In _Factures _
                    Where fact.ArticlesHaveSameRemise = False _
                    Select fact.IdFacture _
                )
                _HasSameRemise = Not colFactureRemiseVariable.Any
            End If
            ' Highest invoice discount rate, or 0 when there are no invoices; for example, rates
            ' of 5 and 10 give 10.
            _TauxRemiseMax = If(_Factures.Count = 0, 0D, _Factures.Max(Function(f As Facture) f.TauxRemiseFacture))
            '
            'Dénombrement des Tiers
            Dim colNbTiers = ( _
                From fact As Facture In _FacturesRegroupementMuse _
                Group By CdOctagri = fact.Tiers.CodeOctagri Into CompteTiers = Count() _
                Select CdOctagri, CompteTiers _
            )
            ' Counts the distinct customer codes among the regrouped entries; in "CHEP" mode, two
            ' herds of one customer give two entries but one customer.
            _NbTiers = colNbTiers.Count
            '
            'Dénombrement des factures contenant des articles vers OCTAGRI
            Dim intNbCdeOcta As Integer = ( _
                From f As Facture In Factures _
                Where (f.HasCommandesOctagri = True And f.CommandesOctagriMontantIncoherent = False) _
            ).Count
            '
            If (Not Object.Equals(_NbCdeOctagriValides, intNbCdeOcta)) Then
                ' Counts invoices that have Octagri commands whose amount is not flagged as
                ' inconsistent; notifications fire only when the count changes.
                Me.OnPropertyChanging("NombreCommandesOctagriValides", "LibelleNombreCommandesOctagriValides", "HasFactureWithCommandeOctagri", "CommandesOctagriCompletes", "IconeCommandesOctagriCompletes")
                _NbCdeOctagriValides = intNbCdeOcta
                Me.OnPropertyChanged("NombreCommandesOctagriValides", "LibelleNombreCommandesOctagriValides", "HasFactureWithCommandeOctagri", "CommandesOctagriCompletes", "IconeCommandesOctagriCompletes")
            End If
            '
            'Dénombrement des factures ayant un TITRE
            Dim intNbTitres As Integer = ( _
                From f As Facture In Factures _
                Where (f.HasTitre = True) _
            ).Count
            '
            If (Not Object.Equals(_NbTitresRenseignes, intNbTitres)) Then
                ' Counts the invoices with a title and announces the three dependent properties
                ' only on change.
                Me.OnPropertyChanging("NombreTitresRenseignes", "TitresCompletes", "IconeTitresCompletes")
                _NbTitresRenseignes = intNbTitres
                Me.OnPropertyChanged("NombreTitresRenseignes", "TitresCompletes", "IconeTitresCompletes")
            End If
            '
            'Enregistrement automatique si stats modifiés
            If (Me.IsDirty AndAlso Me.SaveToDatabase = False) Then
                ' If the recomputed counters left the entity dirty, it is saved at once; a failed
                ' save only shows a message, and the stats still count as loaded.
                GallaTor.UI.Core.UserMessage.MessageCritical("Enregistrement de la demande de facturation [ID : {0}]".ToFormatInvariant(Me.IdDemandeFacturation), "L'enregistrement automatique des statistique de cette demande de facturation ne s'est pas déroulé correctement.")
            End If
            '
            _IsLoadingStats = False
            ' The flags are set at the end, so LoadStatitiques(False) can reuse this result.
            _Loaded_Stats = True
        End If
    End Sub
    '
#End Region

#Region " Méthodes "
    ''' <summary>
    ''' Stamps today's date as the validation date. Only type "P" is checked first; it needs a due
    ''' date strictly after today. The change is in memory until the entity is saved.
    ''' </summary>
    Public Function ValiderDemande() As Boolean
        'Contrôles spécifiques à une demande de facturation de type Prél. automatique
        If (_TypeFacture = "P") Then
            '
            'date d'échéance obligatoire
            If (_DtEcheance = Nothing) Then
                GallaTor.UI.Core.UserMessage.MessageCritical("Validation impossible", "La validation de cette demande de facturation de type 'Prélèvement automatique' n'est pas autorisée car il manque une date d'échéance !")
                Return False
            End If
            '
            'date d'échéance supérieure à la date de validation
            If (_DtEcheance <= GallaTor.TimeDateHelpers.DateOnlyHelper.Now) Then
                ' For example, a due date equal to today is refused, and tomorrow is accepted.
                GallaTor.UI.Core.UserMessage.MessageCritical("Validation impossible", "La date d'échéance de cette demande de facturation de type 'Prélèvement automatique' ne peut être inférieure ou égale à la date de validation !")
                Return False
            End If
            '
        End If
        '
        Me.OnPropertyChanging("DateValidation", "HasValidation")
        _DtValidation = GallaTor.TimeDateHelpers.DateOnlyHelper.Now
        Me.OnPropertyChanged("DateValidation", "HasValidation")
        '
        Return True
    End Function
    ''' <summary>
    ''' Refused while the stored counters show valid Octagri commands or titles, with commands
    ''' checked first; otherwise the validation and all transmission data are cleared.
    ''' </summary>
    Public Function OterValidationDemande() As Boolean
        If (Me.HasFactureWithCommandeOctagri) Then
            GallaTor.UI.Core.UserMessage.MessageCritical("Retrait de validation impossible", "Le retrait de la validation de cette demande de facturation n'est pas possible car elle comporte des factures ayant donné lieu à la génération d'une commande sous Octagri")
            Return False
        ElseIf (Me.HasFactureWithTitre) Then
            GallaTor.UI.Core.UserMessage.MessageCritical("Retrait de validation impossible", "Le retrait de la validation de cette demande de facturation n'est pas possible car elle comporte des factures ayant donné lieu à l'émission d'un titre")
            Return False
        End If
        '
        Me.OnPropertyChanging("DateValidation", "HasValidation", "DateTransmission", "HasTransmission", "IconeTransmission", "ModeTransmission", "LibelleModeTransmission", "UtilisateurTransmission")
        ' Fields are written directly, bypassing the setters, so that a single pair of
        ' notifications covers every dependent property.
        _DtValidation = Nothing
        _DtTransmission = Nothing
        _ModeTransmission = String.Empty
        _UserTransmission = String.Empty
        Me.OnPropertyChanged("DateValidation", "HasValidation", "DateTransmission", "HasTransmission", "IconeTransmission", "ModeTransmission", "LibelleModeTransmission", "UtilisateurTransmission")
        Return True
    End Function
    '
    Public Sub EvaluateStatutFactures()
        ' A request without invoices has nothing to evaluate.
        If (Me.Factures Is Nothing OrElse Me.Factures.Count = 0) Then Return
        '
        'Evaluation complète de chaque facture
        For Each f As Facture In Me.Factures
            ' Each invoice is reloaded, recomputed and saved on its own, so one invoice does not
            ' wait on another.
            f.Reload()
            f.RecalculTotaux()
            f.SaveToDatabase()
        Next f
    End Sub
#End Region

#Region " Events "
    ''' <summary>
    ''' Set only while LoadRelatedStats runs; not serialized, so a deserialized object starts with
    ''' it False.
    ''' </summary>
    <NonSerialized()> Private _IsLoadingStats As Boolean 'objet volatil (non sérialisé)
    Private Sub HandleSubCollectionsListChanged(ByVal sender As [Object], ByVal e As System.ComponentModel.ListChangedEventArgs)
        ' List changes caused by the stats computation are ignored, so they do not raise change
        ' notifications on this entity.
        If (_IsLoadingStats = False) Then
            If (sender Is _Factures) Then
                ' Changes that come from a sync in progress use the keep-datastate notification;
                ' all other changes use plain OnPropertyChanged.
                If (GallaTor.Objets.Core.UpdatableDataEntity.GetElementIsProcessingMajSync(e) = True) Then
                    Me.OnPropertyChangedWithKeepDatastate("Factures")
                Else
                    Me.OnPropertyChanged("Factures")
                End If
            End If
        End If
    End Sub
#End Region

#Region " Data "
    '
    Private Shared Function ReadData(ByVal idDemFact As Integer) As DataRow
        ' The worker is cast to SqlServerWorker to reach GetDataRow; the procedure is called with
        ' the id only.
        Return CType(Lordaren.Data.NewInterServicesDataWorker.NewInstance, GallaTor.Data.SqlServer.SqlServerWorker).GetDataRow( _
                    CommandType.StoredProcedure, _
                    "dbo.sp_get_FAC_DEMANDE_FACTURATION", _
                    New Microsoft.Data.SqlClient.SqlParameter("@IdDemFact", idDemFact) _
               )
    End Function
    '
    Public Shared Function Load(ByVal idDemFact As Integer) As DemandeFacturation
        '
        If (idDemFact <= 0) Then
            ' Non-positive ids are refused without a database call.
            Return Nothing
        End If
        '
        Dim dRow As DataRow = ReadData(idDemFact)
        '
        If (dRow Is Nothing) Then
            Return Nothing
        Else
            ' A missing row gives Nothing rather than an exception; a found row is built at row
            ' position 1.
            Return New DemandeFacturation(dRow, 1)
        End If
    End Function
#End Region

End Class

End Namespace
