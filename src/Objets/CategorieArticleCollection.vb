Imports System.Runtime.Serialization
Imports Lordaren.InterServices.Objets
Imports Microsoft.Data.SqlClient

Namespace Objets
    ''' <summary>
    ''' Cette classe représente une collection d'objects du Domaine métier.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class CategorieArticleCollection
        Inherits GallaTor.Objets.Core.BaseUpdatableDataEntityCollection(Of CategorieArticle)

#Region "Constructeurs"

        ''' <summary>
        ''' Initialise une nouvelle instance de la classe <see cref="CategorieArticleCollection" />.
        ''' </summary>
        Private Sub New()
            ' Private, so instances come only from NewInstance or Load.
            MyBase.New()
        End Sub

        ''' <inheritdoc/>
        Protected Overrides ReadOnly Property UpdateDataWorker As GallaTor.Data.DBWorker
            Get
                Return Lordaren.Data.NewInterServicesDataWorker.NewInstance()
            End Get
        End Property

        ''' <summary>
        ''' Initialise une nouvelle instance de la classe <see cref="CategorieArticleCollection" />.
        ''' </summary>
        Private Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' Retranscrit ces données dans des informations de sérialisation, avec les informations de formattage et de contexte
        ''' de sérialisation indiquées.
        ''' </summary>
        <Security.SecurityCritical>
        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

        ''' <summary>
        ''' Crée une nouvelle collection de CategorieArticle.
        ''' </summary>
        Public Shared Function NewInstance() As CategorieArticleCollection
            Return New CategorieArticleCollection()
        End Function

        ''' <summary>
        ''' Crée une nouvelle collection de CategorieArticle à partir de données.
        ''' </summary>
        ''' <param name="queryResult">Données à utiliser.</param>
        Public Shared Function NewInstance(queryResult As IEnumerable(Of CategorieArticle)) As CategorieArticleCollection
            Dim newColl = NewInstance()
            newColl.InitializeCollection(queryResult)
            Return newColl
        End Function

#End Region 'Constructeurs

#Region "Accès aux données"

        ''' <summary>
        ''' Charge la collection de catégories d'article.
        ''' </summary>
        Public Shared Function Load() As CategorieArticleCollection
            ' Without an organisation, the categories of every organisation are read.
            Return LoadAll(Nothing)
        End Function

        ''' <summary>
        ''' Charge la collection de catégories d'article.
        ''' </summary>
        ''' <param name="handler">Gestionnaire à connecter pour la gestion des événements du worker.</param>
        Public Shared Function Load(handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CategorieArticleCollection
            Return LoadAll(handler)
        End Function

        ''' <summary>
        ''' Charge la collection de catégories d'article.
        ''' </summary>
        ''' <param name="orga">Organisme propriétaire des catégories d'article.</param>
        Public Shared Function Load(orga As Organisme) As CategorieArticleCollection
            ArgumentNullException.ThrowIfNull(orga, NameOf(orga))
            ' The organisation is checked in the public overloads, so LoadOrganisme assumes it is
            ' not Nothing.
            Return LoadOrganisme(orga, Nothing)
        End Function

        ''' <summary>
        ''' Charge la collection de catégories d'article.
        ''' </summary>
        ''' <param name="handler">Gestionnaire à connecter pour la gestion des événements du worker.</param>
        ''' <param name="orga">Organisme propriétaire des catégories d'article.</param>
        Public Shared Function Load(orga As Organisme,
                                    handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CategorieArticleCollection
            ArgumentNullException.ThrowIfNull(orga, NameOf(orga))
            Return LoadOrganisme(orga, handler)
        End Function

        ''' <summary>
        ''' Charge la collection de catégories d'article.
        ''' </summary>
        ''' <param name="handler">Gestionnaire à connecter pour la gestion des événements du worker.</param>
        Private Shared Function LoadAll(handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CategorieArticleCollection
            Dim w As Lordaren.Core.Data.NewLordarenDataWorker = Lordaren.Data.NewInterServicesDataWorker.NewInstance()
            Dim coll = NewInstance()
            ' The handler is connected before the query and disconnected after it, so it receives
            ' events only during this load.
            GallaTor.Objets.Core.BaseDataEntityCollection(Of CategorieArticle).ConnectDataProcessingEvents(coll, w, handler)
            Dim dTable = w _
                .GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_CATEGORIE_ARTICLE_All")
            ' A Nothing table gives a Nothing result rather than an empty collection, so callers
            ' must test for Nothing. An empty table gives an empty collection.
            If dTable Is Nothing Then
                coll = Nothing
            Else
                coll.Fill(True, False, dTable)
            End If
            GallaTor.Objets.Core.BaseDataEntityCollection(Of CategorieArticle).DisconnectDataProcessingEvents(coll, w, handler)
            Return coll
        End Function

        ''' <summary>
        ''' Charge la collection de catégories d'article.
        ''' </summary>
        ''' <param name="orga">Organisme propriétaire des catégories d'article.</param>
        ''' <param name="handler">Gestionnaire à connecter pour la gestion des événements du worker.</param>
        Private Shared Function LoadOrganisme(orga As Organisme,
                                              handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CategorieArticleCollection
            ' Only the organisation's code is sent, so the procedure filters by organisation and
            ' not by code.
            Dim parCodeOrganisme As New SqlParameter With {
                .ParameterName = "@CdOrganisme",
                .Value = orga.IdOrganisme
            }
            Dim w As Lordaren.Core.Data.NewLordarenDataWorker = Lordaren.Data.NewInterServicesDataWorker.NewInstance()
            Dim coll = NewInstance()
            ' The handler is connected around this single query only and disconnected once the
            ' table is read.
            GallaTor.Objets.Core.BaseDataEntityCollection(Of CategorieArticle).ConnectDataProcessingEvents(coll, w, handler)
            Dim dTable = w.
                GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_CATEGORIE_ARTICLE_Organisme", parCodeOrganisme)
            ' As in LoadAll, a Nothing table gives Nothing and an empty table gives an empty
            ' collection.
            If dTable Is Nothing Then
                coll = Nothing
            Else
                coll.Fill(True, False, dTable)
            End If
            GallaTor.Objets.Core.BaseDataEntityCollection(Of CategorieArticle).DisconnectDataProcessingEvents(coll, w, handler)
            Return coll
        End Function

#End Region 'Access aux données

    End Class
End Namespace
