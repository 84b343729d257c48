Imports Lordaren.InterServices.Objets
Imports GallaTor.UI.Core
Imports Microsoft.Data.SqlClient

Namespace Objets
''' <summary>
''' Cette classe représente l'objet de catégorie d'article du domaine métier.
''' </summary>
<Serializable>
Public NotInheritable Class CategorieArticle
    Inherits Lordaren.Core.Objets.BaseLordarenUpdatableDataEntity
    Implements GallaTor.Objets.Core.ICopyable(Of CategorieArticle)

#Region "Champs privés"

    ''' <summary>
    ''' Code de catégorie d'article générique, c'est-à-dire englobant toutes les catégories d'article.
    ''' </summary>
    Private Const _ALL_CATEGORIE_ID As String = "[ALL]"

    ''' <summary>
    ''' Code de la catégorie.
    ''' </summary>
    Private _IDCategorie As String

    ''' <summary>
    ''' Libellé de la catégorie.
    ''' </summary>
    Private _LibCategorie As String

#End Region

#Region "Constructeurs"

    ''' <summary>
    ''' Initialise une nouvelle instance de la classe <see cref="CategorieArticle" />.
    ''' </summary>
    Public Sub New()
        MyBase.New(Lordaren.Core.Objets.RegleAutorisationEntite.Aucun, Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule,
                   Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule, Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule)
        ' Fields start as empty strings rather than Nothing, so EstUtilise can call Trim on the
        ' code of a new instance and the validation checks see an empty value.
        _IDCategorie = String.Empty
        _LibCategorie = String.Empty
    End Sub

    ''' <summary>
    ''' Initialise une nouvelle instance de la classe <see cref="CategorieArticle" />.
    ''' </summary>
    Private Sub New(dRow As DataRow, rowPosition As Integer)
        ' Uses the same four authorisation rules as the public constructor, so loaded and new
        ' instances differ only in how their fields are filled.
        MyBase.New(Lordaren.Core.Objets.RegleAutorisationEntite.Aucun, Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule,
                   Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule, Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule,
                   dRow, rowPosition)
    End Sub

    ''' <summary>
    ''' Initialise une nouvelle instance de la classe <see cref="CategorieArticle" />.
    ''' </summary>
    Private Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Retranscrit ces données dans des informations de sérialisation, avec les informations de formattage et de contexte
    ''' de sérialisation indiquées.
    ''' </summary>
    <Security.SecurityCritical>
    Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo,
                                       context As Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

#End Region 'Constructeurs

#Region "Support de la sérialisation"

    ''' <summary>
    ''' Sérialise les données encapulsée dans cet objet.
    ''' </summary>
    ''' <param name="writer">Flux d'écriture.</param>
    ''' <param name="context">Contexte de sérialiation.</param>
    Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)
        ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
        MyBase.InternalSerializeOwnedData(writer, context)
        ' The write order must match the read order in InternalDeserializeOwnedData: base data
        ' first, then the code, then the label. Swapping either side quietly exchanges code and
        ' label.
        writer.WriteOptimized(_IDCategorie)
        writer.WriteOptimized(_LibCategorie)
    End Sub

    ''' <summary>
    ''' Dé-sérialise les données encapulsée dans cet objet.
    ''' </summary>
    ''' <param name="reader">Flux de lecture.</param>
    ''' <param name="context">Contexte de sérialiation.</param>
    Protected Overrides Sub InternalDeserializeOwnedData(reader As GallaTor.FastSerializer.SerializationReader, context As Object)
        ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
        MyBase.InternalDeserializeOwnedData(reader, context)
        With reader
            ' Reads in exactly the order InternalSerializeOwnedData wrote.
            _IDCategorie = .ReadOptimizedString()
            _LibCategorie = .ReadOptimizedString()
        End With
    End Sub

#End Region 'Support de la sérialisation

#Region "Support de la copie"

    ''' <summary>
    ''' Construit une nouvelle instance de cette même classe à partir de données identiques.
    ''' </summary>
    Public Function Copy() As CategorieArticle Implements GallaTor.Objets.Core.ICopyable(Of CategorieArticle).Copy
        Return DirectCast(CopyCore(), CategorieArticle)
    End Function

    ''' <inheritdoc/>
    Protected Overrides ReadOnly Property ReloadDataRow As DataRow
        Get
            ' Reloads by the trimmed code and the organisation code; ReadData gives Nothing when
            ' the row is no longer in the database.
            Return ReadData(IdCategorie, CodeOrganisme)
        End Get
    End Property

#End Region 'Support de la copie

#Region "Accès aux données"

    ''' <summary>
    ''' Un gestionnaire de données à utiliser pour la mise à jour.
    ''' </summary>
    Protected Overrides ReadOnly Property UpdateDataWorker As GallaTor.Data.DBWorker
        Get
            Return Lordaren.Data.NewInterServicesDataWorker.NewInstance()
        End Get
    End Property

    ''' <summary>
    ''' Sauvegarde cette entité métier dans la base de données.
    ''' </summary>
    ''' <param name="mode">Mode de sauvegarde (A comme Add, U comme Update ou D comme Delete).</param>
    ''' <returns>Un booléen indiquant si la sauvegarde réussie les conditions de réussite préalablement définies.</returns>
    Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
        ' On déclare ici les paramètres de Entity.
        Dim parModeTrt As New SqlParameter With {
            .ParameterName = "@MODE",
            .SqlDbType = SqlDbType.Char,
            .Size = 1
        }
        ' The code may be up to 5 characters, the organisation code is a fixed Char(5) and the
        ' label is at most 30. SqlClient cuts input strings longer than Size to Size when it sends
        ' them.
        Dim parCodeCategorie As New SqlParameter With {
            .ParameterName = "@IdCategorie",
            .SqlDbType = SqlDbType.VarChar,
            .Size = 5
        }
        Dim parCodeOrganisme As New SqlParameter With {
            .ParameterName = "@CdOrganisme",
            .SqlDbType = SqlDbType.Char,
            .Size = 5
        }
        Dim parLibCategorie As New SqlParameter With {
            .ParameterName = "@LibCategorie",
            .SqlDbType = SqlDbType.VarChar,
            .Size = 30
        }

        ' On remplit les paramètres.
        parModeTrt.Value = FillParameter(mode)
        ' IdCategorie is the trimmed property, so surrounding spaces in the field are never sent
        ' to the procedure.
        parCodeCategorie.Value = FillParameter(IdCategorie)
        parCodeOrganisme.Value = FillParameter(CodeOrganisme)
        parLibCategorie.Value = FillParameter(LibelleCategorie)

        ' On exécute la requête d'action.
        Dim commandText As String = "dbo.Action_FAC_CATEGORIE_ARTICLE"
        ' The mode is a single character: A for add, U for update or D for delete.
        Dim queryResult = ExecuteNonQuery(CommandType.StoredProcedure, commandText, parModeTrt, parCodeCategorie, parCodeOrganisme, parLibCategorie)

        ' On met à jour les propriétés de l'objet propres à cette entité métier.
        ' Puis on met à jour l'état de persistance de l'objet et on lève un évènement d'action effectuée.
        Dim result = ProcessEntityWithUpdateResults(queryResult)

        ' S'il y a eu une action de lancée et qu'elle a abouti
        If result Then
            ' On réinitialise le cache des catégories d'article.
            ResetDictionary(Organisme, IdCategorie)
            ' On réinitialise le cache des références d'article.
            ReferenceArticle.ResetDictionary()
            ' On réinitialise le cache des tarifs d'article.
            TarifArticle.ResetDictionary()
        End If

        ' The three caches are cleared only when result is True. After a failed save they keep
        ' their entries.
        Return result
    End Function

    ''' <inheritdoc />
    Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
        ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
        ' Every procedure whose rows fill this entity must return the IDCategorie, CdOrganisme and
        ' LibCategorie columns. A DBNull cell becomes an empty string through ToString. The code
        ' is stored untrimmed and the IdCategorie getter trims it.
        _IDCategorie = dRow.Item("IDCategorie").ToString()
        MyBase.CodeOrganisme = dRow.Item("CdOrganisme").ToString()
        _LibCategorie = dRow.Item("LibCategorie").ToString()
    End Sub


    ''' <inheritdoc/>
    Protected Overrides Sub OnValidating(ByVal e As GallaTor.Objets.Core.ValidatingEventArgs)
        ArgumentNullException.ThrowIfNull(e, NameOf(e))

        MyBase.OnValidating(e)

        ' Checks run in a fixed order (organisation, code, label, uniqueness) and stop at the
        ' first failure, so the user sees one warning at a time.
        If String.IsNullOrEmpty(CodeOrganisme) Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete,
                                       "Le code organisme propiétaire de cette catégorie est obligatoire !")
            e.Validated = False
            Exit Sub
        End If

        ' This tests the trimmed code, so a code made only of spaces is refused here since
        ' IdCategorie reads it as empty.
        If String.IsNullOrEmpty(IdCategorie) Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le code de cette catégorie est obligatoire !")
            e.Validated = False
            Exit Sub
        End If

        If String.IsNullOrEmpty(_LibCategorie) Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le libellé de cette catégorie est obligatoire !")
            e.Validated = False
            Exit Sub
        End If

        ' On vérifie qu'on va pas mettre un code qui existe déjà alors qu'on est en création.
        If DataState = GallaTor.Objets.Core.DataState.Creating AndAlso IdExists(Organisme, Me) Then
            ' The code is checked against the organisation's existing codes only while the entity
            ' is being created. Updates skip this database query.
            UserMessage.MessageWarning(WarnTitleUidExists,
                                       "Le code '{0}' n'est pas valide car il est déjà utilisé dans une autre catégorie !",
                                       _IDCategorie)
            e.Validated = False
            Exit Sub
        End If
    End Sub

#End Region 'Accès aux données

#Region "Suppression ?"

    ''' <inheritdoc />
    Public Overrides Function Delete() As Boolean
        ' A category still used by pricing is refused before the base delete is reached. The user
        ' gets a critical message and the method returns False.
        If EstUtilise Then
            UserMessage.MessageCritical(WarnTitleSuppressionImpossible,
                                        "La catégorie '{0}' ne peut être supprimée car il y a des types de tarif rattachés !",
                                        _IDCategorie)
            Return False
        End If

        Return MyBase.Delete()
    End Function

#End Region 'Suppression ?

#Region "Propriétés propres à cette entité métier"

    ''' <summary>
    ''' Identité métier de cet objet.
    ''' </summary>
    Public Overrides ReadOnly Property IdentiteEntiteMetier As String
        Get
            ' Returns the untrimmed field, unlike IdCategorie.
            Return _IDCategorie
        End Get
    End Property

    ''' <summary>
    ''' Caractéristique de l'objet du domaine métier, présenté sous forme de texte libre.
    ''' </summary>
    Public Overrides ReadOnly Property TypeEntiteMetier As String
        Get
            Return "Catégorie d'article"
        End Get
    End Property

    ''' <summary>
    ''' Obtient ou affecte le code de la catégorie d'article.
    ''' </summary>
    Public Property IdCategorie As String
        Get
            ' Nothing reads as empty and any other value is trimmed. For example, a stored "AB   "
            ' reads as "AB".
            If String.IsNullOrEmpty(_IDCategorie) Then
                Return String.Empty
            Else
                Return _IDCategorie.Trim()
            End If
        End Get
        Set
            ' The value is stored as given, without trimming. Change events fire only when the raw
            ' value differs.
            If Not Equals(_IDCategorie, Value) Then
                OnPropertyChanging(NameOf(IdCategorie))
                _IDCategorie = Value
                OnPropertyChanged(NameOf(IdCategorie))
            End If
        End Set
    End Property

    ''' <inheritdoc cref="BaseLordarenDataEntity.Organisme" />
    Public Overloads Property Organisme As Lordaren.InterServices.Objets.Organisme
        Get
            Return MyBase.Organisme
        End Get
        Set(value As Lordaren.InterServices.Objets.Organisme)
            MyBase.Organisme = value
        End Set
    End Property

    ''' <inheritdoc cref="BaseLordarenDataEntity.CodeOrganisme" />
    Public Overloads Property CodeOrganisme As String
        Get
            Return MyBase.CodeOrganisme
        End Get
        Set(value As String)
            MyBase.CodeOrganisme = value
        End Set
    End Property

    ''' <summary>
    ''' Obtient ou affecte le libellé de la catégorie d'article.
    ''' </summary>
    Public Property LibelleCategorie As String
        Get
            Return _LibCategorie
        End Get
        Set
            ' The value is stored as given. Change events fire only when the raw value differs.
            If Not Equals(_LibCategorie, Value) Then
                OnPropertyChanging(NameOf(LibelleCategorie))
                _LibCategorie = Value
                OnPropertyChanged(NameOf(LibelleCategorie))
            End If
        End Set
    End Property


    ''' <summary>
    ''' Obtient un booléen indiquant la catégorie d'article est utilisé (ex : il existe un type de tarif utilisant
    ''' cette catégorie d'article).
    ''' </summary>
    Public ReadOnly Property EstUtilise As Boolean
        Get
            ' A code that is empty after trimming counts as unused without any database query, so
            ' Delete goes straight to the base.
            Return Not String.IsNullOrEmpty(_IDCategorie.Trim()) AndAlso IsUsed(Organisme, Me)
        End Get
    End Property

    ''' <summary>
    ''' Obtient un booléen indiquant si la catégorie d'article courante est la catégorie réservée à toutes les catégories
    ''' d'article.
    ''' </summary>
    Public ReadOnly Property IsAllCategorieArticle As Boolean
        Get
            ' Compares the trimmed code with "[ALL]", so any category stored with that code also
            ' counts as the generic one.
            Return IdCategorie = _ALL_CATEGORIE_ID
        End Get
    End Property

    ''' <summary>
    ''' Obtient un booléen indiquant si cette catégorie d'article a au moins une référence d'article avec au moins un
    ''' tarif actif.
    ''' </summary>
    Public ReadOnly Property PossedeReferenceActive As Boolean
        Get
            ' Queries the database on every read. Returns True at the first reference with an
            ' active price, and False when there are none or the load gives Nothing.
            Dim referencesArticle = ReferenceArticleCollection.Load(Me)
            If referencesArticle Is Nothing Then Return False
            For Each refart In referencesArticle
                If refart.PossedeTarifActif Then Return True
            Next

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Obtient la liste des tarifs actifs à la date passée en paramètre.
    ''' </summary>
    ''' <param name="dt">Date utilisée pour le filtre des tarifs.</param>
    ''' <returns>Une nouvelle collection de tarifs, éventuellement vide.</returns>
    Public Function GetTarifsOnDate(dt As DateOnly) As TarifArticleCollection

        ' The load takes only the date and the untrimmed code, so prices of other organisations
        ' that use the same code are filtered out below. The result is never Nothing.
        Dim varTar = TarifArticleCollection.Load(dt, _IDCategorie)
        If varTar Is Nothing OrElse varTar.Count = 0 Then
            Return TarifArticleCollection.NewInstance()
        End If

        Return TarifArticleCollection.NewInstance(From tar In varTar
                                                  Where tar.CodeOrganisme = CodeOrganisme)
    End Function

#End Region

#Region "Opérations sur ce type d'objet métier"

    ''' <summary>
    ''' Lit depuis la base de données une catégorie d'article définie par un identifiant.
    ''' </summary>
    ''' <param name="idCategorie">Le code de catégorie d'article.</param>
    ''' <param name="codeOrganisme">Le code de l'organisme propriétaire des catégories d'article.</param>
    ''' <returns>La ligne de données de la catégorie d'article, ou Nothing.</returns>
    Private Shared Function ReadData(idCategorie As String, codeOrganisme As String) As DataRow

        Dim parCodeCategorie As New SqlParameter With {
            .ParameterName = "@IdCategorie",
            .Value = idCategorie
        }
        Dim parCodeOrganisme As New SqlParameter With {
            .ParameterName = "@CdOrganisme",
            .Value = codeOrganisme
        }
        ' The parameters have no explicit type, so SqlClient infers it from each value.
        Return Lordaren.Data.NewInterServicesDataWorker.NewInstance().
                    GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_CATEGORIE_ARTICLE", parCodeCategorie, parCodeOrganisme)
    End Function

    ''' <summary>
    ''' Charge depuis la base de données une catégorie d'article définie par un identifiant.
    ''' </summary>
    ''' <param name="idCategorie">Le code de catégorie d'article.</param>
    ''' <param name="codeOrganisme">Le code de l'organisme propriétaire des catégories d'article.</param>
    ''' <returns>Une instance chargée de CategorieArticle.</returns>
    Private Shared Function Load(idCategorie As String, codeOrganisme As String) As CategorieArticle
        Dim row = ReadData(idCategorie, codeOrganisme)
        ' Returns Nothing when no row matches, which UpdateDictionary treats as not found.
        If row IsNot Nothing Then Return New CategorieArticle(row, 1)
        Return Nothing
    End Function

    ''' <summary>
    ''' Renvoie un booléen indiquant si la catégorie est utilisée par un type de tarif.
    ''' </summary>
    ''' <param name="orga">Organisme partenaire propriétaire de la catégorie.</param>
    ''' <param name="cat">Catégorie d'article à tester.</param>
    Public Shared Function IsUsed(orga As Organisme, cat As CategorieArticle) As Boolean
        ArgumentNullException.ThrowIfNull(orga, NameOf(orga))
        ArgumentNullException.ThrowIfNull(cat, NameOf(cat))
        ' Any count above zero means used. In VB a scalar of Nothing converts to 0 and counts as
        ' unused, but a DBNull scalar makes CType throw.
        Return CType(Lordaren.Data.NewInterServicesDataWorker.NewInstance().
            ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getused_FAC_CATEGORIE_ARTICLE",
                          New SqlParameter("@CdOrganisme", orga.IdOrganisme),
                          New SqlParameter("@CdCategorie", cat.IdCategorie)), Integer) > 0
    End Function

    ''' <summary>
    ''' Détermine si un code de catégorie existe déjà dans une catégorie d'article.
    ''' </summary>
    ''' <param name="orga">Organisme partenaire propriétaire de la catégorie.</param>
    ''' <param name="cat">Catégorie d'article à tester.</param>
    ''' <returns>Un booléen indiquant si un code de catégorie existe déjà dans une catégorie d'article.</returns>
    Public Shared Function IdExists(orga As Organisme, cat As CategorieArticle) As Boolean
        ArgumentNullException.ThrowIfNull(orga, NameOf(orga))
        ArgumentNullException.ThrowIfNull(cat, NameOf(cat))
        ' Any count above zero means the code exists for this organisation. A scalar of Nothing
        ' converts to 0.
        Return CType(Lordaren.Data.NewInterServicesDataWorker.NewInstance().
            ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getexists_FAC_CATEGORIE_ARTICLE",
                          New SqlParameter("@CdOrganisme", orga.IdOrganisme),
                          New SqlParameter("@IdCategorie", cat.IdCategorie)), Integer) > 0
    End Function

    ''' <summary>
    ''' Liste statique de catégories d'article (pour permettre d'éviter de taper en base de données).
    ''' </summary>
    <Serializable>
    Private NotInheritable Class CategorieArticleDictionary
        Inherits Dictionary(Of String, CategorieArticle)

        ''' <summary>
        ''' Ctor par défaut.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Initialise une nouvelle instance à partir d'une liste de catégories d'article.
        ''' </summary>
        Public Sub New(queryResult As IEnumerable(Of CategorieArticle))
            MyBase.New()
            ' Keys come from BuildKey, so two categories with the same organisation and trimmed
            ' code make Add throw ArgumentException. A category with an empty code makes BuildKey
            ' throw.
            For Each cat In queryResult
                Dim ident = BuildKey(cat.Organisme, cat.IdCategorie)
                MyBase.Add(ident, cat)
            Next
        End Sub

        ''' <summary>
        ''' Initialise une nouvelle instance de la classe <see cref="CategorieArticleDictionary" />.
        ''' </summary>
        Private Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' Retranscrit ces données dans des informations de sérialisation, avec les informations de formattage et de contexte
        ''' de sérialisation indiquées.
        ''' </summary>
        <Security.SecurityCritical>
        Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo,
                                           context As Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

    End Class

    ''' <summary>
    ''' Le cache de catégorie d'article.
    ''' </summary>
    Private Shared _DicCategorie As CategorieArticleDictionary

    ''' <summary>
    ''' Obtient le cache fortement typé de catégories d'article.
    ''' </summary>
    Private Shared ReadOnly Property Dictionary() As CategorieArticleDictionary
        Get
            ' The cache is created on first access and again after ResetDictionary sets it to
            ' Nothing. It is shared by every caller in the process and fills one entry per miss.
            If _DicCategorie Is Nothing Then
                _DicCategorie = New CategorieArticleDictionary()
            End If
            Return _DicCategorie
        End Get
    End Property

    ''' <summary>
    ''' Obtient une catégorie d'article par son code, recherchée dans le cache.
    ''' </summary>
    ''' <param name="orga">Organisme propriétaire de la catégorie d'article.</param>
    ''' <param name="codeCategorie">Le code de la catégorie recherché.</param>
    ''' <returns>Un objet CategorieArticle ou Nothing si aucun code n'est trouvé.</returns>
    Public Shared Function GetCategorieArticle(orga As Organisme, codeCategorie As String) As CategorieArticle
        ArgumentNullException.ThrowIfNull(orga, NameOf(orga))
        If String.IsNullOrEmpty(codeCategorie) Then Return Nothing
        ' The key combines the organisation with the trimmed code, so "AB " and "AB" hit the same
        ' entry.
        Dim tkey = BuildKey(orga, codeCategorie)
        If Dictionary.ContainsKey(tkey) Then Return Dictionary(tkey)
        ' Il n'est pas dans le cache, on essaie de mettre à jour tout en cherchant.
        UpdateDictionary(orga, codeCategorie, tkey)
        ' The database is tried once per call. A code that does not exist is never cached, so it
        ' is queried again on every call.
        If Dictionary.ContainsKey(tkey) Then
            Return Dictionary(tkey)
        End If
        'Toujours pas ? On renvoie donc Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Détermine si la catégorie d'article existe ou non.
    ''' </summary>
    ''' <param name="orga">Organisme propriétaire de la catégorie.</param>
    ''' <param name="codeCategorie">Le code de la catégorie recherchée.</param>
    ''' <returns>Un booléen indiquant si la catégorie existe ou non.</returns>
    Public Shared Function CategorieArticleExists(orga As Organisme, codeCategorie As String) As Boolean
        ArgumentNullException.ThrowIfNull(orga, NameOf(orga))
        If String.IsNullOrEmpty(codeCategorie) Then Return False
        Dim tkey = BuildKey(orga, codeCategorie)
        If Dictionary.ContainsKey(tkey) Then Return True
        ' Il n'est pas dans le cache, on essaie de mettre à jour tout en cherchant.
        UpdateDictionary(orga, codeCategorie, tkey)
        ' A code that does not exist is never cached, so each call for it queries the database
        ' again.
        Return Dictionary.ContainsKey(tkey)
    End Function

    ''' <summary>
    ''' Essaie de mettre à jour le cache, s'il ne contient pas l'entrée recherchée.
    ''' </summary>
    ''' <param name="orga">Organisme propriétaire de la catégorie d'article.</param>
    ''' <param name="codeCategorie">Le code de la catégorie d'article.</param>
    ''' <param name="tkey">Clef de recherche.</param>
    Private Shared Sub UpdateDictionary(orga As Organisme, codeCategorie As String,
                                        tkey As String)
        ' Je retente de charger ma variable.
        Dim cat = Load(codeCategorie, orga.IdOrganisme)
        ' Load gets the code as passed, while the key uses the trimmed code. Only found rows are
        ' added.
        If cat IsNot Nothing Then Dictionary.Add(tkey, cat)
    End Sub

    ''' <summary>
    ''' Construction de la clef du dictionnaire.
    ''' </summary>
    ''' <param name="orga">Organisme propriétaire de la catégorie d'article.</param>
    ''' <param name="codeCategorie">Le code de la catégorie d'article.</param>
    ''' <returns>Une clef de dictionnaire preformattée.</returns>
    Private Shared Function BuildKey(orga As Organisme, codeCategorie As String) As String
        ArgumentNullException.ThrowIfNull(orga, NameOf(orga))
        If String.IsNullOrEmpty(codeCategorie) Then Throw New ArgumentNullException(NameOf(codeCategorie))
        ' Example: IdOrganisme "ORG01" with code " A1 " gives the key "ORG01ØA1". An empty code
        ' throws ArgumentNullException, not only Nothing.
        Return String.Format("{0}Ø{1}", orga.IdOrganisme, codeCategorie.Trim())
    End Function

    ''' <summary>
    ''' Réinitialise le cache des catégories d'article.
    ''' </summary>
    Public Shared Sub ResetDictionary()
        ' Drops every entry. The next access builds an empty cache that refills on demand.
        _DicCategorie = Nothing
    End Sub

    ''' <summary>
    ''' Retire une catégorie d'article du cache.
    ''' </summary>
    Private Shared Sub ResetDictionary(orga As Organisme, codeCategorie As String)
        ' PAs la peine de clearer un Nothing...
        If _DicCategorie Is Nothing Then Exit Sub
        ' The early exit above runs before this check, so a Nothing organisation is ignored while
        ' no cache exists.
        ArgumentNullException.ThrowIfNull(orga, NameOf(orga))
        If String.IsNullOrEmpty(codeCategorie) Then Exit Sub
        Dim tkey = BuildKey(orga, codeCategorie)
        ' Removes only this entry. Other categories stay cached.
        If Dictionary.ContainsKey(tkey) Then
            Dictionary.Remove(tkey)
        End If
    End Sub

    ''' <summary>
    ''' Obtient une catégorie d'article en lecture seule qui englobe toutes les catégories d'article.
    ''' </summary>
    Public Shared ReadOnly Property AllCategorieArticle As CategorieArticle
        Get
            ' Builds a new unsaved instance on every read, so callers never share one copy. It is
            ' never placed in the cache.
            Return New CategorieArticle With {
                .IdCategorie = _ALL_CATEGORIE_ID,
                .LibelleCategorie = "[Toutes catégories]"
            }
        End Get
    End Property

#End Region

End Class
End Namespace
