Imports GallaTor.Data
Imports SqlClient = Microsoft.Data.SqlClient

Namespace Objets
''' <summary>
''' Collection de catégories ATM volaille.
''' </summary>
<Serializable()>
Public NotInheritable Class CategorieAtmVolailleCollection
	Inherits GallaTor.Objets.Core.BaseDataEntityCollection(Of CategorieAtmVolaille)

	''' <summary>
	''' Parameterless and private, so callers obtain new collections through NewInstance, which Load
	''' also uses before filling.
	''' </summary>
	Private Sub New()
	End Sub

#Region "Sérialisation"
	''' <summary>
	''' Used when the collection is rebuilt from SerializationInfo; all restoring is left to the
	''' base constructor.
	''' </summary>
	Private Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
		MyBase.New(info, context)
	End Sub

	''' <summary>
	''' Adds no state of its own; the base class writes whatever the collection holds.
	''' </summary>
	<Security.SecurityCritical()>
	Public Overrides Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
		MyBase.GetObjectData(info, context)
	End Sub
#End Region

#Region "Instanciation"
	''' <summary>
	''' Returns an empty collection that Load then fills from the query's table.
	''' </summary>
	Public Shared Function NewInstance() As CategorieAtmVolailleCollection
		Return New CategorieAtmVolailleCollection()
	End Function
#End Region

#Region "Méthodes de chargement"
	''' <summary>
	''' Catégories du type de volaille <paramref name="codeTypeVolaille"/> valides sur toute la période
	''' [<paramref name="dtDebut"/>, <paramref name="dtFin"/>] (une fin non renseignée vaut le début). Renvoie
	''' Nothing quand la requête ne donne pas de table.
	''' </summary>
	Public Shared Function Load(dtDebut As Date, dtFin As Date, codeTypeVolaille As String) As CategorieAtmVolailleCollection
		Return Load(dtDebut, dtFin, codeTypeVolaille, Nothing)
	End Function

	''' <summary>
	''' Connects the data-processing events of the new collection and the worker to handler before
	''' the query, and disconnects them after it, including on the path where no table comes back
	''' and Nothing is returned.
	''' </summary>
	Public Shared Function Load(dtDebut As Date, dtFin As Date, codeTypeVolaille As String, handler As EventHandler(Of DataProcessingEventArgs)) As CategorieAtmVolailleCollection
		' A Date.MinValue end counts as unset, so the period shrinks to the start day. For
		' example, (1 March, MinValue) is queried as 1 March to 1 March.
		If dtFin = Date.MinValue Then dtFin = dtDebut
		Dim worker = Global.Lordaren.Data.NewInterServicesDataWorker.NewInstance()
		Dim col = NewInstance()
		ConnectDataProcessingEvents(col, worker, handler)

		Dim pDeb As New SqlClient.SqlParameter("@DtDebPeriode", SqlDbType.DateTime) With {.Value = dtDebut}
		Dim pFin As New SqlClient.SqlParameter("@DtFinPeriode", SqlDbType.DateTime) With {.Value = dtFin}
		' The type code is sent trimmed as a VarChar of length 4, and a Nothing code is sent as an
		' empty string rather than NULL.
		Dim pType As New SqlClient.SqlParameter("@TypeVolaille", SqlDbType.VarChar, 4) With {.Value = If(codeTypeVolaille, String.Empty).Trim()}
		Dim dt = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_CATEGORIE_ATM_VOLAILLE_Periode", pDeb, pFin, pType)
		If (dt Is Nothing) Then
			col = Nothing
		Else
			col.Fill(True, dt)
		End If

		DisconnectDataProcessingEvents(col, worker, handler)
		Return col
	End Function
#End Region

End Class
End Namespace
