Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports Microsoft.Data.SqlClient
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Utilities
Imports GallaTor.UI.Core
Imports Lordaren.Core.Objets
Imports Lordaren.Data
Imports Lordaren.InterServices.Objets
Imports Microsoft.Data

Namespace Objets

    ''' <summary>
    ''' Objet m�tier destin� � contenir les donn�es d'une cat�gorie de prestations.
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()>
    Public NotInheritable Class CategoriePrestation
        Inherits BaseLordarenUpdatableDataEntity
        Implements ICopyable(Of CategoriePrestation)

#Region "D�clarations / New / Fill / FillFromDataRow"

        ''' <summary>
        ''' Code sp�cial 'ALL' qui identifie la cat�gorie sp�ciale "Toutes les prestations".
        ''' </summary>
        ''' <remarks></remarks>
        Private Const _CAT_TOUTES_PRESTATIONS As String = "[ALL]"
        ''' <summary>Champ causal de la propri�t�</summary>
        Private _IDCategorie As String
        ''' <summary>Champ causal de la propri�t�</summary>
        Private _LibCategorie As String
        ''' <summary>Champ causal de la propri�t�</summary>
        Private _EstTypeSpecial As Boolean
        ''' <summary>
        ''' Pr�fixe s'ajoutant aux actes pr�sents dans les factures x-API Octagri.
        ''' </summary>
        Private _PrefixeCategorieOctagri As String

        ''' <summary>
        ''' Type de dictionnaire des cat�gories de prestations pour cette classe.
        ''' </summary>
        ''' <remarks></remarks>
        <Serializable()>
        Private NotInheritable Class CategoriePrestationDictionary
            Inherits Dictionary(Of String, CategoriePrestation)

            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>Initialise une nouvelle instance de la classe <see cref="CategoriePrestationDictionary"/> � partir d'une collection
            ''' d'objets m�tier � utiliser pour alimenter le dictionnaire.</summary>
            ''' <param name="queryResult">
            ''' Collection d'objets m�tier <see cref="CategoriePrestation"/> servant � alimenter le
            ''' dictionnaire des cat�gories de prestations.
            ''' </param>
            ''' <remarks></remarks>
            Public Sub New(ByVal queryResult As IEnumerable(Of CategoriePrestation))
                ' Keys here are the bare IdCategorie, not the organisation-scoped key built by
                ' BuildKey. The same id in two organisations makes Add throw ArgumentException,
                ' and a Nothing id makes it throw ArgumentNullException.
                For Each oElm As CategoriePrestation In queryResult
                    MyBase.Add(oElm.IdCategorie, oElm)
                Next
            End Sub

            ''' <summary>Constructeur utilis� dans le cadre de la s�rialisation.</summary>
            ''' <param name="info">Objet <see cref="System.Runtime.Serialization.SerializationInfo"/></param>
            ''' <param name="context">Objet <see cref="System.Runtime.Serialization.StreamingContext"/></param>
            ''' <remarks></remarks>
            Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
                MyBase.New(info, context)
            End Sub

            ''' <summary>Cette m�thode partag�e (Shared) permet de fournir les donn�es n�cessaires � la s�rialisation
            ''' de l'instance sous forme de param�tres dans le flux pass� en argument.</summary>
            ''' <param name="info">Objet <see cref="System.Runtime.Serialization.SerializationInfo"/></param>
            ''' <param name="context">Objet <see cref="System.Runtime.Serialization.StreamingContext"/></param>
            ''' <remarks></remarks>
            <System.Security.SecurityCritical()>
            Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
                MyBase.GetObjectData(info, context)
            End Sub

        End Class

        ''' <summary>
        ''' Same four authorisation rules, in the same order, as the DataRow constructor. Keep both
        ''' in step.
        ''' </summary>
        Public Sub New()
            ' Autorisations, toujours positionner apr�s appel New de la classe de base svp
            MyBase.New(RegleAutorisationEntite.Administrateur, RegleAutorisationEntite.Gestionnaire,
                       RegleAutorisationEntite.Gestionnaire, RegleAutorisationEntite.Gestionnaire)
        End Sub

        ''' <summary>Constructeur interne avec contraintes d'acc�s pour les classes d�riv�es de cette classe m�tier..</summary>
        ''' <remarks>
        ''' Ce constructeur ne doit �tre utilis� que par les classes d�riv�es de <see cref="CategoriePrestation"/>, son
        ''' rang de protection est limit� � la protection du terme Assembly du langage utilis�.
        ''' </remarks>
        Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            ' Autorisations, toujours positionner apr�s appel New de la classe de base svp
            MyBase.New(RegleAutorisationEntite.Administrateur, RegleAutorisationEntite.Gestionnaire,
                       RegleAutorisationEntite.Gestionnaire, RegleAutorisationEntite.Gestionnaire,
                       dRow, rowPosition)
        End Sub

        ''' <summary>Constructeur utilis� dans le cadre de la s�rialisation.</summary>
        ''' <param name="info">Objet <see cref="System.Runtime.Serialization.SerializationInfo"/></param>
        ''' <param name="context">Objet <see cref="System.Runtime.Serialization.StreamingContext"/></param>
        ''' <remarks></remarks>
        Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>Cette m�thode partag�e (Shared) permet de fournir les donn�es n�cessaires � la s�rialisation
        ''' de l'instance sous forme de param�tres dans le flux pass� en argument.</summary>
        ''' <param name="info">Objet <see cref="System.Runtime.Serialization.SerializationInfo"/></param>
        ''' <param name="context">Objet <see cref="System.Runtime.Serialization.StreamingContext"/></param>
        ''' <remarks></remarks>
        <System.Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

        ''' <summary>
        ''' S�rialisation optimis�e des donn�es de la classe.
        ''' </summary>
        ''' <param name="writer">
        ''' <see cref="GallaTor.FastSerializer.IO.SerializationWriter"/> en cours d'utilisation
        ''' pour la s�rialisation optimis�e.
        ''' </param>
        ''' <param name="context">
        ''' Objet optionnel fournissant le contexte sp�cifique de la s�rialisation.
        ''' </param>
        ''' <remarks>
        ''' <para>
        ''' En sous classe, penser � bien appeler la m�thode m�re par le biais du mot cl� MyBase puis
        ''' � appeler les diff�rentes m�thodes write en prenant soin de respecter le type de donn�es,
        ''' exemple :
        ''' <code>
        ''' writer.WriteOptimized(_meEntier)
        ''' </code>
        ''' </para><para>
        ''' De la m�me mani�re, en cas de shadowing des propri�t�s publiques, n'oubliez pas de serializer
        ''' egalement ces variables.
        ''' </para>
        ''' </remarks>
        Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As GallaTor.FastSerializer.SerializationWriter, ByVal context As Object)
            ' The writes after the base call must stay in the same order and types as the reads in
            ' InternalDeserializeOwnedData: string, string, boolean, string.
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteOptimized(_IDCategorie)
            writer.WriteOptimized(_LibCategorie)
            writer.Write(_EstTypeSpecial)
            writer.WriteOptimized(_PrefixeCategorieOctagri)
        End Sub

        ''' <summary>
        ''' D�-S�rialisation optimis�e des donn�es de la classe.
        ''' </summary>
        ''' <param name="reader">
        ''' <see cref="GallaTor.FastSerializer.IO.SerializationReader"/> en cours d'utilisation
        ''' pour la d�-s�rialisation optimis�e.
        ''' </param>
        ''' <param name="context">
        ''' Objet optionnel fournissant le contexte sp�cifique de la d�-s�rialisation.
        ''' </param>
        ''' <remarks>
        ''' <para>
        ''' En sous classe, penser � bien appeler la m�thode m�re par le biais du mot cl� MyBase puis
        ''' � appeler les diff�rentes m�thodes read en prenant soin de respecter le type de donn�es,
        ''' exemple :
        ''' <code>
        ''' _meEntier = writer.ReadOptimizedInt32()
        ''' </code>
        ''' </para><para>
        ''' De la m�me mani�re, en cas de shadowing des propri�t�s publiques, n'oubliez pas de serializer
        ''' egalement ces variables.
        ''' </para>
        ''' </remarks>
        Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As GallaTor.FastSerializer.SerializationReader, ByVal context As Object)
            ' Reads must mirror InternalSerializeOwnedData exactly. Reordering or retyping either
            ' side misaligns every following field.
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)
            With reader
                _IDCategorie = .ReadOptimizedString()
                _LibCategorie = .ReadOptimizedString()
                _EstTypeSpecial = .ReadBoolean()
                _PrefixeCategorieOctagri = .ReadOptimizedString()
            End With
        End Sub

        ''' <summary>
        ''' Cr�ation d'une copie de l'instance courante.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shadows Function Copy() As CategoriePrestation Implements ICopyable(Of CategoriePrestation).Copy
            ' DirectCast throws InvalidCastException if CopyCore returns an object of another
            ' runtime type.
            Return DirectCast(CopyCore(), CategoriePrestation)
        End Function

        ''' <summary>
        ''' Recharge DataRow � partir de la source de donn�es.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides ReadOnly Property ReloadDataRow() As System.Data.DataRow
            Get
                ' A category is identified by its id and its organisation code together. The same
                ' id may exist in another organisation.
                Return CategoriePrestation.ReadData(_IDCategorie, Me.CodeOrganisme)
            End Get
        End Property

        ''' <summary>
        ''' Worker � utiliser par cette classe pour la mise � jour de ses donn�es.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides ReadOnly Property UpdateDataWorker() As GallaTor.Data.DBWorker
            Get
                ' Saves go through the same worker source that ReadData, IsUsed and IdExists
                ' query.
                Return NewInterServicesDataWorker.NewInstance()
            End Get
        End Property

        ''' <summary>
        ''' Sauvegarde des donn�es de l'instance courante en source de donn�es
        ''' en fonction du mode de sauvegarde pass� en param�tre.
        ''' </summary>
        ''' <param name="mode">
        ''' Mode de sauvegarde � utiliser pour effectuer la sauvegarde (Creation, Modification, Suppression).
        ''' </param>
        ''' <returns>True si la sauvegarde est r�ussie false si non.</returns>
        ''' <remarks></remarks>
        Protected Overrides Function InternalSaveEntityToDatabase(ByVal mode As String) As Boolean

            Dim oRes As QueryResult
            ' The declared sizes must match the stored procedure. SqlClient sends at most Size
            ' characters of a string, so a 31-character label would reach the server as its first
            ' 30.
            Dim oPMode As New SqlParameter("@MODE", SqlDbType.Char, 1)
            Dim oPIdCategorie As New SqlParameter("@IdCategorie", SqlDbType.VarChar, 5)
            Dim oPCodeOrga As New SqlParameter("@CdOrganisme", SqlDbType.Char, 5)
            Dim oPLibelle As New SqlParameter("@LibCategorie", SqlDbType.VarChar, 30)
            Dim oPEstSpecial As New SqlParameter("@EstTypeSpecial", SqlDbType.Bit)
            Dim oPPrefixeCategorieOctagri As New SqlParameter("@PrefixeCategorieOctagri", SqlDbType.VarChar, 5)

            ' Mode is a single character. It is passed through as received and tells the procedure
            ' whether to create, modify or delete.
            oPMode.Value = FillParameter(mode)
            oPIdCategorie.Value = FillParameter(Me.IdCategorie)
            oPCodeOrga.Value = FillParameter(Me.CodeOrganisme)
            oPLibelle.Value = FillParameter(Me.LibelleCategorie)
            oPEstSpecial.Value = FillParameter(Me.EstTypeSpecial)
            oPPrefixeCategorieOctagri.Value = FillParameter(PrefixeCategorieOctagri)

            oRes = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_CATEGORIE_PRESTATIONS",
                                                   oPMode, oPIdCategorie, oPCodeOrga, oPLibelle, oPEstSpecial, oPPrefixeCategorieOctagri)
            ' Only a successful save evicts the cached entry below. A failed save leaves any
            ' cached copy in place.
            InternalSaveEntityToDatabase = ProcessEntityWithUpdateResults(oRes)

            ' En cas de sauvegarde r�ussie, selon le r�sultat et le mode de sauvegarde
            ' s'assurer de la mise � jour des �ventuels dictionnaires et collections
            ' partag�s en sauvegardant en sous classe les donn�es sp�cifiques si besoin
            ' /!\ Ne pas oublier d'appeler aussi la m�thode de sauvegarde du parent /!\
            If InternalSaveEntityToDatabase Then
                ' Removes only this category's key. The next lookup reloads it from the database.
                ' After a delete, the reload finds nothing, and nothing is cached for a missing
                ' row.
                CategoriePrestation.ResetDictionary(Me.Organisme, Me.IdCategorie)
            End If
        End Function

        ''' <summary>
        ''' Remplissage des propri�t�s de l'instance avec les donn�es pr�sentes dans la ligne de donn�es.
        ''' </summary>
        ''' <param name="dRow"></param>
        ''' <param name="rowPosition"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            ' Text columns go through ToString, so a DBNull becomes an empty string. Validation
            ' then rejects an empty code or label.
            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))

            _IDCategorie = dRow("IdCategorie").ToString()
            ' Written through the base property directly; the shadowing property only forwards to
            ' it.
            MyBase.CodeOrganisme = dRow("CdOrganisme").ToString()
            _LibCategorie = dRow("LibCategorie").ToString()
            ' CBool throws InvalidCastException on DBNull, so EstTypeSpecial must never be null in
            ' the row.
            _EstTypeSpecial = CBool(dRow("EstTypeSpecial"))
            _PrefixeCategorieOctagri = dRow("PrefixeCategorieOctagri").ToString()
        End Sub

        ''' <summary>
        ''' Validation des donn�es avant sauvegarde.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub OnValidating(ByVal e As GallaTor.Objets.Core.ValidatingEventArgs)
            ArgumentNullException.ThrowIfNull(e, NameOf(e))
            ' The base checks run first. The tests below only ever set Validated to False and
            ' never back to True. Only the first failing rule reports a message.
            MyBase.OnValidating(e)
            ' effectuer les diff�rents tests de validation
            ' en positionnant e.Validated : 
            ' 	e.Validated = false d�s qu'une validation �choue en fournissant un message
            ' 	explicite / pertinent pour l'utilisateur.
            ' 	e.Validated = true par d�faut si toutes les validations sont pass�es.
            '
            ' L'affichage d'un message en cas d'�chec de validation est fait par l'envoi
            ' d'un message d'avertissement (ou en cas ou une r�gle m�tier n'est pas 
            ' respect�e utiliser UserMessage(.ShowError) avec titre / message / boutons 
            ' personnalis�s.
            If String.IsNullOrEmpty(Me.CodeOrganisme) Then
                UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "Le code organisme propi�taire de cette cat�gorie est obligatoire !")
                e.Validated = False
            ElseIf String.IsNullOrEmpty(_IDCategorie) Then
                UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "Le code de cette cat�gorie est obligatoire !")
                e.Validated = False
            ElseIf _IDCategorie = _CAT_TOUTES_PRESTATIONS And Not _EstTypeSpecial Then
                ' The code [ALL] requires the special flag. A special flag on any other code is
                ' accepted here.
                UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide, "Le code sp�cial '[ALL]' doit �tre accompagn� de l'option 'Est sp�cial' activ�e !")
                e.Validated = False
            ElseIf String.IsNullOrEmpty(_LibCategorie) Then
                UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "Le libell� de cette cat�gorie est obligatoire !")
                e.Validated = False
            ElseIf DataState = DataState.Creation AndAlso _
                   IdExists(Me.Organisme, Me) Then
                ' Si c'est une cr�ation
                ' et si l'Id existe d�j� dans la source de donn�es
                ' error.
                UserMessage.MessageWarning(Me.WarnTitleUidExists, "Le code '{0}' n'est pas valide car il est d�j� utilis� dans une autre cat�gorie !", _IDCategorie)
                ' The existence check runs a query, so it comes last, after the cheaper field
                ' checks. It only runs when the entity is being created.
                e.Validated = False
            End If
        End Sub

        ''' <summary>
        ''' Suppression des donn�es de l'instance courante en source de donn�es.
        ''' </summary>
        ''' <returns>True si la suppression est r�ussie false si non.</returns>
        ''' <remarks></remarks>
        Public Overrides Function Delete() As Boolean
            ' EstUtilise runs a database query on every read. Any referencing row blocks the
            ' delete, and the base Delete is not called.
            If EstUtilise Then
                UserMessage.MessageCritical(Me.WarnTitleSuppressionImpossible, "La cat�gorie '{0}' ne peut �tre supprim�e car il y a des prestations rattach�es !", _IDCategorie)
                Return False
            Else
                Return MyBase.Delete()   ' de toute mani�re sauvegarde !
            End If
        End Function

        ''' <summary>
        ''' Donne l'identit� r�elle du type d'entit� m�tier
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>
        ''' La valeur retourn�e d�pend de la d�finition de cet identifiant au sein
        ''' des classes d�riv�es � partir de BaseLordarenUpdatableDataEntity.
        ''' </remarks>
        Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
            Get
                ' Returns the bare id, not the organisation-scoped TextIdentifier.
                Return Me.IdCategorie
            End Get
        End Property

        ''' <summary>
        ''' Donne la description utilisateur de l'entit� m�tier.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>
        ''' Faire commencer par une majuscule le premier mot et minuscule toute la suite.
        ''' </remarks>
        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Categorie de prestation"
            End Get
        End Property
#End Region

#Region "Propri�t�s"

        ''' <summary>
        ''' Propri�t� identifiante de la cat�gorie.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property IdCategorie() As String
            Get
                Return _IDCategorie
            End Get
            Set(ByVal value As String)
                ' Object.Equals treats Nothing and "" as different, so going from one to the other
                ' still raises events. The change is also announced for TextIdentifier because
                ' that value is derived from the id.
                If Not Object.Equals(_IDCategorie, value) Then
                    OnPropertyChanging("IdCategorie", "TextIdentifier")
                    _IDCategorie = value
                    OnPropertyChanged("IdCategorie", "TextIdentifier")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Propri�t� renvoyant l'�quivalent sous forme de cha�ne de caract�re
        ''' de l'identifiant nominal de la cat�gorie. 
        ''' </summary>
        Public ReadOnly Property TextIdentifier() As String
            Get
                ' Throws through BuildKey while the id is empty or the organisation is Nothing, so
                ' a new, unfilled category has no TextIdentifier yet.
                Return BuildKey(Me.Organisme, _IDCategorie)
            End Get
        End Property

        ''' <summary>
        ''' Gestion de la propri�t� Organisme propri�taire de la cat�gorie.
        ''' </summary>
        ''' <remarks></remarks>
        Public Shadows Property Organisme() As Organisme
            Get
                Return MyBase.Organisme
            End Get
            Set(ByVal value As Organisme)
                MyBase.Organisme = value
            End Set
        End Property

        ''' <summary>
        ''' Propri�t� code identifiant de l'organisme propri�taire de la cat�gorie.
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
        ''' Propri�t� libell� de la cat�gorie.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property LibelleCategorie() As String
            Get
                Return _LibCategorie
            End Get
            Set(ByVal value As String)
                If Not Object.Equals(_LibCategorie, value) Then
                    OnPropertyChanging("LibelleCategorie")
                    _LibCategorie = value
                    OnPropertyChanged("LibelleCategorie")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Propri�t� permettant de d�finir si la cat�gorie est une cat�gorie sp�ciale.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>
        ''' Une cat�gorie sp�ciale ne peut �tre supprim�e de la source de donn�es
        ''' de la m�me mani�re qu'elle n'a pas � remonter dans les listes standards
        ''' de cat�gories.
        ''' </remarks>
        Public Property EstTypeSpecial() As Boolean
            Get
                Return _EstTypeSpecial
            End Get
            Set(ByVal value As Boolean)
                If Not Object.Equals(_EstTypeSpecial, value) Then
                    OnPropertyChanging("EstTypeSpecial")
                    _EstTypeSpecial = value
                    OnPropertyChanged("EstTypeSpecial")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Pr�fixe s'ajoutant aux actes pr�sents dans les factures x-API Octagri.
        ''' </summary>
        Public Property PrefixeCategorieOctagri() As String
            Get
                Return _PrefixeCategorieOctagri
            End Get
            Set(ByVal value As String)
                If Not Object.Equals(_PrefixeCategorieOctagri, value) Then
                    OnPropertyChanging("PrefixeCategorieOctagri")
                    _PrefixeCategorieOctagri = value
                    OnPropertyChanged("PrefixeCategorieOctagri")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Retourne un bool�en indiquant si la cat�gorie est actuellement
        ''' utilis�e dans le module facturation.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>
        ''' <para>Cette information n'est pas disponible dans les collections de cat�gories
        ''' mais seulement via un objet C�me_Categorie.</para>
        ''' </remarks>
        Public ReadOnly Property EstUtilise() As Boolean
            Get
                ' Queries the database on each read. It throws if Organisme is Nothing and returns
                ' False while the id is empty.
                Return CategoriePrestation.IsUsed(Me.Organisme, Me)
            End Get
        End Property

#End Region

#Region "Shared"

        ''' <summary>
        ''' Lecture des donn�es de la cat�gorie de prestation cibl�e par les arguments pass�s en param�tres.
        ''' </summary>
        ''' <param name="idCategorie">
        ''' identifiant de la prestation devant �tre recherch� au sein de l'organisme.
        ''' </param>
        ''' <param name="codeOrganisme">code organisme propri�taire de la prestation � rechercher</param>
        ''' <returns>
        ''' Objet <see cref="DataRow"/> contenant, si trouv�, les donn�es de la ligne de
        ''' la cat�gorie pr�sente dans la source de donn�es. Envoi Nothing si la cat�gorie
        ''' n'est pas trouv�e.
        ''' </returns>
        ''' <remarks></remarks>
        Private Shared Function ReadData(ByVal idCategorie As String, ByVal codeOrganisme As String) As DataRow
            Dim oRes As DataRow
            ' The parameter types are inferred from the values, unlike the sized parameters used
            ' for saving.
            Dim oPIdCategorie As New SqlParameter("@IdCategorie", idCategorie)
            Dim oPCodeOrga As New SqlParameter("@CdOrganisme", codeOrganisme)

            Dim oWork As GallaTor.Data.SqlServer.SqlServerWorker = NewInterServicesDataWorker.NewInstance
            oRes = oWork.GetDataRow(CommandType.StoredProcedure, _
                                    "dbo.sp_get_FAC_CATEGORIE_PRESTATIONS", oPIdCategorie, oPCodeOrga)

            Return oRes
        End Function

        ''' <summary>
        ''' Chargement via la requ�te pass�e en param�tres d'un objet
        ''' CategoriePrestation.
        ''' </summary>
        ''' <param name="idCategorie">identifiant de la prestation � charger</param>
        ''' <param name="codeOrganisme">code organisme propri�taire de la prestation � charger</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function Load(ByVal idCategorie As String, ByVal codeOrganisme As String) As CategoriePrestation
            Dim oDRow As DataRow = ReadData(idCategorie, codeOrganisme)

            If oDRow Is Nothing Then Return Nothing
            ' A single row is always loaded at position 1.
            Return New CategoriePrestation(oDRow, 1)
        End Function

        ''' <summary>
        ''' La cat�gorie pass�e en argument est-elle utilis�e au sein
        ''' des donn�es du module facturation ?
        ''' </summary>
        ''' <param name="orga">Organisme propri�taire de la cat�gorie d'op�ration � tester.</param>
        ''' <param name="cat">Cat�gorie d'op�ration � tester.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IsUsed(ByVal orga As Organisme, ByVal cat As CategoriePrestation) As Boolean
            ArgumentNullException.ThrowIfNull(orga, NameOf(orga))
            ArgumentNullException.ThrowIfNull(cat, NameOf(cat))

            ' A category with no id yet is never queried and counts as unused.
            If String.IsNullOrEmpty(cat.IdCategorie) Then Return False

            Dim oRes As Object
            ' The organisation comes from the argument, not from cat.CodeOrganisme, so the caller
            ' decides which organisation is searched.
            Dim oPCodeOrga As New SqlParameter("@CdOrganisme", orga.IdOrganisme)
            Dim oPCodeCategorie As New SqlParameter("@CdCategorie", cat.IdCategorie)

            Dim oWork As GallaTor.Data.SqlServer.SqlServerWorker = _
                      NewInterServicesDataWorker.NewInstance
            oRes = oWork.ExecuteScalar(CommandType.StoredProcedure, _
                                       "dbo.sp_getused_FAC_CATEGORIE_PRESTATIONS", oPCodeOrga, oPCodeCategorie)
            ' CInt(Nothing) gives 0, so an empty result counts as unused. A DBNull scalar would
            ' throw InvalidCastException.
            Return CInt(oRes) > 0
        End Function

        ''' <summary>
        ''' Indique si l'identifiant de la cat�gorie pass�e en param�tre existe dans la
        ''' source de donn�e pour l'organisme propri�taire renseign�.
        ''' </summary>
        ''' <param name="orga">Organisme propri�taire de la cat�gorie � v�rifier.</param>
        ''' <param name="cat">Cat�gorie � v�rifier.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IdExists(ByVal orga As Organisme, ByVal cat As CategoriePrestation) As Boolean
            ArgumentNullException.ThrowIfNull(orga, NameOf(orga))
            ArgumentNullException.ThrowIfNull(cat, NameOf(cat))

            Dim oRes As Object
            Dim oPCodeOrga As New SqlParameter("@CdOrganisme", orga.IdOrganisme)
            Dim oPIDCategorie As New SqlParameter("@IDCategorie", cat.IdCategorie)

            Dim oWork As GallaTor.Data.SqlServer.SqlServerWorker = _
                      NewInterServicesDataWorker.NewInstance
            oRes = oWork.ExecuteScalar(CommandType.StoredProcedure, _
                                       "dbo.sp_getexists_FAC_CATEGORIE_PRESTATIONS", oPCodeOrga, oPIDCategorie)
            ' Any count above zero means the id is taken in that organisation. As above, a Nothing
            ' result reads as 0.
            Return CInt(oRes) > 0
        End Function

        ''' <summary>
        ''' Instance statique de type de dictionnaire des cat�gories de prestation pour cette classe.
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared ReadOnly Property Dictionary() As CategoriePrestationDictionary
            Get
                ' Built lazily. After ResetDictionary() sets the field to Nothing, the next access
                ' starts a new, empty cache.
                If _DicCategorie Is Nothing Then _DicCategorie = New CategoriePrestationDictionary()
                Return _DicCategorie
            End Get
        End Property

        ''' <summary>
        ''' One cache shared by every organisation. Keys carry the organisation id so that the same
        ''' code in two organisations does not collide.
        ''' </summary>
        Private Shared _DicCategorie As CategoriePrestationDictionary

        ''' <summary>
        ''' Obtention pour l'organisme demand� de la cat�gorie de prestations sp�ciale 
        ''' "Toutes les prestations".
        ''' </summary>
        ''' <param name="orga">Organisme dont une cat�gorie est recherch�e.</param>
        ''' <returns>
        ''' Objet <see cref="CategoriePrestation"/> contenant la d�finition de la cat�gorie de
        ''' prestations renseign�e ou Nothing si non trouv�e.
        ''' </returns>
        ''' <remarks>
        ''' Cette m�thode utilise un objet � port�e Shared comme dictionnaire pour r�f�rencer
        ''' les objets d�j� demand�s et ne pas repasser par la source de donn�es syst�matiquement.
        ''' </remarks>
        Public Shared Function GetCategorieToutesPrestations(ByVal orga As Organisme) As CategoriePrestation
            Return CategoriePrestation.GetCategoriePrestation(orga, _CAT_TOUTES_PRESTATIONS)
        End Function

        ''' <summary>
        ''' Obtention pour l'organisme demand� de la cat�gorie de prestations associ�e � l'identifiant
        ''' pass� en argument.
        ''' </summary>
        ''' <param name="orga">Organisme dont une cat�gorie est recherch�e.</param>
        ''' <param name="codeCategorie">Code identifiant de la cat�gorie de prestation recherch�e.</param>
        ''' <returns>
        ''' Objet <see cref="CategoriePrestation"/> contenant la d�finition de la cat�gorie de
        ''' prestations renseign�e ou Nothing si non trouv�e.
        ''' </returns>
        ''' <remarks>
        ''' Cette m�thode utilise un objet � port�e Shared comme dictionnaire pour r�f�rencer
        ''' les objets d�j� demand�s et ne pas repasser par la source de donn�es syst�matiquement.
        ''' </remarks>
        Public Shared Function GetCategoriePrestation(ByVal orga As Organisme, ByVal codeCategorie As String) As CategoriePrestation
            ArgumentNullException.ThrowIfNull(orga, NameOf(orga))
            ' Returning here keeps an empty code away from BuildKey, which would throw.
            If String.IsNullOrEmpty(codeCategorie) Then Return Nothing

            Dim oKey As String = BuildKey(orga, codeCategorie)

            If Dictionary.ContainsKey(oKey) Then
                Return Dictionary.Item(oKey)
            Else
                ' Only a row that is found gets cached. A missing code is queried again on every
                ' call.
                UpdateDictionary(orga, codeCategorie, oKey)

                ' Checked again because UpdateDictionary adds nothing when no row exists.
                Return If(Dictionary.ContainsKey(oKey), Dictionary.Item(oKey), Nothing)
            End If
        End Function

        ''' <summary>
        ''' Indique si la cat�gorie de prestations sp�ciale "Toutes les prestations" existe.
        ''' </summary>
        ''' <param name="orga">Organisme propri�taire de la cat�gorie demand�e.</param>
        ''' <returns>True si cette cat�gorie existe sinon false.</returns>
        ''' <remarks></remarks>
        Public Shared Function CategorieToutesPrestationsExists(ByVal orga As Organisme) As Boolean
            Return CategoriePrestation.CategoriePrestationExists(orga, _CAT_TOUTES_PRESTATIONS)
        End Function

        ''' <summary>
        ''' Indique si la cat�gorie de prestations indiqu�e existe.
        ''' </summary>
        ''' <param name="orga">Organisme propri�taire de la cat�gorie demand�e.</param>
        ''' <param name="codeCategorie">Code identifiant de la cat�gorie de prestation recherch�e.</param>
        ''' <returns>True si la cat�gorie est trouv�e.</returns>
        ''' <remarks></remarks>
        Public Shared Function CategoriePrestationExists(ByVal orga As Organisme, ByVal codeCategorie As String) As Boolean
            ArgumentNullException.ThrowIfNull(orga, NameOf(orga))
            ' Same guard as GetCategoriePrestation: an empty code is reported as absent before
            ' BuildKey can throw.
            If String.IsNullOrEmpty(codeCategorie) Then Return False

            Dim oKey As String = BuildKey(orga, codeCategorie)

            If Dictionary.ContainsKey(oKey) Then
                Return True
            Else
                UpdateDictionary(orga, codeCategorie, oKey)

                Return Dictionary.ContainsKey(oKey)
            End If
        End Function

        ''' <summary>
        ''' Met � jour le dictionnaire � partir d'une donn�e cat�gorie.
        ''' </summary>
        ''' <param name="orga">Organisme propri�taire de la cat�gorie � rechercher.</param>
        ''' <param name="codeCategorie">Code identifiant de la cat�gorie � rechercher.</param>
        ''' <param name="tkey">Cl� à utiliser pour l'ajout au dictionnaire si trouv�.</param>
        ''' <remarks></remarks>
        Private Shared Sub UpdateDictionary(ByVal orga As Organisme, ByVal codeCategorie As String, ByVal tkey As String)
            ' Chargement depuis la source de donn�es
            Dim oCat As CategoriePrestation = CategoriePrestation.Load(codeCategorie, orga.IdOrganisme)

            ' Add would throw on an existing key. Callers only get here after ContainsKey returned
            ' False for tkey.
            If oCat IsNot Nothing Then
                ' Mettre � jour le dictionnaire
                Dictionary.Add(tkey, oCat)
            End If
        End Sub

        ''' <summary>
        ''' Formatte la cl� utilis�e pour enregistrer les retours de liste.
        ''' </summary>
        ''' <param name="orga">Organisme propri�taire de la cat�gorie � rechercher.</param>
        ''' <param name="codeCategorie">Code identifiant de la cat�gorie de prestation recherch�e.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function BuildKey(ByVal orga As Organisme, ByVal codeCategorie As String) As String
            ArgumentNullException.ThrowIfNull(orga, NameOf(orga))
            ' An empty string also raises ArgumentNullException here. A code of spaces passes this
            ' check and trims to an empty code.
            If String.IsNullOrEmpty(codeCategorie) Then Throw New ArgumentNullException(NameOf(codeCategorie))

            ' The code is trimmed for the key, but Load queries with the code as given. For
            ' example, organisation id 17 with code " AB " gives "17", the separator character,
            ' then "AB".
            Return String.Concat(orga.IdOrganisme, "�", codeCategorie.Trim)
        End Function

        ''' <summary>
        ''' R�initialisation du dictionnaire.
        ''' </summary>
        ''' <remarks>
        ''' Cette m�thode est utilis�e pour forcer la r�initialisation de l'objet Shared de dictionnaire
        ''' des cat�gories ce qui est utile par exemple pour un rechargement complet des cat�gories
        ''' en sortie de la gestion des param�tres de facturation !
        ''' </remarks>
        Public Shared Sub ResetDictionary()
            ' Clears every organisation at once. Category objects that callers already hold are
            ' not affected.
            _DicCategorie = Nothing
        End Sub

        ''' <summary>
        ''' R�initilaisation du dictionnaire du code de cat�gorie et de l'organisme pass� en argument si
        ''' pr�sent au sein du dictionnaire.
        ''' </summary>
        ''' <param name="orga">Organisme propri�taire de la cat�gorie � rechercher.</param>
        ''' <param name="codeCategorie">Code identifiant de la cat�gorie de prestation recherch�e.</param>
        ''' <remarks></remarks>
        Private Shared Sub ResetDictionary(ByVal orga As Organisme, ByVal codeCategorie As String)
            ' When no cache has been built yet, the method returns without checking orga, so a
            ' Nothing organisation passes silently.
            If _DicCategorie IsNot Nothing Then
                ArgumentNullException.ThrowIfNull(orga, NameOf(orga))
                If Not String.IsNullOrEmpty(codeCategorie) Then
                    Dim oKey As String = BuildKey(orga, codeCategorie)
                    If _DicCategorie.ContainsKey(oKey) Then _DicCategorie.Remove(oKey)
                End If
            End If
        End Sub

        ''' <summary>
        ''' La categorie est-elle la cat�gorie sp�ciale "Toutes les prestations" ?
        ''' </summary>
        ''' <param name="cat">Objet m�tier � tester.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IsToutesPrestations(ByVal cat As Facturation.Objets.CategoriePrestation) As Boolean
            If cat Is Nothing Then Return False
            ' This is an exact comparison with no trimming. A Nothing id compares as "" and gives
            ' False.
            Return cat.IdCategorie = _CAT_TOUTES_PRESTATIONS
        End Function

#End Region

    End Class

End Namespace
