' Loads collections of FacturePaiementMuse invoices selected by year and organisme, by
' Comptabilite, or by TitreMuse. Each public overload forwards to one private query method. That
' method checks its arguments, takes a data worker and an empty collection, and wires the optional
' progress handler. It then asks FactureCollection for a DataTable, fills the collection from it
' and unwires the events. A missing table yields Nothing instead of an empty collection. Saving
' changes goes through the worker given by UpdateDataWorker.
Imports Lordaren.InterServices.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.Data
Imports Lordaren.Core.Data, Lordaren.Data
Imports GallaTor.Objets.References

Namespace Objets
<Serializable()>
Public NotInheritable Class FacturePaiementMuseCollection
    Inherits BaseUpdatableDataEntityCollection(Of FacturePaiementMuse)

#Region "Constructors"
    ''' <summary>
    ''' Private, so instances come only from NewInstance or from deserialization.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Needed so the Serializable base collection can be rebuilt from SerializationInfo.
    ''' </summary>
    Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)

    End Sub

    <Security.SecurityCritical()> _
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)

    End Sub
#End Region

    ''' <summary>
    ''' Returns whatever NewInterServicesDataWorker.NewInstance gives on each read. The query
    ''' methods below call the same factory for the worker they read with.
    ''' </summary>
    Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
        Get
            Return NewInterServicesDataWorker.NewInstance
        End Get
    End Property

    Public Shared Function NewInstance() As FacturePaiementMuseCollection
        Return New FacturePaiementMuseCollection
    End Function

    ''' <summary>
    ''' Starts from an empty collection and loads the given sequence into it through
    ''' InitializeCollection.
    ''' </summary>
    Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of FacturePaiementMuse)) As FacturePaiementMuseCollection
        Dim col As FacturePaiementMuseCollection = NewInstance()

        col.InitializeCollection(queryResult)

        Return col
    End Function

    ''' <summary>
    ''' The TriState paye filter is not applied here. It is passed unchanged to
    ''' FactureCollection.LoadTitresQueryDataTable, which builds the table.
    ''' </summary>
    Public Overloads Shared Function Load(ByVal an As Annee, ByVal orga As Organisme, ByVal paye As TriState) As FacturePaiementMuseCollection
        Return Load_Query(an, orga, paye, Nothing)
    End Function

    Public Overloads Shared Function Load(ByVal an As Annee, ByVal orga As Organisme, ByVal paye As TriState, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As FacturePaiementMuseCollection
        Return Load_Query(an, orga, paye, handler)
    End Function

    ''' <summary>
    ''' Same flow as Load, but the rows are chosen by Comptabilite instead of by year and organisme.
    ''' </summary>
    Public Shared Function LoadTitres(ByVal compta As Comptabilite, ByVal paye As TriState) As FacturePaiementMuseCollection
        Return Load_Query(compta, paye, Nothing)
    End Function

    Public Shared Function LoadTitres(ByVal compta As Comptabilite, ByVal paye As TriState, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As FacturePaiementMuseCollection
        Return Load_Query(compta, paye, handler)
    End Function

    ''' <summary>
    ''' Goes through LoadTitreMuse, which returns Nothing for a title whose IdMuseTitre is zero or
    ''' below.
    ''' </summary>
    Public Overloads Shared Function Load(ByVal tit As TitreMuse) As FacturePaiementMuseCollection
        Return LoadTitreMuse(tit, Nothing)
    End Function

    Public Overloads Shared Function Load(ByVal tit As TitreMuse, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As FacturePaiementMuseCollection
        Return LoadTitreMuse(tit, handler)
    End Function

#Region "Query"
    ''' <summary>
    ''' Events are connected before the table is read, so the handler receives what the worker
    ''' raises during the query.
    ''' </summary>
    Private Shared Function Load_Query(ByVal an As Annee, ByVal orga As Organisme, ByVal paye As TriState, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As FacturePaiementMuseCollection

        If an Is Nothing Then Throw New ArgumentNullException("an")
        If orga Is Nothing Then Throw New ArgumentNullException("orga")

        Dim udw As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance

        Dim facts As FacturePaiementMuseCollection = NewInstance()

        ConnectDataProcessingEvents(facts, udw, handler)

        Dim dt As DataTable = FactureCollection.LoadTitresQueryDataTable(an, orga, paye, udw, handler)

        ' A Nothing table makes the method return Nothing, so callers must test for Nothing as
        ' well as for an empty collection.
        If dt Is Nothing Then
            facts = Nothing
        Else
            ' Le contr�le de s�curit� est d�j� fait dans la table renvoy�e
            facts.Fill(True, False, dt)
        End If

        DisconnectDataProcessingEvents(facts, udw, handler)

        Return facts

    End Function

    ''' <summary>
    ''' Follows the year/organisme overload step for step. Only the argument check and the query
    ''' call differ.
    ''' </summary>
    Private Shared Function Load_Query(ByVal compta As Comptabilite, ByVal paye As TriState, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As FacturePaiementMuseCollection

        If compta Is Nothing Then Throw New ArgumentNullException("compta")

        Dim udw As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance

        Dim facts As FacturePaiementMuseCollection = NewInstance()

        ConnectDataProcessingEvents(facts, udw, handler)

        Dim dt As DataTable = FactureCollection.LoadTitresQueryDataTable(compta, paye, udw, handler)

        If dt Is Nothing Then
            facts = Nothing
        Else
            ' Le contr�le de s�curit� est d�j� fait dans la table renvoy�e
            facts.Fill(True, False, dt)
        End If

        DisconnectDataProcessingEvents(facts, udw, handler)

        Return facts

    End Function

    Private Shared Function LoadTitreMuse(ByVal tit As TitreMuse, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As FacturePaiementMuseCollection

        If tit Is Nothing Then Throw New ArgumentNullException("tit")
        ' An id of zero or below runs no query and returns Nothing, the same result a missing
        ' table gives.
        If tit.IdMuseTitre <= 0 Then Return Nothing

        Dim udw As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance

        Dim facts As FacturePaiementMuseCollection = NewInstance()

        ConnectDataProcessingEvents(facts, udw, handler)

        ' Unlike LoadTitresQueryDataTable, this call takes the worker as its first argument.
        Dim dt As DataTable = FactureCollection.LoadTitreMuseDataTable(udw, tit, handler)

        If dt Is Nothing Then
            facts = Nothing
        Else
            ' Le contr�le de s�curit� est d�j� fait dans la table renvoy�e
            facts.Fill(True, False, dt)
        End If

        DisconnectDataProcessingEvents(facts, udw, handler)

        Return facts

    End Function

#End Region

End Class
End Namespace
