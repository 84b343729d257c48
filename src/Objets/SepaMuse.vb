' Holds one SEPA record attached to a Muse title and keyed by that title's code, with IBAN, BIC,
' bank name, mandate reference and RIB number. Stored procedures supply the rows that
' FillEntityFromDataRow maps to fields. InternalSaveEntityToDatabase writes them back through one
' action procedure, chosen by a mode letter. Setters raise change notifications only around real
' changes, and OnValidating refuses a save until the required fields are set. The fast serializer
' writes the five fields after the base data and reads them back in the same order.
Imports GallaTor.Objets.Core
Imports GallaTor.Extensions
Imports Microsoft.Data

Namespace Objets
<Global.System.Serializable()>
Public NotInheritable Class SepaMuse
	Inherits SqlServer.SqlServerUpdatableDataEntity
	Implements ICopyable(Of SepaMuse)

	Private _Iban As String
	Private _Bic As String
	Private _NomBanque As String
	Private _RefUniqueMandat As String
	Private _NumRibMuse As Integer

#Region "Constructors"

	''' <summary>
	''' A new record takes IdMuseTitre as its primary key, so it is keyed by that title; a null
	''' title throws ArgumentNullException.
	''' </summary>
	Public Sub New(ByVal titMuse As TitreMuse)
		ArgumentNullException.ThrowIfNull(titMuse, "titMuse")
		SetObjectDatabasePrimaryKeyValue(titMuse.IdMuseTitre, True)
	End Sub

	''' <summary>
	''' The Load methods use this constructor to wrap a row returned by a procedure, passing the row
	''' and its position to the base constructor.
	''' </summary>
	Private Sub New(dRow As DataRow, rowPosition As Integer)
		MyBase.New(dRow, rowPosition)
	End Sub

	Private Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
		MyBase.New(info, context)
	End Sub

	<Global.System.Security.SecurityCritical()> _
	Public Overloads Overrides Sub GetObjectData(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
		MyBase.GetObjectData(info, context)
	End Sub
#End Region

#Region "Serialization"
	Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)
		ArgumentNullException.ThrowIfNull(writer, "writer")

		MyBase.InternalSerializeOwnedData(writer, context)

		' The write order must match the read order in InternalDeserializeOwnedData field by
		' field; a field added in only one of the two methods would shift every value read after
		' it.
		writer.WriteOptimized(_Iban)
		writer.WriteOptimized(_Bic)
		writer.WriteOptimized(_NomBanque)
		writer.WriteOptimized(_RefUniqueMandat)
		writer.WriteOptimized(_NumRibMuse)
	End Sub

	Protected Overrides Sub InternalDeserializeOwnedData(reader As GallaTor.FastSerializer.SerializationReader, context As Object)
		ArgumentNullException.ThrowIfNull(reader, "reader")
		MyBase.InternalDeserializeOwnedData(reader, context)

		With reader
			_Iban = .ReadOptimizedString()
			_Bic = .ReadOptimizedString()
			_NomBanque = .ReadOptimizedString()
			_RefUniqueMandat = .ReadOptimizedString()
			_NumRibMuse = .ReadOptimizedInt32()
		End With
	End Sub

#End Region

#Region "Copy"

	''' <summary>
	''' Shadows the base Copy so that the result of CopyCore is typed as SepaMuse.
	''' </summary>
	Public Shadows Function Copy() As SepaMuse Implements ICopyable(Of SepaMuse).Copy
		Return CopyCore
	End Function

#End Region

#Region "Reload / Update / Validate / Checkings"
	''' <summary>
	''' A reload re-reads the row by the current key, so after SetCodeMuseTitre it fetches the
	''' record of the other title.
	''' </summary>
	Protected Overrides ReadOnly Property ReloadDataRow As DataRow
		Get
			Return ReadData(Me.CodeMuseTitre)
		End Get
	End Property

	Protected Overrides ReadOnly Property UpdateDataWorker As GallaTor.Data.DBWorker
		Get
			Return Data.NewInterServicesDataWorker.NewInstance()
		End Get
	End Property

	Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, ByVal rowPosition As Integer)
		ArgumentNullException.ThrowIfNull(dRow, "dRow")

		' CdMuseTitre and NumRibMuse go through CInt, so a NULL in either column throws
		' InvalidCastException. NomBanque maps NULL to an empty string explicitly. Iban, Bic and
		' RefUniqueMandat rely on DBNull.ToString returning an empty string.
		Me.SetObjectDatabasePrimaryKeyValue(CInt(dRow("CdMuseTitre")))
		_Iban = dRow("Iban").ToString()
		_Bic = dRow("Bic").ToString()
		_NomBanque = If(dRow.IsNull("NomBanque"), String.Empty, dRow("NomBanque").ToString())
		_RefUniqueMandat = dRow("RefUniqueMandat").ToString()
		_NumRibMuse = CInt(dRow("NumRibMuse"))
	End Sub

	''' <inheritdoc />
	Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
		' The procedure adds (A), updates (U) or deletes (D) the row, and gives the new key on an add.
		Dim queryResult As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_MUSE_SEPA",
			New Microsoft.Data.SqlClient.SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
			New Microsoft.Data.SqlClient.SqlParameter("@CdMuseTitre", SqlDbType.Int) With {.Value = FillParameter(DatabasePrimaryKeyValue)},
			New Microsoft.Data.SqlClient.SqlParameter("@Iban", SqlDbType.VarChar) With {.Value = FillParameter(_Iban)},
			New Microsoft.Data.SqlClient.SqlParameter("@Bic", SqlDbType.VarChar) With {.Value = FillParameter(_Bic)},
			New Microsoft.Data.SqlClient.SqlParameter("@NomBanque", SqlDbType.VarChar) With {.Value = FillParameter(_NomBanque)},
			New Microsoft.Data.SqlClient.SqlParameter("@RefUniqueMandat", SqlDbType.VarChar) With {.Value = FillParameter(_RefUniqueMandat)},
			New Microsoft.Data.SqlClient.SqlParameter("@NumRibMuse", SqlDbType.Int) With {.Value = FillParameter(_NumRibMuse)})
		Return ProcessEntityWithUpdateResults(queryResult)
	End Function

	Protected Overrides Sub OnValidating(e As ValidatingEventArgs)
		ArgumentNullException.ThrowIfNull(e, "e")
		MyBase.OnValidating(e)
		' The checks run in a fixed order and stop at the first failure, so only one warning
		' appears: with both IBAN and BIC empty, only the IBAN message is shown. NomBanque is
		' never checked and may stay empty.
		If CodeMuseTitre <= 0 Then
			GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le code du titre Muse rattaché à cette information SEPA est obligatoire !")
			e.Validated = False
		ElseIf String.IsNullOrEmpty(_Iban) Then
			GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'IBAN de cette information SEPA est obligatoire !")
			e.Validated = False
		ElseIf String.IsNullOrEmpty(_Bic) Then
			GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le code BIC de cette information SEPA est obligatoire !")
			e.Validated = False
		ElseIf String.IsNullOrEmpty(_RefUniqueMandat) Then
			GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le numéro RUM de cette information SEPA est obligatoire !")
			e.Validated = False
		ElseIf NumeroRibMuse <= 0 Then
			GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le numero de RIB Muse rattaché à cette information SEPA est obligatoire !")
			e.Validated = False
		End If
	End Sub

#End Region

#Region "Properties"
	Public Overrides ReadOnly Property IdentiteEntiteMetier As String
		Get
			' The business identity is the title code, formatted by ToNumberInvariantString.
			Return Me.CodeMuseTitre.ToNumberInvariantString
		End Get
	End Property

	Public Overrides ReadOnly Property TypeEntiteMetier As String
		Get
			Return "SEPA Muse"
		End Get
	End Property

	Public ReadOnly Property CodeMuseTitre As Integer
		Get
			' The title code is not stored in its own field; it is the primary key value converted
			' with CInt.
			Return CInt(DatabasePrimaryKeyValue)
		End Get
	End Property

	Public Property Iban As String
		Get
			Return _Iban
		End Get
		Set(ByVal value As String)
			' Object.Equals treats two Nothing values as equal, so assigning the same value, or
			' Nothing over Nothing, raises no notification.
			If Not Object.Equals(_Iban, value) Then
				OnPropertyChanging("Iban")
				_Iban = value
				OnPropertyChanged("Iban")
			End If
		End Set
	End Property

	Public Property Bic As String
		Get
			Return _Bic
		End Get
		Set(ByVal value As String)
			If Not Object.Equals(_Bic, value) Then
				OnPropertyChanging("Bic")
				_Bic = value
				OnPropertyChanged("Bic")
			End If
		End Set
	End Property

	Public Property NomBanque As String
		Get
			Return _NomBanque
		End Get
		Set(ByVal value As String)
			If Not Object.Equals(_NomBanque, value) Then
				OnPropertyChanging("NomBanque")
				_NomBanque = value
				OnPropertyChanged("NomBanque")
			End If
		End Set
	End Property

	Public Property ReferenceUniqueMandat As String
		Get
			Return _RefUniqueMandat
		End Get
		Set(ByVal value As String)
			If Not Object.Equals(_RefUniqueMandat, value) Then
				' TypeInitialisationSepa is derived from this field, so its change is announced
				' together with the mandate reference.
				OnPropertyChanging("ReferenceUniqueMandat", "TypeInitialisationSepa")
				_RefUniqueMandat = value
				OnPropertyChanged("ReferenceUniqueMandat", "TypeInitialisationSepa")
			End If
		End Set
	End Property

	Public ReadOnly Property TypeInitialisationSepa As TypeInitSepa
		Get
			' Computed on each read: Nothing or "" gives NonDefini, "++4711" gives
			' NouvelleAdhesion through the ordinal "++" prefix test, and "ABC123" gives Existante.
			If String.IsNullOrEmpty(_RefUniqueMandat) Then
				Return TypeInitSepa.NonDefini
			Else
				Return If(_RefUniqueMandat.StartsWith("++", StringComparison.Ordinal), TypeInitSepa.NouvelleAdhesion, TypeInitSepa.Existante)
			End If
		End Get
	End Property

	Public Property NumeroRibMuse As Integer
		Get
			Return _NumRibMuse
		End Get
		Set(value As Integer)
			If Not Object.Equals(_NumRibMuse, value) Then
				OnPropertyChanging("NumeroRibMuse")
				_NumRibMuse = value
				OnPropertyChanged("NumeroRibMuse")
			End If
		End Set
	End Property

	''' <summary>
	''' Indique si cet objet SEPA Muse correspond au première SEPA Muse avec ce RUM.
	''' </summary>
	Public ReadOnly Property IsFirst As Boolean
		Get
			' Each read queries the database through LoadFirst. When no record with this reference
			' exists, this one still counts as first. A Nothing reference makes LoadFirst throw
			' ArgumentNullException.
			Dim sepaF As SepaMuse = LoadFirst(Me.ReferenceUniqueMandat)
			Return sepaF Is Nothing OrElse sepaF.CodeMuseTitre = Me.CodeMuseTitre
		End Get
	End Property
#End Region


	''' <summary>
	''' Lets code in the same assembly re-key an existing record; the key change is wrapped in
	''' CodeMuseTitre notifications and skipped when the code is unchanged.
	''' </summary>
	Friend Sub SetCodeMuseTitre(ByVal cdMuseTitre As Integer)
		If Not Object.Equals(Me.CodeMuseTitre, cdMuseTitre) Then
			Me.OnPropertyChanging("CodeMuseTitre")
			Me.SetObjectDatabasePrimaryKeyValue(cdMuseTitre, True)
			Me.OnPropertyChanged("CodeMuseTitre")
		End If
	End Sub

#Region "Shared Methods"


	Private Shared Function ReadData(ByVal cdMuseTitre As Integer) As DataRow
		' Reads the single row for one title; Load and ReloadDataRow both go through this call.
		Return Data.NewInterServicesDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_MUSE_SEPA", New SqlClient.SqlParameter("@CdMuseTitre", cdMuseTitre))
	End Function


	Public Overloads Shared Function Load(titMuse As TitreMuse) As SepaMuse
		ArgumentNullException.ThrowIfNull(titMuse, "titMuse")
		Dim owRow As DataRow = ReadData(titMuse.IdMuseTitre)
		' A title without a SEPA record yields Nothing, not an exception.
		If owRow IsNot Nothing Then
			Return New SepaMuse(owRow, 1)
		Else
			Return Nothing
		End If
	End Function

	Public Overloads Shared Function LoadFirst(rum As String) As SepaMuse
		ArgumentNullException.ThrowIfNull(rum, "rum")
		' The procedure decides which record counts as first; this method only wraps the single
		' row it returns, or returns Nothing.
		Dim owRow As DataRow = Data.NewInterServicesDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "dbo.sp_getfirst_FAC_MUSE_SEPA_Rum", New SqlClient.SqlParameter("@RefUniqueMandat", rum))
		If owRow IsNot Nothing Then
			Return New SepaMuse(owRow, 1)
		Else
			Return Nothing
		End If
	End Function

#End Region
End Class
End Namespace
