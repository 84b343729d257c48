' Represents a stored ResteMuse line linked through a titre key to a TitreMuse and to a
' Comptabilite. The titre is loaded lazily. _CdMuseTitre holds the key, _MuseTitre the cached
' object and _Loaded_Titre whether a lookup has already run. SetCodeMuseTitre clears that cache,
' so the next MuseTitre read looks the titre up again. A line built from a ResteMuseImport has no
' key yet, so DeterminerTitre searches for a titre from the line's own data and writes the key it
' finds back. The three fields go through the fast serializer in a fixed order.
Imports GallaTor.Data
Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports SqlClient = Microsoft.Data.SqlClient

Imports Lordaren.InterServices.Objets



Namespace Objets
<Serializable()>
Partial Public NotInheritable Class ResteMuse
	Inherits BaseResteMuse
	Implements ICopyable(Of ResteMuse)

#Region "Variables priv�es"
	''' <summary>
	''' Key of the related titre, where 0 means no titre is known.
	''' </summary>
	Private _CdMuseTitre As Integer
	''' <summary>
	''' Set to True once a titre lookup has run, even when it found nothing, so a missing titre is
	''' not searched again on every read.
	''' </summary>
	Private _Loaded_Titre As Boolean
	Private _MuseTitre As TitreMuse
#End Region

#Region "Constructeurs"
	Private Sub New()
		MyBase.new(GetType(ResteMuse))
	End Sub

	Private Sub New(dRow As DataRow, rowPosition As Integer)
		MyBase.new(GetType(ResteMuse), dRow, rowPosition)
	End Sub

	Public Sub New(resteImport As ResteMuseImport)
		MyBase.new(GetType(ResteMuse))
		' The base constructor has already run when this check throws. A valid import is then
		' handed to IntegrerResteMuse.
		If (resteImport Is Nothing) Then Throw New ArgumentNullException("resteImport")

		Me.IntegrerResteMuse(resteImport)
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

	Protected Overrides Sub InternalSerializeOwnedData(writer As Global.GallaTor.FastSerializer.SerializationWriter, context As Object)
		If (writer Is Nothing) Then Throw New ArgumentNullException("writer")
		MyBase.InternalSerializeOwnedData(writer, context)

		' The write order must match the read order in InternalDeserializeOwnedData: an optimized
		' Int32, then a Boolean, then an object. Reordering either side misreads the stream.
		writer.WriteOptimized(_CdMuseTitre)
		writer.Write(_Loaded_Titre)
		writer.WriteObject(_MuseTitre)
	End Sub

	Protected Overrides Sub InternalDeserializeOwnedData(reader As Global.GallaTor.FastSerializer.SerializationReader, context As Object)
		If (reader Is Nothing) Then Throw New ArgumentNullException("reader")
		MyBase.InternalDeserializeOwnedData(reader, context)

		With (reader)
			_CdMuseTitre = .ReadOptimizedInt32()
			_Loaded_Titre = .ReadBoolean()
			_MuseTitre = DirectCast(.ReadObject(), TitreMuse)
		End With
	End Sub
#End Region

#Region "M�thodes de copie"
	Public Shadows Function Copy() As ResteMuse Implements ICopyable(Of ResteMuse).Copy
		' retourne une copie profonde de cet objet
		Return DirectCast(Me.CopyCore(), ResteMuse)
	End Function
#End Region

#Region "Chargement et synchronisation"
	Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
		Get
			Return ReadData(Me.IdMuseReste)
		End Get
	End Property

	Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
		Get
			Return Global.Lordaren.Data.NewInterServicesDataWorker.NewInstance()
		End Get
	End Property

	Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
		If (dRow Is Nothing) Then Throw New ArgumentNullException("dRow")

		' The primary key and titre key are set before the base mapping runs.
		' InternalCodeComptabilite takes the CdComptabilite column as a string, so a DBNull there
		' gives an empty string.
		MyBase.SetObjectDatabasePrimaryKeyValue(CType(dRow.Item("IdMuseReste"), Integer))

		_CdMuseTitre = CType(dRow.Item("CdMuseTitre"), Integer)
		Me.InternalCodeComptabilite = dRow.Item("CdComptabilite").ToString()

		MyBase.FillEntityFromDataRow(dRow, rowPosition)
	End Sub
#End Region

#Region "Propri�t�s sur l'objet m�tier"
	''' <summary>
	''' Identit� de cette entit� m�tier
	''' </summary>
	Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
		Get
			' The identity is the primary key formatted with invariant number formatting.
			Return Me.IdMuseReste.ToNumberInvariantString()
		End Get
	End Property

	''' <summary>
	''' R�cup�re le type m�tier de cet objet
	''' </summary>
	Public Overrides ReadOnly Property TypeEntiteMetier() As String
		Get
			Return "Ligne d'�tat des restes Muse"
		End Get
	End Property

	''' <summary>
	''' Identifiant unique de la ligne
	''' </summary>
	Public ReadOnly Property IdMuseReste() As Integer
		Get
			Return CType(MyBase.DatabasePrimaryKeyValue, Integer)
		End Get
	End Property

	Public ReadOnly Property CodeMuseTitre() As Integer
		Get
			Return _CdMuseTitre
		End Get
	End Property

	Public ReadOnly Property MuseTitre() As TitreMuse
		Get
			' The first read with a nonzero key triggers a database lookup, so HasTitre can also
			' cause a query.
			Me.LoadRelatedTitre()
			Return _MuseTitre
		End Get
	End Property

	Public ReadOnly Property HasTitre() As Boolean
		Get
			Return (Me.MuseTitre IsNot Nothing)
		End Get
	End Property

	''' <summary>
	''' Le code de la comptabilit� associ� � cette ligne de reste
	''' </summary>
	Public ReadOnly Property CodeComptabilite() As String
		Get
			' The value comes from the comptabilite object rather than from a stored code, and is
			' an empty string when that object is Nothing.
			If (Me.InternalComptabilite IsNot Nothing) Then
				Return Me.InternalComptabilite.IdComptabilite
			Else
				Return String.Empty
			End If
		End Get
	End Property

	Public ReadOnly Property Comptabilite() As Comptabilite
		Get
			Return Me.InternalComptabilite
		End Get
	End Property

#End Region

	Friend Sub SetCodeMuseTitre(cdMuseTitre As Integer)
		' Only an actual change clears the cached titre and resets the flag, so setting the same
		' key keeps the current object. Both notifications name the key and the titre.
		If (Not Object.Equals(_CdMuseTitre, cdMuseTitre)) Then
			MyBase.OnPropertyChanging("CodeMuseTitre", "MuseTitre")
			_CdMuseTitre = cdMuseTitre
			_MuseTitre = Nothing
			_Loaded_Titre = False
			MyBase.OnPropertyChanged("CodeMuseTitre", "MuseTitre")
		End If
	End Sub

	Public Sub DeterminerTitre()
		' With a positive key, the titre comes from that key and the flag gets set, which skips
		' the search below.
		If (_CdMuseTitre > 0) Then Me.LoadRelatedTitre()
		' Reached only when the key is 0 or negative and no lookup has run yet.
		If (Not _Loaded_Titre) Then
			MyBase.OnPropertyChanging("MuseTitre")

			' Special case when no comptabilite is set and MuseAnneeTitre equals 2013. The search
			' runs under code CAB first, then under CAR if CAB finds nothing or finds a titre
			' whose CodeTiers differs from MuseCodeTiers. A CAR match with another tiers is
			' dropped and the code is cleared. For example, if CAB finds a titre with a different
			' tiers and CAR finds one with the same tiers, the CAR titre is kept with code CAR.
			If (Me.Comptabilite Is Nothing) And (Me.MuseAnneeTitre = 2013) Then
				Me.InternalCodeComptabilite = "CAB"
				_MuseTitre = TitreMuse.Load(Me)
				If (_MuseTitre Is Nothing) OrElse (_MuseTitre.CodeTiers <> MuseCodeTiers) Then
					Me.InternalCodeComptabilite = "CAR"
					_MuseTitre = TitreMuse.Load(Me)
					If (_MuseTitre IsNot Nothing) AndAlso (_MuseTitre.CodeTiers <> MuseCodeTiers) Then
						_MuseTitre = Nothing
						Me.InternalCodeComptabilite = String.Empty
					End If
				End If
			Else
				' d�termination du titre associ� � cet article.
				_MuseTitre = TitreMuse.Load(Me)
			End If

			' Nothing converts to 0 for Integer, so the key becomes 0 when no titre is found. For
			' example, a found titre with IdMuseTitre 57 and a current key of 0 raises the key
			' change events and stores 57.
			Dim cdMuseTitre As Integer = If((_MuseTitre Is Nothing), Nothing, _MuseTitre.IdMuseTitre)
			If (Not Object.Equals(_CdMuseTitre, cdMuseTitre)) Then
				MyBase.OnPropertyChanging("CodeMuseTitre")
				_CdMuseTitre = cdMuseTitre
				MyBase.OnPropertyChanged("CodeMuseTitre")
			End If

			' The flag is set whatever the outcome, so later MuseTitre reads do not search again
			' until SetCodeMuseTitre resets it.
			_Loaded_Titre = True
			MyBase.OnPropertyChangedWithKeepDatastate("MuseTitre")
		End If
	End Sub

	Private Sub LoadRelatedTitre()
		' Nothing compares as 0 here, so any nonzero key that has not been looked up yet is
		' loaded, including a negative one.
		If (_CdMuseTitre <> Nothing) AndAlso (Not _Loaded_Titre) Then
			MyBase.OnPropertyChanging("MuseTitre")
			_MuseTitre = TitreMuse.Load(_CdMuseTitre)

			' on s'assure que la comptabilit� est la m�me que le titre.
			If (_MuseTitre IsNot Nothing) And (Me.InternalComptabilite Is Nothing) Then Me.InternalCodeComptabilite = _MuseTitre.CodeComptabilite

			_Loaded_Titre = True
			MyBase.OnPropertyChangedWithKeepDatastate("MuseTitre")
		End If
	End Sub

	Private Shared Function ReadData(idResteMuse As Integer) As DataRow
		Return DirectCast(Global.Lordaren.Data.NewInterServicesDataWorker.NewInstance(), Global.GallaTor.Data.SqlServer.SqlServerWorker).GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_MUSE_RESTE", New SqlClient.SqlParameter("@IdResteMuse", idResteMuse))
	End Function

#Region "Chargement"
	Public Shared Function Load(idResteMuse As Integer) As ResteMuse
		' A non-positive id and a missing row both return Nothing. The row found is mapped as
		' position 1.
		If (idResteMuse <= 0) Then Return Nothing

		Dim dRow = ReadData(idResteMuse)
		If (dRow Is Nothing) Then Return Nothing

		Return New ResteMuse(dRow, 1)
	End Function
#End Region

End Class
End Namespace
