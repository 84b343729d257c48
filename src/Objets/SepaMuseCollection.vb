Imports GallaTor.Objets.Core
Imports Microsoft.Data

Namespace Objets
''' <summary>
''' Collection of the SEPA records that share one mandate reference (RUM).
''' </summary>
<Global.System.Serializable()>
Public NotInheritable Class SepaMuseCollection
	Inherits BaseUpdatableDataEntityCollection(Of SepaMuse)

#Region "Constructor(s)"

	''' <summary>
	''' Private so that instances come only from NewInstance or Load.
	''' </summary>
	Private Sub New()
		'Pour usage interne seulement.
		'Utiliser la méthode statique NewInstance pour obtenir un objet à partir d'un code
		'Utiliser la méthode statique Load pour obtenir un objet à partir d'une source de données
	End Sub

	Protected Overrides ReadOnly Property UpdateDataWorker As GallaTor.Data.DBWorker
		Get
			Return Data.NewInterServicesDataWorker.NewInstance()
		End Get
	End Property

	Private Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
		MyBase.New(info, context)
	End Sub

	<Global.System.Security.SecurityCritical()> _
	Public Overrides Sub GetObjectData(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
		MyBase.GetObjectData(info, context)
	End Sub
#End Region

	Public Shared Function NewInstance() As SepaMuseCollection
		Return New SepaMuseCollection()
	End Function

	''' <summary>
	''' Retourne une instance de la collection à partir d'une collection pré-existante.
	''' </summary>
	''' <param name="queryResult">Collection d'objets existante à utiliser pour construire la nouvelle collection.</param>
	Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of SepaMuse)) As SepaMuseCollection
		Dim newCol As SepaMuseCollection
		newCol = NewInstance()
		newCol.InitializeCollection(queryResult)

		Return newCol
	End Function

#Region "Collection Load Overloads (By Parameters)"

	Public Overloads Shared Function Load(ByVal rum As String) As SepaMuseCollection
		Return LoadRum(rum, Nothing)
	End Function

	Public Overloads Shared Function Load(ByVal rum As String, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As SepaMuseCollection
		Return LoadRum(rum, handler)
	End Function

#End Region

#Region "Collection Load"

	Private Shared Function LoadRum(rum As String, handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As SepaMuseCollection
		Dim dataWorker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
		Dim newColl As SepaMuseCollection = NewInstance()
		' Events are connected before the query and disconnected after the result is handled; keep
		' new steps between the two calls.
		ConnectDataProcessingEvents(newColl, dataWorker, handler)

		Dim dTab As DataTable = dataWorker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_MUSE_SEPA_Rum",
														New SqlClient.SqlParameter("@RefUniqueMandat", rum))
		' A Nothing table gives a Nothing result rather than an empty collection, so callers must
		' test for Nothing.
		If dTab Is Nothing Then
			newColl = Nothing
		Else
			newColl.Fill(True, False, dTab)
		End If
		DisconnectDataProcessingEvents(newColl, dataWorker, handler)

		Return newColl
	End Function

#End Region
End Class
End Namespace
