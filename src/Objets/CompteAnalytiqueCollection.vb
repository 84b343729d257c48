Imports GallaTor.Data
Imports GallaTor.Objets.Core

Imports System.Runtime.Serialization
Imports System.Security

Imports Lordaren.Core.Data
Imports Lordaren.Data
Imports Lordaren.InterServices.Objets

Imports Microsoft.Data.SqlClient

Namespace Objets

    ''' <summary>
    ''' Représente une collection de comptes analytiques.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class CompteAnalytiqueCollection
        Inherits BaseUpdatableDataEntityCollection(Of CompteAnalytique)

#Region "Constructeur"

        ''' <summary>
        ''' Constructeur par défaut.
        ''' </summary>
        Private Sub New()
            ' Private: instances come from NewInstance or the Load methods.
            MyBase.New()
        End Sub

#End Region

#Region "Mise à jour de la collection"

        ''' <summary>
        ''' Each read creates a new worker through NewInterServicesDataWorker.NewInstance, the same
        ''' factory the three loaders use, so saving this collection and loading it go through the
        ''' same kind of worker.
        ''' </summary>
        Protected Overrides ReadOnly Property UpdateDataWorker As DBWorker
            Get
                Return NewInterServicesDataWorker.NewInstance()
            End Get
        End Property

#End Region

#Region "Surcharges nécessaires à la sérialisation"

        ''' <summary>
        ''' A Serializable type that restores itself from SerializationInfo needs this constructor;
        ''' it adds nothing and lets the base class rebuild its state, so it can stay private in a
        ''' NotInheritable class.
        ''' </summary>
        Private Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' This only delegates to the base, because the class declares no fields of its own and
        ''' everything to serialize is held by the base collection.
        ''' </summary>
        <SecurityCritical()>
        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

#End Region

#Region "Fabriques"

        ''' <summary>
        ''' Since the constructor is private, this is the only way to get an empty collection, and
        ''' the other factory and the three loaders all start from it.
        ''' </summary>
        Public Shared Overloads Function NewInstance() As CompteAnalytiqueCollection
            Return New CompteAnalytiqueCollection()
        End Function

        ''' <summary>
        ''' Builds the collection from an existing result without querying the database.
        ''' </summary>
        Public Shared Overloads Function NewInstance(queryResult As IEnumerable(Of CompteAnalytique)) As CompteAnalytiqueCollection

            ' Unlike the Load methods, this overload never returns Nothing; it calls no data
            ' worker and has no progress events.
            Dim col As CompteAnalytiqueCollection = CompteAnalytiqueCollection.NewInstance()
            col.InitializeCollection(queryResult)

            Return col

        End Function

#End Region

#Region "Méthodes d'accès aux données"

        Public Shared Overloads Function Load() As CompteAnalytiqueCollection
            ' A Nothing handler means no progress notifications.
            Return CompteAnalytiqueCollection.LoadAll(Nothing)
        End Function

        ''' <summary>
        ''' The same handler is given both to the event wiring and to GetDataTable, so it hears from
        ''' the worker and from the collection.
        ''' </summary>
        Public Shared Overloads Function Load(handler As EventHandler(Of DataProcessingEventArgs)) As CompteAnalytiqueCollection
            Return CompteAnalytiqueCollection.LoadAll(handler)
        End Function

        ''' <summary>
        ''' Unlike the overloads that take a Comptabilite, this one applies only the date filter.
        ''' </summary>
        Public Shared Overloads Function Load(dtActif As DateOnly) As CompteAnalytiqueCollection
            Return CompteAnalytiqueCollection.LoadDt(dtActif, Nothing)
        End Function

        Public Shared Overloads Function Load(dtActif As DateOnly, handler As EventHandler(Of DataProcessingEventArgs)) As CompteAnalytiqueCollection
            Return CompteAnalytiqueCollection.LoadDt(dtActif, handler)
        End Function

        Public Shared Overloads Function Load(dtActif As DateOnly, compta As Comptabilite) As CompteAnalytiqueCollection

            ' compta cannot be Nothing because its IdComptabilite is sent to the procedure.
            ArgumentNullException.ThrowIfNull(compta, NameOf(compta))
            Return CompteAnalytiqueCollection.LoadDtOrga(dtActif, compta, Nothing)

        End Function

        ''' <summary>
        ''' The check runs before LoadDtOrga creates any worker, so a Nothing compta throws without
        ''' a database call.
        ''' </summary>
        Public Shared Overloads Function Load(dtActif As DateOnly, compta As Comptabilite, handler As EventHandler(Of DataProcessingEventArgs)) As CompteAnalytiqueCollection

            ArgumentNullException.ThrowIfNull(compta, NameOf(compta))
            Return CompteAnalytiqueCollection.LoadDtOrga(dtActif, compta, handler)

        End Function

        ''' <summary>
        ''' Every loader follows the same order: create the worker and an empty collection, connect
        ''' events, run one stored procedure, fill or drop the collection, disconnect events,
        ''' return.
        ''' </summary>
        Private Shared Function LoadAll(ByVal handler As EventHandler(Of DataProcessingEventArgs)) As CompteAnalytiqueCollection

            Dim db As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim col As CompteAnalytiqueCollection = CompteAnalytiqueCollection.NewInstance()

            ' Events are connected before the query, so the handler receives progress while the
            ' table is read and the collection is filled.
            ConnectDataProcessingEvents(col, db, handler)

            ' This procedure takes no parameters, so it applies neither the date filter nor the
            ' accounting-code filter of the other loaders.
            Dim dt As DataTable = db.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_COMPTE_ANALYTIQUE_All")

            ' A Nothing table makes the method return Nothing, not an empty collection, so callers
            ' must test the result.
            If dt Is Nothing Then
                col = Nothing
            Else
                ' All three loaders pass the same Fill arguments, so the only difference between
                ' them is the procedure and its parameters.
                col.Fill(True, False, dt)
            End If

            ' Called even when col has been set to Nothing.
            DisconnectDataProcessingEvents(col, db, handler)

            Return col

        End Function

        Private Shared Function LoadDt(ByVal dtActif As DateOnly, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As CompteAnalytiqueCollection

            Dim db As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim col As CompteAnalytiqueCollection = CompteAnalytiqueCollection.NewInstance()

            ConnectDataProcessingEvents(col, db, handler)

            ' Returns the accounts active at dtActif, across all accounting codes.
            Dim dt As DataTable = db.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_COMPTE_ANALYTIQUE_Actif",
                                                  New SqlParameter("@Dt", dtActif))

            ' As in LoadAll, a Nothing table gives a Nothing result rather than an empty
            ' collection.
            If dt Is Nothing Then
                col = Nothing
            Else
                col.Fill(True, False, dt)
            End If

            DisconnectDataProcessingEvents(col, db, handler)

            Return col

        End Function

        Private Shared Function LoadDtOrga(ByVal dtActif As DateOnly, ByVal compta As Comptabilite, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As CompteAnalytiqueCollection

            Dim db As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim col As CompteAnalytiqueCollection = CompteAnalytiqueCollection.NewInstance()

            ConnectDataProcessingEvents(col, db, handler)

            ' Same as LoadDt, restricted to one accounting code.
            Dim dt As DataTable = db.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_COMPTE_ANALYTIQUE_ActifComptabilite",
                                                  New SqlParameter("@Dt", dtActif),
                                                  New SqlParameter("@CdComptabilite", compta.IdComptabilite))

            ' As in the other loaders, a Nothing table makes the result Nothing, and callers must
            ' test for it.
            If dt Is Nothing Then
                col = Nothing
            Else
                col.Fill(True, False, dt)
            End If

            ' This disconnect runs after Fill, so the handler also gets the progress events raised
            ' while the collection is filled.
            DisconnectDataProcessingEvents(col, db, handler)

            Return col

        End Function

#End Region

    End Class

End Namespace
