' Records one sending of an ATM debt-transfer bordereau: the bordereau, held both as an object and
' as its integer code, plus the send date and the user. An entity comes either from the public
' constructor or from Load, which reads one row by id through a stored procedure; ReloadDataRow
' uses the same read. Saving passes a mode letter and the four values to a single action
' procedure. OnValidating checks the required fields and then, for new entities only, asks the
' database whether a send already exists for the same bordereau and date. The two bordereau
' setters keep the object, its code and Organisme in step, and the fast serializer writes and
' reads the fields in a fixed order.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Data
Imports Microsoft.Data.SqlClient
Imports Lordaren.Core.Objets
Imports Lordaren.InterServices.Objets
Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core

Namespace Objets

  ''' <summary>Un envoi des bordereaux des transferts de dette ATM</summary>
  <Serializable()>
  Public NotInheritable Class BordereauTransDetteAtmEnvoi
    Inherits BaseLordarenUpdatableDataEntity
    Implements ICopyable(Of BordereauTransDetteAtmEnvoi)

    ''' <summary>
    ''' Kept next to _BordereauTransDetteATM and sent to the database on save; 0 means no bordereau,
    ''' which OnValidating rejects.
    ''' </summary>
    Private _CdBordereauTransDetteATM As Integer
    Private _BordereauTransDetteATM As BordereauTransDetteAtm
    ''' <summary>
    ''' The Date default counts as missing, both in the public constructor and in OnValidating.
    ''' </summary>
    Private _DtEnvoi As Date
    Private _UserEnvoi As String

#Region " Ctors - New "
    ''' <summary>Constructeur pour le new</summary>
    Public Sub New(ByVal bordTransDetteAtm As BordereauTransDetteAtm, ByVal dtEnvoi As Date, ByVal userEnvoi As String)
      MyBase.New(RegleAutorisationEntite.ProtegeeInit, RegleAutorisationEntite.Protegee, RegleAutorisationEntite.Protegee, RegleAutorisationEntite.Protegee)
      If bordTransDetteAtm Is Nothing Then Throw New ArgumentNullException("bordTransDetteAtm")
      ' For a Date, Nothing is the type's default value, so this rejects an unset date, not a null
      ' reference.
      If dtEnvoi = Nothing Then Throw New ArgumentNullException("dtEnvoi")
      ' Only Nothing is refused here; an empty string gets past the constructor and is rejected by
      ' OnValidating later.
      If userEnvoi Is Nothing Then Throw New ArgumentNullException("userEnvoi")
      _CdBordereauTransDetteATM = bordTransDetteAtm.IdBordereauTransDetteAtm
      _BordereauTransDetteATM = bordTransDetteAtm
      _DtEnvoi = dtEnvoi
      _UserEnvoi = userEnvoi
    End Sub
    ''' <summary>Constructeur pour un simple Load</summary>
    Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
      ' Uses the same authorization rules as the public constructor; no field is set here, because
      ' the row and its position go to the base constructor.
      MyBase.New(RegleAutorisationEntite.ProtegeeInit, RegleAutorisationEntite.Protegee, RegleAutorisationEntite.Protegee, RegleAutorisationEntite.Protegee, dRow, rowPosition)
      ' Pas de code autre
    End Sub

#End Region

#Region " Sérialisation - ré-écriture des containers de données "

    ''' <summary>
    ''' No field is assigned here; everything is left to the base constructor.
    ''' </summary>
    Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
      MyBase.New(info, context)
      ' Création "vide"
    End Sub

    <System.Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
      ' assure la ré-écriture de la fonction dans notre class
      ' et garantit que les conditions requises par le framework sont remplis
      MyBase.GetObjectData(info, context)
    End Sub

    ''' <summary>Ecriture des champs privés de la classe</summary>
    Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As GallaTor.FastSerializer.SerializationWriter, ByVal context As Object)
      If writer Is Nothing Then Throw New ArgumentNullException("writer")
      ' Base data is written first, and the four fields below must stay in exactly the order
      ' InternalDeserializeOwnedData reads them (integer, object, date, string), or every later
      ' value lands in the wrong field.
      MyBase.InternalSerializeOwnedData(writer, context)
      With writer
        .WriteOptimized(_CdBordereauTransDetteATM)
        .WriteObject(_BordereauTransDetteATM)
        .WriteOptimized(_DtEnvoi)
        .WriteOptimized(_UserEnvoi)
      End With
    End Sub
    ''' <summary>Lecture des champs privés de la classe</summary>
    Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As GallaTor.FastSerializer.SerializationReader, ByVal context As Object)
      If reader Is Nothing Then Throw New ArgumentNullException("reader")
      ' Mirrors InternalSerializeOwnedData: base data first, then the same four fields in the same
      ' order, each with the matching typed read.
      MyBase.InternalDeserializeOwnedData(reader, context)
      With reader
        _CdBordereauTransDetteATM = .ReadOptimizedInt32()
        ' ReadObject returns Object, so this cast throws if the stream holds another type at this
        ' position.
        _BordereauTransDetteATM = CType(.ReadObject(), BordereauTransDetteAtm)
        _DtEnvoi = .ReadOptimizedDateTime()
        _UserEnvoi = .ReadOptimizedString()
      End With
    End Sub

#End Region

#Region " Opérations supportées id.BaseTypeCrud "
    ''' <summary>Demande une copie réelle de cet objet</summary>
    Public Function Copy() As BordereauTransDetteAtmEnvoi Implements ICopyable(Of BordereauTransDetteAtmEnvoi).Copy
      ' DirectCast throws if CopyCore returns anything other than this type.
      Return DirectCast(CopyCore(), BordereauTransDetteAtmEnvoi)
    End Function
#End Region

#Region " Opérations supportées "
    ''' <summary>Retourne une source des données acutelles</summary>
    Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
      Get
        ' Rereads the stored row by the current primary key, through the same procedure as Load.
        Return ReadData(IdBordereauTransDetteAtmEnvoi)
      End Get
    End Property
#End Region

#Region " Cet objet fonctionne avec une collection d'entité "
    Protected Overrides ReadOnly Property UpdateDataWorker() As GallaTor.Data.DBWorker
      Get
        ' Creates a new worker on each access.
        Return Lordaren.Data.NewInterServicesDataWorker.NewInstance()
      End Get
    End Property
#End Region

#Region " BaseEntity Factory Members implémentés "
    ''' <summary>Charge l'objet vers une source de données en mémoire</summary>
    Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As System.Data.DataRow, ByVal rowPosition As Integer)
      If dRow Is Nothing Then Throw New ArgumentNullException("dRow")

      ' The primary key comes from IDBordTransDetteATMEnvoi; this CInt and the conversions below
      ' throw if a column holds DBNull.
      SetObjectDatabasePrimaryKeyValue(CInt(dRow.Item("IDBordTransDetteATMEnvoi")))

      _CdBordereauTransDetteATM = CInt(dRow.Item("CdTransfertDetteAtm"))
      ' Each filled row triggers a separate Load of its bordereau, so loading many sends costs one
      ' extra read per row.
      _BordereauTransDetteATM = BordereauTransDetteAtm.Load(_CdBordereauTransDetteATM)
      _DtEnvoi = CDate(dRow.Item("DtEnvoi"))
      ' ToString turns DBNull into an empty string, which OnValidating would later reject.
      _UserEnvoi = dRow.Item("UserEnvoi").ToString()

    End Sub

    ''' <inheritdoc />
    Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
        ' The procedure adds (A), updates (U) or deletes (D) the row, and gives the new key on an add.
        Dim queryResult As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_TRANSFERT_DETTE_ATM_ENVOI",
            New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
            New SqlParameter("@IDBordTransDetteATMEnvoi", SqlDbType.Int) With {.Value = FillParameter(DatabasePrimaryKeyValue)},
            New SqlParameter("@CdTransfertDetteAtm", SqlDbType.Int) With {.Value = FillParameter(_CdBordereauTransDetteATM)},
            New SqlParameter("@DtEnvoi", SqlDbType.DateTime) With {.Value = FillParameter(_DtEnvoi)},
            New SqlParameter("@UserEnvoi", SqlDbType.VarChar) With {.Value = FillParameter(_UserEnvoi)})
        ' Returns whatever ProcessEntityWithUpdateResults makes of the procedure's result; the
        ' parameter names match the columns FillEntityFromDataRow reads.
        Return ProcessEntityWithUpdateResults(queryResult)
    End Function

#End Region

#Region " Validation "
    ''' <summary>Fonction boolean qui exécute la véritable logique de validation</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Security", "CA2123:OverrideLinkDemandsShouldBeIdenticalToBase")> _
    Protected Overrides Sub OnValidating(ByVal e As ValidatingEventArgs)
      If e Is Nothing Then Throw New ArgumentNullException("e")
      ' Base checks run first. The checks below only ever set Validated to False and stop at the
      ' first failure, so the user sees one warning per attempt.
      MyBase.OnValidating(e)

      ' The two bordereau setters leave the code at 0 when the bordereau is cleared or its id
      ' cannot be loaded.
      If _CdBordereauTransDetteATM = 0 Then
        UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le code du bordereau transfert ATM de cet envoi ATM est obligatoire !")
        e.Validated = False
        Exit Sub
      End If

      ' Catches the Date default, for example on an entity whose date was never set through
      ' DateEnvoi.
      If _DtEnvoi = Nothing Then
        UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date de cet envoi ATM est obligatoire !")
        e.Validated = False
        Exit Sub
      End If

      ' Contrôle sans requête sql
      If String.IsNullOrEmpty(_UserEnvoi) Then
        ' Refuses both Nothing and an empty string, such as one read from a DBNull column.
        UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'utilisateur de cet envoi ATM est obligatoire !")
        e.Validated = False
        Exit Sub
      End If

      'Validation avec accès Sql (lent mais sur)

      ' Ok aucun champ obligatoire n'est laissé vide
      ' Test l'existence de la clef
      If DataState = DataState.Inserted AndAlso BordereauTransDetteAtmEnvoi.IdExists(CodeBordereauTransDetteAtm, DateEnvoi) Then
        ' Reached only for inserted entities, and only when IdExists finds the pair. The database
        ' query runs after every field check has passed; entities in other states skip it.
        UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La date '{0}' n'est pas valide pour cet envoi car elle est déjà utilisé pour le bordereau transfert ATM n°{1} !".ToFormatInvariant(DateEnvoi, CodeBordereauTransDetteAtm))
        e.Validated = False
        Exit Sub
      End If

    End Sub

#End Region

#Region " Identité "

    Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
      Get
        ' Returns the primary key formatted as an invariant number string.
        Return IdBordereauTransDetteAtmEnvoi.ToNumberInvariantString()
      End Get
    End Property

    Public Overrides ReadOnly Property TypeEntiteMetier() As String
      Get
        Return "Envoi de bordereau Transfert dette ATM"
      End Get
    End Property

    Public ReadOnly Property IdBordereauTransDetteAtmEnvoi() As Integer
      Get
        ' Converts the base primary key value with CInt.
        Return CInt(DatabasePrimaryKeyValue)
      End Get
    End Property

    Public Property BordereauTransDetteAtm() As BordereauTransDetteAtm
      Get
        Return _BordereauTransDetteATM
      End Get
      Set(ByVal value As BordereauTransDetteAtm)
        ' Object.Equals uses the bordereau's own Equals when it overrides one; an equal value
        ' raises no events.
        If Not Object.Equals(_BordereauTransDetteATM, value) Then
          ' Both names are announced because this setter also changes the code, and it updates
          ' Organisme too.
          OnPropertyChanging("BordereauTransDetteAtm", "CodeBordereauTransDetteAtm")
          _BordereauTransDetteATM = value
          ' Clearing the bordereau zeroes the code and clears Organisme, so the entity fails
          ' OnValidating until a bordereau is set again.
          If value Is Nothing Then
            _CdBordereauTransDetteATM = 0
            Organisme = Nothing
          Else
            _CdBordereauTransDetteATM = value.IdBordereauTransDetteAtm
            ' Organisme follows the newly set bordereau.
            Organisme = BordereauTransDetteAtm.Organisme
          End If
          OnPropertyChanged("BordereauTransDetteAtm", "CodeBordereauTransDetteAtm")
        End If
      End Set
    End Property

    Public Property CodeBordereauTransDetteAtm() As Integer
      Get
        Return _CdBordereauTransDetteATM
      End Get
      Set(ByVal value As Integer)
        ' Object.Equals on two boxed Integers compares their values, so setting the same code does
        ' nothing and triggers no reload.
        If Not Object.Equals(_CdBordereauTransDetteATM, value) Then
          OnPropertyChanging("BordereauTransDetteAtm", "CodeBordereauTransDetteAtm")
          ' The object is loaded first and the code written last, so the code shows whether the
          ' load worked: setting 42 when Load returns Nothing leaves the code at 0 and Organisme
          ' cleared, not 42.
          _BordereauTransDetteATM = BordereauTransDetteAtm.Load(value)
          Organisme = If(_BordereauTransDetteATM Is Nothing, Nothing, BordereauTransDetteAtm.Organisme)
          _CdBordereauTransDetteATM = If(_BordereauTransDetteATM Is Nothing, 0, value)
          OnPropertyChanged("BordereauTransDetteAtm", "CodeBordereauTransDetteAtm")
        End If
      End Set
    End Property

    Public Property DateEnvoi() As Date
      Get
        Return _DtEnvoi
      End Get
      Set(ByVal value As Date)
        ' No range check is made here; a default Date is accepted and only rejected by
        ' OnValidating.
        If Not Object.Equals(_DtEnvoi, value) Then
          OnPropertyChanging("DateEnvoi")
          _DtEnvoi = value
          OnPropertyChanged("DateEnvoi")
        End If
      End Set
    End Property

    Public Property UserEnvoi() As String
      Get
        Return _UserEnvoi
      End Get
      Set(ByVal value As String)
        ' Any string is stored, Nothing included; OnValidating later rejects Nothing or an empty
        ' string.
        If Not Object.Equals(_UserEnvoi, value) Then
          OnPropertyChanging("UserEnvoi")
          _UserEnvoi = value
          OnPropertyChanged("UserEnvoi")
        End If
      End Set
    End Property

#End Region

#Region " Méthodes d'accès aux données "
    ''' <summary>Lit les données depuis la base de données</summary>
    Private Shared Function ReadData(ByVal idBordereauTransDetteAtmEnvoi As Integer) As DataRow
      ' Both Load and ReloadDataRow read through this; Load treats a Nothing result as not found.
      Return Lordaren.Data.NewInterServicesDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_TRANSFERT_DETTE_ATM_ENVOI",
                                  New SqlParameter("IDBordTransDetteATMEnvoi", idBordereauTransDetteAtmEnvoi))
    End Function

    ''' <summary>Charge les données d'un envoi de bordereau des transferts de dette ATM</summary>
    Public Shared Function Load(ByVal idBordereauTransDetteAtmEnvoi As Integer) As BordereauTransDetteAtmEnvoi
      ' Ids of zero or below return Nothing without querying the database.
      If idBordereauTransDetteAtmEnvoi <= 0 Then Return Nothing

      Dim dRow As DataRow = ReadData(idBordereauTransDetteAtmEnvoi)
      If dRow Is Nothing Then Return Nothing
      Return New BordereauTransDetteAtmEnvoi(dRow, 1) ' qui correspond à une ligne exactement
    End Function

    ''' <summary>Indique si un envoi de bordereau de transfert de dette ATM dont on fournit un bordereau d'exists déjà</summary>
    ''' <param name="bordTransDetteAtm">Le bordereau des transferts de dette ATM à tester</param>
    ''' <param name="dtEnvoi">La date d'envoi à tester</param>
    Public Shared Function IdExists(ByVal bordTransDetteAtm As BordereauTransDetteAtm, ByVal dtEnvoi As Date) As Boolean
      If bordTransDetteAtm Is Nothing Then Throw New ArgumentNullException("bordTransDetteAtm")
      If dtEnvoi = Nothing Then Throw New ArgumentNullException("dtEnvoi")
      ' Checks the arguments, then delegates with the bordereau's id.
      Return IdExists(bordTransDetteAtm.IdBordereauTransDetteAtm, dtEnvoi)
    End Function

    ''' <summary>Indique si un envoi de bordereau de transfert de dette ATM dont on fournit un code de bordereau exists déjà</summary>
    ''' <param name="cdBordereauTransDetteAtm">Le code du bordereau des transferts de dette ATM à tester</param>
    ''' <param name="dtEnvoi">La date d'envoi à tester</param>
    Public Shared Function IdExists(ByVal cdBordereauTransDetteAtm As Integer, ByVal dtEnvoi As Date) As Boolean
      If dtEnvoi = Nothing Then Throw New ArgumentNullException("dtEnvoi")
      ' Converts the procedure's scalar with CInt, and any value above 0 means a send already
      ' exists for that bordereau code and date; for example, 1 gives True and 0 gives False.
      Return CInt(Lordaren.Data.NewInterServicesDataWorker.NewInstance.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getexists_FAC_TRANSFERT_DETTE_ATM_ENVOI",
                                                  New SqlParameter("@CdTransfertDetteAtm", cdBordereauTransDetteAtm),
                                                  New SqlParameter("@DtEnvoi", dtEnvoi))) > 0

    End Function

#End Region

  End Class

End Namespace
