Imports Lordaren.Core.Data
Imports Lordaren.Data
Imports GallaTor.Data.SqlServer
Imports Microsoft.Data.SqlClient
Imports GallaTor.Objets.Core
Namespace Objets

    ''' <summary>
    ''' Objet destin� � contenir les d�tails d'une commande c�l�b�e par un EDI, ie un article d'une commande.
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()>
    Public NotInheritable Class CdeArticle
        Inherits BaseArticle
        Implements ICopyable(Of CdeArticle)

#Region "Constructeurs / FillFromData"

        ''' <summary>Constructeur par d�faut.</summary>
        Public Sub New()
            ' The concrete type is passed to the base class. The DataRow constructor passes it the
            ' same way.
            MyBase.New(GetType(CdeArticle))
            ' ne rien faire ici sauf les r�gles inhabituelles pour les instances
        End Sub

        ''' <summary>
        ''' Constructeur interne avec contraintes d'acc�s pour les classes d�riv�es de cette classe m�tier..
        ''' </summary>
        ''' <remarks>
        ''' Ce constructeur ne doit �tre utilis� que par les classes d�riv�es de <see cref="CdeArticle"/>, son
        ''' rang de protection est limit� � la protection du terme Assembly du langage utilis�.
        ''' </remarks>
        Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            MyBase.New(GetType(CdeArticle), dRow, rowPosition)
            ' ne rien faire ici sauf les r�gles inhabituelles pour les instances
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
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            ' The ranks are written after the base data as optimized Int32 values.
            ' InternalDeserializeOwnedData must read them in the same order.
            writer.WriteOptimized(Me.RangGroupe)
            writer.WriteOptimized(Me.RangArticle)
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
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)
            With reader
                ' Assigned through the auto-properties, so no change notification is raised during
                ' deserialization.
                Me.RangGroupe = .ReadOptimizedInt32()
                Me.RangArticle = .ReadOptimizedInt32()
            End With
        End Sub

        ''' <summary>
        ''' Cr�ation d'une copie de l'instance courante.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shadows Function Copy() As CdeArticle Implements ICopyable(Of CdeArticle).Copy
            Return DirectCast(CopyCore(), CdeArticle)
        End Function

        ''' <summary>
        ''' Recharge DataRow � partir de la source de donn�es.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides ReadOnly Property ReloadDataRow() As System.Data.DataRow
            Get
                ' The reload uses the article id alone. The order code is not part of the lookup.
                Return CdeArticle.ReadData(Me.IdArticle)
            End Get
        End Property

        ''' <summary>
        ''' Worker � utiliser par cette classe pour que ses objets enfants
        ''' prennent les donn�es dans la bonne source de donn�es.
        ''' </summary>
        ''' <value></value>
        ''' <returns><see cref="NewLordarenDataWorker"/></returns>
        ''' <remarks></remarks>
        Protected Overrides ReadOnly Property UpdateDataWorker() As GallaTor.Data.DBWorker
            Get
                Return NewInterServicesDataWorker.NewInstance()
            End Get
        End Property

        ''' <summary>
        ''' Fournit les donn�es de l'instance avec celles pr�sentes dans la ligne de donn�es.
        ''' </summary>
        ''' <param name="dRow">Objet <see cref="DataRow"/> contenant une ligne des donn�es � utiliser pour remplir l'instance courante.</param>
        ''' <param name="rowPosition">Valeur indiquant la position de la ligne courante au sein du jeu de donn�es.</param>
        ''' <remarks></remarks>
        Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
            ' The key and the parent order code are taken from this row before the common columns
            ' are read by the base class. CInt throws on DBNull, so both columns must be non-null.
            Me.SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdArticleCommande")))
            Me.InternalParentCode = CInt(dRow("CdCommande"))

            ' Lire les donn�es communes
            MyBase.FillEntityFromDataRow(dRow, rowPosition)
        End Sub

        ''' <summary>
        ''' Donne l'identit� r�elle du type d'entit� m�tier
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>
        ''' Faire commencer par une majuscule le premier mot et minuscule toute la suite.
        ''' </remarks>
        Public Overrides ReadOnly Property TypeEntiteMetier() As String
            Get
                Return "Article d'une commande"
            End Get
        End Property

        ''' <summary>
        ''' Propri�t� code commande d'appartenance � mettre � jour
        ''' gr�ce � la propri�t� c�me_article.InternalId.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property CodeCommande() As Integer
            Get
                ' The order code is stored in the base InternalParentCode. This property only adds
                ' the CodeCommande change events.
                Return MyBase.InternalParentCode
            End Get
            Set(ByVal value As Integer)
                If Not Object.Equals(InternalParentCode, value) Then
                    OnPropertyChanging("CodeCommande")
                    MyBase.InternalParentCode = value
                    OnPropertyChanged("CodeCommande")
                End If
            End Set
        End Property

#End Region

#Region "Propri�t�s"

        ''' <summary>
        ''' Rang de la structure "d'imbrication" 
        ''' de l'intitul� pass� au sein d'un BonCommande
        ''' </summary>
        ''' <remarks></remarks>
        <ComponentModel.Browsable(False)>
        Public Property RangGroupe() As Integer

        ''' <summary>
        ''' Rang de l'article au sein d'un BonCommande.
        ''' </summary>
        ''' <remarks></remarks>
        <ComponentModel.Browsable(False)>
        Public Property RangArticle() As Integer

        ''' <summary>
        ''' Donne le suffixe permettant d'obtenir le nom d'un contr�le reli� �
        ''' un article de la commande � saisir.
        ''' </summary>
        ''' <remarks></remarks>
        <ComponentModel.Browsable(False)>
        Public ReadOnly Property RangControleSuffix() As String
            Get
                ' FillEntityFromDataRow in this class does not set the ranks. After a database
                ' load they keep whatever the caller assigned, or the values restored by
                ' deserialization.
                Return ModeleCommande.BonArticle.BuildControleSuffixe(Me.RangGroupe, Me.RangArticle)
            End Get
        End Property

#End Region

#Region "Shared"

        ''' <summary>
        ''' Retourne les donn�es de l'article demand� s'il existe dans la source de donn�es courante.
        ''' </summary>
        ''' <param name="idArticle">Identifiant unique de l'article recherch�.</param>
        ''' <returns>
        ''' <see cref="DataRow"/> contenant les donn�es trouv�es ou Nothing si aucun article
        ''' ne correspond au crit�re demand�.
        ''' </returns>
        ''' <remarks></remarks>
        Private Shared Function ReadData(ByVal idArticle As Integer) As DataRow
            Dim oRes As DataRow
            Dim oPIID As New SqlParameter("@IdArticleCommande", idArticle)

            Dim oWork As GallaTor.Data.SqlServer.SqlServerWorker = NewInterServicesDataWorker.NewInstance
            oRes = oWork.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_CDE_ARTICLE", oPIID)

            ReadData = oRes
        End Function

        ''' <summary>
        ''' Chargement d'un article d'une commande � l'aide de la source de donn�e locale.
        ''' </summary>
        ''' <param name="idArticle">Id de l'article � charger.</param>
        ''' <returns>
        ''' Objet <see cref="CdeArticle"/> contenant les informations de l'article
        ''' demand� ou Nothing si l'article n'a pas �t� trouv�.
        ''' </returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function Load(ByVal idArticle As Integer) As CdeArticle
            Dim oDRow As DataRow

            ' A zero or negative id returns Nothing without querying the database.
            If idArticle <= 0 Then
                Return Nothing
            End If
            oDRow = CdeArticle.ReadData(idArticle)
            If oDRow Is Nothing Then Return Nothing
            ' A single row is always loaded at position 1.
            Return New CdeArticle(oDRow, 1)
        End Function

#End Region

    End Class

End Namespace
