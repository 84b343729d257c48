Imports Lordaren.Core.Data
Imports Lordaren.Data

Imports GallaTor.Data
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References

Imports Microsoft.Data.SqlClient
Imports System.Security

Namespace Objets
    ''' <summary>
    ''' Collection des éléments du bordereau de transfert de dette ATM
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class BilanCvoCotisationCollection
        Inherits BaseUpdatableDataEntityCollection(Of BilanCvoCotisation)

    #Region "Constructeur"

        ''' <summary>
        ''' Constructeur
        ''' </summary>
        Private Sub New()
        End Sub

    #End Region

    #Region "Propriétés"

        ''' <summary>
        ''' Moteur d'update sur la base de données
        ''' </summary>
        Protected Overrides ReadOnly Property UpdateDataWorker As DBWorker
            Get
                ' A new worker is built on every access, so updates share no connection state.
                Return NewInterServicesDataWorker.NewInstance()
            End Get
        End Property

    #End Region

    #Region "Méthodes non statiques"

        ''' <summary>
        ''' Constructeur pour serialisation
        ''' </summary>
        Private Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
            ' Only the runtime serializer calls this constructor; it is private like the default
            ' one.
            MyBase.New(info, context)
        End Sub

        <SecurityCritical()>
        Public Overrides Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

        ''' <summary>
        ''' Retourne le bilan cvo
        ''' </summary>
        ''' <returns>Le bilan cvo</returns>
        Public ReadOnly Property BilanCvo() As ITotauxCvo
            Get
                ' The total is rebuilt on every read from the current items. An empty collection
                ' yields an empty total.
                Dim oCvo As New TotalCvo
                Dim cvo As BilanCvoCotisation

                ' Only active items are summed; anything left out of ActiveItems does not count.
                For Each cvo In ActiveItems
                    oCvo.AddCvo(cvo, True)
                Next

                Return oCvo
            End Get
        End Property

    #End Region

    #Region "Méthodes statiques"

        ''' <summary>
        ''' Retourne une nouvelle collection vide
        ''' </summary>
        ''' <returns>Collection vide</returns>
        Public Shared Function NewInstance() As BilanCvoCotisationCollection
            Return New BilanCvoCotisationCollection()
        End Function

        ''' <summary>
        ''' Retourne une nouvelle collection initialisée avec le résultat d'une requête
        ''' </summary>
        ''' <param name="queryResult">Éléments à insérer dans la collection</param>
        ''' <returns>Collection initialisée</returns>
        Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of BilanCvoCotisation)) As BilanCvoCotisationCollection
            Dim oColl As BilanCvoCotisationCollection = NewInstance()
            ' The collection is filled from entities that are already built, with no database
            ' access.
            oColl.InitializeCollection(queryResult)
            Return oColl
        End Function

        ''' <summary>
        ''' Retourne le bordereau de TD ATM
        ''' </summary>
        ''' <param name="bordTransDetteAtm">Bordereau de transfert de dette ATM dont on veut extraire les données du bilan cvo</param>
        ''' <returns>Collection des éléments du bordereau de TD ATM</returns>
        Public Shared Function Load(ByVal bordTransDetteAtm As BordereauTransDetteAtm) As BilanCvoCotisationCollection
            Return Load_Bord(bordTransDetteAtm, Nothing)
        End Function

        ''' <summary>
        ''' Retourne le bordereau de TD ATM
        ''' </summary>
        ''' <param name="bordTransDetteAtm">Bordereau de transfert de dette ATM dont on veut extraire les données du bilan cvo</param>
        ''' <param name="handler">Handler pour événéments asyncrhones</param>
        ''' <returns>Collection des éléments du bordereau de TD ATM</returns>
        Public Shared Function Load(ByVal bordTransDetteAtm As BordereauTransDetteAtm,
                                    ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BilanCvoCotisationCollection
            Return Load_Bord(bordTransDetteAtm, handler)
        End Function

        ''' <summary>
        ''' Retourne la liste des cotisations disponible pour reversement à l'ATM
        ''' </summary>
        ''' <param name="campagne">Campagne de facturation</param>
        ''' <param name="orga">Organisme dont on veut extraire les cotisations</param>
        ''' <returns>Liste des cotisations disponible pour reversement à l'ATM</returns>
        Public Shared Function LoadDispoForReversementAtm(ByVal campagne As Annee,
                                                           ByVal orga As Lordaren.InterServices.Objets.Organisme) As BilanCvoCotisationCollection
            Return Load_BordDispoForReversementAtm(campagne, orga, Nothing)
        End Function

        ''' <summary>
        ''' Retourne la liste des cotisations disponible pour reversement à l'ATM
        ''' </summary>
        ''' <param name="campagne">Campagne de facturation</param>
        ''' <param name="orga">Organisme dont on veut extraire les cotisations</param>
        ''' <param name="handler">Handler pour événéments asyncrhones</param>
        ''' <returns>Liste des cotisations disponible pour reversement à l'ATM</returns>
        Public Shared Function LoadDispoForReversementAtm(ByVal campagne As Annee,
                                                           ByVal orga As Lordaren.InterServices.Objets.Organisme,
                                                           ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BilanCvoCotisationCollection
            Return Load_BordDispoForReversementAtm(campagne, orga, handler)
        End Function

        ''' <summary>
        ''' Retourne la liste des cotisations pouvant être une cible de transfert de dette CVO
        ''' </summary>
        ''' <param name="typCotis">Type de cotisation (ATM) dont on veut charger la liste des cotisations en cours</param>
        ''' <param name="hasTitre">True si la cotisation à un titre, false sinon, NotSet si peu importe</param>
        ''' <returns>Collection</returns>
        ''' <remarks>Ne prend en compte que les cotisations dont le solde est positif</remarks>
        Public Shared Function LoadForTransfertDetteCvo(ByVal typCotis As TypeCotisation,
                                                         ByVal hasTitre As TriState) As BilanCvoCotisationCollection
            Return InternalLoadForTransfertDetteCvo(typCotis, hasTitre, Nothing)
        End Function

        ''' <summary>
        ''' Retourne la liste des cotisations pouvant être une cible de transfert de dette CVO
        ''' </summary>
        ''' <param name="typCotis">Type de cotisation (ATM) dont on veut charger la liste des cotisations en cours</param>
        ''' <param name="hasTitre">True si la cotisation à un titre, false sinon, NotSet si peu importe</param>
        ''' <param name="handler">Handler pour événéments asyncrhones</param>
        ''' <returns>Collection</returns>
        ''' <remarks>Ne prend en compte que les cotisations dont le solde est positif</remarks>
        Public Shared Function LoadForTransfertDetteCvo(ByVal typCotis As TypeCotisation,
                                                         ByVal hasTitre As TriState,
                                                         ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BilanCvoCotisationCollection
            Return InternalLoadForTransfertDetteCvo(typCotis, hasTitre, handler)
        End Function

        ''' <summary>
        ''' Retourne la liste des cotisations d'un bordereau de transfert de dette ATM
        ''' </summary>
        ''' <param name="bordTransDetteAtm">Bordereau de transfert de dette ATM</param>
        ''' <param name="handler">Handler</param>
        ''' <returns>Collection des cotisations du bordereau</returns>
        Private Shared Function Load_Bord(ByVal bordTransDetteAtm As BordereauTransDetteAtm,
                                          ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BilanCvoCotisationCollection

            ' A missing slip is rejected before a worker is created or any event is connected.
            If (bordTransDetteAtm Is Nothing) Then
                Throw New ArgumentNullException("bordTransDetteAtm")
            End If

            Dim oDataWorker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim oColl As BilanCvoCotisationCollection = BilanCvoCotisationCollection.NewInstance()
            Dim dt As DataTable

            ' Events are connected before the query so the handler sees the progress of
            ' GetDataTable, then disconnected after the fill.
            BaseDataEntityCollection(Of BilanCvoCotisation).ConnectDataProcessingEvents(oColl, oDataWorker, handler)

            dt = oDataWorker.GetDataTable(handler,
                                          CommandType.StoredProcedure,
                                          "dbo.sp_getcol_V_FAC_BILAN_CVO_Cotisation_BordereauTransfertDetteATM",
                                          New SqlParameter("@CdTransfertDetteAtm", bordTransDetteAtm.IdBordereauTransDetteAtm))

            ' A missing table returns Nothing, while a table with no rows returns an empty
            ' collection. Callers must handle both cases.
            If (dt Is Nothing) Then
                oColl = Nothing
            Else
                oColl.Fill(True, False, dt)
            End If

            BaseDataEntityCollection(Of BilanCvoCotisation).DisconnectDataProcessingEvents(oColl, oDataWorker, handler)
            Return oColl
        End Function

        ''' <summary>
        ''' Charge la liste des cotisations disponibles pour reversement à l'ATM
        ''' </summary>
        ''' <param name="campagne">Campagne de facturation</param>
        ''' <param name="orga">Organisme dont on veut extraire les cotisations</param>
        ''' <param name="handler">Handler</param>
        ''' <returns>Liste des cotisations disponibles pour reversement à l'ATM</returns>
        Private Shared Function Load_BordDispoForReversementAtm(ByVal campagne As Annee,
                                                                ByVal orga As Lordaren.InterServices.Objets.Organisme,
                                                                ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BilanCvoCotisationCollection

            ' Both the campaign and the body are required. There is no date bound here, unlike the
            ' slip element load.
            If (campagne Is Nothing) Then
                Throw New ArgumentNullException("campagne")
            ElseIf (orga Is Nothing) Then
                Throw New ArgumentNullException("orga")
            End If

            Dim oDataWorker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim oColl As BilanCvoCotisationCollection = BilanCvoCotisationCollection.NewInstance()
            Dim dt As DataTable

            BaseDataEntityCollection(Of BilanCvoCotisation).ConnectDataProcessingEvents(oColl, oDataWorker, handler)

            ' The campaign year is sent as @AnneeTitre in its Notation2Chiffres form.
            dt = oDataWorker.GetDataTable(handler,
                                          CommandType.StoredProcedure,
                                          "dbo.sp_getcol_V_FAC_BILAN_CVO_ComplementCotisation_DisponibleATM",
                                          New SqlParameter("@CdOrganisme", orga.IdOrganisme),
                                          New SqlParameter("@AnneeTitre", campagne.Notation2Chiffres))

            If (dt Is Nothing) Then
                oColl = Nothing
            Else
                oColl.Fill(True, False, dt)
            End If

            BaseDataEntityCollection(Of BilanCvoCotisation).DisconnectDataProcessingEvents(oColl, oDataWorker, handler)
            Return oColl
        End Function

        ''' <summary>
        ''' Retourne la liste des cotisations pouvant être une cible de transfert de dette CVO
        ''' </summary>
        ''' <param name="typCotis">Type de cotisation (ATM) dont on veut charger la liste des cotisations en cours</param>
        ''' <param name="hasTitre">True si la cotisation à un titre, false sinon, NotSet si peu importe</param>
        ''' <param name="handler">Handler pour événéments asyncrhones</param>
        ''' <returns>Collection</returns>
        ''' <remarks>Ne prend en compte que les cotisations dont le solde est positif</remarks>
        Private Shared Function InternalLoadForTransfertDetteCvo(ByVal typCotis As TypeCotisation,
                                                                 ByVal hasTitre As TriState,
                                                                 ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BilanCvoCotisationCollection
            Dim estATeste, estTitre As Boolean
            Dim oDataWorker As NewLordarenDataWorker
            Dim dt As DataTable
            Dim oColl As BilanCvoCotisationCollection

            ' A null type throws, but a type with a non-positive id returns Nothing without a
            ' database call. Callers therefore get Nothing, not an empty collection.
            If (typCotis Is Nothing) Then
                Throw New ArgumentNullException("typCotis")
            ElseIf (typCotis.IdTypeCotisation <= 0) Then
                Return Nothing
            End If

            ' NotSet means the caller does not care about the title: both @TestTitre and @EstTitre
            ' are sent as False. Any other value sends @TestTitre as True and @EstTitre as the
            ' boolean conversion of hasTitre.
            If (hasTitre = TriState.NotSet) Then
                estATeste = False
                estTitre = False
            Else
                estATeste = True
                estTitre = CBool(hasTitre)
            End If

            ' The worker and collection are created only after validation, so the early returns
            ' above leave nothing to disconnect.
            oDataWorker = NewInterServicesDataWorker.NewInstance()
            oColl = BilanCvoCotisationCollection.NewInstance()

            BaseDataEntityCollection(Of BilanCvoCotisation).ConnectDataProcessingEvents(oColl, oDataWorker, handler)

            ' This code applies no balance filter. The positive-balance rule in the remarks
            ' depends entirely on the procedure.
            dt = oDataWorker.GetDataTable(handler,
                                          CommandType.StoredProcedure,
                                          "dbo.sp_getcol_V_FAC_BILAN_CVO_ComplementCotisation_EncoursForTransfertDetteATM",
                                          New SqlParameter("@CdTypeCotisation", typCotis.IdTypeCotisation),
                                          New SqlParameter("@TestTitre", estATeste),
                                          New SqlParameter("@EstTitre", estTitre))

            ' A missing table returns Nothing; a table with no rows returns an empty collection.
            If (dt Is Nothing) Then
                oColl = Nothing
            Else
                oColl.Fill(True, False, dt)
            End If

            ' Disconnecting releases the caller's handler from the worker once the load is over.
            BaseDataEntityCollection(Of BilanCvoCotisation).DisconnectDataProcessingEvents(oColl, oDataWorker, handler)
            Return oColl
        End Function

    #End Region

    End Class

End Namespace
