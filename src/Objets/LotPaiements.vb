Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core
Imports Lordaren.Core.Objets
Imports Microsoft.Data.SqlClient

Namespace Objets

    '''<remarks>
    '''
    '''Table/Vue : FAC_LOT_PAIEMENTS
    '''CLE : IdLotPaiements INT
    '''Colonnes : IdLotPaiements, CdOrganisme, Annee ('YY'), NumLot, DtCreation, Libelle
    '''
    '''</remarks>
    '''<summary>
    ''' Lot de paiements : regroupe des reçus (factures payées au comptant, chacune à un rang
    ''' OrdreLotPaiements) et les commandes qui leur sont liées, pour une année et un organisme.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class LotPaiements
        Inherits BaseLordarenUpdatableDataEntity
        Implements ICopyable(Of LotPaiements)

#Region "Constructeurs"

        ''' <summary>
        ''' Constructeur pour nouveau lot, créé à la date du jour.
        ''' </summary>
        Public Sub New()
            ' Leaves the year unset, so OnValidating refuses to save until Annee is assigned.
            ' NumLot stays 0, which InternalSaveEntityToDatabase treats as "let the database
            ' assign the number". Libelle starts as an empty string rather than Nothing.
            MyBase.New(RegleAutorisationEntite.Grantee, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor)
            _DtCreation = GallaTor.TimeDateHelpers.DateOnlyHelper.Now
            _Libelle = String.Empty
        End Sub

        ''' <summary>
        ''' Only Load uses this constructor, and it always passes row position 1.
        ''' </summary>
        Private Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(RegleAutorisationEntite.Grantee, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor, dRow, rowPosition)
        End Sub

        ''' <summary>
        ''' Deserialization constructor. The base class restores the state from the serialization
        ''' info.
        ''' </summary>
        Private Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

#End Region

#Region "Sérialisation"

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            ' Adds nothing of its own to standard serialization. The lot's fields travel through
            ' InternalSerializeOwnedData instead.
            MyBase.GetObjectData(info, context)
        End Sub

        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            With writer
                ' The write order must match InternalDeserializeOwnedData exactly: Annee, NumLot,
                ' DtCreation, Libelle, the load flag, then Factures. Annee goes through
                ' WriteObject so that a Nothing year survives the round trip. Writing the flag
                ' with the collection lets an already loaded receipt list arrive with the object,
                ' so it is not queried again after deserialization.
                .WriteObject(_Annee)
                .WriteOptimized(_NumLot)
                .WriteOptimized(_DtCreation)
                .WriteOptimized(_Libelle)
                .Write(_Loaded_Factures)
                .WriteObject(_Factures)
            End With
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)
            With reader
                ' Reads back in the same order the fields were written; a year that was Nothing is
                ' restored as Nothing.
                _Annee = DirectCast(.ReadObject(), GallaTor.Objets.References.Annee)
                _NumLot = .ReadOptimizedInt16
                _DtCreation = .ReadOptimizedDateOnly
                _Libelle = .ReadOptimizedString
                _Loaded_Factures = .ReadBoolean
                _Factures = DirectCast(.ReadObject(), FactureCollection)
            End With
        End Sub

#End Region

#Region "Copie"

        Public Function Copy() As LotPaiements Implements ICopyable(Of LotPaiements).Copy
            ' CopyCore returns the copy typed as the base class, so it is cast back here.
            Return DirectCast(MyBase.CopyCore(), LotPaiements)
        End Function

#End Region

#Region "Champs privés"

        Private _Annee As GallaTor.Objets.References.Annee
        Private _NumLot As Short
        Private _DtCreation As DateOnly
        Private _Libelle As String

        ''' <summary>
        ''' Lazy-load flag for Factures. It is cleared in FillEntityFromDataRow, so the next access
        ''' after a reload fetches the receipts again.
        ''' </summary>
        Private _Loaded_Factures As Boolean
        Private _Factures As FactureCollection

#End Region

#Region "Accès aux données"

        Protected Overrides ReadOnly Property ReloadDataRow As DataRow
            Get
                Return ReadData(Me.IdLotPaiements)
            End Get
        End Property

        Protected Overrides ReadOnly Property UpdateDataWorker As GallaTor.Data.DBWorker
            Get
                ' A new worker instance is returned on each access rather than a shared one.
                Return Lordaren.Data.NewInterServicesDataWorker.NewInstance
            End Get
        End Property

        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
            ' The key is set first because IdLotPaiements reads it back from the base class.
            MyBase.SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdLotPaiements")))
            ' Values are trimmed because the organisation code is sent as a fixed-length Char(5)
            ' and can come back space-padded.
            CodeOrganisme = dRow("CdOrganisme").ToString.Trim
            _Annee = New GallaTor.Objets.References.Annee(dRow("Annee").ToString.Trim)
            _NumLot = CShort(dRow("NumLot"))
            _DtCreation = GallaTor.TimeDateHelpers.DateOnlyHelper.FromDB(dRow, "DtCreation")
            ' A null label becomes an empty string, so Libelle is never Nothing after a load.
            _Libelle = If(dRow.IsNull("Libelle"), String.Empty, dRow("Libelle").ToString.Trim)
            ' Drops any cached receipts so that Factures re-reads them for the refreshed row.
            _Loaded_Factures = False
        End Sub

        ''' <summary>
        ''' Ajout, modification ou suppression par dbo.Action_FAC_LOT_PAIEMENTS (@MODE A, U ou D). Le
        ''' numéro de lot 0 est attribué par la base à l'ajout.
        ''' </summary>
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            Dim parMode As New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)}
            Dim parId As New SqlParameter("@IdLotPaiements", SqlDbType.Int) With {.Value = FillParameter(IdLotPaiements)}
            Dim parOrga As New SqlParameter("@CdOrganisme", SqlDbType.Char, 5) With {.Value = FillParameter(CodeOrganisme)}
            ' A missing year is sent as DBNull. Otherwise the year's two-digit notation matches
            ' the Char(2) parameter.
            Dim parAnnee As New SqlParameter("@Annee", SqlDbType.Char, 2) With {.Value = If(_Annee Is Nothing, DBNull.Value, CObj(_Annee.Notation2Chiffres))}
            ' Sent as is. On an add it is 0, and the database assigns the real number, which is
            ' read back below.
            Dim parNum As New SqlParameter("@NumLot", SqlDbType.SmallInt) With {.Value = _NumLot}
            Dim parCreation As New SqlParameter("@DtCreation", SqlDbType.DateTime) With {.Value = FillParameter(_DtCreation)}
            Dim parLibelle As New SqlParameter("@Libelle", SqlDbType.VarChar, 100) With {.Value = FillParameter(_Libelle)}

            Dim queryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_LOT_PAIEMENTS",
                                              parMode, parId, parOrga, parAnnee, parNum, parCreation, parLibelle)

            ' Follows the query result through the base class, which decides the outcome of the
            ' save.
            Dim result As Boolean = ProcessEntityWithUpdateResults(queryResult)
            ' Le numéro est attribué par la base à l'ajout : il est relu de la ligne créée.
            If result AndAlso mode = "A" AndAlso _NumLot = 0 Then
                ' Re-reads the row by key to pick up the number the database assigned. This
                ' requires IdLotPaiements to hold the new key at this point.
                Dim dRow As DataRow = ReadData(Me.IdLotPaiements)
                If dRow IsNot Nothing AndAlso Not dRow.IsNull("NumLot") Then
                    ' Uses the KeepDatastate notification rather than the plain OnPropertyChanged
                    ' that the setters use.
                    OnPropertyChanging(NameOf(NumeroLot))
                    _NumLot = CShort(dRow("NumLot"))
                    OnPropertyChangedWithKeepDatastate(NameOf(NumeroLot))
                End If
            End If
            Return result
        End Function

        Protected Overrides Sub OnValidating(e As ValidatingEventArgs)
            ArgumentNullException.ThrowIfNull(e, NameOf(e))
            MyBase.OnValidating(e)

            ' Only the first failing check is reported, in this order: organisation, year,
            ' creation date. The constructor sets today's date, so the date check fails only for a
            ' date loaded or set to DateOnly.MinValue.
            If Organisme Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'organisme de ce lot de paiements est obligatoire !")
                e.Validated = False
            ElseIf _Annee Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'année de ce lot de paiements est obligatoire !")
                e.Validated = False
            ElseIf _DtCreation = DateOnly.MinValue Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date de création de ce lot de paiements est obligatoire !")
                e.Validated = False
            End If
        End Sub

        ''' <summary>
        ''' Refusée tant que des reçus sont rattachés au lot.
        ''' </summary>
        Public Overrides Function Delete() As Boolean
            ' A New lot skips the count, so no receipt load is triggered for it. For a saved lot,
            ' NombreFactures loads the receipts if they are not loaded yet.
            If Me.DataState <> DataState.[New] AndAlso NombreFactures > 0 Then
                UserMessage.MessageCritical(WarnTitleSuppressionImpossible, "Le lot de paiements '{0}' ne peut être supprimé car des reçus y sont rattachés !", LibelleNumeroLotComplet)
                Return False
            End If
            Return MyBase.Delete
        End Function

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                ' The business identity is the numeric key, formatted as an invariant string.
                Return Me.IdLotPaiements.ToNumberInvariantString()
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Lot de paiements"
            End Get
        End Property

#End Region

#Region "Propriétés"

        Public ReadOnly Property IdLotPaiements As Integer
            Get
                ' Read from the base class's database key, which FillEntityFromDataRow sets.
                Return CInt(MyBase.DatabasePrimaryKeyValue)
            End Get
        End Property

        Public Property Annee As GallaTor.Objets.References.Annee
            Get
                Return _Annee
            End Get
            Set(value As GallaTor.Objets.References.Annee)
                ' The shared Equals also handles Nothing on either side. LibelleNumeroLotComplet
                ' is announced as well because it is derived from the year.
                If Not Equals(_Annee, value) Then
                    OnPropertyChanging(NameOf(Annee), NameOf(LibelleNumeroLotComplet))
                    _Annee = value
                    OnPropertyChanged(NameOf(Annee), NameOf(LibelleNumeroLotComplet))
                End If
            End Set
        End Property

        ''' <summary>
        ''' There is no setter. _NumLot changes only through a load, deserialization, or the
        ''' read-back after an add.
        ''' </summary>
        Public ReadOnly Property NumeroLot As Short
            Get
                Return _NumLot
            End Get
        End Property

        ''' <summary>
        ''' "LP" + numéro de lot sur 3 chiffres + "-" + organisme + année sur 2 chiffres ; "N/A" tant
        ''' que le numéro n'est pas attribué.
        ''' </summary>
        Public ReadOnly Property LibelleNumeroLotComplet As String
            Get
                ' The label needs both a number and a year. Example: NumLot 7, organisation "ABC"
                ' and year notation "24" give "LP007-ABC24". A lot with NumLot 0 gives "N/A".
                If _NumLot <> 0 AndAlso _Annee IsNot Nothing Then
                    Return "LP{0}-{1}{2}".ToFormatInvariant(_NumLot.ToNumberFixedString(3), CodeOrganisme?.Trim, _Annee.Notation2Chiffres)
                End If
                Return "N/A"
            End Get
        End Property

        Public Property DateCreation As DateOnly
            Get
                Return _DtCreation
            End Get
            Set(value As DateOnly)
                ' DateOnly values compare by date, so re-assigning the same day raises no change
                ' notification.
                If Not Equals(_DtCreation, value) Then
                    OnPropertyChanging(NameOf(DateCreation))
                    _DtCreation = value
                    OnPropertyChanged(NameOf(DateCreation))
                End If
            End Set
        End Property

        Public Property Libelle As String
            Get
                Return _Libelle
            End Get
            Set(value As String)
                ' String equality here is ordinal and case-sensitive. Nothing and an empty string
                ' count as different, so assigning Nothing to a loaded empty label is a change.
                If Not Equals(_Libelle, value) Then
                    OnPropertyChanging(NameOf(Libelle))
                    _Libelle = value
                    OnPropertyChanged(NameOf(Libelle))
                End If
            End Set
        End Property

        ''' <summary>Les reçus rattachés au lot, dans l'ordre lu en base.</summary>
        Public ReadOnly Property Factures As FactureCollection
            Get
                ' A lot with no positive key is never queried and gets an empty collection. A
                ' Nothing result from Load is also replaced by an empty collection, so this
                ' property never returns Nothing.
                If Not _Loaded_Factures Then
                    _Factures = If(Me.IdLotPaiements > 0, FactureCollection.Load(Me), Nothing)
                    If _Factures Is Nothing Then _Factures = FactureCollection.NewInstance()
                    _Loaded_Factures = True
                End If
                Return _Factures
            End Get
        End Property

        Public ReadOnly Property NombreFactures As Integer
            Get
                ' Reading the count loads the receipts on first use.
                Return Me.Factures.Count
            End Get
        End Property

        ''' <summary>Somme des montants T.T.C des reçus du lot.</summary>
        Public ReadOnly Property TotalTtc As Decimal
            Get
                ' Sums over the cached collection. An empty lot gives 0.
                Return Me.Factures.Sum(Function(f As Facture) f.Total.Ttc)
            End Get
        End Property

        ''' <summary>Les commandes liées aux reçus du lot (lues à chaque appel).</summary>
        Public Function LoadCommandes(bForceLoadRelatedElements As Boolean) As CommandeCollection
            ' Not cached: each call queries again and returns a new collection.
            Return CommandeCollection.Load(Me, bForceLoadRelatedElements)
        End Function

#End Region

#Region "Connexion à la base de données"

        Private Shared Function ReadData(idLotPaiements As Integer) As DataRow
            ' Shared by Load and ReloadDataRow. Each call opens a fresh worker.
            Return Lordaren.Data.NewInterServicesDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_LOT_PAIEMENTS",
                                                                                     New SqlParameter("@IdLotPaiements", idLotPaiements))
        End Function

        ''' <summary>
        ''' Un code de 0 ou moins renvoie Nothing sans requête ; une ligne absente aussi.
        ''' </summary>
        Public Shared Function Load(cdLotPaiements As Integer) As LotPaiements
            ' Example: Load(0) or Load(-3) returns Nothing without any database call.
            If cdLotPaiements <= 0 Then Return Nothing
            Dim dRow As DataRow = ReadData(cdLotPaiements)
            If dRow Is Nothing Then Return Nothing
            ' Row position 1 is always used for a single loaded lot.
            Return New LotPaiements(dRow, 1)
        End Function

#End Region

    End Class

End Namespace
