' Models one numbered version of a Compta list for a contribution type, with its edit date, the
' user who made it, and a comment, plus a collection of the versions of one type. A new version
' takes the next number after the current maximum read from the database, and only the version
' whose number equals that maximum may be deleted. Rows are read by id or by type and number
' through stored procedures, and saved through an action procedure driven by a one-letter mode.
' The related TypeCotisation is not cached: each read calls GetTypeCotisation, and EstDernier
' queries the maximum again each time.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Runtime.Serialization
Imports GallaTor
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core
Imports Lordaren.Data
Imports Lordaren.Core
Imports Lordaren.Core.Data
Imports Lordaren.Core.Objets
Imports Lordaren.InterServices.Objets
Imports Microsoft.Data.SqlClient

Namespace Objets

  ''' <summary>
  ''' Représente une version du contenu d'une liste Compta
  ''' </summary>
  <Serializable>
  Public NotInheritable Class VersionListeCompta
    Inherits Core.Objets.BaseLordarenUpdatableDataEntity
    Implements ICopyable(Of VersionListeCompta)

    ''' <summary>
    ''' All four authorization rules are Editer. The organisme is copied from the type, and the
    ''' version number is computed here, when the object is built, not when it is saved. For
    ''' example, a stored maximum of 3 gives number 4, and an empty history (maximum 0) gives 1.
    ''' When the maximum is already 255, CByte(256) throws OverflowException.
    ''' </summary>
    Public Sub New(ByVal typeCotis As TypeCotisation)
      MyBase.New(RegleAutorisationEntite.Editer,
                 RegleAutorisationEntite.Editer,
                 RegleAutorisationEntite.Editer,
                 RegleAutorisationEntite.Editer)

      ArgumentNullException.ThrowIfNull(typeCotis, NameOf(typeCotis))

      ' Stores the current user's short name, passed through ToTruncated(10) and uppercased with
      ' the invariant culture, next to the creation time and an empty comment.
      _Utilisateur = MyClass.CurrentUser.NomCourt.ToTruncated(10).ToUpperInvariant()
      _DtEditVersion = DateTime.Now
      _Commentaire = String.Empty

      MyBase.Organisme = typeCotis.Organisme
      _NumVersion = CByte(VersionListeCompta.GetMaxNumVersion(typeCotis) + 1)
      _CdTypeCotisation = typeCotis.IdTypeCotisation

    End Sub

    ''' <summary>
    ''' Load builds instances through this constructor, always with row position 1.
    ''' </summary>
    Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
      MyBase.New(RegleAutorisationEntite.Editer,
                 RegleAutorisationEntite.Editer,
                 RegleAutorisationEntite.Editer,
                 RegleAutorisationEntite.Editer,
                 dRow, rowPosition)
    End Sub

    Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
      MyBase.New(info, context)
    End Sub

#Region "Evènements"


#End Region

#Region "Serialisation"
    <Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)

      ' J'appelle explicitement la méthode parente.
      MyBase.GetObjectData(info, context)

    End Sub

    ''' <summary>
    ''' The write order and calls must mirror InternalDeserializeOwnedData. NumVersion uses plain
    ''' Write and is read back with ReadByte, while the other fields use the optimized forms.
    ''' </summary>
    Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As SerializationWriter, ByVal context As Object)

      ArgumentNullException.ThrowIfNull(writer, NameOf(writer))

      ' J'appelle explicitement la méthode parente.
      MyBase.InternalSerializeOwnedData(writer, context)

      writer.WriteOptimized(_CdTypeCotisation)
      writer.Write(_NumVersion)
      writer.WriteOptimized(_DtEditVersion)
      writer.WriteOptimized(_Utilisateur)
      writer.WriteOptimized(_Commentaire)

    End Sub

    Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As SerializationReader, ByVal context As Object)

      ArgumentNullException.ThrowIfNull(reader, NameOf(reader))

      ' J'appelle explicitement la méthode parente.
      MyBase.InternalDeserializeOwnedData(reader, context)

      With reader
        _CdTypeCotisation = .ReadOptimizedInt32()
        _NumVersion = .ReadByte()
        _DtEditVersion = .ReadOptimizedDateTime()
        _Utilisateur = .ReadOptimizedString()
        _Commentaire = .ReadOptimizedString()
      End With

    End Sub

#End Region

#Region "ICopyable"
    Public Shadows Function Copy() As VersionListeCompta Implements ICopyable(Of VersionListeCompta).Copy
      Return DirectCast(MyBase.CopyCore(), VersionListeCompta)
    End Function
#End Region


#Region "Implémentation BaseLordarenUpdatableDataEntity"
    Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
      Get
        Return VersionListeCompta.ReadData(Me.IdVersion)
      End Get
    End Property

    Protected Overrides ReadOnly Property UpdateDataWorker As DBWorker
      Get
        Return NewInterServicesDataWorker.NewInstance()
      End Get
    End Property

    ''' <summary>
    ''' The organisme is set through the CodeOrganisme property, which forwards to the base. CByte
    ''' and CDate throw on DBNull, and CByte also throws on values above 255. Only Commentaire
    ''' accepts DBNull, which is mapped to an empty string.
    ''' </summary>
    Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)

      ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))

      MyBase.SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdVersion")))

      _CdTypeCotisation = CInt(dRow("CdTypeCotisation"))
      CodeOrganisme = dRow("CdOrganisme").ToString()
      _NumVersion = CByte(dRow("NumVersion"))
      _DtEditVersion = CDate(dRow("DtEditVersion"))
      _Utilisateur = dRow("Utilisateur").ToString()
      _Commentaire = If(dRow.IsNull("Commentaire"), String.Empty, dRow("Commentaire").ToString())

    End Sub

    ''' <inheritdoc />
    Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
        ' The procedure adds (A), updates (U) or deletes (D) the row, and gives the new key on an add.
        Dim queryResult As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_VERSION_LISTE_COMPTA",
            New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
            New SqlParameter("@IdVersion", SqlDbType.Int) With {.Value = FillParameter(DatabasePrimaryKeyValue)},
            New SqlParameter("@CdTypeCotisation", SqlDbType.Int) With {.Value = FillParameter(_CdTypeCotisation)},
            New SqlParameter("@CdOrganisme", SqlDbType.VarChar) With {.Value = FillParameter(CodeOrganisme)},
            New SqlParameter("@NumVersion", SqlDbType.TinyInt) With {.Value = FillParameter(_NumVersion)},
            New SqlParameter("@DtEditVersion", SqlDbType.DateTime) With {.Value = FillParameter(_DtEditVersion)},
            New SqlParameter("@Utilisateur", SqlDbType.VarChar) With {.Value = FillParameter(_Utilisateur)},
            New SqlParameter("@Commentaire", SqlDbType.VarChar) With {.Value = FillParameter(_Commentaire)})
        Return ProcessEntityWithUpdateResults(queryResult)
    End Function

    ''' <summary>
    ''' The base validation runs first; after that, each failed check shows one warning, clears
    ''' Validated and stops. The TypeCotisation check queries the database on every run.
    ''' </summary>
    Protected Overrides Sub OnValidating(ByVal e As ValidatingEventArgs)

      ArgumentNullException.ThrowIfNull(e, NameOf(e))

      MyBase.OnValidating(e)

      If Me.TypeCotisation Is Nothing Then
        UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de la cotisation n'est pas défini !")
        e.Validated = False
        Exit Sub
      End If

      ' Unlike the detail entity's string check, a user name made only of spaces is rejected here.
      If String.IsNullOrWhiteSpace(_Utilisateur) Then
        UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'utilisateur qui a créé cette liste est obligatoire !")
        e.Validated = False
        Exit Sub
      End If

      ' 0 means "no version": GetMaxNumVersion returns 0 when none exist, and LoadLast treats 0
      ' the same way, so a stored version must be numbered from 1.
      If _NumVersion = 0 Then
        UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le numéro de version pour cette liste est obligatoire !")
        e.Validated = False
        Exit Sub
      End If

      ' Nothing compares as the default Date value, DateTime.MinValue, so this catches a date that
      ' was never set.
      If _DtEditVersion = Nothing Then
        UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date d'édition pour cette liste est obligatoire !")
        e.Validated = False
        Exit Sub
      End If

    End Sub

    ''' <summary>
    ''' Example: with versions 1, 2 and 3 stored, deleting 2 shows the critical message and returns
    ''' False, while deleting 3 goes to the base Delete, after which 2 becomes deletable. If
    ''' TypeCotisation is Nothing, EstDernier is False and deletion is always refused.
    ''' </summary>
    Public Overrides Function Delete() As Boolean

      If Not Me.EstDernier Then
        UserMessage.MessageCritical(WarnTitleSuppressionImpossible,
                                    "La version '{0}' de la liste pour le type de cotisation n°{1} ne peut être supprimée car ce n'est pas la dernière version de cette campagne !",
                                    _NumVersion, _CdTypeCotisation)
        Return False
      Else
        Return MyBase.Delete()
      End If

    End Function

    Public Overrides ReadOnly Property IdentiteEntiteMetier As String
      Get
        ' The identity is the primary key formatted with the invariant culture.
        Return Me.IdVersion.ToNumberInvariantString()
      End Get
    End Property

    Public Overrides ReadOnly Property TypeEntiteMetier As String
      Get
        Return "Version d'une liste compta."
      End Get
    End Property

#End Region

#Region "Propriétés"
    Private _CdTypeCotisation As Integer
    Private _NumVersion As Byte
    Private _DtEditVersion As Date
    Private _Utilisateur As String
    Private _Commentaire As String

    Public ReadOnly Property IdVersion() As Integer
      Get
        Return CInt(MyBase.DatabasePrimaryKeyValue)
      End Get
    End Property

    ''' <summary>
    ''' Both shadowing properties simply forward to the base members; FillEntityFromDataRow relies
    ''' on the CodeOrganisme setter.
    ''' </summary>
    Public Shadows Property Organisme() As Organisme
      Get
        Return MyBase.Organisme
      End Get
      Set(value As Organisme)
        MyBase.Organisme = value
      End Set
    End Property

    Public Shadows Property CodeOrganisme() As String
      Get
        Return MyBase.CodeOrganisme
      End Get
      Set(value As String)
        MyBase.CodeOrganisme = value
      End Set
    End Property

    ''' <summary>
    ''' The code and the version number have no setters; they are fixed by the constructor, a row
    ''' load or deserialization.
    ''' </summary>
    Public ReadOnly Property CodeTypeCotisation() As Integer
      Get
        Return _CdTypeCotisation
      End Get
    End Property

    Public ReadOnly Property NumeroVersion() As Byte
      Get
        Return _NumVersion
      End Get
    End Property

    Public Property DateEditionVersion() As Date
      Get
        Return _DtEditVersion
      End Get
      Set(value As Date)
        ' Object.Equals compares the boxed Date values, so the change events fire only when the
        ' value really differs.
        If Not Object.Equals(_DtEditVersion, value) Then
          MyBase.OnPropertyChanging("DateEditionVersion")
          _DtEditVersion = value
          MyBase.OnPropertyChanged("DateEditionVersion")
        End If
      End Set
    End Property

    Public ReadOnly Property Utilisateur() As String
      Get
        Return _Utilisateur
      End Get
    End Property

    Public Property Commentaire() As String
      Get
        Return _Commentaire
      End Get
      Set(value As String)
        If Not Object.Equals(_Commentaire, value) Then
          MyBase.OnPropertyChanging("Commentaire")
          _Commentaire = value
          MyBase.OnPropertyChanged("Commentaire")
        End If
      End Set
    End Property

    ''' <summary>
    ''' The comparison is made against the maximum currently in the database. For example, with a
    ''' stored maximum of 3, a new unsaved instance numbered 4 gives 4 ≠ 3, so False, until it has
    ''' been saved.
    ''' </summary>
    Public ReadOnly Property EstDernier() As Boolean
      Get
        If Me.TypeCotisation Is Nothing Then
          Return False
        Else
          Dim maxNumVersion As Byte = VersionListeCompta.GetMaxNumVersion(Me.TypeCotisation)
          Return _NumVersion = maxNumVersion
        End If
      End Get
    End Property

    Public ReadOnly Property TypeCotisation() As TypeCotisation
      Get
        ' No cache: every read runs GetTypeCotisation. LibelleTypeCotisation therefore reads it
        ' once into a local variable.
        Return TypeCotisation.GetTypeCotisation(_CdTypeCotisation)
      End Get
    End Property
    Public ReadOnly Property LibelleTypeCotisation() As String
      Get
        Dim type As TypeCotisation = Me.TypeCotisation
        If type Is Nothing Then
          Return String.Empty
        Else
          Return type.Libelle
        End If

      End Get
    End Property

#End Region

#Region "Méthodes publiques partagées"

    ''' <summary>
    ''' Casts the worker to SqlServerWorker; CType throws InvalidCastException if it is another kind
    ''' of DBWorker.
    ''' </summary>
    Private Shared Function ReadData(ByVal idVersion As Integer) As System.Data.DataRow
      Return CType(NewInterServicesDataWorker.NewInstance(), SqlServerWorker).GetDataRow(CommandType.StoredProcedure,
                                                                                         "dbo.sp_get_FAC_VERSION_LISTE_COMPTA",
                                                                                         New SqlParameter("@IdVersion", idVersion))
    End Function

    ''' <summary>
    ''' Returns Nothing when no row matches the id.
    ''' </summary>
    Public Shared Function Load(ByVal idVersion As Integer) As VersionListeCompta
      Dim dRow As DataRow = VersionListeCompta.ReadData(idVersion)
      If dRow Is Nothing Then
        Load = Nothing
      Else
        Load = New VersionListeCompta(dRow, 1)
      End If
    End Function

    ''' <summary>
    ''' Looks up the version by the pair of type and number instead of by id. A Nothing type throws,
    ''' and a missing pair returns Nothing.
    ''' </summary>
    Public Shared Function Load(ByVal typeCotis As TypeCotisation, ByVal numVersion As Byte) As VersionListeCompta

      ArgumentNullException.ThrowIfNull(typeCotis, NameOf(typeCotis))

      Dim dRow As DataRow = CType(NewInterServicesDataWorker.NewInstance(), SqlServerWorker).GetDataRow(CommandType.StoredProcedure,
                                                                                                        "dbo.sp_get_FAC_VERSION_LISTE_COMPTA_TypeCotisationVersion",
                                                                                                        New SqlParameter("@CdTypeCotisation", typeCotis.IdTypeCotisation),
                                                                                                        New SqlParameter("@NumVersion", numVersion))

      If dRow Is Nothing Then
        Load = Nothing
      Else
        Load = New VersionListeCompta(dRow, 1)
      End If

    End Function

    Public Shared Function GetMaxNumVersion(ByVal typeCotis As TypeCotisation) As Byte

      ArgumentNullException.ThrowIfNull(typeCotis, NameOf(typeCotis))

      Dim result As Object = CType(NewInterServicesDataWorker.NewInstance(), SqlServerWorker).ExecuteScalar(CommandType.StoredProcedure,
                                                                                                            "dbo.sp_getmax_FAC_VERSION_LISTE_COMPTA",
                                                                                                            New SqlParameter("@CdTypeCotisation", typeCotis.IdTypeCotisation))

      ' When nothing or DBNull comes back (no versions), the result is 0. Any other scalar is
      ' converted with CByte, which throws if it lies outside 0 to 255.
      GetMaxNumVersion = CByte(If(result Is Nothing OrElse result Is DBNull.Value, 0, result))

    End Function

    ''' <summary>
    ''' Two database round trips: the maximum, then the row itself. A maximum of 0 returns Nothing
    ''' without running the second query.
    ''' </summary>
    Public Shared Function LoadLast(ByVal typeCotis As TypeCotisation) As VersionListeCompta

      ArgumentNullException.ThrowIfNull(typeCotis, NameOf(typeCotis))

      Dim maxNumVersion As Byte = VersionListeCompta.GetMaxNumVersion(typeCotis)
      If maxNumVersion = 0 Then
        LoadLast = Nothing
      Else
        LoadLast = VersionListeCompta.Load(typeCotis, maxNumVersion)
      End If

    End Function

#End Region

  End Class


  ''' <summary>
  ''' Collection de versions de listes Compta
  ''' </summary>
  <Serializable>
  Public NotInheritable Class VersionListeComptaCollection
    Inherits BaseUpdatableDataEntityCollection(Of VersionListeCompta)

#Region "Constructeurs"
    ''' <summary>
    ''' Private so that instances are created only through NewInstance and Load.
    ''' </summary>
    Private Sub New()
      MyBase.New()
    End Sub

    Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
      Get
        Return NewInterServicesDataWorker.NewInstance()
      End Get
    End Property

    Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
      MyBase.New(info, context)
    End Sub
#End Region

#Region "Serialisation"
    <System.Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)

      ' J'appelle explicitement la méthode parente.
      MyBase.GetObjectData(info, context)


    End Sub

#End Region

#Region "Méthodes partagées publiques"
    ''' <summary>
    ''' Retourne une nouvelle instance de la collection.
    ''' </summary>
    Public Shared Function NewInstance() As VersionListeComptaCollection
      Return New VersionListeComptaCollection()
    End Function

    ''' <summary>
    ''' Builds a collection from an existing sequence of entities instead of querying the database.
    ''' </summary>
    Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of VersionListeCompta)) As VersionListeComptaCollection
      Dim instance As VersionListeComptaCollection = VersionListeComptaCollection.NewInstance()
      instance.InitializeCollection(queryResult)
      Return instance
    End Function

    ''' <summary>
    ''' Both Load overloads go to LoadTypeCot. Unlike the detail collection's Load, a Nothing type
    ''' throws ArgumentNullException rather than returning Nothing.
    ''' </summary>
    Public Shared Function Load(ByVal typeCotis As TypeCotisation) As VersionListeComptaCollection
      Return VersionListeComptaCollection.LoadTypeCot(typeCotis, Nothing)
    End Function

    Public Shared Function Load(ByVal typeCotis As TypeCotisation, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As VersionListeComptaCollection
      Return VersionListeComptaCollection.LoadTypeCot(typeCotis, handler)
    End Function

    Private Shared Function LoadTypeCot(ByVal typeCotis As TypeCotisation, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As VersionListeComptaCollection

      Const SP_NAME As String = "dbo.sp_getcol_FAC_VERSION_LISTE_COMPTA"

      ArgumentNullException.ThrowIfNull(typeCotis, NameOf(typeCotis))

      Dim worker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
      Dim c As VersionListeComptaCollection = VersionListeComptaCollection.NewInstance()
      ' Connected before the query so the handler can follow its progress, and disconnected once
      ' the collection is filled.
      BaseDataEntityCollection(Of VersionListeCompta).ConnectDataProcessingEvents(c, worker, handler)


      Dim dt As DataTable = CType(worker, SqlServerWorker).GetDataTable(handler, CommandType.StoredProcedure,
                                                                        SP_NAME,
                                                                        New SqlParameter("@CdTypeCotisation", typeCotis.IdTypeCotisation))

      ' No table means no result, so the method returns Nothing rather than an empty collection.
      If dt Is Nothing Then
        c = Nothing
      Else
        c.Fill(True, False, dt)
      End If

      BaseDataEntityCollection(Of VersionListeCompta).DisconnectDataProcessingEvents(c, worker, handler)

      Return c
    End Function

#End Region

  End Class


End Namespace
