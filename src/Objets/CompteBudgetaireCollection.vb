' Holds a list of budget accounts and loads it through three stored procedures: all accounts,
' accounts active on a date, or accounts active on a date for one accounting. The public `Load`
' overloads only choose a loader and an optional progress handler. Each loader creates a worker
' and an empty collection, connects the worker's processing events to the handler, fetches a
' table, fills the collection from it and then disconnects the events. A Nothing table makes the
' loader return Nothing instead of an empty collection.
Imports System.Runtime.Serialization

Namespace Objets
    ''' <summary>
    ''' Serializable collection of `CompteBudgetaire` that inherits update support from the base
    ''' collection.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CompteBudgetaireCollection
        Inherits GallaTor.Objets.Core.BaseUpdatableDataEntityCollection(Of CompteBudgetaire)

#Region " CONSTRUCTEUR PRIVE "

        ''' <summary>
        ''' Private, so instances come only from the `NewInstance` factories or the loaders.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Each access creates a new worker instance for the collection's updates.
        ''' </summary>
        Protected Overrides ReadOnly Property UpdateDataWorker() As GallaTor.Data.DBWorker
            Get
                Return Lordaren.Data.NewInterServicesDataWorker.NewInstance
            End Get
        End Property

#End Region

#Region " constructeur "

        ''' <summary>
        ''' Deserialization constructor; all restoring is left to the base class.
        ''' </summary>
        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

#End Region

#Region " GetObjectData "

        <Security.SecurityCritical> _
        Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            'traitement de la classe parente
            MyBase.GetObjectData(info, context)
        End Sub

#End Region

        Public Shared Function NewInstance() As CompteBudgetaireCollection
            Return New CompteBudgetaireCollection
        End Function

        ''' <summary>
        ''' Wraps the given accounts in a new collection through the base `InitializeCollection`; no
        ''' database call is made.
        ''' </summary>
        Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of CompteBudgetaire)) As CompteBudgetaireCollection
            Dim oList As CompteBudgetaireCollection = CompteBudgetaireCollection.NewInstance
            oList.InitializeCollection(queryResult)
            Return oList
        End Function

        Public Shared Function Load() As CompteBudgetaireCollection
            Return LoadAll(Nothing)
        End Function

        Public Shared Function Load(handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CompteBudgetaireCollection
            Return LoadAll(handler)
        End Function

        Public Shared Function Load(dtActif As DateOnly) As CompteBudgetaireCollection
            Return LoadDt(dtActif, Nothing)
        End Function

        Public Shared Function Load(dtActif As DateOnly, handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CompteBudgetaireCollection
            Return LoadDt(dtActif, handler)
        End Function

        ''' <summary>
        ''' A Nothing accounting throws before any database work, because its identifier is needed
        ''' as a parameter.
        ''' </summary>
        Public Shared Function Load(dtActif As DateOnly, compta As InterServices.Objets.Comptabilite) As CompteBudgetaireCollection
            ArgumentNullException.ThrowIfNull(compta, "compta")
            Return LoadDtOrga(dtActif, compta, Nothing)
        End Function

        Public Shared Function Load(dtActif As DateOnly, compta As InterServices.Objets.Comptabilite, handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CompteBudgetaireCollection
            ArgumentNullException.ThrowIfNull(compta, "compta")
            Return LoadDtOrga(dtActif, compta, handler)
        End Function

        ''' <summary>
        ''' The event connection is made before the query so the handler can see its progress, and
        ''' disconnected afterwards so the worker keeps no reference to the handler.
        ''' </summary>
        Private Shared Function LoadAll(ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CompteBudgetaireCollection
            Dim wrk As Lordaren.Core.Data.NewLordarenDataWorker = Lordaren.Data.NewInterServicesDataWorker.NewInstance
            Dim coll As CompteBudgetaireCollection = CompteBudgetaireCollection.NewInstance
            GallaTor.Objets.Core.BaseDataEntityCollection(Of CompteBudgetaire).ConnectDataProcessingEvents(coll, wrk, handler)
            Dim dTable As DataTable = CType(wrk, GallaTor.Data.SqlServer.SqlServerWorker).
                    GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_COMPTE_BUDGETAIRE_All")
            If dTable Is Nothing Then
                coll = Nothing
            Else
                ' Fills the collection from the returned table using the base `Fill` with the
                ' flags True and False, the same in every loader.
                coll.Fill(True, False, dTable)
            End If
            GallaTor.Objets.Core.BaseDataEntityCollection(Of CompteBudgetaire).DisconnectDataProcessingEvents(coll, wrk, handler)
            Return coll
        End Function

        Private Shared Function LoadDt(dtActif As DateOnly, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CompteBudgetaireCollection
            Dim wrk As Lordaren.Core.Data.NewLordarenDataWorker = Lordaren.Data.NewInterServicesDataWorker.NewInstance
            Dim coll As CompteBudgetaireCollection = CompteBudgetaireCollection.NewInstance
            GallaTor.Objets.Core.BaseDataEntityCollection(Of CompteBudgetaire).ConnectDataProcessingEvents(coll, wrk, handler)
            Dim dTable As DataTable = CType(wrk, GallaTor.Data.SqlServer.SqlServerWorker).
                    GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_COMPTE_BUDGETAIRE_Actif",
                                 New Microsoft.Data.SqlClient.SqlParameter("@Dt", dtActif))
            If dTable Is Nothing Then
                coll = Nothing
            Else
                coll.Fill(True, False, dTable)
            End If
            GallaTor.Objets.Core.BaseDataEntityCollection(Of CompteBudgetaire).DisconnectDataProcessingEvents(coll, wrk, handler)
            Return coll
        End Function

        Private Shared Function LoadDtOrga(dtActif As DateOnly, compta As InterServices.Objets.Comptabilite,
                                           ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CompteBudgetaireCollection
            Dim wrk As Lordaren.Core.Data.NewLordarenDataWorker = Lordaren.Data.NewInterServicesDataWorker.NewInstance
            Dim coll As CompteBudgetaireCollection = CompteBudgetaireCollection.NewInstance
            GallaTor.Objets.Core.BaseDataEntityCollection(Of CompteBudgetaire).ConnectDataProcessingEvents(coll, wrk, handler)
            Dim dTable As DataTable = CType(wrk, GallaTor.Data.SqlServer.SqlServerWorker).
                    GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_COMPTE_BUDGETAIRE_ActifComptabilite",
                                 New Microsoft.Data.SqlClient.SqlParameter("@Dt", dtActif),
                                 New Microsoft.Data.SqlClient.SqlParameter("@CdComptabilite", compta.IdComptabilite))
            If dTable Is Nothing Then
                coll = Nothing
            Else
                coll.Fill(True, False, dTable)
            End If
            GallaTor.Objets.Core.BaseDataEntityCollection(Of CompteBudgetaire).DisconnectDataProcessingEvents(coll, wrk, handler)
            Return coll
        End Function

    End Class
End Namespace
