' Holds one detail row that ties a contribution type code to a poultry type string, plus a
' collection of such rows loaded by contribution type code. Instances are read through stored
' procedures (single row by key, or all rows for one type) and saved through an action procedure
' that takes a one-letter mode. The related TypeCotisation object is fetched lazily from the
' stored code on first read or write, and its setter keeps that code in step. Only the code and
' the poultry type are written by the fast serializer, so a deserialized instance fetches its
' TypeCotisation again on first access.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Runtime.Serialization
Imports GallaTor
Imports GallaTor.Extensions
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core
Imports Lordaren.Data
Imports Lordaren.Core
Imports Lordaren.Core.Data
Imports Lordaren.Core.Objets
Imports Lordaren.Facturation.Objets.DictionarySpecialized
Imports Microsoft.Data.SqlClient

Namespace Objets

  ''' <summary>
  ''' Représente un type de cotisation spécifique pour les coups durs Volaille.
  ''' </summary>
  <Serializable>
  Public NotInheritable Class TypeCotisationCoupDurVolailleDetail
    : Inherits BaseLordarenUpdatableDataEntity
    : Implements ICopyable(Of TypeCotisationCoupDurVolailleDetail)


    ''' <summary>
    ''' Passes Editer for the first authorization rule and Consultation for the other three; the row
    ''' constructor passes the same four rules, so new and loaded instances get the same rights.
    ''' </summary>
    Public Sub New()
      MyBase.New(RegleAutorisationEntite.Editer,
                 RegleAutorisationEntite.Consultation,
                 RegleAutorisationEntite.Consultation,
                 RegleAutorisationEntite.Consultation)
    End Sub

    ''' <summary>
    ''' Load builds instances through this constructor, always passing row position 1.
    ''' </summary>
    Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
      MyBase.New(RegleAutorisationEntite.Editer,
                 RegleAutorisationEntite.Consultation,
                 RegleAutorisationEntite.Consultation,
                 RegleAutorisationEntite.Consultation,
                 dRow, rowPosition)
    End Sub

    ''' <summary>
    ''' Deserialization constructor; all state restoration is left to the base class.
    ''' </summary>
    Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
      MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Unlike the other constructors it calls the parameterless base constructor, so no
    ''' authorization rules are passed. The related type is stored and flagged as loaded, so the
    ''' first read of TypeCotisation does not query it again.
    ''' </summary>
    Friend Sub New(ByVal typeCotis As TypeCotisation)
      MyBase.New()

      ArgumentNullException.ThrowIfNull(typeCotis, NameOf(typeCotis))

      _TypeCotisation = typeCotis
      _CdTypeCotisation = typeCotis.IdTypeCotisation
      _Loaded_TypeCotisation = True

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
    ''' Writes this class's two fields after the base data; the order must match
    ''' InternalDeserializeOwnedData exactly, Int32 code first, then the string.
    ''' </summary>
    Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As Global.GallaTor.FastSerializer.SerializationWriter, ByVal context As Object)

      ArgumentNullException.ThrowIfNull(writer, NameOf(writer))

      ' J'appelle explicitement la méthode parente.
      MyBase.InternalSerializeOwnedData(writer, context)

      writer.WriteOptimized(_CdTypeCotisation)
      writer.WriteOptimized(_TypeVolaille)

    End Sub

    ''' <summary>
    ''' Reads the fields back in the order they were written. The TypeCotisation cache and its flag
    ''' are not restored, so they stay at their defaults and the next access reloads from the code.
    ''' </summary>
    Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As Global.GallaTor.FastSerializer.SerializationReader, ByVal context As Object)

      ArgumentNullException.ThrowIfNull(reader, NameOf(reader))

      ' J'appelle explicitement la méthode parente.
      MyBase.InternalDeserializeOwnedData(reader, context)

      With reader
        _CdTypeCotisation = .ReadOptimizedInt32()
        _TypeVolaille = .ReadOptimizedString()
      End With

    End Sub
#End Region

#Region "ICopyable"
    ''' <summary>
    ''' Shadows the base Copy so callers get a typed result; the actual copy is done by the base
    ''' CopyCore.
    ''' </summary>
    Public Shadows Function Copy() As TypeCotisationCoupDurVolailleDetail Implements ICopyable(Of TypeCotisationCoupDurVolailleDetail).Copy
      Return DirectCast(MyBase.CopyCore(), TypeCotisationCoupDurVolailleDetail)
    End Function
#End Region


#Region "Implémentation BaseLordarenUpdatableDataEntity"
    Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
      Get
        ' Re-reads the row by the current primary key, so it only finds something after the entity
        ' has been saved.
        Return TypeCotisationCoupDurVolailleDetail.ReadData(Me.IdTypeCotisationDetailCoupDurVolaille)
      End Get
    End Property

    Protected Overrides ReadOnly Property UpdateDataWorker As DBWorker
      Get
        Return NewInterServicesDataWorker.NewInstance()
      End Get
    End Property

    ''' <summary>
    ''' CInt throws on a DBNull key or code. A DBNull TypeVolaille becomes an empty string through
    ''' ToString, which validation then rejects.
    ''' </summary>
    Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)

      ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))

      MyBase.SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdTypeCotisationDetailCoupDurVolaille")))
      _CdTypeCotisation = CInt(dRow("CdTypeCotisation"))
      _TypeVolaille = dRow("TypeVolaille").ToString()

    End Sub

    ''' <inheritdoc />
    Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
        ' The procedure adds (A), updates (U) or deletes (D) the row, and gives the new key on an add.
        Dim queryResult As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_TYPE_COTISATION_DETAIL_CDVOL",
            New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
            New SqlParameter("@IdTypeCotisationDetailCoupDurVolaille", SqlDbType.Int) With {.Value = FillParameter(DatabasePrimaryKeyValue)},
            New SqlParameter("@CdTypeCotisation", SqlDbType.Int) With {.Value = FillParameter(_CdTypeCotisation)},
            New SqlParameter("@TypeVolaille", SqlDbType.VarChar) With {.Value = FillParameter(_TypeVolaille)})
        ' The outcome, and the new key on an add, are taken from the query result by the base
        ' class.
        Return ProcessEntityWithUpdateResults(queryResult)
    End Function

    ''' <summary>
    ''' The base validation runs first. After that, each check that fails shows one warning, clears
    ''' Validated and stops, so the user sees at most one message per attempt.
    ''' </summary>
    Protected Overrides Sub OnValidating(ByVal e As ValidatingEventArgs)

      ArgumentNullException.ThrowIfNull(e, NameOf(e))

      MyBase.OnValidating(e)

      ' Reading TypeCotisation may trigger the lazy database lookup, so validation can hit the
      ' database.
      If Me.TypeCotisation Is Nothing Then
        UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le code du type de cotisation rattaché à cet élément est obligatoire !")
        e.Validated = False
        Exit Sub
      End If

      ' Only Nothing or an empty string is rejected; a value made only of spaces passes.
      If String.IsNullOrEmpty(Me.TypeVolaille) Then
        UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de volaille rattaché à cet élément est obligatoire !")
        e.Validated = False
        Exit Sub
      End If

    End Sub

    Public Overrides ReadOnly Property IdentiteEntiteMetier As String
      Get
        ' The business identity is the primary key rendered as a number string.
        Return Me.IdTypeCotisationDetailCoupDurVolaille.ToNumberString()
      End Get
    End Property

    Public Overrides ReadOnly Property TypeEntiteMetier As String
      Get
        Return "Détail Coup Dur Volaille"
      End Get
    End Property

#End Region

#Region "Propriétés"
    ''' <summary>
    ''' Stored code of the related contribution type; it is the value that is persisted and
    ''' serialized, while _TypeCotisation is only a cache built from it.
    ''' </summary>
    Private _CdTypeCotisation As Integer

    ''' <summary>
    ''' Not serialized, so it defaults to False in a new or deserialized instance, which forces
    ''' LoadRelatedTypeCotisation to fetch the type.
    ''' </summary>
    <NonSerialized()>
    Private _Loaded_TypeCotisation As Boolean
    <NonSerialized()>
    Private _TypeCotisation As TypeCotisation

    Private _TypeVolaille As String

    Public ReadOnly Property IdTypeCotisationDetailCoupDurVolaille() As Integer
      Get
        Return CInt(MyBase.DatabasePrimaryKeyValue)
      End Get
    End Property

    Public ReadOnly Property CodeTypeCotisation() As Integer
      Get
        Return _CdTypeCotisation
      End Get
    End Property

    Public Property TypeCotisation As TypeCotisation
      Get
        LoadRelatedTypeCotisation()
        Return _TypeCotisation
      End Get
      Set(value As TypeCotisation)
        ' Loads the current value first, so the comparison below is against the real related
        ' object and not an unloaded Nothing. Without this, change events could fire when nothing
        ' changes.
        LoadRelatedTypeCotisation()

        If Not Object.Equals(_TypeCotisation, value) Then
          MyBase.OnPropertyChanging("TypeCotisation")

          _TypeCotisation = value
          _Loaded_TypeCotisation = True

          MyBase.OnPropertyChanged("TypeCotisation")
        End If

        ' Runs even when the object itself did not change, so the code always follows the object;
        ' Nothing maps to 0. For example, assigning a type whose IdTypeCotisation is 12 to an
        ' entity holding code 5 raises the TypeCotisation events, then the CodeTypeCotisation
        ' events, and leaves code 12.
        Dim newCdTypeCotisation As Integer = If(_TypeCotisation Is Nothing, 0, _TypeCotisation.IdTypeCotisation)
        If Not Object.Equals(_CdTypeCotisation, newCdTypeCotisation) Then
          MyBase.OnPropertyChanging("CodeTypeCotisation")
          _CdTypeCotisation = newCdTypeCotisation
          MyBase.OnPropertyChanged("CodeTypeCotisation")
        End If

      End Set
    End Property

    Public Property TypeVolaille As String
      Get
        Return _TypeVolaille
      End Get
      Set(value As String)
        If Not Object.Equals(_TypeVolaille, value) Then
          ' LibelleTypeVolaille is listed with TypeVolaille because the label is derived from this
          ' value.
          MyBase.OnPropertyChanging("TypeVolaille", "LibelleTypeVolaille")
          _TypeVolaille = value
          MyBase.OnPropertyChanged("TypeVolaille", "LibelleTypeVolaille")
        End If
      End Set
    End Property


    ''' <summary>
    ''' The label is computed on every read. A new dictionary instance is taken, and the text is
    ''' empty when no type is set or the key is absent. For example, a type that is not a key of the
    ''' dictionary gives String.Empty rather than an exception.
    ''' </summary>
    Public ReadOnly Property LibelleTypeVolaille() As String
      Get
        Dim libelle As String

        If String.IsNullOrEmpty(_TypeVolaille) Then
          libelle = String.Empty

        Else
          Dim dic As EspeceAtmVolailleDictionary = EspeceAtmVolailleDictionary.NewInstance()
          If dic.ContainsKey(_TypeVolaille) Then
            libelle = dic.Item(_TypeVolaille).LibRef
          Else
            libelle = String.Empty
          End If
        End If

        Return libelle
      End Get
    End Property
#End Region

#Region "Méthodes privées"
    ''' <summary>
    ''' Whatever GetTypeCotisation returns, Nothing included, is cached and flagged as loaded, so
    ''' the lookup runs at most once until the flag is reset by a load or by the setter.
    ''' </summary>
    Private Sub LoadRelatedTypeCotisation()

      If Not _Loaded_TypeCotisation Then
        _TypeCotisation = TypeCotisation.GetTypeCotisation(_CdTypeCotisation)
        _Loaded_TypeCotisation = True
      End If

    End Sub

#End Region

#Region "Méthodes statiques partagées"

    ''' <summary>
    ''' The worker is cast to SqlServerWorker with CType, which throws InvalidCastException if it is
    ''' another kind of DBWorker.
    ''' </summary>
    Private Shared Function ReadData(ByVal idTypeCotisationDetailCoupDurVolaille As Integer) As System.Data.DataRow
      Return CType(NewInterServicesDataWorker.NewInstance(), SqlServerWorker).GetDataRow(CommandType.StoredProcedure,
                                                                                         "dbo.sp_get_FAC_TYPE_COTISATION_DETAIL_CDVOL",
                                                                                         New SqlParameter("@IdTypeCotisationDetailCoupDurVolaille", idTypeCotisationDetailCoupDurVolaille))
    End Function

    ''' <summary>
    ''' Returns Nothing when no row matches the key.
    ''' </summary>
    Public Shared Function Load(ByVal idTypeCotisationDetailCoupDurVolaille As Integer) As TypeCotisationCoupDurVolailleDetail
      Dim dRow As DataRow = TypeCotisationCoupDurVolailleDetail.ReadData(idTypeCotisationDetailCoupDurVolaille)
      If dRow Is Nothing Then
        Load = Nothing
      Else
        Load = New TypeCotisationCoupDurVolailleDetail(dRow, 1)
      End If
    End Function

#End Region


  End Class


  ''' <summary>
  ''' Collection de types de cotisation spécifiques pour les coups durs Volaille.
  ''' </summary>
  <Serializable>
  Public NotInheritable Class TypeCotisationCoupDurVolailleDetailCollection
    : Inherits BaseUpdatableDataEntityCollection(Of TypeCotisationCoupDurVolailleDetail)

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

    <Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)

      ' J'appelle explicitement la méthode parente.
      MyBase.GetObjectData(info, context)


    End Sub

    ''' <summary>
    ''' Retourne une nouvelle instance de la collection.
    ''' </summary>
    Public Shared Function NewInstance() As TypeCotisationCoupDurVolailleDetailCollection
      Return New TypeCotisationCoupDurVolailleDetailCollection()
    End Function

    ''' <summary>
    ''' Builds a collection from an existing sequence of entities instead of querying the database.
    ''' </summary>
    Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of TypeCotisationCoupDurVolailleDetail)) As TypeCotisationCoupDurVolailleDetailCollection
      Dim instance As TypeCotisationCoupDurVolailleDetailCollection = TypeCotisationCoupDurVolailleDetailCollection.NewInstance()
      instance.InitializeCollection(queryResult)
      Return instance
    End Function

    ''' <summary>
    ''' A Nothing type returns Nothing without any query; otherwise all four Load overloads funnel
    ''' into InternalLoad with the type's id and an optional progress handler.
    ''' </summary>
    Public Shared Function Load(ByVal typeCot As TypeCotisation) As TypeCotisationCoupDurVolailleDetailCollection
      If typeCot Is Nothing Then
        Load = Nothing
      Else
        Load = TypeCotisationCoupDurVolailleDetailCollection.InternalLoad(typeCot.IdTypeCotisation, Nothing)
      End If
    End Function

    Public Shared Function Load(ByVal typeCot As TypeCotisation, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As TypeCotisationCoupDurVolailleDetailCollection
      If typeCot Is Nothing Then
        Load = Nothing
      Else
        Load = TypeCotisationCoupDurVolailleDetailCollection.InternalLoad(typeCot.IdTypeCotisation, handler)
      End If
    End Function

    Public Shared Function Load(ByVal cdTypeCotisation As Integer) As TypeCotisationCoupDurVolailleDetailCollection
      Load = TypeCotisationCoupDurVolailleDetailCollection.InternalLoad(cdTypeCotisation, Nothing)
    End Function

    Public Shared Function Load(ByVal cdTypeCotisation As Integer, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As TypeCotisationCoupDurVolailleDetailCollection
      Load = TypeCotisationCoupDurVolailleDetailCollection.InternalLoad(cdTypeCotisation, handler)
    End Function

    ''' <summary>
    ''' The processing events are connected before the query, so the handler can follow it, and
    ''' disconnected afterwards. The result is Nothing when no table comes back, and the filled
    ''' collection otherwise.
    ''' </summary>
    Private Shared Function InternalLoad(ByVal cdTypeCotisation As Integer, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As TypeCotisationCoupDurVolailleDetailCollection

      Const SP_NAME As String = "dbo.sp_getcol_FAC_TYPE_COTISATION_DETAIL_CDVOL"

      Dim worker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
      Dim batch As TypeCotisationCoupDurVolailleDetailCollection = TypeCotisationCoupDurVolailleDetailCollection.NewInstance()
      BaseDataEntityCollection(Of TypeCotisationCoupDurVolailleDetail).ConnectDataProcessingEvents(batch, worker, handler)

      Dim dt As DataTable = CType(worker, SqlServerWorker).GetDataTable(handler, CommandType.StoredProcedure,
                                                                        SP_NAME,
                                                                        New SqlParameter("@CdTypeCotisation", cdTypeCotisation))

      If dt Is Nothing Then
        batch = Nothing
      Else
        batch.Fill(True, False, dt)
      End If

      BaseDataEntityCollection(Of TypeCotisationCoupDurVolailleDetail).DisconnectDataProcessingEvents(batch, worker, handler)

      InternalLoad = batch

    End Function

  End Class


End Namespace
