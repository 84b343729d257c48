' Loads collections of SecteurTva entities through stored procedures: all rows, the rows for a
' date, or the rows for a date and one accounting. Each public Load overload forwards to one of
' three private loaders and passes Nothing when the caller gives no handler. Each loader creates
' its own data worker and an empty collection, then hooks the handler to both. It reads a
' DataTable, fills the collection from it, and unhooks the handler before returning. Callers can
' get instances only through NewInstance or Load, because the constructors are private.
Imports Lordaren.InterServices.Objets
Imports GallaTor.Objets.Core
Imports Microsoft.Data

Namespace Objets
<Global.System.Serializable()>
Public NotInheritable Class SecteurTvaCollection
	Inherits BaseUpdatableDataEntityCollection(Of SecteurTva)


#Region "Constructor(s)"

	''' <summary>
	''' The private constructor makes callers go through NewInstance or Load, so each collection
	''' starts empty and is filled only by InitializeCollection or Fill.
	''' </summary>
	Private Sub New()
		'Pour usage interne seulement.
		'Utiliser la méthode statique NewInstance pour obtenir un objet à partir d'un code
		'Utiliser la méthode statique Load pour obtenir un objet à partir d'une source de données
	End Sub

	''' <summary>
	''' Each read of this property builds a new InterServices worker, so a save never reuses the
	''' worker that loaded the collection.
	''' </summary>
	Protected Overrides ReadOnly Property UpdateDataWorker As GallaTor.Data.DBWorker
		Get
			Return Data.NewInterServicesDataWorker.NewInstance()
		End Get
	End Property

	''' <summary>
	''' The base class's serialization needs this constructor to rebuild the collection from
	''' SerializationInfo; it only forwards to the base constructor.
	''' </summary>
	Private Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
		MyBase.New(info, context)
	End Sub

	<Global.System.Security.SecurityCritical()> _
	Public Overrides Sub GetObjectData(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
		MyBase.GetObjectData(info, context)
	End Sub
#End Region

	Public Shared Function NewInstance() As SecteurTvaCollection
		Return New SecteurTvaCollection()
	End Function

	''' <summary>
	''' Retourne une instance de la collection à partir d'une collection pré-existante.
	''' </summary>
	''' <param name="queryResult">Collection d'objets existante à utiliser pour construire la nouvelle collection.</param>
	Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of SecteurTva)) As SecteurTvaCollection
		Dim newCol As SecteurTvaCollection
		newCol = NewInstance()
		' Wraps an existing sequence, such as a LINQ query over a loaded collection, in a new
		' SecteurTvaCollection.
		newCol.InitializeCollection(queryResult)

		Return newCol
	End Function

#Region "Collection Load Overloads (By Parameters)"

	Public Shared Function Load() As SecteurTvaCollection
		Return LoadAll(Nothing)
	End Function

	Public Shared Function Load(ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As SecteurTvaCollection
		Return LoadAll(handler)
	End Function

	Public Shared Function Load(dtActif As DateOnly) As SecteurTvaCollection
		Return LoadActif(dtActif, Nothing)
	End Function

	Public Shared Function Load(dtActif As DateOnly, handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As SecteurTvaCollection
		Return LoadActif(dtActif, handler)
	End Function

	Public Shared Function Load(dtActif As DateOnly, compta As Comptabilite) As SecteurTvaCollection
		Return LoadActifCompta(dtActif, compta, Nothing)
	End Function

	Public Shared Function Load(dtActif As DateOnly, compta As Comptabilite, handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As SecteurTvaCollection
		Return LoadActifCompta(dtActif, compta, handler)
	End Function

#End Region


#Region "Collection Load"

	Private Shared Function LoadAll(ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As SecteurTvaCollection
		Dim dataWorker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
		Dim newColl As SecteurTvaCollection = NewInstance()
		' The same handler is connected before the query and disconnected after it, so the caller
		' receives processing events only while this call runs.
		ConnectDataProcessingEvents(newColl, dataWorker, handler)

		Dim dTab As DataTable = dataWorker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_SECTEUR_TVA_All")
		' When no table comes back, the loader returns Nothing rather than an empty collection, so
		' callers must test for Nothing.
		If dTab Is Nothing Then
			newColl = Nothing
		Else
			newColl.Fill(True, False, dTab)
		End If
		DisconnectDataProcessingEvents(newColl, dataWorker, handler)

		Return newColl
	End Function

	Private Shared Function LoadActif(ByVal dtActif As DateOnly, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As SecteurTvaCollection
		Dim dataWorker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
		Dim newColl As SecteurTvaCollection = NewInstance()
		ConnectDataProcessingEvents(newColl, dataWorker, handler)

		Dim dTab As DataTable = dataWorker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_SECTEUR_TVA_Actif", New SqlClient.SqlParameter("@Dt", dtActif))
		If dTab Is Nothing Then
			newColl = Nothing
		Else
			newColl.Fill(True, False, dTab)
		End If
		DisconnectDataProcessingEvents(newColl, dataWorker, handler)

		Return newColl
	End Function

	Private Shared Function LoadActifCompta(ByVal dtActif As DateOnly, ByVal compta As Comptabilite, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As SecteurTvaCollection
		' A null accounting throws ArgumentNullException before any database access; otherwise
		' only its IdComptabilite goes on to the string overload.
		ArgumentNullException.ThrowIfNull(compta, "compta")
		Return LoadActifCompta(dtActif, compta.IdComptabilite, handler)
	End Function

	Private Shared Function LoadActifCompta(ByVal dtActif As DateOnly, cdCompta As String, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As SecteurTvaCollection
		Dim dataWorker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
		Dim newColl As SecteurTvaCollection = NewInstance()
		ConnectDataProcessingEvents(newColl, dataWorker, handler)

		' Both @Dt and @CdComptabilite are sent, so the rows depend on the date and the accounting
		' code together.
		Dim dTab As DataTable = dataWorker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_SECTEUR_TVA_ActifComptabilite",
														New SqlClient.SqlParameter("@Dt", dtActif),
														New SqlClient.SqlParameter("@CdComptabilite", cdCompta))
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
