' Loads the reference entries of one code into a collection, either all of them or only those
' whose value appears in a caller's list. The full load runs a stored procedure and fills the
' collection from the returned table. The filtered load reuses the full load, indexes its result
' by ValRef in a private nested dictionary, then picks the requested values in the caller's order.
' An optional handler is attached to the worker and collection during a load so it can observe
' data processing events.
Imports GallaTor.Data
Imports GallaTor.Objets.Core
Imports SqlClient = Microsoft.Data.SqlClient



Namespace Objets
<Serializable()>
Public NotInheritable Class RefFacturationDiversCollection
	Inherits BaseDataEntityCollection(Of RefFacturationDivers)

	Private Sub New()
	End Sub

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
	Public Shared Function NewInstance() As RefFacturationDiversCollection
		Return New RefFacturationDiversCollection()
	End Function

	Public Shared Function NewInstance(queryResult As IEnumerable(Of RefFacturationDivers)) As RefFacturationDiversCollection
		Dim col = NewInstance()
		col.InitializeCollection(queryResult)
		Return col
	End Function
#End Region

#Region "M�thodes de chargement"
	''' <summary>
	''' Chargement d'un code de r�f�rences divers
	''' </summary>
	Public Shared Function Load(codeRef As String) As RefFacturationDiversCollection
		Return Load_Code(codeRef, Nothing)
	End Function

	Public Shared Function Load(codeRef As String, handler As EventHandler(Of DataProcessingEventArgs)) As RefFacturationDiversCollection
		Return Load_Code(codeRef, handler)
	End Function

	Public Shared Function Load(codeRef As String, sOnlyValRef As IList(Of String)) As RefFacturationDiversCollection
		Return Load_CodeFilter(codeRef, Nothing, sOnlyValRef)
	End Function

	Public Shared Function Load(codeRef As String, handler As EventHandler(Of DataProcessingEventArgs), sOnlyValRef As IList(Of String)) As RefFacturationDiversCollection
		Return Load_CodeFilter(codeRef, handler, sOnlyValRef)
	End Function

	''' <summary>
	''' Connect and disconnect bracket the query, so the handler is attached only while this load
	''' runs. A null table from the worker makes the method return Nothing instead of an empty
	''' collection.
	''' </summary>
	Private Shared Function Load_Code(codeRef As String, handler As EventHandler(Of DataProcessingEventArgs)) As RefFacturationDiversCollection
		Dim worker = Global.Lordaren.Data.NewInterServicesDataWorker.NewInstance()
		Dim col = RefFacturationDiversCollection.NewInstance()
		ConnectDataProcessingEvents(col, worker, handler)

		Dim dt = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_REF_DIVERS", New SqlClient.SqlParameter("@CodeRef", codeRef))
		If (dt Is Nothing) Then
			col = Nothing
		Else
			col.Fill(True, dt)
		End If

		DisconnectDataProcessingEvents(col, worker, handler)
		Return col
	End Function

	Private Shared Function Load_CodeFilter(codeRef As String, handler As EventHandler(Of DataProcessingEventArgs), sOnlyValRef As IList(Of String)) As RefFacturationDiversCollection
		' A null or empty filter returns Nothing, not an empty collection, and no query is run.
		If (sOnlyValRef Is Nothing) OrElse (sOnlyValRef.Count = 0) Then Return Nothing

		Dim dic = RefFacturationDiversDictionary.Load(codeRef, handler)
		' Nothing is also returned when the full load produced no table or the code has no
		' entries.
		If (dic Is Nothing) OrElse (dic.Count = 0) Then Return Nothing

		Dim col As New RefFacturationDiversCollection()
		' The result follows the order of sOnlyValRef, and values missing from the dictionary are
		' skipped. A value listed twice is added twice. Matching uses the dictionary's default
		' string comparer, so it is case-sensitive. For example, entries A, B and C with the
		' filter {C, X, A} give C then A.
		For Each refVal In sOnlyValRef
			If (dic.ContainsKey(refVal)) Then
				col.Add(dic.Item(refVal))
			End If
		Next refVal

		Return col
	End Function

	''' <summary>
	''' Private index from ValRef to entry, used only by the filtered load.
	''' </summary>
	<Serializable()>
	Private NotInheritable Class RefFacturationDiversDictionary
		Inherits Dictionary(Of String, RefFacturationDivers)

		Private Sub New()
		End Sub

		Sub New(queryResult As IEnumerable(Of RefFacturationDivers))
			For Each entity In queryResult
				' Dictionary.Add throws ArgumentException if two loaded entries share a ValRef, so
				' the filtered load needs values to be unique within one code.
				Me.Add(entity.ValRef, entity)
			Next entity
		End Sub

		Private Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
			MyBase.New(info, context)
		End Sub

		<Security.SecurityCritical()>
		Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
			MyBase.GetObjectData(info, context)
		End Sub

		Public Shared Function Load(codeRef As String, handler As EventHandler(Of DataProcessingEventArgs)) As RefFacturationDiversDictionary
			Dim col = RefFacturationDiversCollection.Load(codeRef, handler)
			' Passes on the Nothing that the collection Load returns when no table came back.
			If (col Is Nothing) Then Return Nothing
			Return New RefFacturationDiversDictionary(col)
		End Function

	End Class
#End Region

End Class
End Namespace
