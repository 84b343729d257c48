' Loads collections of Prestation entities from SQL Server stored procedures: all rows, or those
' of an organisme, of a category, or of an organisme at a date, each optionally narrowed by a
' special-type string. Public Load overloads check their arguments and pass them to private
' loaders. Each loader builds its own data worker and empty collection, attaches progress events,
' runs one procedure into a DataTable, fills the collection from it, then detaches the events. A
' Nothing table makes the load return Nothing rather than an empty collection, so callers must
' tell the two apart.
Imports Lordaren.Core.Data
Imports Lordaren.Data
Imports GallaTor.Objets.Core

Imports Lordaren.InterServices.Objets
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports Microsoft.Data.SqlClient
Imports System.Runtime.Serialization

Namespace Objets

  ''' <summary>
  ''' Serializable works together with the private deserialization constructor and the GetObjectData
  ''' override, which both hand all state to the base class.
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class PrestationCollection
    Inherits BaseUpdatableDataEntityCollection(Of Prestation)

#Region " Constructeur "

    ''' <summary>
    ''' The constructor is private, so instances come only from the shared NewInstance factories and
    ''' the Load overloads built on them.
    ''' </summary>
    Private Sub New()

      MyBase.New()

    End Sub

    ''' <summary>
    ''' Each read returns the result of a new NewInterServicesDataWorker.NewInstance call, so the
    ''' base class never holds on to a worker between updates.
    ''' </summary>
    Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
      Get
        Return NewInterServicesDataWorker.NewInstance()
      End Get
    End Property

#End Region

    ''' <summary>
    ''' The serialization runtime finds this constructor by reflection, so it stays private. Any
    ''' field added to this class must be read back here and written in GetObjectData, or it is lost
    ''' on a round trip.
    ''' </summary>
    Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
                    ByVal context As System.Runtime.Serialization.StreamingContext)

      MyBase.New(info, context)

    End Sub

    ''' <summary>
    ''' Only the base state is written. A new field that is saved here must also be restored by the
    ''' constructor above.
    ''' </summary>
    <System.Security.SecurityCritical()> _
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, _
                                       ByVal context As System.Runtime.Serialization.StreamingContext)

      MyBase.GetObjectData(info, context)

    End Sub

#Region " Méthodes de création d'une nouvelle instance du type "

    Public Shared Function NewInstance() As PrestationCollection

      Return New PrestationCollection()

    End Function

    ''' <summary>
    ''' Builds an empty collection through the parameterless factory, then lets the base class take
    ''' its items from the given sequence, such as a query run over another collection, without a
    ''' trip to the database.
    ''' </summary>
    Public Shared Function NewInstance(ByVal queryResult As System.Collections.Generic.IEnumerable(Of Prestation)) As PrestationCollection

      Dim result As PrestationCollection = NewInstance()

      result.InitializeCollection(queryResult)

      Return result

    End Function

#End Region

#Region " Méthodes de chargement de la Collection "

    ''' <summary>
    ''' With no handler, nothing is notified of progress while all rows are read.
    ''' </summary>
    Public Shared Function Load() As PrestationCollection

      Return LoadAll(Nothing)

    End Function

    Public Shared Function Load(ByVal handler As EventHandler(Of DataProcessingEventArgs)) As PrestationCollection

      Return LoadAll(handler)

    End Function

    ' * Org
    Public Shared Function Load(ByVal orga As Organisme) As PrestationCollection

      ' orga is checked here because the loader reads orga.IdOrganisme only after it has created
      ' the worker and connected the events. A Nothing value would otherwise fail there as a
      ' NullReferenceException instead of a clear argument error.
      If (orga Is Nothing) Then
        Throw New ArgumentNullException("orga")
      End If

      Return LoadOrganisme(orga, Nothing)

    End Function

    Public Shared Function Load(ByVal orga As Organisme, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As PrestationCollection

      If (orga Is Nothing) Then
        Throw New ArgumentNullException("orga")
      End If

      Return LoadOrganisme(orga, handler)

    End Function

    Public Shared Function Load(ByVal orga As Organisme, ByVal typeSpecial As String) As PrestationCollection

      If (orga Is Nothing) Then
        Throw New ArgumentNullException("orga")
      End If

      Return LoadOrganisme(orga, typeSpecial, Nothing)

    End Function

    Public Shared Function Load(ByVal orga As Organisme, ByVal typeSpecial As String, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As PrestationCollection

      If (orga Is Nothing) Then
        Throw New ArgumentNullException("orga")
      End If

      Return LoadOrganisme(orga, typeSpecial, handler)

    End Function

    ' * Categorie
    Public Shared Function Load(ByVal cat As CategoriePrestation) As PrestationCollection

      ' The category loaders take the organisme code from cat.CodeOrganisme, so a category alone
      ' identifies both filters.
      If (cat Is Nothing) Then
        Throw New ArgumentNullException("cat")
      End If

      Return LoadCategorie(cat, Nothing)

    End Function

    Public Shared Function Load(ByVal cat As CategoriePrestation, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As PrestationCollection

      If (cat Is Nothing) Then
        Throw New ArgumentNullException("cat")
      End If

      Return LoadCategorie(cat, handler)

    End Function

    Public Shared Function Load(ByVal cat As CategoriePrestation, ByVal typeSpecial As String) As PrestationCollection

      If (cat Is Nothing) Then
        Throw New ArgumentNullException("cat")
      End If

      Return LoadCategorie(cat, typeSpecial, Nothing)

    End Function

    Public Shared Function Load(ByVal cat As CategoriePrestation, ByVal typeSpecial As String, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As PrestationCollection

      If (cat Is Nothing) Then
        Throw New ArgumentNullException("cat")
      End If

      Return LoadCategorie(cat, typeSpecial, handler)

    End Function

    ' * Org et Date
    Public Shared Function Load(ByVal orga As Organisme, ByVal dtActif As DateTime) As PrestationCollection

      If (orga Is Nothing) Then
        Throw New ArgumentNullException("orga")
      End If
      ' For a DateTime, Nothing means the default value, midnight on 1 January of year 1. Passing
      ' DateTime.MinValue, or an unset date, is rejected here with ArgumentNullException even
      ' though the argument is a value type. Any other date is accepted.
      If (dtActif = Nothing) Then
        Throw New ArgumentNullException("dtActif")
      End If

      Return LoadOrganismeDt(orga, dtActif, Nothing)

    End Function

    Public Shared Function Load(ByVal orga As Organisme, ByVal dtActif As DateTime, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As PrestationCollection

      If (orga Is Nothing) Then
        Throw New ArgumentNullException("orga")
      End If
      If (dtActif = Nothing) Then
        Throw New ArgumentNullException("dtActif")
      End If

      Return LoadOrganismeDt(orga, dtActif, handler)

    End Function

    Public Shared Function Load(ByVal orga As Organisme, ByVal dtActif As DateTime, ByVal typeSpecial As String) As PrestationCollection

      If (orga Is Nothing) Then
        Throw New ArgumentNullException("orga")
      End If
      If (dtActif = Nothing) Then
        Throw New ArgumentNullException("dtActif")
      End If

      Return LoadOrganismeDt(orga, dtActif, typeSpecial, Nothing)

    End Function

    Public Shared Function Load(ByVal orga As Organisme, ByVal dtActif As DateTime, ByVal typeSpecial As String, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As PrestationCollection

      If (orga Is Nothing) Then
        Throw New ArgumentNullException("orga")
      End If
      If (dtActif = Nothing) Then
        Throw New ArgumentNullException("dtActif")
      End If

      Return LoadOrganismeDt(orga, dtActif, typeSpecial, handler)

    End Function

#End Region

#Region " Méthodes privées de chargement des données "

    ' * ALL
    Private Shared Function LoadAll(ByVal handler As EventHandler(Of DataProcessingEventArgs)) As PrestationCollection

      ' Every loader creates its own worker and result, so separate loads share no state.
      Dim worker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
      Dim result As PrestationCollection = NewInstance()

      ' The handler is attached before the query and detached after the fill, so it hears only
      ' this one load. The same handler is also passed directly to GetDataTable.
      ConnectDataProcessingEvents(result, worker, handler)

      Dim datas As DataTable = worker.GetDataTable(handler, _
                                                   CommandType.StoredProcedure, "dbo.sp_getcol_FAC_PRESTATIONS_All")
      ' A Nothing table makes the whole load return Nothing, not an empty collection. Callers must
      ' tell the two apart.
      If (datas Is Nothing) Then
        result = Nothing
      Else
        ' Every loader in this class fills with the same two flags, so the collections built by
        ' the different filters are alike.
        result.Fill(True, False, datas)
      End If

      ' This step runs on both branches, so the handler is detached whether or not a table came
      ' back.
      DisconnectDataProcessingEvents(result, worker, handler)

      Return result

    End Function

    ' * Org
    Private Shared Function LoadOrganisme(ByVal orga As Organisme, _
                                          ByVal handler As EventHandler(Of DataProcessingEventArgs)) As PrestationCollection

      Dim worker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
      Dim result As PrestationCollection = NewInstance()

      ConnectDataProcessingEvents(result, worker, handler)

      ' The parameter names must match those declared by the stored procedure, because the
      ' procedure is called by name with CommandType.StoredProcedure.
      Dim datas As DataTable = worker.GetDataTable(handler, _
                                                   CommandType.StoredProcedure, "dbo.sp_getcol_FAC_PRESTATIONS_Organisme", _
                                                   New SqlParameter("@CdOrganisme", orga.IdOrganisme))
      If (datas Is Nothing) Then
        result = Nothing
      Else
        result.Fill(True, False, datas)
      End If

      DisconnectDataProcessingEvents(result, worker, handler)

      Return result

    End Function

    Private Shared Function LoadOrganisme(ByVal orga As Organisme, ByVal typeSpecial As String, _
                                          ByVal handler As EventHandler(Of DataProcessingEventArgs)) As PrestationCollection

      Dim worker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
      Dim result As PrestationCollection = NewInstance()

      ConnectDataProcessingEvents(result, worker, handler)

      ' Same shape as the organisme-only load, with @TypeSpecial passed through unchanged.
      Dim datas As DataTable = worker.GetDataTable(handler, _
                                                   CommandType.StoredProcedure, "dbo.sp_getcol_FAC_PRESTATIONS_OrganismeTypeSpecial", _
                                                   New SqlParameter("@CdOrganisme", orga.IdOrganisme), _
                                                   New SqlParameter("@TypeSpecial", typeSpecial))
      If (datas Is Nothing) Then
        result = Nothing
      Else
        result.Fill(True, False, datas)
      End If

      DisconnectDataProcessingEvents(result, worker, handler)

      Return result

    End Function

    ' * Categorie
    Private Shared Function LoadCategorie(ByVal cat As CategoriePrestation, _
                                          ByVal handler As EventHandler(Of DataProcessingEventArgs)) As PrestationCollection

      Dim worker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
      Dim result As PrestationCollection = NewInstance()

      ConnectDataProcessingEvents(result, worker, handler)

      ' The organisme code comes from the category itself, not from a separate Organisme argument.
      Dim datas As DataTable = worker.GetDataTable(handler, _
                                                   CommandType.StoredProcedure, "dbo.sp_getcol_FAC_PRESTATIONS_OrganismeCategorie", _
                                                   New SqlParameter("@CdOrganisme", cat.CodeOrganisme), _
                                                   New SqlParameter("@CdCategorie", cat.IdCategorie))
      If (datas Is Nothing) Then
        result = Nothing
      Else
        result.Fill(True, False, datas)
      End If

      DisconnectDataProcessingEvents(result, worker, handler)

      Return result

    End Function

    Private Shared Function LoadCategorie(ByVal cat As CategoriePrestation, ByVal typeSpecial As String, _
                                          ByVal handler As EventHandler(Of DataProcessingEventArgs)) As PrestationCollection

      Dim worker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
      Dim result As PrestationCollection = NewInstance()

      ConnectDataProcessingEvents(result, worker, handler)

      ' Adds @TypeSpecial to the category filter. The other two parameters are the same as in the
      ' overload above.
      Dim datas As DataTable = worker.GetDataTable(handler, _
                                                   CommandType.StoredProcedure, "dbo.sp_getcol_FAC_PRESTATIONS_OrganismeCategorieTypeSpecial", _
                                                   New SqlParameter("@CdOrganisme", cat.CodeOrganisme), _
                                                   New SqlParameter("@CdCategorie", cat.IdCategorie), _
                                                   New SqlParameter("@TypeSpecial", typeSpecial))
      If (datas Is Nothing) Then
        result = Nothing
      Else
        result.Fill(True, False, datas)
      End If

      DisconnectDataProcessingEvents(result, worker, handler)

      Return result

    End Function

    ' * Org et Date

    ''' <summary>
    ''' a partir de l'organisme et d'une date 
    ''' </summary>
    Private Shared Function LoadOrganismeDt(ByVal orga As Organisme, ByVal dtActif As DateTime, _
                                            ByVal handler As EventHandler(Of DataProcessingEventArgs)) As PrestationCollection

      Dim worker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
      Dim result As PrestationCollection = NewInstance()

      ConnectDataProcessingEvents(result, worker, handler)

      ' @Dt comes before @CdOrganisme here. That order does not matter, because SqlClient matches
      ' stored procedure parameters by name.
      Dim datas As DataTable = worker.GetDataTable(handler, _
                                                   CommandType.StoredProcedure, "dbo.sp_getcol_FAC_PRESTATIONS_OrganismeDate", _
                                                   New SqlParameter("@Dt", dtActif), _
                                                   New SqlParameter("@CdOrganisme", orga.IdOrganisme))
      If (datas Is Nothing) Then
        result = Nothing
      Else
        result.Fill(True, False, datas)
      End If

      DisconnectDataProcessingEvents(result, worker, handler)

      Return result

    End Function

    ''' <summary>
    ''' a partir de l'organisme et d'une date 
    ''' </summary>
    Private Shared Function LoadOrganismeDt(ByVal orga As Organisme, ByVal dtActif As DateTime, ByVal typeSpecial As String, _
                                            ByVal handler As EventHandler(Of DataProcessingEventArgs)) As PrestationCollection

      Dim worker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
      Dim result As PrestationCollection = NewInstance()

      ConnectDataProcessingEvents(result, worker, handler)

      ' Combines the date and organisme filter with @TypeSpecial. As in the other loaders, a
      ' Nothing table gives a Nothing result.
      Dim datas As DataTable = worker.GetDataTable(handler, _
                                                   CommandType.StoredProcedure, "dbo.sp_getcol_FAC_PRESTATIONS_OrganismeDateTypeSpecial", _
                                                   New SqlParameter("@Dt", dtActif), _
                                                   New SqlParameter("@CdOrganisme", orga.IdOrganisme), _
                                                   New SqlParameter("@TypeSpecial", typeSpecial))
      If (datas Is Nothing) Then
        result = Nothing
      Else
        result.Fill(True, False, datas)
      End If

      DisconnectDataProcessingEvents(result, worker, handler)

      Return result

    End Function

#End Region

  End Class

End Namespace
