' Stand-in for the GallaTor framework (GallaTor.Objets.Core): only the members Lordaren.Facturation calls.
Imports System.Reflection
Imports System.Runtime.Serialization
Imports GallaTor.Data

Namespace GallaTor.Objets.Core

    ''' <summary>
    ''' A collection of entities read from the database: Fill builds one entity per row of a DataTable (through the
    ''' entity's (DataRow, rowPosition) constructor), checks it with CheckElementLoading and reports the progress
    ''' through the DataProcessing event.
    ''' </summary>
    <Serializable>
    Public MustInherit Class BaseDataEntityCollection(Of T As DataEntity)
        Inherits BaseGenericCollection(Of T)
        Implements IDataProcesssingEvents

        <NonSerialized> Private _DataProcessing As EventHandler(Of DataProcessingEventArgs)
        <NonSerialized> Private _LastFillGroupKey As Guid

        Protected Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

#Region "Progress"

        ''' <summary>Raised for each element loaded by Fill.</summary>
        Public Custom Event DataProcessing As EventHandler(Of DataProcessingEventArgs) Implements IDataProcesssingEvents.DataProcessing
            AddHandler(value As EventHandler(Of DataProcessingEventArgs))
                _DataProcessing = DirectCast([Delegate].Combine(_DataProcessing, value), EventHandler(Of DataProcessingEventArgs))
            End AddHandler
            RemoveHandler(value As EventHandler(Of DataProcessingEventArgs))
                _DataProcessing = DirectCast([Delegate].Remove(_DataProcessing, value), EventHandler(Of DataProcessingEventArgs))
            End RemoveHandler
            RaiseEvent(sender As Object, e As DataProcessingEventArgs)
                If _DataProcessing IsNot Nothing Then _DataProcessing.Invoke(sender, e)
            End RaiseEvent
        End Event

        Protected Overridable Sub OnDataProcessing(e As DataProcessingEventArgs)
            RaiseEvent DataProcessing(Me, e)
        End Sub

        ''' <summary>
        ''' Connects <paramref name="handler"/> to the DataProcessing events of a collection and of a data worker
        ''' (either may be Nothing), so it hears the progress of a load.
        ''' </summary>
        Public Shared Sub ConnectDataProcessingEvents(bindable As IDataProcesssingEvents, worker As IDataProcesssingEvents,
                                                      handler As EventHandler(Of DataProcessingEventArgs))
            If handler Is Nothing Then Return
            If bindable IsNot Nothing Then AddHandler bindable.DataProcessing, handler
            If worker IsNot Nothing AndAlso worker IsNot bindable Then AddHandler worker.DataProcessing, handler
        End Sub

        ''' <summary>Connects <paramref name="handler"/> to the DataProcessing event of a data worker.</summary>
        Public Shared Sub ConnectDataProcessingEvents(worker As IDataProcesssingEvents, handler As EventHandler(Of DataProcessingEventArgs))
            ConnectDataProcessingEvents(Nothing, worker, handler)
        End Sub

        ''' <summary>Undoes <see cref="ConnectDataProcessingEvents(IDataProcesssingEvents, IDataProcesssingEvents, EventHandler(Of DataProcessingEventArgs))"/>.</summary>
        Public Shared Sub DisconnectDataProcessingEvents(bindable As IDataProcesssingEvents, worker As IDataProcesssingEvents,
                                                         handler As EventHandler(Of DataProcessingEventArgs))
            If handler Is Nothing Then Return
            If bindable IsNot Nothing Then RemoveHandler bindable.DataProcessing, handler
            If worker IsNot Nothing AndAlso worker IsNot bindable Then RemoveHandler worker.DataProcessing, handler
        End Sub

        ''' <summary>Undoes <see cref="ConnectDataProcessingEvents(IDataProcesssingEvents, EventHandler(Of DataProcessingEventArgs))"/>.</summary>
        Public Shared Sub DisconnectDataProcessingEvents(worker As IDataProcesssingEvents, handler As EventHandler(Of DataProcessingEventArgs))
            DisconnectDataProcessingEvents(Nothing, worker, handler)
        End Sub

#End Region

#Region "Filling"

        ''' <summary>Fills the collection from the rows of <paramref name="dTable"/> (no validation of the elements).</summary>
        Public Overridable Sub Fill(bClearCollectionBefore As Boolean, dTable As DataTable)
            Fill(bClearCollectionBefore, False, dTable)
        End Sub

        ''' <summary>
        ''' Fills the collection with one entity per row of <paramref name="dTable"/> (emptied first when
        ''' <paramref name="fillInEditingMode"/> is True, without the removals counting as deletions). Each entity
        ''' goes through CheckElementLoading and, when <paramref name="useCallEvents"/> is True, through its own
        ''' validation; one refused is left out. One Reset notification follows.
        ''' </summary>
        Public Overridable Sub Fill(fillInEditingMode As Boolean, useCallEvents As Boolean, dTable As DataTable)
            ArgumentNullException.ThrowIfNull(dTable, NameOf(dTable))
            Dim loaded As New List(Of T)
            Dim total As Integer = dTable.Rows.Count
            For i As Integer = 0 To total - 1
                Dim element As T = CreateElement(dTable.Rows(i), i + 1)
                If AcceptElement(element, useCallEvents) Then loaded.Add(element)
                OnDataProcessing(New DataProcessingEventArgs("Chargement", i + 1, total))
            Next
            LoadItemsSilently(loaded, fillInEditingMode)
        End Sub

        ''' <summary>
        ''' Fills the collection from <paramref name="data"/>, a DataTable (one entity per row) or a sequence of
        ''' elements (copied): same as the Fill of that kind, the two flags taken in the same order.
        ''' </summary>
        Public Sub Fill(ignorePrimaryKeyConstraint As Boolean, ignoreDuplicateRows As Boolean, data As Object)
            ArgumentNullException.ThrowIfNull(data, NameOf(data))
            Dim table As DataTable = TryCast(data, DataTable)
            If table IsNot Nothing Then
                Fill(ignorePrimaryKeyConstraint, ignoreDuplicateRows, table)
                Return
            End If
            Dim elements As IEnumerable(Of T) = TryCast(data, IEnumerable(Of T))
            If elements IsNot Nothing Then
                Fill(ignorePrimaryKeyConstraint, ignoreDuplicateRows, elements)
                Return
            End If
            Throw New ArgumentException("Une DataTable ou une suite d'éléments est attendue.", NameOf(data))
        End Sub

        ''' <summary>
        ''' Fills the collection with copies of the given elements (emptied first when asked), each one checked as
        ''' a loaded row would be.
        ''' </summary>
        Public Overridable Sub Fill(bClearCollectionBefore As Boolean, bAutoValidateOnElementLoading As Boolean, elements As IEnumerable(Of T))
            ArgumentNullException.ThrowIfNull(elements, NameOf(elements))
            Dim source As List(Of T) = elements.ToList()
            Dim loaded As New List(Of T)
            For i As Integer = 0 To source.Count - 1
                If source(i) Is Nothing Then Continue For
                Dim element As T = CType(source(i).CreateCopy(), T)
                If AcceptElement(element, bAutoValidateOnElementLoading) Then loaded.Add(element)
                OnDataProcessing(New DataProcessingEventArgs("Chargement", i + 1, source.Count))
            Next
            LoadItemsSilently(loaded, bClearCollectionBefore)
        End Sub

        ''' <summary>
        ''' Adds one element loaded by the caller (the <paramref name="index"/>-th of <paramref name="total"/>, index
        ''' from 0), emptying the collection first when asked. <paramref name="groupKey"/> names the load the element
        ''' belongs to (<see cref="LastFillGroupKey"/>).
        ''' </summary>
        Public Overridable Sub Fill(bClearCollectionBefore As Boolean, element As T, index As Integer, total As Integer, groupKey As Guid)
            If bClearCollectionBefore Then LoadItemsSilently(Enumerable.Empty(Of T)(), True)
            _LastFillGroupKey = groupKey
            If element IsNot Nothing AndAlso AcceptElement(element, False) Then Add(element)
            OnDataProcessing(New DataProcessingEventArgs("Chargement", index + 1, total))
        End Sub

        ''' <summary>The key of the last load made element by element.</summary>
        Public ReadOnly Property LastFillGroupKey As Guid
            Get
                Return _LastFillGroupKey
            End Get
        End Property

        Private Function AcceptElement(element As T, validate As Boolean) As Boolean
            If element Is Nothing Then Return False
            If Not CheckElementLoading(element) Then Return False
            If validate AndAlso Not element.Validate() Then Return False
            Return True
        End Function

        ''' <summary>Check or work done on each element loaded; False leaves the element out.</summary>
        Protected Overridable Function CheckElementLoading(element As T) As Boolean
            Return element IsNot Nothing
        End Function

        Private Shared ReadOnly _RowConstructors As New Concurrent.ConcurrentDictionary(Of Type, ConstructorInfo)

        ''' <summary>Builds the entity of a row through its (DataRow, Integer) constructor, whatever its visibility.</summary>
        Protected Overridable Function CreateElement(dRow As DataRow, rowPosition As Integer) As T
            Dim ctor As ConstructorInfo = _RowConstructors.GetOrAdd(GetType(T),
                Function(tp) tp.GetConstructor(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing,
                                               New Type() {GetType(DataRow), GetType(Integer)}, Nothing))
            If ctor Is Nothing Then
                Throw New InvalidOperationException(String.Format(Globalization.CultureInfo.InvariantCulture,
                    "Le type {0} n'a pas de constructeur (DataRow, Integer) : la collection ne peut pas le charger.", GetType(T).FullName))
            End If
            Try
                Return DirectCast(ctor.Invoke(New Object() {dRow, rowPosition}), T)
            Catch ex As TargetInvocationException When ex.InnerException IsNot Nothing
                Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                Throw
            End Try
        End Function

#End Region

    End Class

End Namespace
