' Collects ResteMuse lines, either read from the database for one TitreMuse or built in memory
' from imported lines. The import path turns each ResteMuseImport into a ResteMuse, runs
' DeterminerTitre on it and gathers the results in a working collection, then fills the returned
' collection from it in one call. Saving goes through a new worker supplied by UpdateDataWorker.
Imports GallaTor.Data
Imports GallaTor.Objets.Core
Imports SqlClient = Microsoft.Data.SqlClient

Imports Lordaren.InterServices.Objets



Namespace Objets
<Serializable()>
Public NotInheritable Class ResteMuseCollection
	Inherits BaseUpdatableDataEntityCollection(Of ResteMuse)

	Private Sub New()
	End Sub

#Region "Accessibilit� aux donn�es"
	Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
		Get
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

#Region "M�thodes de chargement"
	Public Overloads Shared Function NewInstance() As ResteMuseCollection
		Return New ResteMuseCollection()
	End Function

	Public Overloads Shared Function NewInstance(queryResult As IEnumerable(Of ResteMuse)) As ResteMuseCollection
		Dim col As ResteMuseCollection = NewInstance()
		col.InitializeCollection(queryResult)
		Return col
	End Function

	''' <summary>
	''' Cr�e un lot de restes muse � partir d'un �tat de reste import
	''' </summary>
	Public Overloads Shared Function NewInstance(queryResult As IEnumerable(Of ResteMuseImport)) As ResteMuseCollection
		' A null sequence is rejected, but an empty one gives an empty collection filled from an
		' empty working collection.
		If (queryResult Is Nothing) Then Throw New ArgumentNullException("queryResult")

		Dim col As ResteMuseCollection = NewInstance()
		Dim resteImportCol As ResteMuseCollection = NewInstance()

		For Each resteImport In queryResult
			Dim reste = New ResteMuse(resteImport)
			' Each line resolves its titre here, which can query the database once or more for
			' every imported line.
			reste.DeterminerTitre()
			resteImportCol.Add(reste)
		Next

		' remplissage de la collection s�rialisable en m�moire
		col.Fill(True, True, resteImportCol)

		Return col
	End Function
#End Region

#Region "M�thodes de chargement"
	Public Shared Function Load(museTitre As TitreMuse) As ResteMuseCollection
		Return LoadTitre(museTitre, Nothing)
	End Function

	Public Shared Function Load(museTitre As TitreMuse, handler As EventHandler(Of DataProcessingEventArgs)) As ResteMuseCollection
		Return LoadTitre(museTitre, handler)
	End Function

	Private Shared Function LoadTitre(museTitre As TitreMuse, handler As EventHandler(Of DataProcessingEventArgs)) As ResteMuseCollection
		' A null titre is rejected before any worker is created. Its IdMuseTitre becomes the
		' @CdMuseTitre parameter.
		If (museTitre Is Nothing) Then Throw New ArgumentNullException("museTitre")

		Dim worker = Global.Lordaren.Data.NewInterServicesDataWorker.NewInstance()
		Dim col As ResteMuseCollection = NewInstance()
		ConnectDataProcessingEvents(col, worker, handler)

		Dim sqlParams As SqlClient.SqlParameter() = {
			New SqlClient.SqlParameter("@CdMuseTitre", museTitre.IdMuseTitre)
		}
		Dim dt = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_MUSE_RESTE_Titre", sqlParams)
		' A null table returns Nothing, not an empty collection.
		If (dt Is Nothing) Then
			col = Nothing
		Else
			' The cast selects the two-argument Fill declared on the base entity collection,
			' rather than any overload reachable through this type.
			CType(col, Global.GallaTor.Objets.Core.BaseDataEntityCollection(Of Global.Lordaren.Facturation.Objets.ResteMuse)).Fill(True, dt)
		End If

		DisconnectDataProcessingEvents(col, worker, handler)
		Return col
	End Function

#End Region

End Class
End Namespace
