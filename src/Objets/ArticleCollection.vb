Imports GallaTor.Data
Imports GallaTor.Objets.Core
Imports Lordaren.Core.Data
Imports Lordaren.Data
Imports Microsoft.Data.SqlClient

Namespace Objets

    ''' <summary>
    ''' Collection des lignes d'articles d'une facture.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ArticleCollection
        Inherits BaseUpdatableDataEntityCollection(Of Article)

#Region "Constructeurs"

        Private Sub New()
            MyBase.New()
        End Sub

        Private Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

#End Region

#Region "Propriétés"

        Protected Overrides ReadOnly Property UpdateDataWorker As DBWorker
            Get
                Return NewInterServicesDataWorker.NewInstance()
            End Get
        End Property

        ''' <summary>
        ''' Imputations comptables des lignes actives (compte budgétaire / section analytique), recalculées
        ''' à chaque lecture.
        ''' </summary>
        Public ReadOnly Property ImputationsComptables As BilanImputationComptaDictionary
            Get
                Return New BilanImputationComptaDictionary(Me.ActiveItems)
            End Get
        End Property

        ''' <summary>
        ''' Bilan de C.V.O des lignes actives, par catégorie et par espèce, recalculé à chaque lecture.
        ''' </summary>
        Public ReadOnly Property BilanCvo As TotalCvo
            Get
                Dim bilan As New TotalCvo()
                For Each art As Article In Me.ActiveItems
                    If art.HasCvo Then bilan.AddCvo(art, True)
                Next
                Return bilan
            End Get
        End Property

#End Region

#Region "Méthodes statiques"

        ''' <summary>
        ''' Nouvelle collection vide.
        ''' </summary>
        Public Shared Function NewInstance() As ArticleCollection
            Return New ArticleCollection()
        End Function

        ''' <summary>
        ''' Nouvelle collection initialisée avec des lignes déjà construites.
        ''' </summary>
        Public Shared Function NewInstance(queryResult As IEnumerable(Of Article)) As ArticleCollection
            Dim oColl As ArticleCollection = NewInstance()
            oColl.InitializeCollection(queryResult)
            Return oColl
        End Function

        ''' <summary>
        ''' Lignes d'une facture ; Nothing pour une facture absente ou pas encore enregistrée.
        ''' </summary>
        Public Shared Function Load(fact As Facture) As ArticleCollection
            If fact Is Nothing Then Return Nothing
            Return Load(fact.IdFacture, Nothing)
        End Function

        ''' <summary>
        ''' Lignes d'une facture par son code ; Nothing pour un code nul ou négatif.
        ''' </summary>
        Public Shared Function Load(cdFacture As Integer) As ArticleCollection
            Return Load(cdFacture, Nothing)
        End Function

        ''' <summary>
        ''' Lignes d'une facture par son code, avec un gestionnaire des événements de traitement.
        ''' Nothing pour un code nul ou négatif, ou quand la lecture échoue.
        ''' </summary>
        Public Shared Function Load(cdFacture As Integer, handler As EventHandler(Of DataProcessingEventArgs)) As ArticleCollection
            If cdFacture <= 0 Then Return Nothing

            Dim oWork As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim oColl As ArticleCollection = NewInstance()

            ConnectDataProcessingEvents(oColl, oWork, handler)
            Dim dt As DataTable = oWork.GetDataTable(handler,
                                                     CommandType.StoredProcedure,
                                                     "dbo.sp_getcol_FAC_ARTICLE_Facture",
                                                     New SqlParameter("@CdFacture", cdFacture))
            If dt Is Nothing Then
                oColl = Nothing
            Else
                oColl.Fill(True, False, dt)
            End If
            DisconnectDataProcessingEvents(oColl, oWork, handler)
            Return oColl
        End Function

#End Region

    End Class

End Namespace
