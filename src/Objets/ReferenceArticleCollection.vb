' Loads reference article lists in three scopes: every article, the articles of one Organisme, or
' those of one Organisme and one CategorieArticle. Each public Load overload checks its argument
' and hands off to one private loader. That loader creates a worker, attaches the optional
' handler, runs the matching stored procedure with the scope's identifiers as parameters, fills
' the collection from the returned table and detaches the handler. Because the type derives from
' the updatable collection base, UpdateDataWorker supplies the worker used to save changes.
Imports GallaTor.Data
Imports GallaTor.Objets.Core
Imports SqlClient = Microsoft.Data.SqlClient

Imports Lordaren.InterServices.Objets



Namespace Objets
<Serializable()>
Public NotInheritable Class ReferenceArticleCollection
	Inherits BaseUpdatableDataEntityCollection(Of ReferenceArticle)

	Private Sub New()
	End Sub

#Region "Accessibilit� aux donn�es"
	Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
		Get
			' Returns a new worker instance on every access instead of caching one.
			Return Global.Lordaren.Data.NewInterServicesDataWorker.NewInstance()
		End Get
	End Property
#End Region

#Region "S�rialisation"
	Private Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
		MyBase.New(info, context)
	End Sub

	<Security.SecurityCritical()>
	Public Overrides Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
		MyBase.GetObjectData(info, context)
	End Sub
#End Region

#Region "Instanciation"
	Public Shared Function NewInstance() As ReferenceArticleCollection
		Return New ReferenceArticleCollection()
	End Function

	Public Shared Function NewInstance(queryResult As IEnumerable(Of ReferenceArticle)) As ReferenceArticleCollection
		Dim col = NewInstance()
		col.InitializeCollection(queryResult)
		Return col
	End Function
#End Region

#Region "M�thodes de chargement"
	''' <summary>
	''' Chargement de toute la collection
	''' </summary>
	Public Shared Function Load() As ReferenceArticleCollection
		Return LoadAll(Nothing)
	End Function

	Public Shared Function Load(handler As EventHandler(Of DataProcessingEventArgs)) As ReferenceArticleCollection
		Return LoadAll(handler)
	End Function

	Public Shared Function Load(orga As Organisme) As ReferenceArticleCollection
		' Stops early on a null Organisme, because LoadOrganisme reads its IdOrganisme without any
		' check.
		If (orga Is Nothing) Then Throw New ArgumentNullException("orga")

		Return LoadOrganisme(orga, Nothing)
	End Function

	Public Shared Function Load(orga As Organisme, handler As EventHandler(Of DataProcessingEventArgs)) As ReferenceArticleCollection
		If (orga Is Nothing) Then Throw New ArgumentNullException("orga")

		Return LoadOrganisme(orga, handler)
	End Function

	Public Shared Function Load(cat As CategorieArticle) As ReferenceArticleCollection
		' The category carries its own Organisme, which supplies the first parameter. If
		' cat.Organisme is Nothing, reading IdOrganisme inside LoadOrganismeCategorie throws.
		If (cat Is Nothing) Then Throw New ArgumentNullException("cat")

		Return LoadOrganismeCategorie(cat.Organisme, cat, Nothing)
	End Function

	Public Shared Function Load(cat As CategorieArticle, handler As EventHandler(Of DataProcessingEventArgs)) As ReferenceArticleCollection
		If (cat Is Nothing) Then Throw New ArgumentNullException("cat")

		Return LoadOrganismeCategorie(cat.Organisme, cat, handler)
	End Function

	Private Shared Function LoadAll(handler As EventHandler(Of DataProcessingEventArgs)) As ReferenceArticleCollection
		Dim worker = Global.Lordaren.Data.NewInterServicesDataWorker.NewInstance()
		Dim col = ReferenceArticleCollection.NewInstance()
		' The handler is both attached to the collection and worker events and passed to
		' GetDataTable. It is detached again after the query when no exception occurs.
		ConnectDataProcessingEvents(col, worker, handler)

		Dim dt = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_REFERENCE_ARTICLES_All")
		' A null table turns the result into Nothing, so callers must test for it instead of
		' expecting an empty collection.
		If (dt Is Nothing) Then
			col = Nothing
		Else
			' All three loaders call Fill with the same arguments, so every scope builds its
			' collection the same way.
			col.Fill(True, False, dt)
		End If

		DisconnectDataProcessingEvents(col, worker, handler)
		Return col
	End Function

	Private Shared Function LoadOrganisme(orga As Organisme, handler As EventHandler(Of DataProcessingEventArgs)) As ReferenceArticleCollection
		Dim worker = Global.Lordaren.Data.NewInterServicesDataWorker.NewInstance()
		Dim col = ReferenceArticleCollection.NewInstance()
		ConnectDataProcessingEvents(col, worker, handler)

		' The Organisme identifier is sent as @CdOrganisme for the procedure to filter on.
		Dim sqlParams As SqlClient.SqlParameter() = {
			New SqlClient.SqlParameter("@CdOrganisme", orga.IdOrganisme)
		}
		Dim dt = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_REFERENCE_ARTICLES_Organisme", sqlParams)
		If (dt Is Nothing) Then
			col = Nothing
		Else
			col.Fill(True, False, dt)
		End If

		DisconnectDataProcessingEvents(col, worker, handler)
		Return col
	End Function

	Private Shared Function LoadOrganismeCategorie(orga As Organisme, cat As CategorieArticle, handler As EventHandler(Of DataProcessingEventArgs)) As ReferenceArticleCollection
		Dim worker = Global.Lordaren.Data.NewInterServicesDataWorker.NewInstance()
		Dim col = ReferenceArticleCollection.NewInstance()
		ConnectDataProcessingEvents(col, worker, handler)

		' Both identifiers are sent. The public overloads always take the Organisme from the
		' category itself, so a category cannot be paired with a different organisation through
		' them.
		Dim sqlParams As SqlClient.SqlParameter() = {
			New SqlClient.SqlParameter("@CdOrganisme", orga.IdOrganisme),
			New SqlClient.SqlParameter("@CdCategorie", cat.IdCategorie)
		}
		Dim dt = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_REFERENCE_ARTICLES_OrganismeCategorie", sqlParams)
		If (dt Is Nothing) Then
			col = Nothing
		Else
			col.Fill(True, False, dt)
		End If

		DisconnectDataProcessingEvents(col, worker, handler)
		Return col
	End Function

#End Region

End Class
End Namespace
