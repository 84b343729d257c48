' Holds the follow-up ranks of one historised Facturation edition, loaded by the edition's code
' with one stored procedure call. Every list change makes each active item reload its maximum rank
' before the change notification is passed on.
Namespace Editions
    ''' <summary>
    ''' Collection d'objets métiers <see cref="EditHistoSuiviFact">EditHistoSuiviFact</see>.
    ''' Ceux-ci correspondent aux modalités de relance d'une <see cref="EditHistoFact">édition provenant du module Facturation</see> historisée.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class EditHistoSuiviFactCollection
        Inherits GallaTor.Objets.Core.BaseUpdatableDataEntityCollection(Of EditHistoSuiviFact)

#Region " Méthodes New "

        ''' <summary>
        ''' Private; instances come only from the NewInstance and Load factories.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Implémentation de GallaTor.Objets.Core.BaseUpdatableDataEntityCollection(Of EditHistoSuiviFact) "

        ''' <summary>
        ''' Cet objet est modifiable.
        ''' </summary>
        Protected Overrides ReadOnly Property UpdateDataWorker() As GallaTor.Data.DBWorker
            Get
                Return Data.NewInterServicesDataWorker.NewInstance
            End Get
        End Property

        Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            ' NOP
        End Sub

        <System.Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
            ' NOP
        End Sub

        ''' <summary>
        ''' Adding or removing a rank can change the highest rank in the list, so each active item
        ''' is told to reload that value before listeners hear about the change.
        ''' </summary>
        Protected Overrides Sub OnListChanged(ByVal e As System.ComponentModel.ListChangedEventArgs)
            ' The Guid returned here is the token that must be handed back to unlock; it is taken
            ' before any item is refreshed.
            Dim lock As Guid = MyBase.LockListChangedEvent()
            Try
                For Each es As EditHistoSuiviFact In MyBase.ActiveItems
                    es.ForceReloadRangMaximum()
                Next
            Finally
                MyBase.UnlockListChangedEvent(lock)
            End Try
            ' The notification is only forwarded after the unlock, so listeners see the items
            ' already refreshed.
            MyBase.OnListChanged(e)
        End Sub

#End Region

#Region " Méthodes de Fabrique "

        Public Shared Overloads Function NewInstance() As EditHistoSuiviFactCollection
            Return New EditHistoSuiviFactCollection
        End Function

        Public Shared Overloads Function NewInstance(ByVal queryResult As IEnumerable(Of EditHistoSuiviFact)) As EditHistoSuiviFactCollection
            Dim newEditCollection As EditHistoSuiviFactCollection = EditHistoSuiviFactCollection.NewInstance
            newEditCollection.InitializeCollection(queryResult)
            Return newEditCollection
        End Function

#End Region

#Region " Méthodes statiques de chargement des données "

#Region " Load Edit "

        ''' <summary>
        ''' Both public overloads go to Load_Edit; this one passes Nothing as the handler.
        ''' </summary>
        Public Shared Overloads Function Load(cdEditHisto As Integer) As EditHistoSuiviFactCollection
            Return Load_Edit(cdEditHisto, Nothing)
        End Function

        Public Shared Overloads Function Load(cdEditHisto As Integer,
                                              handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As EditHistoSuiviFactCollection
            Return Load_Edit(cdEditHisto, handler)
        End Function

        Private Shared Function Load_Edit(cdEditHisto As Integer,
                                             handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As EditHistoSuiviFactCollection
            ' A code of zero or less returns an empty collection without querying, whereas a null
            ' table from the query returns Nothing.
            If (cdEditHisto <= 0) Then
                Return New EditHistoSuiviFactCollection
            End If
            Dim wrk As GallaTor.Data.DBWorker = Data.NewInterServicesDataWorker.NewInstance
            Dim ret As EditHistoSuiviFactCollection = EditHistoSuiviFactCollection.NewInstance()
            ConnectDataProcessingEvents(ret, wrk, handler)
            Dim dt As DataTable = wrk.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_EDI_HISTO_SUIVI",
                                                   New Microsoft.Data.SqlClient.SqlParameter("@CdEditHisto", cdEditHisto))
            ' When the worker gives no table the collection is dropped and Nothing is returned;
            ' otherwise the rows fill it with the same settings the other collections use.
            If (dt Is Nothing) Then
                ret = Nothing
            Else
                ret.Fill(ignorePrimaryKeyConstraint:=True, ignoreDuplicateRows:=False, data:=dt)
            End If
            DisconnectDataProcessingEvents(ret, wrk, handler)
            Return ret
        End Function

#End Region

#End Region

    End Class
End Namespace
