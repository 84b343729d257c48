Option Explicit On
Option Strict On

Imports GallaTor.Data

Imports GallaTor.Objets.Core

Namespace Objets

  ''' <summary>
  ''' Classe de collection d'Echéance de Prélèvement Automatique
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class EcheancePrelAutoCollection

    Inherits BaseUpdatableDataEntityCollection(Of EcheancePrelAuto)

#Region "Constructors"

    ''' <summary>
    ''' Private, so instances come only from NewInstance or from the Load methods.
    ''' </summary>
    Private Sub New()

      MyBase.New()
    End Sub

    Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
      Get
        Return Data.NewInterServicesDataWorker.NewInstance
      End Get
    End Property

#Region "Serialization"

    Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

      MyBase.New(info, context)
    End Sub

    <Security.SecurityCritical()> _
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

      MyBase.GetObjectData(info, context)
    End Sub

#End Region

    ''' <summary>
    ''' Unlike the type dictionaries, each call returns a new, empty collection.
    ''' </summary>
    Public Shared Shadows Function NewInstance() As EcheancePrelAutoCollection

      NewInstance = New EcheancePrelAutoCollection
    End Function

    ''' <summary>
    ''' Starts from an empty collection, then loads queryResult into it.
    ''' </summary>
    Public Shared Shadows Function NewInstance(ByVal queryResult As IEnumerable(Of EcheancePrelAuto)) As EcheancePrelAutoCollection

      NewInstance = EcheancePrelAutoCollection.NewInstance
      NewInstance.InitializeCollection(queryResult)
    End Function

#End Region

#Region "Data Methods"

    ''' <summary>
    ''' Charge toutes les Echéances de Prélèvements Automatiques
    ''' </summary>
    ''' <returns>L'instance courante des EcheancesPrelAuto</returns>
    Public Shared Function Load() As EcheancePrelAutoCollection
      Load = LoadAll(Nothing)
    End Function

    ''' <summary>
    ''' Charge toutes les Echéances de Prélèvements Automatiques
    ''' avec gestion de Handler
    ''' </summary>
    ''' <param name="handler">Un gestionnaire d'Evènement</param>
    ''' <returns>L'instance courante des EcheancesPrelAuto</returns>
    Public Shared Function Load(ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EcheancePrelAutoCollection
      Load = LoadAll(handler)
    End Function

    ''' <summary>
    ''' Charge toutes les Echéances de Prélèvements Automatiques
    ''' entre deux dates
    ''' </summary>
    ''' <param name="dtDebut">Une date de début</param>
    ''' <param name="dtFin">Une date de fin</param>
    ''' <returns>L'instance courante des EcheancesPrelAuto</returns>
    Public Shared Function Load(ByVal dtDebut As DateOnly, ByVal dtFin As DateOnly) As EcheancePrelAutoCollection
      Load = LoadDt(dtDebut, dtFin, Nothing)
    End Function

    ''' <summary>
    ''' Charge toutes les Echéances de Prélèvements Automatiques
    ''' entre deux dates avec gestion de Handler
    ''' </summary>
    ''' <param name="dtDebut">Une date de début</param>
    ''' <param name="dtFin">Une date de fin</param>
    ''' <param name="handler">Un gestionnaire d'Evènement</param>
    ''' <returns>L'instance courante des EcheancesPrelAuto</returns>
    Public Shared Function Load(ByVal dtDebut As DateOnly, ByVal dtFin As DateOnly, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EcheancePrelAutoCollection
      Load = LoadDt(dtDebut, dtFin, handler)
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty collection, when the worker yields no table. Callers of every
    ''' Load overload must check for it.
    ''' </summary>
    Private Shared Function LoadAll(ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EcheancePrelAutoCollection

      Dim dbWorker = Data.NewInterServicesDataWorker.NewInstance
      LoadAll = EcheancePrelAutoCollection.NewInstance
      ' Connecting before GetDataTable and disconnecting after Fill makes the handler events cover
      ' both the query and the fill.
      ConnectDataProcessingEvents(LoadAll, dbWorker, handler)
      Dim cTable = dbWorker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_PREL_AUTO_ECHEANCE_All")
      If cTable Is Nothing Then
        LoadAll = Nothing
      Else
        LoadAll.Fill(True, False, cTable)
      End If
      DisconnectDataProcessingEvents(LoadAll, dbWorker, handler)
    End Function

    Private Shared Function LoadDt(ByVal dtDebut As DateOnly, ByVal dtFin As DateOnly, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EcheancePrelAutoCollection

      Dim dbWorker = Data.NewInterServicesDataWorker.NewInstance
      LoadDt = EcheancePrelAutoCollection.NewInstance
      ConnectDataProcessingEvents(LoadDt, dbWorker, handler)
      Dim cTable = dbWorker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_PREL_AUTO_ECHEANCE_Periode",
                                         New Microsoft.Data.SqlClient.SqlParameter("@DtDeb", dtDebut),
                                         New Microsoft.Data.SqlClient.SqlParameter("@DtFin", dtFin))
      If cTable Is Nothing Then
        LoadDt = Nothing
      Else
        LoadDt.Fill(True, False, cTable)
      End If
      DisconnectDataProcessingEvents(LoadDt, dbWorker, handler)
    End Function

#End Region

  End Class

End Namespace
