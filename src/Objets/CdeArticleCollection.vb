Imports GallaTor.Objets.Core
Imports Lordaren.Core.Data
Imports Lordaren.Data
Imports Microsoft.Data.SqlClient

Namespace Objets

    ''' <summary>Collection concernant la facturation en acte : articles d'une commande.</summary>
    ''' <remarks></remarks>
    <Serializable()>
    Public NotInheritable Class CdeArticleCollection
        Inherits BaseUpdatableDataEntityCollection(Of CdeArticle)

#Region "New / Fill"

        ''' <summary>Cr�ation d'une instance vide de la classe <see cref="CdeArticleCollection"/>.</summary>
        ''' <remarks></remarks>
        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Worker � utiliser par cette classe pour que ses objets enfants
        ''' prennent les donn�es dans la bonne source de donn�es.
        ''' </summary>
        ''' <value></value>
        ''' <returns><see cref="NewInterServicesDataWorker"/></returns>
        ''' <remarks></remarks>
        Protected Overrides ReadOnly Property UpdateDataWorker() As GallaTor.Data.DBWorker
            Get
                Return NewInterServicesDataWorker.NewInstance()
            End Get
        End Property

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

        ''' <summary>Cr�ation d'une instance vide de la classe <see cref="CdeArticleCollection"/>.</summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Shadows Function NewInstance() As CdeArticleCollection
            Return New CdeArticleCollection()
        End Function

        ''' <summary>
        ''' Cr�ation d'une instance de la collection <see cref="CdeArticleCollection"/>
        ''' � partir d'une collection de donn�es.
        ''' </summary>
        ''' <param name="queryResult"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Shadows Function NewInstance(ByVal queryResult As IEnumerable(Of CdeArticle)) As CdeArticleCollection
            Dim oCC As CdeArticleCollection = CdeArticleCollection.NewInstance()
            oCC.InitializeCollection(queryResult)
            Return oCC
        End Function

        ''' <summary>
        ''' Chargement des articles d'ec�are associ�s � une commande.
        ''' </summary>
        ''' <param name="cde"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function Load(ByVal cde As Commande) As CdeArticleCollection
            ArgumentNullException.ThrowIfNull(cde, NameOf(cde))
            ' A Commande whose IdCommande is zero or negative yields Nothing, through the guard in
            ' Load_Cde.
            Return CdeArticleCollection.Load_Cde(cde.IdCommande, Nothing)
        End Function

        ''' <summary>
        ''' Chargement des articles d'ec�are associ�s � une commande.
        ''' </summary>
        ''' <param name="cde"></param>
        ''' <param name="handler">
        ''' Instance du handler � utiliser pour la gestion des erreurs de connexion � la source de donn�es.
        ''' </param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function Load(ByVal cde As Commande, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CdeArticleCollection
            ArgumentNullException.ThrowIfNull(cde, NameOf(cde))
            Return CdeArticleCollection.Load_Cde(cde.IdCommande, handler)
        End Function

        ''' <summary>
        ''' Chargement des articles d'ec�are associ�s � une commande.
        ''' </summary>
        ''' <param name="idCommande">Ident de commande � utiliser pour le chargement concern�.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function Load(ByVal idCommande As Integer) As CdeArticleCollection
            Return CdeArticleCollection.Load_Cde(idCommande, Nothing)
        End Function

        ''' <summary>
        ''' Chargement des articles d'ec�are associ�s � une commande.
        ''' </summary>
        ''' <param name="idCommande">Ident de commande � utiliser pour le chargement concern�.</param>
        ''' <param name="handler">
        ''' Instance du handler � utiliser pour la gestion des erreurs de connexion � la source de donn�es.
        ''' </param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function Load(ByVal idCommande As Integer, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CdeArticleCollection
            Return CdeArticleCollection.Load_Cde(idCommande, handler)
        End Function

        ''' <summary>
        ''' Chargement des articles associ�s � une commande.
        ''' </summary>
        ''' <param name="idCommande"></param>
        ''' <param name="handler">
        ''' Instance du handler � utiliser pour la gestion des erreurs de connexion � la source de donn�es.
        ''' </param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function Load_Cde(ByVal idCommande As Integer, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CdeArticleCollection
            ' For a zero or negative id this returns Nothing, not an empty collection, and
            ' connects no events, so callers must check for Nothing.
            If idCommande <= 0 Then
                Return Nothing
            End If
            Dim oWork As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim oCol As CdeArticleCollection = CdeArticleCollection.NewInstance()
            ' Connected before the query so that connection errors raised by GetDataTable reach
            ' the handler.
            ConnectDataProcessingEvents(oCol, oWork, handler)
            Dim oTable As DataTable = oWork.GetDataTable(handler,
                    CommandType.StoredProcedure, _
                    "dbo.sp_getcol_FAC_CDE_ARTICLE",
                    New SqlParameter("@CdCommande", idCommande))
            ' Nothing means the read failed. An order with no articles gives an empty collection
            ' instead.
            If oTable Is Nothing Then
                oCol = Nothing
            Else
                oCol.Fill(True, False, oTable)
            End If
            DisconnectDataProcessingEvents(oCol, oWork, handler)
            Return oCol
        End Function

#End Region

    End Class

End Namespace
