Imports System.Runtime.Serialization
Imports SqlClient = Microsoft.Data.SqlClient

Namespace Objets
''' <summary>
''' Catégorie ATM volaille : pour un type de volaille et une période de validité, la référence d'article
''' (catégorie et référence d'un organisme) dont le tarif facture la CVO volaille.
''' </summary>
''' <remarks>Lue dans FAC_CATEGORIE_ATM_VOLAILLE ; entité en lecture seule, mise en cache par identifiant.</remarks>
<Serializable()>
Public NotInheritable Class CategorieAtmVolaille
	Inherits GallaTor.Objets.Core.DataEntity
	Implements GallaTor.Objets.Core.ICopyable(Of CategorieAtmVolaille)

#Region "Variables privées"
	' No field initialisers: the base constructor fills the fields from the row before they would run.
	Private _IdCategorieAtmVolaille As Integer
	Private _TypeVolaille As String
	Private _Libelle As String
	Private _DtDebValidite As Date
	Private _DtFinValidite As Date
	Private _CdOrganisme As String
	Private _CdCategorie As String
	Private _CdReference As String
#End Region

#Region "Constructeurs"
	Private Sub New(dRow As DataRow, rowPosition As Integer)
		MyBase.New(dRow, rowPosition)
	End Sub

	Private Sub New(info As SerializationInfo, context As StreamingContext)
		MyBase.New(info, context)
	End Sub

	<Security.SecurityCritical()>
	Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
		MyBase.GetObjectData(info, context)
	End Sub

	Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)
		ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
		MyBase.InternalSerializeOwnedData(writer, context)
		' Read back in the same order by InternalDeserializeOwnedData.
		writer.WriteOptimized(_IdCategorieAtmVolaille)
		writer.WriteOptimized(_TypeVolaille)
		writer.WriteOptimized(_Libelle)
		writer.WriteOptimized(_DtDebValidite)
		writer.WriteOptimized(_DtFinValidite)
		writer.WriteOptimized(_CdOrganisme)
		writer.WriteOptimized(_CdCategorie)
		writer.WriteOptimized(_CdReference)
	End Sub

	Protected Overrides Sub InternalDeserializeOwnedData(reader As GallaTor.FastSerializer.SerializationReader, context As Object)
		ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
		MyBase.InternalDeserializeOwnedData(reader, context)
		_IdCategorieAtmVolaille = reader.ReadOptimizedInt32()
		_TypeVolaille = reader.ReadOptimizedString()
		_Libelle = reader.ReadOptimizedString()
		_DtDebValidite = reader.ReadOptimizedDateTime()
		_DtFinValidite = reader.ReadOptimizedDateTime()
		_CdOrganisme = reader.ReadOptimizedString()
		_CdCategorie = reader.ReadOptimizedString()
		_CdReference = reader.ReadOptimizedString()
	End Sub
#End Region

#Region "Copie"
	Public Function Copy() As CategorieAtmVolaille Implements GallaTor.Objets.Core.ICopyable(Of CategorieAtmVolaille).Copy
		Return DirectCast(CopyCore(), CategorieAtmVolaille)
	End Function
#End Region

#Region "Chargement"
	Protected Overrides ReadOnly Property ReloadDataRow As DataRow
		Get
			Return ReadData(_IdCategorieAtmVolaille)
		End Get
	End Property

	''' <summary>
	''' Colonnes : IdCategorieAtmVolaille, TypeVolaille, LibCategorie, DtDebValidite, DtFinValidite (nulle : sans
	''' fin), CdOrganisme, CdCategorie, CdReference. Les codes sont pris sans les espaces de fin.
	''' </summary>
	Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
		ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
		_IdCategorieAtmVolaille = CInt(dRow.Item("IdCategorieAtmVolaille"))
		_TypeVolaille = dRow.Item("TypeVolaille").ToString().Trim()
		_Libelle = If(dRow.IsNull("LibCategorie"), String.Empty, dRow.Item("LibCategorie").ToString())
		_DtDebValidite = CDate(dRow.Item("DtDebValidite"))
		_DtFinValidite = If(dRow.IsNull("DtFinValidite"), Date.MaxValue, CDate(dRow.Item("DtFinValidite")))
		_CdOrganisme = dRow.Item("CdOrganisme").ToString().Trim()
		_CdCategorie = dRow.Item("CdCategorie").ToString().Trim()
		_CdReference = dRow.Item("CdReference").ToString().Trim()
	End Sub
#End Region

#Region "Propriétés"
	Public ReadOnly Property IdCategorieAtmVolaille As Integer
		Get
			Return _IdCategorieAtmVolaille
		End Get
	End Property

	''' <summary>Code du type de volaille (clé de EspeceAtmVolailleDictionary).</summary>
	Public ReadOnly Property CodeTypeVolaille As String
		Get
			Return _TypeVolaille
		End Get
	End Property

	Public ReadOnly Property Libelle As String
		Get
			Return _Libelle
		End Get
	End Property

	Public ReadOnly Property DateDebutValidite As Date
		Get
			Return _DtDebValidite
		End Get
	End Property

	''' <summary>Fin de validité (Date.MaxValue : sans fin).</summary>
	Public ReadOnly Property DateFinValidite As Date
		Get
			Return _DtFinValidite
		End Get
	End Property

	Public ReadOnly Property CodeOrganisme As String
		Get
			Return _CdOrganisme
		End Get
	End Property

	Public ReadOnly Property CodeCategorie As String
		Get
			Return _CdCategorie
		End Get
	End Property

	Public ReadOnly Property CodeReference As String
		Get
			Return _CdReference
		End Get
	End Property

	''' <summary>
	''' Code complet de la référence d'article : organisme, catégorie et référence, par exemple "ATMRU/VOL/POUL".
	''' </summary>
	Public ReadOnly Property CodeCatRefComplet As String
		Get
			Return _CdOrganisme & "/" & _CdCategorie & "/" & _CdReference
		End Get
	End Property

	''' <summary>
	''' La référence d'article de la catégorie, ou Nothing si l'organisme, la catégorie ou la référence n'existe pas.
	''' </summary>
	Public ReadOnly Property ReferenceArticle As ReferenceArticle
		Get
			If Not Global.Lordaren.InterServices.Objets.Organisme.OrganismeExists(_CdOrganisme) Then Return Nothing
			Dim orga = Global.Lordaren.InterServices.Objets.Organisme.GetOrganisme(_CdOrganisme)
			If Not CategorieArticle.CategorieArticleExists(orga, _CdCategorie) Then Return Nothing
			Return Global.Lordaren.Facturation.Objets.ReferenceArticle.GetReferenceArticle(CategorieArticle.GetCategorieArticle(orga, _CdCategorie), _CdReference)
		End Get
	End Property

	''' <summary>Vrai si la catégorie est valide sur toute la période donnée.</summary>
	Public Function EstValide(dtDebut As Date, dtFin As Date) As Boolean
		If dtFin = Date.MinValue Then dtFin = dtDebut
		Return _DtDebValidite <= dtDebut AndAlso dtFin <= _DtFinValidite
	End Function

	Public Overrides ReadOnly Property IdentiteEntiteMetier As String
		Get
			Return _IdCategorieAtmVolaille.ToString(Globalization.CultureInfo.InvariantCulture)
		End Get
	End Property

	Public Overrides ReadOnly Property TypeEntiteMetier As String
		Get
			Return "Catégorie ATM volaille"
		End Get
	End Property
#End Region

#Region "Méthodes partagées"
	Private Shared Function ReadData(idCategorieAtmVolaille As Integer) As DataRow
		Dim worker = DirectCast(Global.Lordaren.Data.NewInterServicesDataWorker.NewInstance(), Global.GallaTor.Data.SqlServer.SqlServerWorker)
		Return worker.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_CATEGORIE_ATM_VOLAILLE",
								 New SqlClient.SqlParameter("@IdCategorieAtmVolaille", idCategorieAtmVolaille))
	End Function

	''' <summary>Cache partagé des catégories lues, par identifiant.</summary>
	Private Shared ReadOnly _Cache As New Concurrent.ConcurrentDictionary(Of Integer, CategorieAtmVolaille)

	''' <summary>
	''' La catégorie d'identifiant donné, lue une fois puis gardée en cache ; Nothing si elle n'existe pas (une
	''' catégorie absente n'est pas mise en cache).
	''' </summary>
	Public Shared Function GetCategorieAtmVolaille(cdCategorieAtmVolaille As Integer) As CategorieAtmVolaille
		Dim cat As CategorieAtmVolaille = Nothing
		If _Cache.TryGetValue(cdCategorieAtmVolaille, cat) Then Return cat
		Dim dRow As DataRow = ReadData(cdCategorieAtmVolaille)
		If dRow Is Nothing Then Return Nothing
		cat = New CategorieAtmVolaille(dRow, 1)
		Return _Cache.GetOrAdd(cdCategorieAtmVolaille, cat)
	End Function

	Public Shared Function CategorieAtmVolailleExists(cdCategorieAtmVolaille As Integer) As Boolean
		If cdCategorieAtmVolaille <= 0 Then Return False
		Return GetCategorieAtmVolaille(cdCategorieAtmVolaille) IsNot Nothing
	End Function

	''' <summary>Vide le cache des catégories.</summary>
	Public Shared Sub ResetDictionary()
		_Cache.Clear()
	End Sub
#End Region

End Class
End Namespace
