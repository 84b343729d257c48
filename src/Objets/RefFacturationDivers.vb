' Represents one reference entry identified by a reference code and a value, with a label and an
' order. Rows are mapped into it by FillEntityFromDataRow through the base setters. A reload
' re-reads the same row by passing the current CodeRef and ValRef to ReadData, so both must be set
' before a reload. A shared Empty instance serves as a blank placeholder that callers can hand
' around instead of Nothing.
Imports GallaTor.Data
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports SqlClient = Microsoft.Data.SqlClient



Namespace Objets
<Serializable()>
Public NotInheritable Class RefFacturationDivers
	Inherits BaseRefDivers
	Implements ICopyable(Of RefFacturationDivers)

#Region "Variables priv�es"
	''' <summary>
	''' Created once with the parameterless constructor and returned by Empty, so every caller gets
	''' the same object and a change made through one reference is seen by all others.
	''' </summary>
	Private Shared _Empty As New RefFacturationDivers()
#End Region

#Region "Constructeurs"
	Sub New()
		MyBase.New()
	End Sub

	Private Sub New(dRow As DataRow, rowPosition As Integer)
		MyBase.New(dRow, rowPosition)
	End Sub

	Public Sub New(codeRef As String, valRef As String, libRef As String)
		MyBase.new(codeRef, valRef, libRef)
	End Sub
#End Region

#Region "S�rialisation"
	Private Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
		MyBase.New(info, context)
	End Sub

	<Security.SecurityCritical()>
	Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
		MyBase.GetObjectData(info, context)
	End Sub
#End Region

#Region "M�thodes de copie"
	Public Shadows Function Copy() As RefFacturationDivers Implements ICopyable(Of RefFacturationDivers).Copy
		' retourne une copie profonde de cet objet
		Return DirectCast(Me.CopyCore(), RefFacturationDivers)
	End Function
#End Region

#Region "Chargement et synchronisation"
	Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
		Get
			' The pair CodeRef and ValRef identifies the row, and ReadData passes both to the
			' single-row stored procedure.
			Return ReadData(MyBase.CodeRef, MyBase.ValRef)
		End Get
	End Property

	Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
		' Code, value and label are copied as strings, so a DBNull in one of those columns becomes
		' an empty string through ToString.
		If (dRow Is Nothing) Then Throw New ArgumentNullException("dRow")

		MyBase.SetCodeRef(dRow.Item("CodeRef").ToString())
		MyBase.SetValeurRef(dRow.Item("ValRef").ToString())
		MyBase.SetLibelleRef(dRow.Item("LibRef").ToString())
		' A null Ordre is stored as 0 instead of failing the Integer conversion. For example, a
		' row with DBNull gives Ordre 0, and a row holding 3 gives 3.
		If Not (dRow.IsNull("Ordre")) Then
			MyBase.SetOrdre(CType(dRow.Item("Ordre"), Integer))
		Else
			MyBase.SetOrdre(0)
		End If
	End Sub
#End Region

#Region "Propri�t�s sur l'objet m�tier"
	''' <summary>
	''' R�cup�re le type m�tier de cet objet
	''' </summary>
	Public Overrides ReadOnly Property TypeEntiteMetier() As String
		Get
			Return "R�f�rences diverses (Facturation)"
		End Get
	End Property
#End Region

#Region "Propri�t�s statiques"
	Private Shared Function ReadData(codeRef As String, valRef As String) As DataRow
		' The worker is cast to the SQL Server worker type to reach GetDataRow, and DirectCast
		' throws InvalidCastException if the worker is of another type.
		Return DirectCast(Global.Lordaren.Data.NewInterServicesDataWorker.NewInstance(), Global.GallaTor.Data.SqlServer.SqlServerWorker).GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_REF_DIVERS", New SqlClient.SqlParameter("@CodeRef", codeRef), New SqlClient.SqlParameter("@ValRef", valRef))
	End Function

	Public Shared ReadOnly Property Empty() As RefFacturationDivers
		Get
			Return _Empty
		End Get
	End Property
#End Region

End Class
End Namespace
