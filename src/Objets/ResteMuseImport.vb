' Represents an imported ResteMuse line that lives only in memory. It maps rows through the base
' class, but routes reload, update worker and save requests to the base Throw helpers. ResteMuse
' accepts one as constructor input, and ResteMuseCollection turns a sequence of them into
' ResteMuse lines with their titres resolved.
Imports GallaTor.Data
Imports GallaTor.Extensions
Imports GallaTor.Objets.Core



Namespace Objets
<Serializable()>
Public NotInheritable Class ResteMuseImport
	Inherits BaseResteMuse
	Implements ICopyable(Of ResteMuseImport)

#Region "Constructeurs"
	Private Sub New()
		MyBase.new(GetType(ResteMuseImport))
	End Sub

	Private Sub New(dRow As DataRow, rowPosition As Integer)
		MyBase.new(GetType(ResteMuseImport), dRow, rowPosition)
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
	Public Shadows Function Copy() As ResteMuseImport Implements ICopyable(Of ResteMuseImport).Copy
		' retourne une copie profonde de cet objet
		Return DirectCast(Me.CopyCore(), ResteMuseImport)
	End Function
#End Region

#Region "Chargement et synchronisation"
	Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
		Get
			' If ThrowNoReloadSupportException returns, the property yields Nothing, so no reload
			' row is ever produced here.
			Me.ThrowNoReloadSupportException()
			Return Nothing
		End Get
	End Property

	Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
		Get
			' No worker is ever supplied, so any path that needs UpdateDataWorker ends in the
			' helper or gets Nothing.
			Me.ThrowNoSaveToDatabaseSupportException()
			Return Nothing
		End Get
	End Property

	Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
		' Mapping is left entirely to the base class, and no import-specific columns are read.
		MyBase.FillEntityFromDataRow(dRow, rowPosition)
	End Sub

	Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
		' If the helper returns, the save reports False and writes nothing.
		Me.ThrowNoSaveToDatabaseSupportException()
		Return False
	End Function
#End Region

#Region "Propri�t�s sur l'objet m�tier"
	''' <summary>
	''' Identit� de cette entit� m�tier
	''' </summary>
	Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
		Get
			' The identity combines the lettrage and the brouillard number with invariant
			' formatting. For example, lettrage AB and number 12 give "AB (12)".
			Return "{0} ({1})".ToFormatInvariant(Me.MuseLettrage, Me.MuseNumeroBrouillard)
		End Get
	End Property

	''' <summary>
	''' R�cup�re le type m�tier de cet objet
	''' </summary>
	Public Overrides ReadOnly Property TypeEntiteMetier() As String
		Get
			Return "Ligne Reste Muse (Import)"
		End Get
	End Property
#End Region

End Class
End Namespace
