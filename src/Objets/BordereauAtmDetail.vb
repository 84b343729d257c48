' A BordereauAtmDetail is one yearly line of a BordereauAtm, identified by its database key and
' saved through stored procedures. Its CVO figures live in a separate BilanCvoBordereauAtmDetail
' that is not stored with the row. That bilan is loaded lazily by the BilanCvo property, rebuilt
' on demand by RefreshBilanCvo, and saved or deleted in the dependence hooks around add, modify
' and delete so the two stay in step. All the IEntityCvo members read through BilanCvo, so
' touching any of them may query the database. The two statement setters keep the statement
' object, its code and the inherited Organisme consistent, and validation refuses a second new
' detail for the same statement and year.
Imports System.Diagnostics.CodeAnalysis
Imports System.Runtime.Serialization
Imports System.Security
Imports System.Xml.Serialization

Imports Lordaren.Data
Imports GallaTor.Data.SqlServer
Imports Lordaren.Core.Objets
Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports GallaTor.UI.Core

Namespace Objets

    <Serializable> _
    Public NotInheritable Class BordereauAtmDetail
        Inherits BaseLordarenUpdatableDataEntity
        Implements ICopyable(Of BordereauAtmDetail)
        Implements IEntityCvo

#Region " Fields "

        ''' <summary>
        ''' Statement key kept in step with _BordereauATM by both statement setters; 0 means no
        ''' statement, which OnValidating refuses.
        ''' </summary>
        Private _CdBordereauATM As Integer
        Private _BordereauATM As BordereauAtm
        Private _Annee As Annee

        ' SQL PROCESSING : Les CVO afférentes au bordereau ATM-Detail ne sont pas persistés 
        ' PROGRAMMATION : Ils sont récupérés dynamiquement pour le détail ATM.
        Private _Loaded_BilanCvo As Boolean
        ''' <summary>
        ''' Only meaningful once _Loaded_BilanCvo is True; until then the BilanCvo property loads or
        ''' builds it afresh.
        ''' </summary>
        Private _BilanCvo As BilanCvoBordereauAtmDetail

#End Region ' Fields

#Region " Constructors "

        ''' <summary>
        ''' Builds a new, unsaved detail for a statement and year, copying the statement's key into
        ''' the code field; this constructor does not set Organisme.
        ''' </summary>
        Public Sub New( _
            ByVal bordAtm As BordereauAtm, _
            ByVal an As Annee _
            )
            MyBase.New( _
                RegleAutorisationEntite.CreateBy, _
                RegleAutorisationEntite.ReadBy, _
                RegleAutorisationEntite.ReadBy, _
                RegleAutorisationEntite.ReadBy)
            ArgumentNullException.ThrowIfNull(bordAtm, NameOf(bordAtm))
            ArgumentNullException.ThrowIfNull(an, NameOf(an))

            _CdBordereauATM = bordAtm.IdBordereauAtm
            _BordereauATM = bordAtm
            _Annee = an
        End Sub

        ''' <summary>
        ''' Used by Load to build an entity from the single row returned by ReadData; the row and
        ''' its position go straight to the base constructor.
        ''' </summary>
        Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            MyBase.New( _
                RegleAutorisationEntite.CreateBy, _
                RegleAutorisationEntite.ReadBy, _
                RegleAutorisationEntite.ReadBy, _
                RegleAutorisationEntite.ReadBy, _
                dRow, rowPosition)
        End Sub


#End Region ' Constructors

#Region " Serialisation "

        Private Sub New( _
            ByVal info As SerializationInfo, _
            ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        <SecurityCritical()> _
        Public Overrides Sub GetObjectData( _
            ByVal info As SerializationInfo, _
            ByVal context As StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

        ''' <summary>
        ''' Fields are written in a fixed order that InternalDeserializeOwnedData reads back in the
        ''' same order, so a field added to one method must be added at the same position in the
        ''' other. The bilan travels with its loaded flag, so a copy whose bilan was already loaded
        ''' does not query it again.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData( _
            ByVal writer As SerializationWriter, _
            ByVal context As Object)
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))

            MyBase.InternalSerializeOwnedData(writer, context)
            With writer
                .WriteOptimized(Me._CdBordereauATM)
                .WriteObject(Me._BordereauATM)
                .WriteObject(Me._Annee)
                .Write(Me._Loaded_BilanCvo)
                .WriteObject(Me._BilanCvo)
            End With
        End Sub

        ''' <summary>
        ''' Reads mirror the writes above one for one, including the optimized integer used for the
        ''' statement code.
        ''' </summary>
        Protected Overrides Sub InternalDeserializeOwnedData( _
            ByVal reader As SerializationReader, _
            ByVal context As Object)
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))

            MyBase.InternalDeserializeOwnedData(reader, context)
            With reader
                Me._CdBordereauATM = .ReadOptimizedInt32
                Me._BordereauATM = DirectCast(.ReadObject, BordereauAtm)
                Me._Annee = DirectCast(.ReadObject, Annee)
                Me._Loaded_BilanCvo = .ReadBoolean
                Me._BilanCvo = DirectCast(.ReadObject, BilanCvoBordereauAtmDetail)
            End With
        End Sub

#End Region ' Serialisation

#Region " ICopyable "

        ''' <summary>
        ''' CopyCore in the base class does the copying; the cast only narrows its result to this
        ''' type.
        ''' </summary>
        Public Overloads Function Copy() As BordereauAtmDetail Implements ICopyable(Of BordereauAtmDetail).Copy
            Return DirectCast(Me.CopyCore(), BordereauAtmDetail)
        End Function

#End Region ' ICopyable

#Region " IEntityCvo "

        ReadOnly Property TypePiece As TypeBilanCvo Implements IEntityCvo.TypePiece
            Get
                Return TypeBilanCvo.BordereauAtmDetail
            End Get
        End Property

        ReadOnly Property LibelleTypePiece As String Implements IEntityCvo.LibelleTypePiece
            Get
                Return "Detail Bordereau reversement A.T.M"
            End Get
        End Property

        ''' <summary>
        ''' Nothing yields the default DateOnly value, because a detail carries no date of its own.
        ''' </summary>
        ReadOnly Property DatePiece As DateOnly Implements IEntityCvo.DatePiece
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Example: with statement code 42 the label is "BordATM(ID:42)-" followed by the year's
        ''' own string form.
        ''' </summary>
        ReadOnly Property LibellePiece As String Implements IEntityCvo.LibellePiece
            Get
                Return "BordATM(ID:{0})-{1}".ToFormatInvariant(Me.CodeBordereauAtm, Me.Annee)
            End Get
        End Property

        ''' <summary>
        ''' Like every CVO member below, this reads BilanCvo, which loads the bilan on first access.
        ''' </summary>
        ReadOnly Property HasCvo As Boolean Implements IEntityCvo.HasCvo
            Get
                Return Me.BilanCvo.HasCvo
            End Get
        End Property

        ReadOnly Property CvoBovin As MontantCvo Implements IEntityCvo.CvoBovin
            Get
                Return Me.BilanCvo.CvoBovin
            End Get
        End Property

        ReadOnly Property CvoForfaitBovin As MontantCvo Implements IEntityCvo.CvoForfaitBovin
            Get
                Return Me.BilanCvo.CvoForfaitBovin
            End Get
        End Property

        ReadOnly Property CvoOvin As MontantCvo Implements IEntityCvo.CvoOvin
            Get
                Return Me.BilanCvo.CvoOvin
            End Get
        End Property

        ReadOnly Property CvoCaprin As MontantCvo Implements IEntityCvo.CvoCaprin
            Get
                Return Me.BilanCvo.CvoCaprin
            End Get
        End Property

        ReadOnly Property CvoOvinCaprin As MontantCvo Implements IEntityCvo.CvoOvinCaprin
            Get
                Return Me.BilanCvo.CvoOvinCaprin
            End Get
        End Property

        ReadOnly Property CvoForfaitOC As MontantCvo Implements IEntityCvo.CvoForfaitOC
            Get
                Return Me.BilanCvo.CvoForfaitOC
            End Get
        End Property

        ReadOnly Property CvoEquin As MontantCvo Implements IEntityCvo.CvoEquin
            Get
                Return Me.BilanCvo.CvoEquin
            End Get
        End Property

        ReadOnly Property CvoVolaille As MontantCvo Implements IEntityCvo.CvoVolaille
            Get
                Return Me.BilanCvo.CvoVolaille
            End Get
        End Property

        ReadOnly Property CvoTotal As MontantCvo Implements IEntityCvo.CvoTotal
            Get
                Return Me.BilanCvo.CvoTotal
            End Get
        End Property


        ReadOnly Property CvoNombreEspeces As Integer Implements IEntityCvo.CvoNombreEspeces
            Get
                Return Me.BilanCvo.CvoNombreEspeces
            End Get
        End Property

        ReadOnly Property EspeceDictionary As EspeceCvoDictionary Implements IEntityCvo.EspeceDictionary
            Get
                Return Me.BilanCvo.EspeceDictionary
            End Get
        End Property

#End Region ' IEntityCvo

#Region " DataEntity"

        ''' <summary>
        ''' Re-reads the row by the current primary key, through the same procedure that Load uses.
        ''' </summary>
        Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
            Get
                Return ReadData(Me.IdBordereauAtmDetail)
            End Get
        End Property

#End Region ' DataEntity

#Region " DataEntityCollection "

        Protected Overrides ReadOnly Property UpdateDataWorker() As GallaTor.Data.DBWorker
            Get
                Return NewInterServicesDataWorker.NewInstance()
            End Get
        End Property

#End Region ' DataEntityCollection

#Region " UpdatableDataEntity "

        ''' <summary>
        ''' Fills the entity from a database row. The key, the statement code and the year come from
        ''' the row, while the statement object is fetched through BordereauAtm.Load for every row
        ''' filled. Resetting the loaded flag makes the next BilanCvo read load the bilan again.
        ''' </summary>
        Protected Overrides Sub FillEntityFromDataRow( _
            ByVal dRow As DataRow, _
            ByVal rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))

            MyBase.SetObjectDatabasePrimaryKeyValue(CInt(dRow.Item("IDBordereauATMDetail")))

            _CdBordereauATM = CInt(dRow.Item("CdBordereauATM"))
            _BordereauATM = BordereauAtm.Load(Me._CdBordereauATM)
            ' The year is rebuilt from the text of the CdAnnee column.
            _Annee = New Annee(dRow.Item("CdAnnee").ToString)

            ' SQL PROCESSING : Les CVO afférentes aux bordereau-detail ne sont pas persistés.
            ' PROGRAMMATION : Ils sont récupérés dynamiquement.
            Me._Loaded_BilanCvo = False
        End Sub

        ''' <inheritdoc />
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            ' The procedure adds (A), updates (U) or deletes (D) the row, and gives the new key on an add.
            Dim queryResult As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_BORDEREAU_ATM_DETAIL",
                New Microsoft.Data.SqlClient.SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
                New Microsoft.Data.SqlClient.SqlParameter("@IDBordereauATMDetail", SqlDbType.Int) With {.Value = FillParameter(DatabasePrimaryKeyValue)},
                New Microsoft.Data.SqlClient.SqlParameter("@CdBordereauATM", SqlDbType.Int) With {.Value = FillParameter(_CdBordereauATM)},
                New Microsoft.Data.SqlClient.SqlParameter("@CdAnnee", SqlDbType.VarChar) With {.Value = FillParameter(_Annee.Notation2Chiffres)})
            ' Reading the procedure's result, including any new key, is left to
            ' ProcessEntityWithUpdateResults.
            Return ProcessEntityWithUpdateResults(queryResult)
        End Function

        ''' <summary>
        ''' Any bilan loaded earlier is replaced by one built from this detail. Nothing is saved
        ''' when that bilan has no CVO, and a failed save returns False before the base hook runs.
        ''' The loaded flag is not changed here, so if it is still False the next BilanCvo read
        ''' replaces this instance with one from the database.
        ''' </summary>
        Protected Overrides Function DependanceUpdateAfterAdding() As Boolean
            ' SQL PROCESSING : Les CVO afférentes aux bordereau-detail ne sont pas persistés.
            ' PROGRAMMATION : Ils sont récupérés dynamiquement.
            ' Cependant, lors de l'ajout du  BordereauAtmDetail, ils sont présent, il faut initialiser les propriétés indépendantes
            Me._BilanCvo = New BilanCvoBordereauAtmDetail(Me)
            If (Me._BilanCvo.HasCvo) Then
                If (Not Me._BilanCvo.SaveToDatabase()) Then
                    Return False
                End If
            End If
            Return MyBase.DependanceUpdateAfterAdding
        End Function

        ''' <summary>
        ''' Reading BilanCvo here loads the bilan if it is not loaded yet, so the Nothing test only
        ''' matters when the flag is set but the field is empty. The bilan is saved first only when
        ''' it is dirty and has CVO, and a failed save stops the update by returning False.
        ''' </summary>
        Protected Overrides Function DependanceUpdateBeforeModifying() As Boolean
            ' SQL PROCESSING : Les CVO afférentes aux bordereau-detail ne sont pas persistés.
            ' PROGRAMMATION : Ils sont récupérés dynamiquement.
            ' Cependant, lors de la modication du  BordereauAtmDetail, ils sont modifiés uniquement s'ils sont déjà chargés, il faut, il faut initialiser les propriétés indépendantes
            If (Me.BilanCvo IsNot Nothing) Then
                If (Me.BilanCvo.IsDirty) Then
                    If (Me.BilanCvo.HasCvo) Then
                        If (Not Me.BilanCvo.SaveToDatabase()) Then
                            Return False
                        End If
                    End If
                End If
            End If
            Return MyBase.DependanceUpdateBeforeModifying
        End Function

        ''' <summary>
        ''' Unlike the modify hook, a dirty bilan is saved here whether or not it has CVO. The bilan
        ''' itself is removed by Delete, not by this hook.
        ''' </summary>
        Protected Overrides Function DependanceUpdateBeforeDeleting() As Boolean
            ' SQL PROCESSING : Les CVO afférentes aux bordereau-detail ne sont pas persistés.
            ' PROGRAMMATION : Ils sont récupérés dynamiquement.
            ' Cependant, lors de l'ajout du  BordereauAtmDetail, ils sont présent, il faut initialiser les propriétés indépendantes
            If (Me.BilanCvo IsNot Nothing) Then
                If (Me.BilanCvo.IsDirty) Then
                    If (Not Me.BilanCvo.SaveToDatabase()) Then
                        Return False
                    End If
                End If
            End If
            Return MyBase.DependanceUpdateBeforeDeleting
        End Function

        ''' <summary>
        ''' Checks run in order and stop at the first failure, so each attempt shows one message. A
        ''' code of 0 is reported before a missing year, and the duplicate query runs only when both
        ''' are set.
        ''' </summary>
        Protected Overrides Sub OnValidating(ByVal e As ValidatingEventArgs)
            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            MyBase.OnValidating(e)

            If (Me._CdBordereauATM = 0) Then
                UserMessage.MessageWarning( _
                    Me.WarnTitleSaisieIncomplete, _
                    "Le code du bordereau ATM de ce détail ATM est obligatoire !" _
                    )
                e.Validated = False
            ElseIf (Me._Annee Is Nothing) Then
                UserMessage.MessageWarning( _
                    Me.WarnTitleSaisieIncomplete, _
                    "L'annee de ce détail ATM est obligatoire !" _
                    )
                e.Validated = False
            Else
                ' Only a new detail is checked against the database; saved details skip this
                ' query, even when their year has changed.
                If (Me.DataState = GallaTor.Objets.Core.DataState.[New]) Then
                    ' Example: if statement 12 already has a detail for this year, the existence
                    ' procedure returns a count above 0 and validation fails with the year in
                    ' four-digit form.
                    If (Me.IdExists(Me.CodeBordereauAtm, Me.Annee)) Then
                        UserMessage.MessageWarning( _
                            Me.WarnTitleSaisieNonValide, _
                            "L'année '{0}' n'est pas valide pour ce détail car elle est déjà utilisé pour le bordereau ATM n°{1} !".ToFormatInvariant(Me.Annee.Notation4Chiffres, Me.CodeBordereauAtm) _
                            )
                        e.Validated = False
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' The bilan is removed first, and reading BilanCvo may load it from the database to do so.
        ''' A bilan still in the New state was never stored, so it is skipped. If its deletion
        ''' fails, the detail is kept and False is returned.
        ''' </summary>
        Public Overrides Function Delete() As Boolean
            If (Me.BilanCvo IsNot Nothing AndAlso Me.BilanCvo.DataState <> GallaTor.Objets.Core.DataState.[New] AndAlso Not Me.BilanCvo.Delete()) Then
                Return False
            End If
            Return MyBase.Delete
        End Function

        ''' <summary>
        ''' The primary key in invariant number format serves as the entity's business identity.
        ''' </summary>
        Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
            Get
                Return Me.IdBordereauAtmDetail.ToNumberInvariantString()
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier() As String
            Get
                Return "Détail de bordereau ATM"
            End Get
        End Property

#End Region ' UpdatableDataEntity

#Region " Atm  "

        ''' <summary>
        ''' The base key value cast to Integer; it is set from IDBordereauATMDetail when the entity
        ''' is filled from a row.
        ''' </summary>
        Public ReadOnly Property IdBordereauAtmDetail() As Integer
            Get
                Return CInt(MyBase.DatabasePrimaryKeyValue)
            End Get
        End Property

        ''' <summary>
        ''' Changing the statement also updates the code and the inherited Organisme, raising one
        ''' changing/changed pair for both property names. Nothing clears the code to 0 and
        ''' Organisme to Nothing. Because Object.Equals is used, assigning the same instance raises
        ''' nothing.
        ''' </summary>
        Public Property BordereauAtm() As BordereauAtm
            Get
                Return Me._BordereauATM
            End Get
            Set(ByVal value As BordereauAtm)
                If (Not Object.Equals(Me._BordereauATM, value)) Then
                    MyBase.OnPropertyChanging("BordereauAtm", "CodeBordereauAtm")
                    Me._BordereauATM = value
                    If (value Is Nothing) Then
                        Me._CdBordereauATM = 0
                        MyBase.Organisme = Nothing
                    Else
                        Me._CdBordereauATM = value.IdBordereauAtm
                        MyBase.Organisme = Me.BordereauAtm.Organisme
                    End If
                    MyBase.OnPropertyChanged("BordereauAtm", "CodeBordereauAtm")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Setting the code loads the statement from the database and sets Organisme from it. The
        ''' code itself is stored only when a statement is found, and is reset to 0 otherwise.
        ''' </summary>
        Public Property CodeBordereauAtm() As Integer
            Get
                Return Me._CdBordereauATM
            End Get
            Set(ByVal value As Integer)
                ' The comparison is with the stored code. Example: code 5, assign 9 when no
                ' statement 9 is found: the statement and Organisme become Nothing, the code
                ' becomes 0, and the events still fire. Assigning 9 again repeats the lookup,
                ' since 0 differs from 9.
                If (Not Object.Equals(Me.CodeBordereauAtm, value)) Then
                    MyBase.OnPropertyChanging("BordereauAtm", "CodeBordereauAtm")
                    Me._BordereauATM = BordereauAtm.Load(value)
                    MyBase.Organisme = If(Me._BordereauATM Is Nothing, Nothing, Me.BordereauAtm.Organisme)
                    If (Me._BordereauATM IsNot Nothing) Then
                        Me._CdBordereauATM = value
                    Else
                        Me._CdBordereauATM = 0
                    End If
                    MyBase.OnPropertyChanged("BordereauAtm", "CodeBordereauAtm")
                End If
            End Set
        End Property

        Public Property Annee() As Annee
            Get
                Return Me._Annee
            End Get
            Set(ByVal value As Annee)
                ' Equality follows Annee's own Equals, so assigning an equal but distinct instance
                ' stores nothing and raises no events.
                If (Not Object.Equals(Me._Annee, value)) Then
                    MyBase.OnPropertyChanging("Annee")
                    Me._Annee = value
                    MyBase.OnPropertyChanged("Annee")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Each read first calls the loader. After the first load the cached instance is returned
        ''' until RefreshBilanCvo or a refill from a row clears the flag.
        ''' </summary>
        Public ReadOnly Property BilanCvo() As BilanCvoBordereauAtmDetail
            Get
                Me.LoadRelatedBilanCvo(False)

                Return Me._BilanCvo
            End Get
        End Property

        ''' <summary>
        ''' Does nothing once the flag is set, so bRefreshBilan only takes effect through
        ''' RefreshBilanCvo, which clears the flag first. The stored bilan is looked up by this
        ''' detail's key. When none exists, a new one is built from this detail. When one exists and
        ''' a refresh is asked, the detail's current values are merged into it with
        ''' IntegrerModificationDetail.
        ''' </summary>
        Private Sub LoadRelatedBilanCvo( _
            ByVal bRefreshBilan As Boolean _
            )
            If (Not Me._Loaded_BilanCvo) Then
                Dim FieldsRefreshed() As String = _
                    {"BilanCvo", _
                     "HasCvo", "CvoTotal", "CvoBovin", "CvoForfaitBovin", "CvoOvin", "CvoCaprin", "CvoForfaitOC", "CvoOvinCaprin", "CvoEquin", "CvoVolaille"}
                MyBase.OnPropertyChanging(FieldsRefreshed)

                Me._BilanCvo = BilanCvoBordereauAtmDetail.Load(Me.IdBordereauAtmDetail)
                If (Me._BilanCvo Is Nothing) Then
                    Me._BilanCvo = New BilanCvoBordereauAtmDetail(Me)
                Else
                    If (bRefreshBilan) Then
                        Me._BilanCvo.IntegrerModificationDetail(Me)
                    End If
                End If

                ' The flag is set before the change notification, so handlers that read BilanCvo
                ' get this instance instead of starting another load.
                Me._Loaded_BilanCvo = True

                ' A dirty bilan is announced with OnPropertyChanged; a clean one uses
                ' OnPropertyChangedWithKeepDatastate instead.
                If (Me._BilanCvo.IsDirty) Then
                    MyBase.OnPropertyChanged(FieldsRefreshed)
                Else
                    MyBase.OnPropertyChangedWithKeepDatastate(FieldsRefreshed)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Forces a fresh load and asks for this detail's values to be merged into the stored
        ''' bilan.
        ''' </summary>
        Public Sub RefreshBilanCvo()
            Me._Loaded_BilanCvo = False
            Me.LoadRelatedBilanCvo(True)
        End Sub

#End Region ' Atm

#Region " Shared "

        ''' <summary>
        ''' Reads one row by key; Load turns a missing row into Nothing.
        ''' </summary>
        Private Shared Function ReadData( _
            ByVal idBordereauAtmDetail As Integer _
            ) As DataRow
            Return NewInterServicesDataWorker.NewInstance.GetDataRow( _
                        CommandType.StoredProcedure, _
                        "dbo.sp_get_FAC_BORDEREAU_ATM_DETAIL", _
                        New Microsoft.Data.SqlClient.SqlParameter("IDBordereauAtmDetail", idBordereauAtmDetail) _
                        )
        End Function

        ''' <summary>
        ''' Keys of 0 or less return Nothing without querying, and a key with no row also gives
        ''' Nothing.
        ''' </summary>
        Public Shared Function Load(ByVal idBordereauAtmDetail As Integer) As BordereauAtmDetail
            If (idBordereauAtmDetail) <= 0 Then
                Return Nothing
            End If

            Dim dr As DataRow = ReadData(idBordereauAtmDetail)

            If (dr Is Nothing) Then
                Return Nothing
            End If

            Return New BordereauAtmDetail(dr, 1)
        End Function

        ''' <summary>
        ''' Rejects null arguments, then reduces to the code-based check using the statement's key.
        ''' </summary>
        Public Shared Function IdExists( _
            ByVal bordAtm As BordereauAtm, _
            ByVal an As Annee _
            ) As Boolean
            ArgumentNullException.ThrowIfNull(bordAtm, NameOf(bordAtm))
            ArgumentNullException.ThrowIfNull(an, NameOf(an))

            Return IdExists(bordAtm.IdBordereauAtm, an)
        End Function

        ''' <summary>
        ''' Returns True when the existence procedure's scalar is above 0 for this statement code
        ''' and the year's Notation2Chiffres form; the code itself is not checked for 0.
        ''' </summary>
        Public Shared Function IdExists( _
            ByVal cdBordereauAtm As Integer, _
            ByVal an As Annee _
            ) As Boolean
            ArgumentNullException.ThrowIfNull(an, NameOf(an))

            Return CInt(NewInterServicesDataWorker.NewInstance().ExecuteScalar( _
                CommandType.StoredProcedure, _
                "dbo.sp_getexists_FAC_BORDEREAU_ATM_DETAIL", _
                New Microsoft.Data.SqlClient.SqlParameter("@CdBordereauATM", cdBordereauAtm), _
                New Microsoft.Data.SqlClient.SqlParameter("@CdAnnee", an.Notation2Chiffres) _
                )) > 0
        End Function

#End Region ' Shared

    End Class ' BordereauAtmDetail

End Namespace
