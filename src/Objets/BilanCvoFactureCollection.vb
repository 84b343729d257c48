Imports Lordaren.Core.Data
Imports Lordaren.Data

Imports GallaTor.Data
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References

Imports Microsoft.Data.SqlClient
Imports System.Security

Namespace Objets
    ''' <summary>
    ''' Collection d'éléments du bilan cvo représentants un document de facturation
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class BilanCvoFactureCollection
        Inherits BaseUpdatableDataEntityCollection(Of BilanCvoFacture)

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
                Dim cvo As BilanCvoFacture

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
        Public Shared Function NewInstance() As BilanCvoFactureCollection
            Return New BilanCvoFactureCollection()
        End Function

        ''' <summary>
        ''' Retourne une nouvelle collection initialisée avec le résultat d'une requête
        ''' </summary>
        ''' <param name="queryResult">Éléments à insérer dans la collection</param>
        ''' <returns>Collection initialisée</returns>
        Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of BilanCvoFacture)) As BilanCvoFactureCollection
            Dim oColl As BilanCvoFactureCollection = NewInstance()
            ' The collection is filled from entities that are already built, with no database
            ' access.
            oColl.InitializeCollection(queryResult)
            Return oColl
        End Function

        ''' <summary>
        ''' Retourne la liste des documents de facturation inclus dans un bordereau de reversement ATM pour le bilan cvo
        ''' </summary>
        ''' <param name="bordAtm">Bordereau ATM dont on veut extraire les documents de facturation</param>
        ''' <returns>Collection des éléments du bordereau de reversement ATM</returns>
        Public Shared Function Load(ByVal bordAtm As BordereauAtm) As BilanCvoFactureCollection
            Return Load_Bord(bordAtm, Nothing)
        End Function

        ''' <summary>
        ''' Retourne la liste des documents de facturation inclus dans un bordereau de reversement ATM pour le bilan cvo
        ''' </summary>
        ''' <param name="bordAtm">Bordereau ATM dont on veut extraire les documents de facturation</param>
        ''' <param name="handler">Handler pour événéments asyncrhones</param>
        ''' <returns>Collection des éléments du bordereau de reversement ATM</returns>
        Public Shared Function Load(ByVal bordAtm As BordereauAtm,
                                    ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BilanCvoFactureCollection
            Return Load_Bord(bordAtm, handler)
        End Function

        ''' <summary>
        ''' Retourne la liste des documents disponibles pour reversement à l'ATM
        ''' </summary>
        ''' <param name="exercice">Exercice dont on veut extraire les documents de facturation</param>
        ''' <param name="orga">Organisme dont on veut extraire les documents de facturation</param>
        ''' <returns>Liste des documents disponibles pour reversement à l'ATM</returns>
        Public Shared Function LoadDispoForReversementAtm(ByVal exercice As Annee,
                                                           ByVal orga As Lordaren.InterServices.Objets.Organisme) As BilanCvoFactureCollection
            ' All four overloads share one loader. Without a filter, Nothing is passed on and
            ' turned into -1 below.
            Return Load_BordDispoForReversementAtm(exercice, orga, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' Retourne la liste des documents disponibles pour reversement à l'ATM
        ''' </summary>
        ''' <param name="exercice">Exercice dont on veut extraire les documents de facturation</param>
        ''' <param name="orga">Organisme dont on veut extraire les documents de facturation</param>
        ''' <param name="handler">Handler pour événéments asyncrhones</param>
        ''' <returns>Liste des documents disponibles pour reversement à l'ATM</returns>
        Public Shared Function LoadDispoForReversementAtm(ByVal exercice As Annee,
                                                           ByVal orga As Lordaren.InterServices.Objets.Organisme,
                                                           ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BilanCvoFactureCollection
            Return Load_BordDispoForReversementAtm(exercice, orga, Nothing, handler)
        End Function

        ''' <summary>
        ''' Retourne la liste des documents disponibles pour reversement à l'ATM
        ''' </summary>
        ''' <param name="exercice">Exercice dont on veut extraire les documents de facturation</param>
        ''' <param name="orga">Organisme dont on veut extraire les documents de facturation</param>
        ''' <param name="filterDemFact">Demande de facturation dont on veut extraire les documents de facturation</param>
        ''' <returns>Liste des documents disponibles pour reversement à l'ATM</returns>
        Public Shared Function LoadDispoForReversementAtm(ByVal exercice As Annee,
                                                           ByVal orga As Lordaren.InterServices.Objets.Organisme,
                                                           ByVal filterDemFact As DemandeFacturation) As BilanCvoFactureCollection
            Return Load_BordDispoForReversementAtm(exercice, orga, filterDemFact, Nothing)
        End Function

        ''' <summary>
        ''' Retourne la liste des documents disponibles pour reversement à l'ATM
        ''' </summary>
        ''' <param name="exercice">Exercice dont on veut extraire les documents de facturation</param>
        ''' <param name="orga">Organisme dont on veut extraire les documents de facturation</param>
        ''' <param name="filterDemFact">Demande de facturation dont on veut extraire les documents de facturation</param>
        ''' <param name="handler">Handler pour événéments asyncrhones</param>
        ''' <returns>Liste des documents disponibles pour reversement à l'ATM</returns>
        Public Shared Function LoadDispoForReversementAtm(ByVal exercice As Annee,
                                                           ByVal orga As Lordaren.InterServices.Objets.Organisme,
                                                           ByVal filterDemFact As DemandeFacturation,
                                                           ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BilanCvoFactureCollection
            Return Load_BordDispoForReversementAtm(exercice, orga, filterDemFact, handler)
        End Function

        ''' <summary>
        ''' Retourne la liste des documents de facturation inclus dans un bordereau de reversement ATM pour le bilan cvo
        ''' </summary>
        ''' <param name="bordAtm">Bordereau ATM dont on veut extraire les documents de facturation</param>
        ''' <param name="handler">Handler pour événéments asyncrhones</param>
        ''' <returns>Collection des éléments du bordereau de reversement ATM</returns>       
        Private Shared Function Load_Bord(ByVal bordAtm As BordereauAtm,
                                          ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BilanCvoFactureCollection
            ' A missing slip is rejected before a worker is created or any event is connected.
            If (bordAtm Is Nothing) Then
                Throw New ArgumentNullException("bordAtm")
            End If

            Dim oDataWorker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim oColl As BilanCvoFactureCollection = BilanCvoFactureCollection.NewInstance()
            Dim dt As DataTable

            ' Events are connected before the query so the handler sees the progress of
            ' GetDataTable, then disconnected after the fill.
            BaseDataEntityCollection(Of BilanCvoFacture).ConnectDataProcessingEvents(oColl, oDataWorker, handler)

            dt = oDataWorker.GetDataTable(handler,
                                          CommandType.StoredProcedure,
                                          "dbo.sp_getcol_V_FAC_BILAN_CVO_Facture_BordereauATM",
                                          New SqlParameter("@CdBordereauATM", bordAtm.IdBordereauAtm))

            ' A missing table returns Nothing, while a table with no rows returns an empty
            ' collection. Callers must handle both cases.
            If (dt Is Nothing) Then
                oColl = Nothing
            Else
                oColl.Fill(True, False, dt)
            End If

            BaseDataEntityCollection(Of BilanCvoFacture).DisconnectDataProcessingEvents(oColl, oDataWorker, handler)
            Return oColl
        End Function

        ''' <summary>
        ''' Charge la liste des documents disponibles pour reversement à l'ATM
        ''' </summary>
        ''' <param name="exercice">Exercice dont on veut extraire les documents de facturation</param>
        ''' <param name="orga">Organisme dont on veut extraire les documents de facturation</param>
        ''' <param name="filterDemFact">Demande de facturation dont on veut extraire les documents de facturation</param>
        ''' <param name="handler">Handler</param>
        ''' <returns>Liste des documents disponibles pour reversement à l'ATM</returns>
        Private Shared Function Load_BordDispoForReversementAtm(ByVal exercice As Annee,
                                                                ByVal orga As Lordaren.InterServices.Objets.Organisme,
                                                                ByVal filterDemFact As DemandeFacturation,
                                                                ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BilanCvoFactureCollection
            ' The year and the body are required, but filterDemFact may be Nothing.
            If (exercice Is Nothing) Then
                Throw New ArgumentNullException("exercice")
            ElseIf (orga Is Nothing) Then
                Throw New ArgumentNullException("orga")
            End If

            Dim oDataWorker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim oColl As BilanCvoFactureCollection = BilanCvoFactureCollection.NewInstance()
            Dim dt As DataTable
            Dim idDemFact As Integer

            ' Without a filter the procedure receives -1 instead of DBNull, so @FilterCdDemFact
            ' always carries an integer.
            If (filterDemFact Is Nothing) Then
                idDemFact = -1
            Else
                idDemFact = filterDemFact.IdDemandeFacturation
            End If

            BaseDataEntityCollection(Of BilanCvoFacture).ConnectDataProcessingEvents(oColl, oDataWorker, handler)

            ' The year is sent as @Exercice in its Notation2Chiffres form.
            dt = oDataWorker.GetDataTable(handler,
                                          CommandType.StoredProcedure,
                                          "dbo.sp_getcol_V_FAC_BILAN_CVO_Facture_DisponibleATM",
                                          New SqlParameter("@CdOrganisme", orga.IdOrganisme),
                                          New SqlParameter("@Exercice", exercice.Notation2Chiffres),
                                          New SqlParameter("@FilterCdDemFact", idDemFact))

            If (dt Is Nothing) Then
                oColl = Nothing
            Else
                oColl.Fill(True, False, dt)
            End If

            ' Disconnecting releases the caller's handler from the worker once the load is over.
            BaseDataEntityCollection(Of BilanCvoFacture).DisconnectDataProcessingEvents(oColl, oDataWorker, handler)
            Return oColl
        End Function

    #End Region

    End Class

End Namespace
