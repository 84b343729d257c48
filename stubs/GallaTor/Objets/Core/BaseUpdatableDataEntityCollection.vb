' Stand-in for the GallaTor framework (GallaTor.Objets.Core): only the members Lordaren.Facturation calls.
Imports System.Runtime.Serialization
Imports GallaTor.Data
Imports GallaTor.FastSerializer

Namespace GallaTor.Objets.Core

    ''' <summary>
    ''' A collection of entities that save themselves. An item taken out of the list is marked deleted when
    ''' <see cref="DeleteOnListRemove"/> is True (the default) and deleted from the database by the next
    ''' <see cref="SaveToDatabase"/>; otherwise it is only detached.
    ''' </summary>
    <Serializable>
    Public MustInherit Class BaseUpdatableDataEntityCollection(Of T As UpdatableDataEntity)
        Inherits BaseDataEntityCollection(Of T)
        Implements IEntitySaveSupport

        Private _DeleteOnListRemove As Boolean = True
        Private _RemovedItems As New List(Of T)

        Protected Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

#Region "Serialization"

        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.Write(_DeleteOnListRemove)
            writer.WriteOptimized(RemovedList.Count)
            For Each item As T In RemovedList
                writer.WriteObject(item)
            Next
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)
            _DeleteOnListRemove = reader.ReadBoolean()
            Dim n As Integer = reader.ReadOptimizedInt32()
            RemovedList.Clear()
            For i As Integer = 1 To n
                RemovedList.Add(CType(reader.ReadObject(), T))
            Next
        End Sub

#End Region

#Region "Removal"

        Private ReadOnly Property RemovedList As List(Of T)
            Get
                ' Nothing in a collection built without its constructor (fast deserialization).
                If _RemovedItems Is Nothing Then _RemovedItems = New List(Of T)
                Return _RemovedItems
            End Get
        End Property

        ''' <summary>True (the default): an item taken out of the list is deleted at the next save. False: only detached.</summary>
        Public Property DeleteOnListRemove As Boolean
            Get
                Return _DeleteOnListRemove
            End Get
            Set(value As Boolean)
                _DeleteOnListRemove = value
            End Set
        End Property

        ''' <summary>The items taken out of the list whose deletion waits for the next save.</summary>
        Public ReadOnly Property RemovedItems As IEnumerable(Of T)
            Get
                Return RemovedList.ToList()
            End Get
        End Property

        Protected Overrides Sub RemoveItem(index As Integer)
            Dim item As T = If(index >= 0 AndAlso index < Count, Me(index), Nothing)
            MyBase.RemoveItem(index)
            TrackRemoval(item)
        End Sub

        Protected Overrides Sub ClearItems()
            Dim old As List(Of T) = Items.ToList()
            MyBase.ClearItems()
            For Each item As T In old
                TrackRemoval(item)
            Next
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As T)
            Dim old As T = If(index >= 0 AndAlso index < Count, Me(index), Nothing)
            MyBase.SetItem(index, item)
            If old IsNot Nothing AndAlso old IsNot item Then TrackRemoval(old)
        End Sub

        Private Sub TrackRemoval(item As T)
            If item Is Nothing OrElse IsLoadingSilently OrElse Not _DeleteOnListRemove Then Return
            If Items.Contains(item) Then Return
            item.MarkDeleted()
            If item.IsDirty AndAlso Not RemovedList.Contains(item) Then RemovedList.Add(item)
        End Sub

#End Region

#Region "Saving"

        ''' <summary>The data worker of the collection's loads and saves.</summary>
        Protected Overridable ReadOnly Property UpdateDataWorker As DBWorker
            Get
                Return New GallaTor.Data.SqlServer.SqlServerWorker()
            End Get
        End Property

        ''' <summary>True when an item (or a removed item waiting for its deletion) has something to save.</summary>
        Public Overrides ReadOnly Property IsDirty As Boolean
            Get
                Return Items.Any(Function(i) i IsNot Nothing AndAlso i.IsDirty) OrElse RemovedList.Any(Function(i) i.IsDirty)
            End Get
        End Property

        ''' <summary>
        ''' Deletes the removed items, then saves every dirty item, in list order. Stops at the first failure (the
        ''' work done before it stays done) and gives False.
        ''' </summary>
        Public Overridable Function SaveToDatabase() As Boolean Implements IEntitySaveSupport.SaveToDatabase
            For Each removed As T In RemovedList.ToList()
                If removed.IsDirty AndAlso Not removed.SaveToDatabase() Then Return False
                RemovedList.Remove(removed)
            Next
            For Each item As T In Items.ToList()
                If item Is Nothing OrElse Not item.IsDirty Then Continue For
                If Not item.SaveToDatabase() Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Deletes every item (and the removed ones waiting) from the database now, then empties the list. Stops at
        ''' the first refusal and gives False.
        ''' </summary>
        Public Function DeleteAll() As Boolean
            For Each removed As T In RemovedList.ToList()
                If removed.IsDirty AndAlso Not removed.Delete() Then Return False
                RemovedList.Remove(removed)
            Next
            For Each item As T In Items.ToList()
                If item Is Nothing Then Continue For
                If Not item.Delete() Then Return False
            Next
            LoadItemsSilently(Enumerable.Empty(Of T)(), True)
            Return True
        End Function

#End Region

    End Class

End Namespace
