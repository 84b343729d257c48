' Represents one billing service row (code, organisme, category, labels, validity period, special
' type, automatic-debit discount rate, group) and keeps it in step with the database through
' stored procedures. Rows come in through FillEntityFromDataRow, go out through a single save
' procedure driven by a mode letter, and are checked by OnValidating before saving. The fast
' serializer writes the fields in a fixed order that the reader must repeat. Two shared caches,
' one keyed by id and one by organisme plus code, are created empty on first use and filled one
' row per cache miss. Saving drops the matching entries, and ResetDictionary() drops both caches.
Imports System.Runtime.Serialization

Imports Microsoft.Data.SqlClient

Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core.UserMessage

Imports Lordaren.Core.Objets
Imports Lordaren.Data
Imports Lordaren.InterServices.Objets

Namespace Objets
	''' <summary>
	''' Equality and hashing go by IdPrestation alone, so two instances loaded from the same row
	''' compare equal even when their other fields differ.
	''' </summary>
	<Serializable()>
	Public NotInheritable Class Prestation
		Inherits BaseLordarenUpdatableDataEntity
		Implements ICopyable(Of Prestation)

#Region " Champs privés "

		''' <summary>
		''' Must be unique within an organisme; OnValidating checks this only when the entity is
		''' being created.
		''' </summary>
		Private _CodePrestation As String
		Private _CdCategorie As String
		Private _LibPrestation As String
		Private _LibForPrint As String
		''' <summary>
		''' Date.MinValue here means no start date was entered, and validation refuses it.
		''' </summary>
		Private _DtDebValidite As Date
		''' <summary>
		''' Date.MinValue means the row has no end date (null column); validation and the date
		''' comparison both treat it as open-ended.
		''' </summary>
		Private _DtFinValidite As Date
		''' <summary>
		''' Holds an empty string when the column is null.
		''' </summary>
		Private _TypeSpecial As String
		Private _TauxRemisePrelAuto As Decimal
		''' <summary>
		''' IsIpg and IsControleLaitier are derived from this value.
		''' </summary>
		Private _Groupe As String

		''' <summary>
		''' Both caches stay Nothing until first accessed through DictionaryFromId or
		''' DictionaryFromCode, and go back to Nothing after ResetDictionary().
		''' </summary>
		Private Shared _DicPrestationsId As PrestationIdDictionary
		Private Shared _DicPrestationsCode As PrestationCodeDictionary

#End Region

		''' <summary>
		''' Sets the strings to empty rather than Nothing, so the IsNullOrEmpty checks and the
		''' serializer see empty text. The dates stay at Date.MinValue, which validation reads as a
		''' missing start and an open end.
		''' </summary>
		Public Sub New()
			MyBase.New(RegleAutorisationEntite.SectionFacturation, RegleAutorisationEntite.RestreinteSection, RegleAutorisationEntite.RestreinteSection, RegleAutorisationEntite.RestreinteSection)
			_CodePrestation = [String].Empty
			_CdCategorie = [String].Empty
			_LibPrestation = [String].Empty
			_LibForPrint = [String].Empty
			_TypeSpecial = [String].Empty
			_Groupe = [String].Empty
		End Sub

		''' <summary>
		''' Used by both Load overloads, which always pass row position 1.
		''' </summary>
		Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Int32)
			MyBase.New(RegleAutorisationEntite.SectionFacturation, RegleAutorisationEntite.RestreinteSection, RegleAutorisationEntite.RestreinteSection, RegleAutorisationEntite.RestreinteSection, dRow, rowPosition)
		End Sub

#Region " Sérialization "

		''' <summary>
		''' Serialization constructor; the base class restores the state.
		''' </summary>
		Private Sub New(ByVal info As SerializationInfo, context As StreamingContext)
			MyBase.New(info, context)
		End Sub

		<Security.SecurityCritical()>
		Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
			MyBase.GetObjectData(info, context)
		End Sub

		''' <summary>
		''' The base data is written first, then the fields in a fixed order.
		''' InternalDeserializeOwnedData reads them back in exactly this order, so adding, removing
		''' or reordering a field here needs the same change there.
		''' </summary>
		Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As SerializationWriter, ByVal context As Object)
			If writer Is Nothing Then Throw New ArgumentNullException(NameOf(writer))

			MyBase.InternalSerializeOwnedData(writer, context)

			writer.WriteOptimized(_CodePrestation)
			writer.WriteOptimized(_CdCategorie)
			writer.WriteOptimized(_LibPrestation)
			writer.WriteOptimized(_LibForPrint)
			writer.WriteOptimized(_DtDebValidite)
			writer.WriteOptimized(_DtFinValidite)
			writer.WriteOptimized(_TypeSpecial)
			writer.WriteOptimized(_TauxRemisePrelAuto)
			writer.WriteOptimized(_Groupe)
		End Sub

		''' <summary>
		''' Mirrors the write order in InternalSerializeOwnedData one field at a time; any mismatch
		''' would shift every later value.
		''' </summary>
		Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As SerializationReader, ByVal context As Object)
			If reader Is Nothing Then Throw New ArgumentNullException(NameOf(reader))

			MyBase.InternalDeserializeOwnedData(reader, context)

			With reader
				_CodePrestation = .ReadOptimizedString
				_CdCategorie = .ReadOptimizedString
				_LibPrestation = .ReadOptimizedString
				_LibForPrint = .ReadOptimizedString
				_DtDebValidite = .ReadOptimizedDateTime
				_DtFinValidite = .ReadOptimizedDateTime
				_TypeSpecial = .ReadOptimizedString
				_TauxRemisePrelAuto = .ReadOptimizedDecimal
				_Groupe = .ReadOptimizedString
			End With
		End Sub

#End Region

#Region " Copyable "

		Public Function Copy() As Prestation Implements ICopyable(Of Prestation).Copy
			' The cast assumes CopyCore returns a Prestation for this class.
			Return DirectCast(CopyCore(), Prestation)
		End Function

#End Region

		Public Overrides Function Equals(ByVal obj As Object) As Boolean
			Dim cible As Prestation = TryCast(obj, Prestation)
			Return cible IsNot Nothing AndAlso IdPrestation = cible.IdPrestation
		End Function

		Public Overrides Function GetHashCode() As Int32
			Return IdPrestation.GetHashCode
		End Function

		''' <summary>
		''' Returns the label, so lists and bound controls show the service name.
		''' </summary>
		Public Overrides Function ToString() As String
			Return _LibPrestation
		End Function

#Region " Implémente BaseDataEntity "

		Protected Overrides ReadOnly Property ReloadDataRow As DataRow
			Get
				' Rereads the row by id with the same procedure that Load uses.
				Return ReadData(IdPrestation)
			End Get
		End Property

#End Region

#Region " Implémente BaseUpdatableDataEntity "

		Protected Overrides ReadOnly Property UpdateDataWorker As GallaTor.Data.DBWorker
			Get
				' A new worker instance is returned on each access.
				Return Lordaren.Data.NewInterServicesDataWorker.NewInstance
			End Get
		End Property


		''' <summary>
		''' Maps the columns to the fields. Only DtFinValidite, TypeSpecial and Groupe accept nulls.
		''' DtDebValidite and TauxRemisePrelAuto go straight through CDate and CType, so a null in
		''' either would raise a cast error.
		''' </summary>
		Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
			If dRow Is Nothing Then Throw New ArgumentNullException(NameOf(dRow))

			' The primary key is set first, so IdPrestation is valid as soon as the fields are
			' filled.
			SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdPrestation")))

			_CodePrestation = dRow("CodePrestation").ToString
			CodeOrganisme = dRow("CdOrganisme").ToString
			_CdCategorie = dRow("CdCategorie").ToString
			_LibPrestation = dRow("LibPrestation").ToString
			_LibForPrint = dRow("LibForPrint").ToString
			_DtDebValidite = CDate(dRow("DtDebValidite"))
			' A null end date becomes Date.MinValue; for example, an open-ended row reloads with
			' no end date, and validation skips the order check.
			_DtFinValidite = If(Not dRow.IsNull("DtFinValidite"), CDate(dRow("DtFinValidite")), Date.MinValue)
			_TypeSpecial = If(Not dRow.IsNull("TypeSpecial"), dRow("TypeSpecial").ToString(), [String].Empty)
			_TauxRemisePrelAuto = CType(dRow("TauxRemisePrelAuto"), Decimal)
			_Groupe = If(Not dRow.IsNull("Groupe"), dRow("Groupe").ToString(), [String].Empty)
		End Sub

		''' <inheritdoc />
		Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
			' The procedure adds (A), updates (U) or deletes (D) the row, and gives the new key on an add.
			Dim queryResult As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_PRESTATIONS",
				New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
				New SqlParameter("@IdPrestation", SqlDbType.Int) With {.Value = FillParameter(DatabasePrimaryKeyValue)},
				New SqlParameter("@CodePrestation", SqlDbType.VarChar) With {.Value = FillParameter(_CodePrestation)},
				New SqlParameter("@CdOrganisme", SqlDbType.VarChar) With {.Value = FillParameter(CodeOrganisme)},
				New SqlParameter("@CdCategorie", SqlDbType.VarChar) With {.Value = FillParameter(_CdCategorie)},
				New SqlParameter("@LibPrestation", SqlDbType.VarChar) With {.Value = FillParameter(_LibPrestation)},
				New SqlParameter("@LibForPrint", SqlDbType.VarChar) With {.Value = FillParameter(_LibForPrint)},
				New SqlParameter("@DtDebValidite", SqlDbType.DateTime) With {.Value = FillParameter(_DtDebValidite)},
				New SqlParameter("@DtFinValidite", SqlDbType.DateTime) With {.Value = FillParameter(_DtFinValidite)},
				New SqlParameter("@TypeSpecial", SqlDbType.VarChar) With {.Value = FillParameter(_TypeSpecial)},
				New SqlParameter("@TauxRemisePrelAuto", SqlDbType.Decimal) With {.Value = FillParameter(_TauxRemisePrelAuto)},
				New SqlParameter("@Groupe", SqlDbType.VarChar) With {.Value = FillParameter(_Groupe)})
			' Cache entries are only dropped when this reports success; a failed save leaves the
			' cached copy as it was.
			Dim saved As Boolean = ProcessEntityWithUpdateResults(queryResult)
			' Once saved, the shared cache drops this entry: the next lookup reads the row again.
			If saved Then
				ResetDictionary(IdPrestation)
				' The code-keyed entry is built from the organisme and the current code; it is
				' skipped when no organisme is set.
				If Organisme IsNot Nothing Then ResetDictionary(Organisme, _CodePrestation)
			End If
			Return saved
		End Function

		''' <summary>
		''' Checks run in a fixed order, and only the first failure shows a warning and clears
		''' Validated. The two database checks come last, so they run only when every field check
		''' has passed.
		''' </summary>
		Protected Overrides Sub OnValidating(e As ValidatingEventArgs)
			If e Is Nothing Then Throw New ArgumentNullException(NameOf(e))

			MyBase.OnValidating(e)

			If [String].IsNullOrEmpty(_CodePrestation) Then
				MessageWarning(WarnTitleSaisieIncomplete, "Le code de cette prestation est obligatoire !")
				e.Validated = False
			ElseIf [String].IsNullOrEmpty(CodeOrganisme) Then
				MessageWarning(WarnTitleSaisieIncomplete, "Le code organisme propiétaire de cette prestation est obligatoire !")
				e.Validated = False
			ElseIf [String].IsNullOrEmpty(_CdCategorie) Then
				MessageWarning(WarnTitleSaisieIncomplete, "Le code catégorie de cette prestation est obligatoire !")
				e.Validated = False
			ElseIf [String].IsNullOrEmpty(_LibPrestation) Then
				MessageWarning(WarnTitleSaisieIncomplete, "Le libellé de cette prestation est obligatoire !")
				e.Validated = False
			ElseIf [String].IsNullOrEmpty(_LibForPrint) Then
				MessageWarning(WarnTitleSaisieIncomplete, "Le libellé de cette prestation pour l'impression est obligatoire !")
				e.Validated = False
			ElseIf _DtDebValidite = Date.MinValue Then
				MessageWarning(WarnTitleSaisieIncomplete, "La date de début de validité de cette prestation pour l'impression est obligatoire !")
				e.Validated = False
			ElseIf _DtFinValidite <> Date.MinValue AndAlso _DtFinValidite <= _DtDebValidite Then
				MessageWarning(WarnTitleSaisieNonValide, "La date de fin de validité de cette prestation ne peut pas être inférieure ou égale à la date de début de validité !")
				e.Validated = False
			ElseIf EstIncoherent(Me) Then
				MessageWarning(WarnTitleSaisieNonValide, "La période de validité de cette prestation est incompatible avec d'autres éléments utilisants cette prestation !")
				e.Validated = False
			ElseIf DataState = GallaTor.Objets.Core.DataState.Creation AndAlso IdExists(Organisme, _CodePrestation) Then
				MessageWarning(WarnTitleUidExists, "Le code '{0}' n'est pas valide car il est déjà utilisé dans une autre prestation !", _CodePrestation)
				e.Validated = False
			End If
		End Sub

		''' <summary>
		''' Refuses deletion with a critical message while IsUsed reports linked rows; otherwise the
		''' base class deletes.
		''' </summary>
		Public Overrides Function Delete() As Boolean
			If EstUtilise Then
				MessageCritical(WarnTitleSuppressionImpossible, "La prestation '{0}' ne peut être supprimée car il y a des élements qui y sont rattachés !", _CodePrestation)
				Return False
			Else
				Return MyBase.Delete()
			End If
		End Function

#End Region

		Public Overrides ReadOnly Property IdentiteEntiteMetier As String
			Get
				' The identity is the numeric key, formatted culture-invariantly.
				Return IdPrestation.ToNumberInvariantString
			End Get
		End Property

		Public Overrides ReadOnly Property TypeEntiteMetier As String
			Get
				Return "Prestation"
			End Get
		End Property

#Region " Propriétés "

		Public ReadOnly Property IdPrestation() As Integer
			Get
				' The database key narrowed to Int32.
				Return CInt(DatabasePrimaryKeyValue)
			End Get
		End Property

		''' <summary>
		''' The getter looks the category up by organisme and category code, and returns Nothing
		''' when no organisme is set.
		''' </summary>
		Public Property Categorie() As CategoriePrestation
			Get
				Return If(Organisme IsNot Nothing, CategoriePrestation.GetCategoriePrestation(Organisme, _CdCategorie), Nothing)
			End Get
			Set(ByVal value As CategoriePrestation)
				' Reads the current category through the getter, which goes through the category
				' lookup.
				Dim oldIdentifier As String = If(Categorie Is Nothing, [String].Empty, Categorie.TextIdentifier)
				Dim newIdentifier As String = If(value Is Nothing, [String].Empty, value.TextIdentifier)

				' Categories are compared by TextIdentifier, not by reference; setting a category
				' therefore also replaces CodeOrganisme, and setting Nothing clears both codes.
				If Not Object.Equals(oldIdentifier, newIdentifier) Then
					OnPropertyChanging("Categorie", "CodeCategorie", "TextIdentifier")

					If value Is Nothing Then
						CodeOrganisme = [String].Empty
						_CdCategorie = [String].Empty
					Else
						CodeOrganisme = value.CodeOrganisme
						_CdCategorie = value.IdCategorie
					End If

					OnPropertyChanged("Categorie", "CodeCategorie", "TextIdentifier")
				End If
			End Set
		End Property

		''' <summary>
		''' Read-only; it changes only through the Categorie setter.
		''' </summary>
		Public ReadOnly Property CodeCategorie() As String
			Get
				Return _CdCategorie
			End Get
		End Property

		Public Property CodePrestation() As String
			Get
				Return _CodePrestation
			End Get
			Set(ByVal value As String)
				If Not Object.Equals(_CodePrestation, value) Then
					OnPropertyChanging("CodePrestation", "TextIdentifier")
					_CodePrestation = value
					OnPropertyChanged("CodePrestation", "TextIdentifier")
				End If
			End Set
		End Property

		''' <summary>
		''' Shadows the base property only to expose it under this type; reads and writes go
		''' straight to the base.
		''' </summary>
		Public Shadows Property Organisme() As Organisme
			Get
				Return MyBase.Organisme
			End Get
			Set(ByVal value As Organisme)
				MyBase.Organisme = value
			End Set
		End Property

		''' <summary>
		''' Forwards to the base; the Categorie setter writes through here.
		''' </summary>
		Public Shadows Property CodeOrganisme() As String
			Get
				Return MyBase.CodeOrganisme
			End Get
			Set(ByVal value As String)
				MyBase.CodeOrganisme = value
			End Set
		End Property

		''' <summary>
		''' Joins organisme code, category code and service code with a fixed separator character.
		''' The Categorie and CodePrestation setters raise change notifications for it.
		''' </summary>
		Public ReadOnly Property TextIdentifier As String
			Get
				Return CodeOrganisme & "�" & _CdCategorie & "�" & _CodePrestation
			End Get
		End Property

		Public Property LibellePrestation() As String
			Get
				Return _LibPrestation
			End Get
			Set(ByVal value As String)
				If Not Object.Equals(_LibPrestation, value) Then
					OnPropertyChanging("LibellePrestation")
					_LibPrestation = value
					OnPropertyChanged("LibellePrestation")
				End If
			End Set
		End Property

		Public Property LibellePrestationForPrint() As String
			Get
				Return _LibForPrint
			End Get
			Set(ByVal value As String)
				If Not Object.Equals(_LibForPrint, value) Then
					OnPropertyChanging("LibellePrestationForPrint")
					_LibForPrint = value
					OnPropertyChanged("LibellePrestationForPrint")
				End If
			End Set
		End Property

		Public Property DateDebutValidite() As Date
			Get
				Return _DtDebValidite
			End Get
			Set(ByVal value As Date)
				' Object.Equals boxes both dates and compares their values, so assigning the same
				' date raises no notification.
				If Not Object.Equals(_DtDebValidite, value) Then
					OnPropertyChanging("DateDebutValidite")
					_DtDebValidite = value
					OnPropertyChanged("DateDebutValidite")
				End If
			End Set
		End Property

		Public Property DateFinValidite() As Date
			Get
				Return _DtFinValidite
			End Get
			Set(ByVal value As Date)
				If Not Object.Equals(_DtFinValidite, value) Then
					OnPropertyChanging("DateFinValidite")
					_DtFinValidite = value
					OnPropertyChanged("DateFinValidite")
				End If
			End Set
		End Property

		Public Property TypeSpecial() As String
			Get
				Return _TypeSpecial
			End Get
			Set(ByVal value As String)
				If Not Object.Equals(_TypeSpecial, value) Then
					OnPropertyChanging("TypeSpecial")
					_TypeSpecial = value
					OnPropertyChanged("TypeSpecial")
				End If
			End Set
		End Property

		Public Property TauxRemisePrelAuto() As Decimal
			Get
				Return _TauxRemisePrelAuto
			End Get
			Set(ByVal value As Decimal)
				If Not Object.Equals(_TauxRemisePrelAuto, value) Then
					OnPropertyChanging("TauxRemisePrelAuto")
					_TauxRemisePrelAuto = value
					OnPropertyChanged("TauxRemisePrelAuto")
				End If
			End Set
		End Property

		Public Property Groupe() As String
			Get
				Return _Groupe
			End Get
			Set(ByVal value As String)
				If Not Object.Equals(_Groupe, value) Then
					' IsIpg and IsControleLaitier are notified with Groupe because both are
					' computed from it.
					OnPropertyChanging("Groupe", "IsIpg", "IsControleLaitier")
					_Groupe = value
					OnPropertyChanged("Groupe", "IsIpg", "IsControleLaitier")
				End If
			End Set
		End Property

		''' <summary>
		''' True only when the group is exactly "IPG".
		''' </summary>
		Public ReadOnly Property IsIpg() As Boolean
			Get
				Return _Groupe = "IPG"
			End Get
		End Property

		''' <summary>
		''' True only when the group is exactly "CL".
		''' </summary>
		Public ReadOnly Property IsControleLaitier() As Boolean
			Get
				Return _Groupe = "CL"
			End Get
		End Property

#End Region

		''' <summary>
		''' Queries the database on every read; nothing is cached.
		''' </summary>
		Public ReadOnly Property EstUtilise() As Boolean
			Get
				Return IsUsed(Me)
			End Get
		End Property

		''' <summary>
		''' Returns the row for the id, or whatever the worker gives when no row matches, which Load
		''' treats as Nothing.
		''' </summary>
		Private Shared Function ReadData(ByVal idPrest As Integer) As DataRow
			Dim pIdPrest As Int32 = idPrest

			Return NewInterServicesDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_PRESTATIONS_Id",
			 New SqlParameter("@IdPrestation", pIdPrest))
		End Function

		Private Shared Function Load(ByVal idPrest As Integer) As Prestation
			Dim dRow As DataRow = ReadData(idPrest)
			' Yields Nothing when no row matches, and callers then leave the cache unchanged.
			Return If(dRow IsNot Nothing, New Prestation(dRow, 1), Nothing)
		End Function

		''' <summary>
		''' Passes the code as given, without trimming, while the cache key built by BuildKey uses
		''' the trimmed code.
		''' </summary>
		Private Shared Function Load(ByVal orga As Organisme, ByVal codePrestation As String) As Prestation
			If orga Is Nothing Then Throw New ArgumentNullException("orga")

			Dim pOrga As String = orga.IdOrganisme
			Dim pPrestation As String = codePrestation
			Dim dRow As DataRow = NewInterServicesDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_PRESTATIONS_Code",
			 New SqlParameter("@CdOrganisme", pOrga),
			 New SqlParameter("@CodePrestation", pPrestation))

			Return If(dRow IsNot Nothing, New Prestation(dRow, 1), Nothing)
		End Function

		Public Shared Function IsUsed(ByVal prest As Prestation) As Boolean
			If prest Is Nothing Then Throw New ArgumentNullException("prest")
			Dim pPrest As Int32 = prest.IdPrestation

			Return CInt(NewInterServicesDataWorker.NewInstance.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getused_FAC_PRESTATIONS",
			 New SqlParameter("@CdPrestation", pPrest))) > 0
		End Function

		''' <summary>
		''' True when the procedure counts at least one row for this organisme and code.
		''' </summary>
		Public Shared Function IdExists(ByVal orga As Organisme, ByVal codePrestation As String) As Boolean
			If orga Is Nothing Then Throw New ArgumentNullException("orga")
			Dim pPrestation As String = codePrestation
			Dim pOrga As String = orga.IdOrganisme

			Return CInt(NewInterServicesDataWorker.NewInstance.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getexists_FAC_PRESTATIONS",
			 New SqlParameter("@CdOrganisme", pOrga),
			 New SqlParameter("@CdPrestation", pPrestation))) > 0
		End Function

		''' <summary>
		''' Sends the id and both validity dates through FillParameter and reports a conflict when
		''' the returned count is above zero.
		''' </summary>
		Public Shared Function EstIncoherent(ByVal prest As Prestation) As Boolean
			If prest Is Nothing Then Throw New ArgumentNullException("prest")

			Dim pLigne As New SqlParameter("@CdPrestation", SqlDbType.Int)
			Dim pDebutValidite As New SqlParameter("@DtDebValidite", SqlDbType.DateTime)
			Dim pFinValidite As New SqlParameter("@DtFinValidite", SqlDbType.DateTime)

			Dim Worker As Lordaren.Core.Data.NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance
			pLigne.Value = GallaTor.Data.SqlServer.SqlServerWorker.FillParameter(prest.IdPrestation)
			pDebutValidite.Value = GallaTor.Data.SqlServer.SqlServerWorker.FillParameter(prest.DateDebutValidite)
			pFinValidite.Value = GallaTor.Data.SqlServer.SqlServerWorker.FillParameter(prest.DateFinValidite)

			Return CInt(Worker.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getIncoherent_FAC_PRESTATION",
			 pLigne,
			 pDebutValidite,
			 pFinValidite)) > 0
		End Function

#Region " Collections de Prestation obtenues d'un seul tenant "

		''' <summary>
		''' The id cache type. The enumerable constructor uses Add, so two items with the same id
		''' throw.
		''' </summary>
		<Serializable()> _
		Private NotInheritable Class PrestationIdDictionary
			Inherits Dictionary(Of Integer, Prestation)

			Public Sub New()
				MyBase.New()
			End Sub

			Public Sub New(ByVal queryResult As IEnumerable(Of Prestation))
				For Each item As Prestation In queryResult
					Add(item.IdPrestation, item)
				Next item
			End Sub

			Private Sub New(ByVal info As SerializationInfo, context As StreamingContext)
				MyBase.New(info, context)
			End Sub

			<Security.SecurityCritical()>
			Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
				MyBase.GetObjectData(info, context)
			End Sub

		End Class

		Private Shared ReadOnly Property DictionaryFromId() As PrestationIdDictionary
			Get
				' Created on first access, so callers never see Nothing.
				If _DicPrestationsId Is Nothing Then _DicPrestationsId = New PrestationIdDictionary
				Return _DicPrestationsId
			End Get
		End Property

		''' <summary>
		''' Serves from the id cache. On a miss, the row is loaded once and cached. An id with no
		''' row is never cached, so each later lookup of it queries again.
		''' </summary>
		Public Shared Function GetPrestation(ByVal idPrestation As Integer) As Prestation
			Dim myPrest As Prestation

			If DictionaryFromId.ContainsKey(idPrestation) Then
				myPrest = DictionaryFromId(idPrestation)
			Else
				UpdateDictionary(idPrestation)
				myPrest = If(DictionaryFromId.ContainsKey(idPrestation), DictionaryFromId(idPrestation), Nothing)
			End If

			Return myPrest
		End Function

		''' <summary>
		''' Follows the same path as GetPrestation, so a successful existence check also fills the
		''' cache.
		''' </summary>
		Public Shared Function PrestationExists(ByVal idPrestation As Integer) As Boolean
			Dim exists As Boolean

			If DictionaryFromId.ContainsKey(idPrestation) Then
				exists = True
			Else
				UpdateDictionary(idPrestation)
				exists = DictionaryFromId.ContainsKey(idPrestation)
			End If

			Return exists
		End Function

		''' <summary>
		''' Add throws on an existing key; both callers only reach here after ContainsKey returned
		''' False.
		''' </summary>
		Private Shared Sub UpdateDictionary(ByVal idPrestation As Integer)
			Dim myPrest As Prestation = Load(idPrestation)
			If myPrest IsNot Nothing Then DictionaryFromId.Add(idPrestation, myPrest)
		End Sub

		''' <summary>
		''' Does nothing when the cache was never created or holds no such id.
		''' </summary>
		Shared Sub ResetDictionary(ByVal idPrestation As Integer)
			If _DicPrestationsId IsNot Nothing AndAlso _DicPrestationsId.ContainsKey(idPrestation) Then _DicPrestationsId.Remove(idPrestation)
		End Sub

#End Region

#Region " Collections de Prestation obtenues au cas par cas "

		''' <summary>
		''' The code cache type, keyed by the string from BuildKey.
		''' </summary>
		<Serializable()> _
		Private NotInheritable Class PrestationCodeDictionary
			Inherits Dictionary(Of String, Prestation)

			Public Sub New()
				MyBase.New()
			End Sub

			Private Sub New(ByVal info As SerializationInfo, context As StreamingContext)
				MyBase.New(info, context)
			End Sub

			<Security.SecurityCritical()>
			Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
				MyBase.GetObjectData(info, context)
			End Sub

		End Class

		Private Shared ReadOnly Property DictionaryFromCode() As PrestationCodeDictionary
			Get
				If _DicPrestationsCode Is Nothing Then _DicPrestationsCode = New PrestationCodeDictionary
				Return _DicPrestationsCode
			End Get
		End Property

		''' <summary>
		''' An empty or Nothing code returns Nothing without any query; a Nothing organisme throws
		''' before that check.
		''' </summary>
		Public Shared Function GetPrestation(ByVal orga As Organisme, ByVal codePrestation As String) As Prestation
			If orga Is Nothing Then Throw New ArgumentNullException("orga")
			Dim myPrest As Prestation

			If [String].IsNullOrEmpty(codePrestation) Then
				myPrest = Nothing
			Else
				Dim myTkey As [String] = BuildKey(orga, codePrestation)

				If DictionaryFromCode.ContainsKey(myTkey) Then
					myPrest = DictionaryFromCode(myTkey)
				Else
					UpdateDictionary(orga, codePrestation, myTkey)
					myPrest = If(DictionaryFromCode.ContainsKey(myTkey), DictionaryFromCode(myTkey), Nothing)
				End If
			End If

			Return myPrest
		End Function

		''' <summary>
		''' Same as GetPrestation by code, and a found row is cached too.
		''' </summary>
		Public Shared Function PrestationExists(ByVal orga As Organisme, ByVal codePrestation As String) As Boolean
			If orga Is Nothing Then Throw New ArgumentNullException("orga")
			Dim exists As Boolean

			If [String].IsNullOrEmpty(codePrestation) Then
				exists = False
			Else
				Dim tKey As [String] = BuildKey(orga, codePrestation)

				If DictionaryFromCode.ContainsKey(tKey) Then
					exists = True
				Else
					UpdateDictionary(orga, codePrestation, tKey)
					exists = DictionaryFromCode.ContainsKey(tKey)
				End If
			End If

			Return exists
		End Function

		Private Shared Sub UpdateDictionary(ByVal orga As Organisme, ByVal codePrestation As String, ByVal tkey As String)
			Dim myPrest As Prestation = Load(orga, codePrestation)
			If myPrest IsNot Nothing Then DictionaryFromCode.Add(tkey, myPrest)
		End Sub

		''' <summary>
		''' The key is the organisme id, a separator character, then the trimmed code. For example,
		''' organisme "A" with code " P1 " and code "P1" give the same key, so they share one entry.
		''' </summary>
		Private Shared Function BuildKey(ByVal orga As Organisme, ByVal codePrestation As String) As String
			If [String].IsNullOrEmpty(codePrestation) Then Throw New ArgumentNullException("codePrestation")
			Return If(orga IsNot Nothing, orga.IdOrganisme & "�", "�") & codePrestation.Trim
		End Function

		''' <summary>
		''' When the code cache was never created, this returns at once, even for a Nothing
		''' organisme. An empty code also leaves the cache alone.
		''' </summary>
		Shared Sub ResetDictionary(ByVal orga As Organisme, ByVal codePrestation As String)
			If _DicPrestationsCode IsNot Nothing Then
				If orga Is Nothing Then Throw New ArgumentNullException("orga")

				If Not [String].IsNullOrEmpty(codePrestation) Then
					Dim tKey As [String] = BuildKey(orga, codePrestation)
					If _DicPrestationsCode.ContainsKey(tKey) Then _DicPrestationsCode.Remove(tKey)
				End If
			End If
		End Sub


#End Region

		''' <summary>
		''' Drops both caches entirely; the next lookup recreates them empty and reloads rows one at
		''' a time.
		''' </summary>
		Shared Sub ResetDictionary()
			_DicPrestationsId = Nothing
			_DicPrestationsCode = Nothing
		End Sub
	End Class
End Namespace
