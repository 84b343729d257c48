' Represents one ATM debt-transfer slip stored in FAC_TRANSFERT_DETTE_ATM. It is read through
' stored procedures into a DataRow and written back through the Action procedure. Related
' cotisations, factures, envois and the CVO balance are loaded only on first access, each guarded
' by a _Loaded_ flag that other methods clear to force a fresh read. Every IEntityCvo amount and
' every display label goes through BilanCvo. MajElement moves cotisations into or out of the slip,
' saves them, recomputes and saves each facture, then calls CalculerTotaux before saving the slip
' itself. Its fields are serialized in a fixed order that the reader must mirror exactly.
Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core
Imports Lordaren.Core.Objets
Imports Microsoft.Data.SqlClient

Namespace Objets

    '''<remarks>
    '''
    '''Table/Vue : FAC_TRANSFERT_DETTE_ATM
    '''CLE : IdTransfertDetteAtm INT
    '''
    '''</remarks>
    '''<summary>
    ''' Bordereaux de dette ATM.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class BordereauTransDetteAtm
        Inherits BaseLordarenUpdatableDataEntity
        Implements ICopyable(Of BordereauTransDetteAtm)
        Implements IEntityCvo

#Region "Constructeurs"

        ''' <summary>
        ''' Constructeur pour nouveau bordereau.
        ''' </summary>
        Public Sub New()
            ' A new slip gets the same four base access rules as one read from a row. Its creation
            ' date starts as today, so the creation-date check in OnValidating passes without user
            ' input.
            MyBase.New(RegleAutorisationEntite.Refusee, RegleAutorisationEntite.Autorisee, RegleAutorisationEntite.Autorisee, RegleAutorisationEntite.Autorisee)
            _DtCreation = GallaTor.TimeDateHelpers.DateOnlyHelper.Now
        End Sub

        Private Sub New(dRow As DataRow, rowPosition As Integer)
            ' This constructor is private, so rows from the database become entities only through
            ' Load, which always passes rowPosition 1.
            MyBase.New(RegleAutorisationEntite.Refusee, RegleAutorisationEntite.Autorisee, RegleAutorisationEntite.Autorisee, RegleAutorisationEntite.Autorisee, dRow, rowPosition)
        End Sub

        Private Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            ' Runtime serialization constructor. It only restores base state, which mirrors
            ' GetObjectData below.
            MyBase.New(info, context)
        End Sub
#End Region

#Region "Sérialisation"

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            ' This override writes only base state. None of this class's own fields are added to
            ' the SerializationInfo here.
            MyBase.GetObjectData(info, context)
        End Sub

        Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)
            ' A null writer fails fast before any base data is written, so a partial stream is
            ' never produced by this method.
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            ' The order and kind of each write must match InternalDeserializeOwnedData call for
            ' call. Reordering or inserting a field on one side only corrupts every value read
            ' after it.
            writer.WriteObject(Me._AnneeCompta)
            writer.WriteOptimized(Me._DtCreation)
            writer.WriteOptimized(Me._DtValidation)
            writer.WriteOptimized(Me._Description)
            writer.Write(Me._NumOrdre)
            writer.WriteObject(Me._Campagne)
            ' Each related collection is preceded by its loaded flag. A deserialized slip
            ' therefore knows whether the collection travelled with it or must still be fetched on
            ' first access.
            writer.Write(Me._Loaded_Cotisations)
            writer.WriteObject(Me._Cotisations)
            writer.Write(Me._Loaded_Factures)
            writer.WriteObject(Me._Factures)
            writer.Write(Me._Loaded_Envois)
            writer.WriteObject(Me._Envois)
            writer.Write(Me._Loaded_BilanCvo)
            writer.WriteObject(Me._BilanCvo)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As GallaTor.FastSerializer.SerializationReader, context As Object)
            ' A null reader is rejected before the base consumes any bytes from the stream.
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)
            With reader
                ' The casts here must match the runtime types written by WriteObject. A mismatch
                ' throws InvalidCastException at this point rather than later.
                _AnneeCompta = DirectCast(.ReadObject(), GallaTor.Objets.References.Annee)
                _DtCreation = .ReadOptimizedDateOnly
                _DtValidation = .ReadOptimizedDateTime
                _Description = .ReadOptimizedString
                ' ReadByte pairs with writer.Write on the Byte field, so the stored order number
                ' takes exactly one byte in the stream.
                _NumOrdre = .ReadByte
                _Campagne = DirectCast(.ReadObject(), GallaTor.Objets.References.Annee)
                _Loaded_Cotisations = .ReadBoolean
                _Cotisations = DirectCast(.ReadObject(), BilanCvoCotisationCollection)
                _Loaded_Factures = .ReadBoolean
                _Factures = DirectCast(.ReadObject(), FactureCollection)
                _Loaded_Envois = .ReadBoolean
                _Envois = DirectCast(.ReadObject(), BordereauTransDetteAtmEnvoiCollection)
                _Loaded_BilanCvo = .ReadBoolean
                _BilanCvo = DirectCast(.ReadObject(), BilanCvoBordereauTransDetteAtm)
            End With
        End Sub

#End Region

#Region "Copie"

        Public Function Copy() As BordereauTransDetteAtm Implements ICopyable(Of BordereauTransDetteAtm).Copy
            ' Copying is done entirely by the base CopyCore. This method only narrows the result
            ' to this class.
            Return DirectCast(MyBase.CopyCore(), BordereauTransDetteAtm)
        End Function
#End Region

#Region "Champs privés"

        Dim _AnneeCompta As GallaTor.Objets.References.Annee

        ''' <summary>
        ''' DateOnly.MinValue counts as missing: OnValidating rejects a slip whose creation date
        ''' still has that value.
        ''' </summary>
        Dim _DtCreation As DateOnly

        ''' <summary>
        ''' Date.MinValue is the "not validated" marker. HasValidation, Delete, ValiderBordereauAtm
        ''' and OterValidationBordereauAtm all test against it, and FillEntityFromDataRow maps a
        ''' null column to it.
        ''' </summary>
        Dim _DtValidation As Date

        Dim _Description As String

        ''' <summary>
        ''' A value of 0 means the database has not numbered the slip yet. The display labels show
        ''' "N/A" in that case, and a save in mode "A" reads the assigned number back.
        ''' </summary>
        Dim _NumOrdre As Byte

        Dim _Campagne As GallaTor.Objets.References.Annee

        ''' <summary>
        ''' Each _Loaded_ flag decides whether the matching getter may return the cached field.
        ''' Setting a flag to False makes the next access reload from the database.
        ''' </summary>
        Dim _Loaded_Cotisations As Boolean
        Dim _Cotisations As BilanCvoCotisationCollection

        Dim _Loaded_Factures As Boolean
        Dim _Factures As FactureCollection

        Dim _Loaded_Envois As Boolean
        Dim _Envois As BordereauTransDetteAtmEnvoiCollection

        Dim _Loaded_BilanCvo As Boolean
        Dim _BilanCvo As BilanCvoBordereauTransDetteAtm

#End Region

#Region "Implémentation de IEntityCvo"

        Public ReadOnly Property TypePiece As TypeBilanCvo Implements IEntityCvo.TypePiece
            Get
                ' The piece type is a constant, so every slip reports the same TypeBilanCvo value
                ' whatever its content.
                Return TypeBilanCvo.BordereauTransfertDetteAtm
            End Get
        End Property

        Public ReadOnly Property LibelleTypePiece As String Implements IEntityCvo.LibelleTypePiece
            Get
                Return "Bordereau de transfert de dette A.T.M"
            End Get
        End Property

        Public ReadOnly Property DatePiece As DateOnly Implements IEntityCvo.DatePiece
            Get
                ' The piece date is the creation date, not the validation date, so it is set even
                ' on an unvalidated slip.
                Return DateCreation
            End Get
        End Property

        Public ReadOnly Property LibellePiece As String Implements IEntityCvo.LibellePiece
            Get
                ' This can be an empty string when the organisme has no comptabilité or the
                ' accounting year is missing, as Libelle shows.
                Return Libelle
            End Get
        End Property

        Public ReadOnly Property HasCvo As Boolean Implements IEntityCvo.HasCvo
            Get
                ' The first read of BilanCvo loads or creates the balance, so this and the
                ' following Cvo properties may hit the database. Later reads use the cached
                ' balance until _Loaded_BilanCvo is cleared.
                Return BilanCvo.HasCvo
            End Get
        End Property

        Public ReadOnly Property CvoBovin As MontantCvo Implements IEntityCvo.CvoBovin
            Get
                Return BilanCvo.CvoBovin
            End Get
        End Property

        Public ReadOnly Property CvoForfaitBovin As MontantCvo Implements IEntityCvo.CvoForfaitBovin
            Get
                Return BilanCvo.CvoForfaitBovin
            End Get
        End Property

        Public ReadOnly Property CvoOvin As MontantCvo Implements IEntityCvo.CvoOvin
            Get
                Return BilanCvo.CvoOvin
            End Get
        End Property

        Public ReadOnly Property CvoCaprin As MontantCvo Implements IEntityCvo.CvoCaprin
            Get
                Return BilanCvo.CvoCaprin
            End Get
        End Property

        Public ReadOnly Property CvoOvinCaprin As MontantCvo Implements IEntityCvo.CvoOvinCaprin
            Get
                Return BilanCvo.CvoOvinCaprin
            End Get
        End Property

        Public ReadOnly Property CvoForfaitOC As MontantCvo Implements IEntityCvo.CvoForfaitOC
            Get
                Return BilanCvo.CvoForfaitOC
            End Get
        End Property

        Public ReadOnly Property CvoEquin As MontantCvo Implements IEntityCvo.CvoEquin
            Get
                Return BilanCvo.CvoEquin
            End Get
        End Property

        Public ReadOnly Property CvoVolaille As MontantCvo Implements IEntityCvo.CvoVolaille
            Get
                Return BilanCvo.CvoVolaille
            End Get
        End Property

        Public ReadOnly Property CvoTotal As MontantCvo Implements IEntityCvo.CvoTotal
            Get
                Return BilanCvo.CvoTotal
            End Get
        End Property

        Public ReadOnly Property CvoNombreEspeces As Integer Implements IEntityCvo.CvoNombreEspeces
            Get
                Return BilanCvo.CvoNombreEspeces
            End Get
        End Property

        Public ReadOnly Property EspeceDictionary As EspeceCvoDictionary Implements IEntityCvo.EspeceDictionary
            Get
                ' The species dictionary comes straight from the balance. It is not among the
                ' names announced when the balance is reloaded.
                Return BilanCvo.EspeceDictionary
            End Get
        End Property

#End Region

#Region "Accès aux données"

        Protected Overrides ReadOnly Property ReloadDataRow As DataRow
            Get
                ' Reloading uses the same stored procedure as Load, keyed by the current primary
                ' key.
                Return ReadData(Me.IdBordereauTransDetteAtm)
            End Get
        End Property

        Protected Overrides ReadOnly Property UpdateDataWorker As GallaTor.Data.DBWorker
            Get
                ' A new worker instance is returned on every access, so no connection state is
                ' shared between saves.
                Return Lordaren.Data.NewInterServicesDataWorker.NewInstance
            End Get
        End Property

        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
            ' The key column is IdTransfertDetteAtm. The public property reading this key back is
            ' IdBordereauTransDetteAtm.
            MyBase.SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdTransfertDetteAtm")))
            CodeOrganisme = dRow("CdOrganisme").ToString
            ' Both years are rebuilt from the column text. A missing accounting year therefore
            ' cannot yield Nothing here, unlike a slip created with the parameterless constructor.
            _AnneeCompta = New GallaTor.Objets.References.Annee(dRow("AnneeCompta").ToString)
            _DtCreation = GallaTor.TimeDateHelpers.DateOnlyHelper.FromDB(dRow, "DtCreation")
            ' A null validation date becomes Date.MinValue, which HasValidation reads as "not
            ' validated".
            _DtValidation = If(dRow.IsNull("DtValidation"), Date.MinValue, CDate(dRow("DtValidation")))
            _Description = If(dRow.IsNull("Description"), Nothing, dRow("Description").ToString)
            ' CByte throws an OverflowException for a stored value outside 0 to 255.
            _NumOrdre = CByte(dRow("NumOrdre"))
            _Campagne = New GallaTor.Objets.References.Annee(dRow("Campagne").ToString)
            ' All four flags are cleared so that cotisations, factures, envois and the balance are
            ' read again after the row is refilled. Otherwise collections cached from before the
            ' refill would be returned.
            _Loaded_Cotisations = False
            _Loaded_Factures = False
            _Loaded_Envois = False
            _Loaded_BilanCvo = False
        End Sub

        ''' <inheritdoc />
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            ' The procedure adds (A), updates (U) or deletes (D) the row, and gives the new key on an add.
            Dim queryResult As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_TRANSFERT_DETTE_ATM",
                New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
                New SqlParameter("@IdTransfertDetteAtm", SqlDbType.Int) With {.Value = FillParameter(DatabasePrimaryKeyValue)},
                New SqlParameter("@CdOrganisme", SqlDbType.VarChar) With {.Value = FillParameter(CodeOrganisme)},
                New SqlParameter("@AnneeCompta", SqlDbType.VarChar) With {.Value = FillParameter(_AnneeCompta.Notation2Chiffres)},
                New SqlParameter("@DtCreation", SqlDbType.Date) With {.Value = FillParameter(_DtCreation)},
                New SqlParameter("@DtValidation", SqlDbType.DateTime) With {.Value = FillParameter(_DtValidation)},
                New SqlParameter("@Description", SqlDbType.VarChar) With {.Value = FillParameter(_Description)},
                New SqlParameter("@NumOrdre", SqlDbType.TinyInt) With {.Value = FillParameter(_NumOrdre)},
                New SqlParameter("@Campagne", SqlDbType.VarChar) With {.Value = FillParameter(_Campagne.Notation2Chiffres)})
            ' If the base rejects the query result, the method stops before the order number is
            ' read back.
            If Not ProcessEntityWithUpdateResults(queryResult) Then Return False
            ' The database numbers a new slip: the number is read back from the row created.
            If mode = "A" AndAlso _NumOrdre = 0 Then _NumOrdre = CByte(ReadData(IdBordereauTransDetteAtm)("NumOrdre"))
            Return True
        End Function

        ''' <summary>
        ''' This runs once the new row has its key. Each cotisation not in the AddedNew state is
        ''' attached to this slip and saved, a fresh balance is built and saved, and each envoi not
        ''' in the AddedNew state receives the new key. The first failing save returns False, and
        ''' the items after it are left unsaved.
        ''' </summary>
        Protected Overrides Function DependanceUpdateAfterAdding() As Boolean

            For Each bilanCotis As BilanCvoCotisation In Me.Cotisations
                If bilanCotis.DataState <> DataState.AddedNew Then
                    bilanCotis.TransfererDetteCvoAtm(Me)
                    If Not bilanCotis.SaveToDatabase Then Return False
                End If
            Next bilanCotis
            ' Any balance already cached is replaced by one built from this slip, now that the
            ' slip has a key.
            _BilanCvo = New BilanCvoBordereauTransDetteAtm(Me)
            If Not _BilanCvo.SaveToDatabase Then Return False

            For Each BordereauTransDetteAtmEnvoi As BordereauTransDetteAtmEnvoi In Me.Envois
                If Not BordereauTransDetteAtmEnvoi.DataState = DataState.AddedNew Then
                    ' The envoi is linked by the key assigned on the insert, which did not exist
                    ' before the add.
                    BordereauTransDetteAtmEnvoi.CodeBordereauTransDetteAtm = IdBordereauTransDetteAtm
                    If Not BordereauTransDetteAtmEnvoi.SaveToDatabase Then Return False
                End If
            Next BordereauTransDetteAtmEnvoi

            Return MyBase.DependanceUpdateAfterAdding
        End Function

        Protected Overrides Function DependanceUpdateBeforeModifying() As Boolean

            ' The loaded flag is tested first because reading Cotisations would otherwise trigger
            ' a database load just to find nothing to save. Envois is checked the same way below.
            If _Loaded_Cotisations = True AndAlso Me.Cotisations Is Nothing = False AndAlso Me.Cotisations.IsDirty Then
                If Me.Cotisations.SaveToDatabase = False Then Return False
            End If
            ' BilanCvo is read through its getter with no loaded-flag test, so this check can
            ' itself load or create the balance.
            If Me.BilanCvo Is Nothing = False AndAlso Me.BilanCvo.IsDirty Then
                If Me.BilanCvo.SaveToDatabase = False Then Return False
            End If
            If _Loaded_Envois = True AndAlso Me.Envois Is Nothing = False AndAlso Me.Envois.IsDirty Then
                If Me.Envois.SaveToDatabase = False Then Return False
            End If

            Return MyBase.DependanceUpdateBeforeModifying

        End Function

        Protected Overrides Function DependanceUpdateBeforeDeleting() As Boolean

            ' Here, unlike before a modification, the getters are used directly, so the
            ' collections are loaded if needed. Cotisations changed by Delete are saved before the
            ' base continues.
            If Me.Cotisations Is Nothing = False AndAlso Me.Cotisations.IsDirty Then
                If Me.Cotisations.SaveToDatabase = False Then Return False
            End If
            If Me.BilanCvo Is Nothing = False AndAlso Me.BilanCvo.IsDirty Then
                If Me.BilanCvo.SaveToDatabase = False Then Return False
            End If
            If Me.Envois Is Nothing = False AndAlso Me.Envois.IsDirty Then
                If Me.Envois.SaveToDatabase = False Then Return False
            End If

            Return MyBase.DependanceUpdateBeforeDeleting
        End Function

        Protected Overrides Sub OnValidating(e As ValidatingEventArgs)
            ArgumentNullException.ThrowIfNull(e, NameOf(e))
            ' The base checks run first. Each branch below stops at the first failing rule, so
            ' only one warning is shown per validation.
            MyBase.OnValidating(e)

            If AnneeComptable Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'année comptable de ce bordereau de transfert de dettes ATM est obligatoire !")
                e.Validated = False
            ElseIf Organisme Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'organisme émetteur de ce bordereau de transfert de dettes ATM est obligatoire !")
                e.Validated = False
            ElseIf Organisme Is Nothing = False AndAlso Organisme.HasComptabilite = False Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "L'organisme rattaché à ce bordereau de transfert de dettes ATM n'est pas valide car il n'a pas de comptabilité définie !")
                e.Validated = False
            ElseIf DateCreation = DateOnly.MinValue Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date de création de ce bordereau de transfert de dettes ATM est obligatoire !")
                e.Validated = False
            ElseIf Campagne Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La campagne de C.V.O de ce bordereau de transfert de dettes ATM est obligatoire !")
                e.Validated = False
            ElseIf Campagne > AnneeComptable Then
                ' The format arguments are given as the accounting year then the campaign,
                ' matching placeholders {0} and {1} in the message.
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La campagne de C.V.O de ce bordereau de transfert de dettes ATM (<{1}>) ne peut être supérieure à l'année de l'exercice comptable <{0}> !", AnneeComptable.Notation4Chiffres, Campagne.Notation4Chiffres)
                e.Validated = False
            ElseIf NombreCotisations = 0 And HasValidation Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Ce bordereau de transfert de dettes ATM, s'il est validé, doit comporter au moins une cotisation !")
                e.Validated = False
            End If
        End Sub

        Public Overrides Function Delete() As Boolean
            ' EstUtilise queries the database on each read. A slip counted as used is refused
            ' before anything is changed.
            If EstUtilise Then
                UserMessage.MessageCritical(WarnTitleSuppressionImpossible, "Le bordereau '{0}' ne peut être supprimé car il est rattaché à des cotisations !", LibelleNumeroBordereauTransDetteAtmComplet)
                Return False
            End If
            If DateValidation <> Date.MinValue Then
                UserMessage.MessageCritical(WarnTitleSuppressionImpossible, "Ce bordereau de transfert de dettes ATM ne peut être supprimé car il est validé !")
                Return False
            End If

            ' The transfer is removed from every cotisation in memory before the base delete.
            ' DependanceUpdateBeforeDeleting then saves those that report IsDirty.
            For Each bilanCotis As BilanCvoCotisation In Cotisations
                bilanCotis.OterTransfertDetteCvoAtm()
            Next bilanCotis
            ' A balance already marked Deleted is not deleted twice. If deleting the balance
            ' fails, the slip itself is not deleted.
            If BilanCvo Is Nothing = False AndAlso BilanCvo.DataState <> DataState.Deleted Then
                If BilanCvo.Delete = False Then Return False
            End If

            Return MyBase.Delete()
        End Function

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                ' The business identity is the primary key as an invariant number string, so it
                ' does not vary with the current culture.
                Return IdBordereauTransDetteAtm.ToNumberInvariantString
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Bordereau de transfert de dettes ATM"
            End Get
        End Property
#End Region

#Region "Propriétés CVO"

        ''' <summary>
        ''' Each label returns an empty string when the matching amount is Nothing. Amounts use
        ''' two-decimal currency format, piece counts use zero decimals and UBE uses two decimals.
        ''' The same pattern repeats for every species group below.
        ''' </summary>
        Public ReadOnly Property LibelleCvoBovinHT As String
            Get
                ' CvoBovin is read twice, and both reads go through BilanCvo. Only the first read
                ' can reach the database, while _Loaded_BilanCvo stays True.
                If CvoBovin Is Nothing = False Then
                    Return CvoBovin.HT.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoBovinTva As String
            Get
                If CvoBovin Is Nothing = False Then
                    Return CvoBovin.Tva.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoBovinTtc As String
            Get
                If CvoBovin Is Nothing = False Then
                    Return CvoBovin.Ttc.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoBovinNombrePieces As String
            Get
                If CvoBovin Is Nothing = False Then
                    Return CvoBovin.NombrePieces.ToNumberFixedString(0)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoBovinUbe As String
            Get
                If CvoBovin Is Nothing = False Then
                    Return CvoBovin.TotalUbe.ToNumberString(2)
                End If
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' The flat-rate bovine labels come from CvoForfaitBovin, a separate amount from CvoBovin,
        ''' and are formatted the same way.
        ''' </summary>
        Public ReadOnly Property LibelleCvoForfaitBovinHT As String
            Get
                If CvoForfaitBovin Is Nothing = False Then
                    Return CvoForfaitBovin.HT.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoForfaitBovinTva As String
            Get
                If CvoForfaitBovin Is Nothing = False Then
                    Return CvoForfaitBovin.Tva.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoForfaitBovinTtc As String
            Get
                If CvoForfaitBovin Is Nothing = False Then
                    Return CvoForfaitBovin.Ttc.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoForfaitBovinNombrePieces As String
            Get
                If CvoForfaitBovin Is Nothing = False Then
                    Return CvoForfaitBovin.NombrePieces.ToNumberFixedString(0)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoForfaitBovinUbe As String
            Get
                If CvoForfaitBovin Is Nothing = False Then
                    Return CvoForfaitBovin.TotalUbe.ToNumberString(2)
                End If
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' The sheep labels follow the same null-to-empty rule. A group with no amount therefore
        ''' shows blank cells rather than zeros.
        ''' </summary>
        Public ReadOnly Property LibelleCvoOvinHT As String
            Get
                If CvoOvin Is Nothing = False Then
                    Return CvoOvin.HT.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoOvinTva As String
            Get
                If CvoOvin Is Nothing = False Then
                    Return CvoOvin.Tva.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoOvinTtc As String
            Get
                If CvoOvin Is Nothing = False Then
                    Return CvoOvin.Ttc.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoOvinNombrePieces As String
            Get
                If CvoOvin Is Nothing = False Then
                    Return CvoOvin.NombrePieces.ToNumberFixedString(0)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoOvinUbe As String
            Get
                If CvoOvin Is Nothing = False Then
                    Return CvoOvin.TotalUbe.ToNumberString(2)
                End If
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property LibelleCvoCaprinHT As String
            Get
                If CvoCaprin Is Nothing = False Then
                    Return CvoCaprin.HT.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoCaprinTva As String
            Get
                If CvoCaprin Is Nothing = False Then
                    Return CvoCaprin.Tva.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoCaprinTtc As String
            Get
                If CvoCaprin Is Nothing = False Then
                    Return CvoCaprin.Ttc.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoCaprinNombrePieces As String
            Get
                If CvoCaprin Is Nothing = False Then
                    Return CvoCaprin.NombrePieces.ToNumberFixedString(0)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoCaprinUbe As String
            Get
                If CvoCaprin Is Nothing = False Then
                    Return CvoCaprin.TotalUbe.ToNumberString(2)
                End If
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' The flat-rate sheep and goat labels read CvoForfaitOC, which is kept separate from
        ''' CvoOvinCaprin below.
        ''' </summary>
        Public ReadOnly Property LibelleCvoForfaitOCHT As String
            Get
                If CvoForfaitOC Is Nothing = False Then
                    Return CvoForfaitOC.HT.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoForfaitOCTva As String
            Get
                If CvoForfaitOC Is Nothing = False Then
                    Return CvoForfaitOC.Tva.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoForfaitOCTtc As String
            Get
                If CvoForfaitOC Is Nothing = False Then
                    Return CvoForfaitOC.Ttc.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoForfaitOCNombrePieces As String
            Get
                If CvoForfaitOC Is Nothing = False Then
                    Return CvoForfaitOC.NombrePieces.ToNumberFixedString(0)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoForfaitOCUbe As String
            Get
                If CvoForfaitOC Is Nothing = False Then
                    Return CvoForfaitOC.TotalUbe.ToNumberString(2)
                End If
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' The combined sheep and goat labels come from their own CvoOvinCaprin amount. They are
        ''' not computed here from the separate sheep and goat labels.
        ''' </summary>
        Public ReadOnly Property LibelleCvoOvinCaprinHT As String
            Get
                If CvoOvinCaprin Is Nothing = False Then
                    Return CvoOvinCaprin.HT.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoOvinCaprinTva As String
            Get
                If CvoOvinCaprin Is Nothing = False Then
                    Return CvoOvinCaprin.Tva.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoOvinCaprinTtc As String
            Get
                If CvoOvinCaprin Is Nothing = False Then
                    Return CvoOvinCaprin.Ttc.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoOvinCaprinNombrePieces As String
            Get
                If CvoOvinCaprin Is Nothing = False Then
                    Return CvoOvinCaprin.NombrePieces.ToNumberFixedString(0)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoOvinCaprinUbe As String
            Get
                If CvoOvinCaprin Is Nothing = False Then
                    Return CvoOvinCaprin.TotalUbe.ToNumberString(2)
                End If
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property LibelleCvoEquinHT As String
            Get
                If CvoEquin Is Nothing = False Then
                    Return CvoEquin.HT.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoEquinTva As String
            Get
                If CvoEquin Is Nothing = False Then
                    Return CvoEquin.Tva.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoEquinTtc As String
            Get
                If CvoEquin Is Nothing = False Then
                    Return CvoEquin.Ttc.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoEquinNombrePieces As String
            Get
                If CvoEquin Is Nothing = False Then
                    Return CvoEquin.NombrePieces.ToNumberFixedString(0)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoEquinUbe As String
            Get
                If CvoEquin Is Nothing = False Then
                    Return CvoEquin.TotalUbe.ToNumberString(2)
                End If
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property LibelleCvoVolailleHT As String
            Get
                If CvoVolaille Is Nothing = False Then
                    Return CvoVolaille.HT.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoVolailleTva As String
            Get
                If CvoVolaille Is Nothing = False Then
                    Return CvoVolaille.Tva.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoVolailleTtc As String
            Get
                If CvoVolaille Is Nothing = False Then
                    Return CvoVolaille.Ttc.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoVolailleNombrePieces As String
            Get
                If CvoVolaille Is Nothing = False Then
                    Return CvoVolaille.NombrePieces.ToNumberFixedString(0)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoVolailleUbe As String
            Get
                If CvoVolaille Is Nothing = False Then
                    Return CvoVolaille.TotalUbe.ToNumberString(2)
                End If
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' The totals are taken as BilanCvo reports them in CvoTotal. Nothing is summed across the
        ''' species labels in this class.
        ''' </summary>
        Public ReadOnly Property LibelleCvoTotalHT As String
            Get
                If CvoTotal Is Nothing = False Then
                    Return CvoTotal.HT.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoTotalTva As String
            Get
                If CvoTotal Is Nothing = False Then
                    Return CvoTotal.Tva.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoTotalTtc As String
            Get
                If CvoTotal Is Nothing = False Then
                    Return CvoTotal.Ttc.ToCurrencyString(2)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoTotalNombrePieces As String
            Get
                If CvoTotal Is Nothing = False Then
                    Return CvoTotal.NombrePieces.ToNumberFixedString(0)
                End If
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property LibelleCvoTotalUbe As String
            Get
                If CvoTotal Is Nothing = False Then
                    Return CvoTotal.TotalUbe.ToNumberString(2)
                End If
                Return String.Empty
            End Get
        End Property
#End Region

#Region "Propriétés principales"


        ''' <summary>
        ''' Clé primaire.
        ''' </summary>
        Public ReadOnly Property IdBordereauTransDetteAtm As Integer
            Get
                ' Load rejects keys of 0 or less, so such a key never reaches ReadData through
                ' Load.
                Return CInt(DatabasePrimaryKeyValue)
            End Get
        End Property

        Public Shadows Property Organisme As Lordaren.InterServices.Objets.Organisme
            Get
                ' Shadows re-exposes the base member unchanged. Any change notification for
                ' Organisme comes from the base setter, not from this class.
                Return MyBase.Organisme
            End Get
            Set(value As Lordaren.InterServices.Objets.Organisme)
                MyBase.Organisme = value
            End Set
        End Property

        Public Shadows Property CodeOrganisme As String
            Get
                Return MyBase.CodeOrganisme
            End Get
            Set(value As String)
                MyBase.CodeOrganisme = value
            End Set
        End Property

        Public Property AnneeComptable As GallaTor.Objets.References.Annee
            Get
                Return _AnneeCompta
            End Get
            Set(value As GallaTor.Objets.References.Annee)
                ' Notifications are raised only when Equals reports a different value. Assigning
                ' the same year leaves the entity state unchanged. Description and Campagne follow
                ' the same rule.
                If Equals(_AnneeCompta, value) = False Then
                    MyBase.OnPropertyChanging(NameOf(AnneeComptable))
                    _AnneeCompta = value
                    MyBase.OnPropertyChanged(NameOf(AnneeComptable))
                End If
            End Set
        End Property

        Public ReadOnly Property Libelle As String
            Get
                ' The label needs an organisme with a comptabilité and an accounting year.
                ' Otherwise it is an empty string rather than a partial text.
                If Organisme Is Nothing = False AndAlso
                    Organisme.HasComptabilite AndAlso
                    _AnneeCompta Is Nothing = False Then
                    ' The result is the organisme id, the fixed text, then the two-digit notation
                    ' of the accounting year, formatted with the invariant culture.
                    Return "{0} - Transfert dettes ATM {1}".ToFormatInvariant(Organisme.IdOrganisme, _AnneeCompta.Notation2Chiffres)
                End If
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Date de création.
        ''' </summary>
        Public ReadOnly Property DateCreation As DateOnly
            Get
                Return _DtCreation
            End Get
        End Property
        Public ReadOnly Property DateValidation As Date
            Get
                Return _DtValidation
            End Get
        End Property
        Public ReadOnly Property HasValidation As Boolean
            Get
                ' The validation state is derived from the date field alone, with no separate flag
                ' to keep in step.
                Return _DtValidation <> Date.MinValue
            End Get
        End Property

        Public Property Description As String
            Get
                Return _Description
            End Get
            Set(value As String)
                If Equals(_Description, value) = False Then
                    MyBase.OnPropertyChanging(NameOf(Description))
                    _Description = value
                    MyBase.OnPropertyChanged(NameOf(Description))
                End If
            End Set
        End Property

        Public ReadOnly Property NumeroOrdre As Byte
            Get
                Return _NumOrdre
            End Get
        End Property
        Public ReadOnly Property LibelleNumeroOrdre As String
            Get
                ' An order number of 0, before the database numbers the slip, is shown as "N/A".
                If _NumOrdre <> 0 Then
                    Return _NumOrdre.ToNumberFixedString(3)
                End If
                Return "N/A"
            End Get
        End Property
        Public ReadOnly Property LibelleNumeroBordereauTransDetteAtmComplet As String
            Get
                ' All four parts are required: organisme, comptabilité, accounting year and a
                ' non-zero order number. If any one is missing, the whole label is "N/A".
                If Me.Organisme Is Nothing = False AndAlso
                Me.Organisme.HasComptabilite AndAlso
                _AnneeCompta Is Nothing = False AndAlso
                _NumOrdre <> 0 Then
                    ' The format is "TDATM" followed by the order label, a dash, the comptabilité
                    ' code and the two-digit year, all in invariant formatting.
                    Return "TDATM{0}-{1}{2}".ToFormatInvariant(LibelleNumeroOrdre, Me.Organisme.CodeComptabilite, _AnneeCompta.Notation2Chiffres)
                End If
                Return "N/A"
            End Get
        End Property

        Public Property Campagne As GallaTor.Objets.References.Annee
            Get
                Return _Campagne
            End Get
            Set(value As GallaTor.Objets.References.Annee)
                If Equals(_Campagne, value) = False Then
                    MyBase.OnPropertyChanging(NameOf(Campagne))
                    _Campagne = value
                    MyBase.OnPropertyChanged(NameOf(Campagne))
                End If
            End Set
        End Property

        Public ReadOnly Property EstUtilise As Boolean
            Get
                ' This is not cached: each read runs the usage stored procedure again.
                Return IsUsed(Me)
            End Get
        End Property

        Public ReadOnly Property Cotisations As BilanCvoCotisationCollection
            Get
                ' The first read loads the collection. Later reads return the cached one until
                ' _Loaded_Cotisations is cleared.
                LoadRelatedCotisations()
                Return _Cotisations
            End Get
        End Property
        Public ReadOnly Property NombreCotisations As Integer
            Get
                ' Counting also triggers the lazy load, so NombreCotisations can cause a database
                ' read.
                Return Cotisations.Count
            End Get
        End Property

        Public ReadOnly Property BilanCvo As BilanCvoBordereauTransDetteAtm
            Get
                ' A balance found in the database is returned as stored. Only CalculerTotaux asks
                ' for it to be refreshed from the slip.
                LoadRelatedBilanCvo(bRefreshBilan:=False)
                Return _BilanCvo
            End Get
        End Property

        Public ReadOnly Property Factures As FactureCollection
            Get
                LoadRelatedFactures()
                Return _Factures
            End Get
        End Property

        Public ReadOnly Property Envois As BordereauTransDetteAtmEnvoiCollection
            Get
                LoadRelatedEnvois()
                Return _Envois
            End Get
        End Property
        Public ReadOnly Property HasEnvois As Boolean
            Get
                ' Envois is never Nothing after loading, because LoadRelatedEnvois falls back to
                ' an empty collection.
                Return Me.Envois.Count > 0
            End Get
        End Property
#End Region

#Region "Gestion des éléments de la collection"

        Public Function MajElement(elts As IEnumerable(Of BilanCvoCotisation), action As ActionTransfertAtm) As Boolean

            ArgumentNullException.ThrowIfNull(elts, NameOf(elts))

            ' An undefined action or an empty sequence returns False before anything is changed or
            ' reread.
            If action = ActionTransfertAtm.NonDefini Then
                Return False
            ElseIf elts.Any = False Then
                Return False
            End If

            Dim bSucces As Boolean = True
            For Each bilanCotis As BilanCvoCotisation In elts
                ' Processing stops at the first cotisation that fails. Those handled before it
                ' stay saved, and the rereading at the end brings memory back in line with them.
                If InternalMajElement(bilanCotis, action) = False Then
                    bSucces = False
                    Exit For
                End If
            Next bilanCotis

            If bSucces Then
                'Mise à jour des totaux sur les factures
                For Each Facture As Facture In Factures
                    ' The factures linked to the slip have their totals recomputed and saved after
                    ' the cotisations change. The first failing save stops the loop.
                    Facture.RecalculTotaux()
                    If Facture.SaveToDatabase = False Then
                        bSucces = False
                        Exit For
                    End If
                Next Facture
            End If
            If bSucces Then
                ' Totals are recomputed from freshly loaded cotisations before the slip is saved,
                ' so the balance saved with it matches the database.
                CalculerTotaux()
                If MyBase.SaveToDatabase() Then
                    Return True
                End If
            End If

            'Relecture de la BD
            _Loaded_Cotisations = False
            ' On any failure the cotisations and balance are reread, so the in-memory state
            ' reflects what was actually saved before the failure.
            CalculerTotaux()
            Return False
        End Function

        Public Function MajElement(elt As BilanCvoCotisation, action As ActionTransfertAtm) As Boolean

            ArgumentNullException.ThrowIfNull(elt, NameOf(elt))

            ' An undefined action returns False at once, without the rereading done in the other
            ' failure paths.
            If action = ActionTransfertAtm.NonDefini Then
                Return False
            Else
                ' This follows the same sequence as the collection overload, for a single
                ' cotisation: update, recompute and save factures, recompute totals, then save the
                ' slip.
                If InternalMajElement(elt, action) Then
                    Dim bFacturesOk As Boolean = True
                    'Mise à jour des totaux sur les factures
                    For Each Facture As Facture In Factures
                        Facture.RecalculTotaux()
                        If Facture.SaveToDatabase = False Then
                            bFacturesOk = False
                            Exit For
                        End If
                    Next Facture
                    If bFacturesOk Then
                        CalculerTotaux()
                        If MyBase.SaveToDatabase() Then
                            Return True
                        End If
                    End If
                End If

                'Si il n'est pas possible de sauvegarder les modifs
                'Relecture de la BD
                _Loaded_Cotisations = False
                ' Rereading happens whenever either the element update or a save fails.
                CalculerTotaux()
                Return False
            End If
        End Function

        Private Function InternalMajElement(elt As BilanCvoCotisation, action As ActionTransfertAtm) As Boolean
            ArgumentNullException.ThrowIfNull(elt, NameOf(elt))

            ' Each action only acts when the cotisation is in the opposite state. For example,
            ' transferring a cotisation whose debt is already transferred returns True and saves
            ' nothing.
            Select Case action
                Case ActionTransfertAtm.TranfererAtm
                    If elt.HasDetteCvoTransfereAtm = False Then
                        'Le transfert ATM n'a pas été établi
                        'On effectue le transfert sur la cotisation
                        If elt.TransfererDetteCvoAtm(Me) = False Then
                            ' If the transfer is refused, the cotisation is not saved and the
                            ' caller stops its loop.
                            Return False
                        End If
                        If elt.SaveToDatabase = False Then
                            Return False
                        End If
                    End If
                Case ActionTransfertAtm.OterTransfertAtm
                    ' Removing the transfer is skipped for a cotisation that has none, and that
                    ' case still counts as success.
                    If elt.HasDetteCvoTransfereAtm Then
                        'On ôte le transfert sur la cotisation
                        If elt.OterTransfertDetteCvoAtm = False Then
                            Return False
                        End If
                        If elt.SaveToDatabase = False Then
                            Return False
                        End If
                    End If
                Case ActionTransfertAtm.NonDefini
                    Return False
                Case Else
                    ' Any action value outside the handled ones is treated as a failure.
                    Return False
            End Select

            Return True
        End Function

#End Region

#Region "Gestion du rechargement des éléments liés"

        Public Sub CalculerTotaux()
            'A appeler une ligne par une autre (réchargement de la BDD et recalcul !)
            _Loaded_Cotisations = False
            ' The cotisations are reloaded first because that load clears _Loaded_BilanCvo. The
            ' refresh of the balance that follows then works from current cotisations.
            LoadRelatedCotisations()
            _Loaded_BilanCvo = False
            ' Passing True makes an existing stored balance integrate the slip's changes instead
            ' of being returned as stored.
            LoadRelatedBilanCvo(bRefreshBilan:=True)
        End Sub
        Private Sub LoadRelatedCotisations()
            ' Nothing is reloaded while the flag is set. Callers force a reload by clearing the
            ' flag first.
            If _Loaded_Cotisations = True Then Return
            If _Cotisations Is Nothing = False Then
                ' The handler is removed from the old collection before it is replaced, so its
                ' later list events no longer reach this slip.
                RemoveHandler _Cotisations.ListChanged, AddressOf HandleSubCollectionsListChanged
            End If
            _Cotisations = BilanCvoCotisationCollection.Load(Me)
            AddHandler _Cotisations.ListChanged, AddressOf HandleSubCollectionsListChanged
            _Loaded_Cotisations = True
            ' Reloading the cotisations invalidates the cached balance. The next BilanCvo read
            ' loads it again.
            _Loaded_BilanCvo = False

        End Sub

        Private Sub LoadRelatedFactures()
            If _Loaded_Factures = True Then Return
            If _Factures Is Nothing = False Then
                RemoveHandler _Factures.ListChanged, AddressOf HandleSubCollectionsListChanged
            End If
            _Factures = FactureCollection.Load(Me)
            AddHandler _Factures.ListChanged, AddressOf HandleSubCollectionsListChanged
            _Loaded_Factures = True
            ' Reloading factures also invalidates the cached balance, the same way as for
            ' cotisations.
            _Loaded_BilanCvo = False

        End Sub

        Private Sub LoadRelatedBilanCvo(bRefreshBilan As Boolean)
            If _Loaded_BilanCvo = True Then Return

            ' These are the names announced around a balance reload, so bound views refresh every
            ' listed CVO property together.
            Dim lstModifs As String() = {NameOf(BilanCvo),
                                            NameOf(HasCvo),
                                            NameOf(CvoTotal),
                                            NameOf(CvoBovin),
                                            NameOf(CvoForfaitBovin),
                                            NameOf(CvoOvin),
                                            NameOf(CvoCaprin),
                                            NameOf(CvoForfaitOC),
                                            NameOf(CvoOvinCaprin),
                                            NameOf(CvoEquin),
                                            NameOf(CvoVolaille)
            }

            OnPropertyChanging(lstModifs)

            ' The balance is looked up by the slip key. When none is stored, a new one is built
            ' from the slip.
            _BilanCvo = BilanCvoBordereauTransDetteAtm.Load(Me.IdBordereauTransDetteAtm)

            If _BilanCvo Is Nothing Then
                _BilanCvo = New BilanCvoBordereauTransDetteAtm(Me)
            ElseIf bRefreshBilan Then
                _BilanCvo.IntegrerModificationBordereau(Me)
            End If

            ' The flag is set before the delete and the notifications below. Handlers that read
            ' BilanCvo then get the cached balance instead of starting another load.
            _Loaded_BilanCvo = True

            ' A balance that ends up with no CVO and is in ContentModified state is deleted rather
            ' than kept.
            If _BilanCvo.HasCvo = False And _BilanCvo.DataState = DataState.ContentModified Then
                _BilanCvo.Delete()
            End If

            ' A dirty balance is announced with the plain change notification. Otherwise the
            ' KeepDatastate variant is used.
            If _BilanCvo.IsDirty Then
                OnPropertyChanged(lstModifs)
            Else
                OnPropertyChangedWithKeepDatastate(lstModifs)
            End If
        End Sub

        Private Sub LoadRelatedEnvois()
            If _Loaded_Envois = True Then Return

            ' The change is announced before the collection is replaced, and the matching Changed
            ' call comes after the new collection is wired up.
            OnPropertyChanging(NameOf(Envois), NameOf(HasEnvois))
            If _Envois Is Nothing = False Then
                RemoveHandler _Envois.ListChanged, AddressOf HandleSubCollectionsListChanged
            End If
            _Envois = BordereauTransDetteAtmEnvoiCollection.Load(Me)
            ' The load may return Nothing. An empty instance keeps Envois and HasEnvois safe to
            ' read.
            If _Envois Is Nothing Then
                _Envois = BordereauTransDetteAtmEnvoiCollection.NewInstance
            End If
            AddHandler _Envois.ListChanged, AddressOf HandleSubCollectionsListChanged
            _Loaded_Envois = True
            OnPropertyChangedWithKeepDatastate(NameOf(Envois), NameOf(HasEnvois))

        End Sub

#End Region

        Private Sub SetDateValidation(value As Date)
            ' Both DateValidation and HasValidation are announced because they derive from the
            ' same field.
            If Equals(_DtValidation, value.Date) = False Then
                OnPropertyChanging(NameOf(DateValidation), NameOf(HasValidation))
                _DtValidation = value
                OnPropertyChanged(NameOf(DateValidation), NameOf(HasValidation))
            End If
        End Sub

        Public Sub ValiderBordereauAtm()
            ' A slip that is already validated is refused with a message, and its date is left
            ' unchanged.
            If DateValidation <> Date.MinValue Then
                UserMessage.MessageCritical("Action interdite", "Il n'est pas possible d'enregistrer la validation du bordereau ATM car celui-ci est déjà validé !")
            Else
                ' The validation date is today's date with the time part cut off.
                MajValidationBordereauATM(dtValidation:=Date.Now.Date)
            End If
        End Sub
        Public Sub OterValidationBordereauAtm()
            If DateValidation = Date.MinValue Then
                UserMessage.MessageCritical("Action interdite", "Il n'est pas possible d'ôter la validation du bordereau ATM car celui-ci n'est pas validé !")
            Else
                ' Removing validation resets the date to Date.MinValue, the "not validated"
                ' marker.
                MajValidationBordereauATM(dtValidation:=Date.MinValue)
            End If
        End Sub

        Private Sub MajValidationBordereauATM(dtValidation As Date)
            ' The steps run in this order: set the date, rebuild the cotisations and balance,
            ' save, then reload the slip from the database.
            SetDateValidation(dtValidation)
            CalculerTotaux()
            MyBase.SaveToDatabase()
            MyBase.Reload()
        End Sub

        Private Sub HandleSubCollectionsListChanged(sender As Object, e As ComponentModel.ListChangedEventArgs)
            ' The sync-processing state of the change chooses between the KeepDatastate
            ' notification and the plain one.
            Dim bProcessingMajSync As Boolean = GetElementIsProcessingMajSync(e)
            If sender Is _Cotisations Then
                If bProcessingMajSync Then
                    ' A change to the cotisation list also announces NombreCotisations, which
                    ' counts that list.
                    OnPropertyChangedWithKeepDatastate(NameOf(Cotisations), NameOf(NombreCotisations))
                Else
                    OnPropertyChanged(NameOf(Cotisations), NameOf(NombreCotisations))
                End If
            End If
            If sender Is _Factures Then
                If bProcessingMajSync Then
                    OnPropertyChangedWithKeepDatastate(NameOf(Factures))
                Else
                    OnPropertyChanged(NameOf(Factures))
                End If
            End If
            ' Envoi list changes are announced only outside sync processing. During sync they
            ' raise no notification at all.
            If sender Is _Envois AndAlso bProcessingMajSync = False Then OnPropertyChanged(NameOf(Envois))
        End Sub

#Region "Connexion à la base de données"

        Private Shared Function ReadData(idBordereauTransDetteAtm As Integer) As DataRow
            ' A new worker is created on each call. The returned row can be Nothing, which Load
            ' tests for.
            Return DirectCast(Lordaren.Data.NewInterServicesDataWorker.NewInstance(), GallaTor.Data.SqlServer.SqlServerWorker).GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_TRANSFERT_DETTE_ATM_Id",
                              New SqlParameter("@IdTransfertDetteAtm", idBordereauTransDetteAtm))
        End Function

        Public Shared Function Load(idBordereauAtm As Integer) As BordereauTransDetteAtm
            ' Keys of 0 or less return Nothing without querying the database. For example, Load(0)
            ' gives Nothing.
            If idBordereauAtm <= 0 Then Return Nothing

            Dim dRow As DataRow = ReadData(idBordereauAtm)
            If dRow Is Nothing Then
                Return Nothing
            Else
                ' A missing row also yields Nothing, so callers must check for Nothing in both
                ' cases.
                Return New BordereauTransDetteAtm(dRow, rowPosition:=1)
            End If
        End Function

        Public Shared Function IsUsed(bordTransDetteAtm As BordereauTransDetteAtm) As Boolean
            ArgumentNullException.ThrowIfNull(bordTransDetteAtm, NameOf(bordTransDetteAtm))

            ' The scalar returned by the usage procedure is tested as a count. For example, 3
            ' gives True and 0 gives False.
            Return CInt(DirectCast(Lordaren.Data.NewInterServicesDataWorker.NewInstance, GallaTor.Data.SqlServer.SqlServerWorker).ExecuteScalar(System.Data.CommandType.StoredProcedure, "dbo.sp_getUsed_FAC_TRANSFERT_DETTE_ATM",
                                 New SqlParameter("@CdTransfertDetteAtm",
                                                bordTransDetteAtm.IdBordereauTransDetteAtm
                                )
                            )) > 0
        End Function


#End Region
    End Class


End Namespace
