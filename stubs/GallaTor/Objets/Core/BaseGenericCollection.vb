' Stand-in for the GallaTor framework (GallaTor.Objets.Core): only the members Lordaren.Facturation calls.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Text.RegularExpressions
Imports GallaTor.FastSerializer

Namespace GallaTor.Objets.Core

    ''' <summary>
    ''' A bindable, serializable list of business objects: list change notifications (which can be held back with
    ''' LockListChangedEvent), property change notifications of its own, a selection, and sorting on a property
    ''' following its <see cref="SortTypeAttribute"/>.
    ''' </summary>
    <Serializable>
    Public MustInherit Class BaseGenericCollection(Of T)
        Inherits BindingList(Of T)
        Implements ISerializable, IDeserializationCallback, IOwnedDataSerializable, INotifyPropertyChanged, INotifyPropertyChanging, IEntityCollection

        Private Const OwnedDataKey As String = "GallaTor.OwnedData"

        <NonSerialized> Private _PendingOwnedData As Byte()
        <NonSerialized> Private _PendingContext As Object
        <NonSerialized> Private _ListLocks As List(Of Guid)
        <NonSerialized> Private _RaiseBeforeLock As Boolean
        <NonSerialized> Private _ChangedWhileLocked As Boolean
        <NonSerialized> Private _Selection As HashSet(Of T)
        <NonSerialized> Private _Tag As Object
        <NonSerialized> Private _PropertyChanged As PropertyChangedEventHandler
        <NonSerialized> Private _PropertyChanging As PropertyChangingEventHandler
        <NonSerialized> Private _IsSorted As Boolean
        <NonSerialized> Private _SortProperty As PropertyDescriptor
        <NonSerialized> Private _SortDirection As ListSortDirection

        Protected Sub New()
            MyBase.New()
        End Sub

        ''' <summary>Serialization constructor: the items are read back once the collection is built (OnDeserialization).</summary>
        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New()
            ArgumentNullException.ThrowIfNull(info, NameOf(info))
            For Each entry As SerializationEntry In info
                If entry.Name = OwnedDataKey Then
                    _PendingOwnedData = TryCast(entry.Value, Byte())
                    _PendingContext = context.Context
                    Exit For
                End If
            Next
        End Sub

#Region "Serialization"

        Public Overridable Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
            ArgumentNullException.ThrowIfNull(info, NameOf(info))
            Using writer As New SerializationWriter()
                InternalSerializeOwnedData(writer, context.Context)
                info.AddValue(OwnedDataKey, writer.ToArray())
            End Using
        End Sub

        Public Sub OnDeserialization(sender As Object) Implements IDeserializationCallback.OnDeserialization
            Dim data As Byte() = _PendingOwnedData
            If data Is Nothing Then Return
            _PendingOwnedData = Nothing
            Using reader As New SerializationReader(data)
                InternalDeserializeOwnedData(reader, _PendingContext)
            End Using
            _PendingContext = Nothing
        End Sub

        ''' <summary>Writes the items (override: call the base first, then write the own fields).</summary>
        Protected Overridable Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            writer.WriteOptimized(Count)
            For Each item As T In Items
                writer.WriteObject(item)
            Next
        End Sub

        ''' <summary>Reads the items back, in the order InternalSerializeOwnedData wrote them.</summary>
        Protected Overridable Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            Dim n As Integer = reader.ReadOptimizedInt32()
            Dim loaded As New List(Of T)(n)
            For i As Integer = 1 To n
                loaded.Add(CType(reader.ReadObject(), T))
            Next
            LoadItemsSilently(loaded, True)
        End Sub

        Private Sub SerializeOwnedData(writer As SerializationWriter, context As Object) Implements IOwnedDataSerializable.SerializeOwnedData
            InternalSerializeOwnedData(writer, context)
        End Sub

        Private Sub DeserializeOwnedData(reader As SerializationReader, context As Object) Implements IOwnedDataSerializable.DeserializeOwnedData
            InternalDeserializeOwnedData(reader, context)
        End Sub

#End Region

#Region "Filling"

        ''' <summary>Fills the collection with the given items (after emptying it), then notifies a reset.</summary>
        Public Sub InitializeCollection(queryResult As IEnumerable(Of T))
            LoadItemsSilently(If(queryResult, Enumerable.Empty(Of T)()), True)
        End Sub

        ''' <summary>
        ''' Adds items (emptying the list first when asked) without a notification per item and without treating the
        ''' removal of the old ones as deletions; one Reset notification follows.
        ''' </summary>
        Protected Friend Sub LoadItemsSilently(items As IEnumerable(Of T), clearBefore As Boolean)
            Dim raise As Boolean = RaiseListChangedEvents
            RaiseListChangedEvents = False
            _LoadingSilently = True
            Try
                If clearBefore Then ClearItems()
                For Each item As T In items.ToList()
                    Add(item)
                Next
            Finally
                _LoadingSilently = False
                RaiseListChangedEvents = raise
            End Try
            If raise AndAlso Not IsListChangedLocked Then ResetBindings()
        End Sub

        <NonSerialized> Private _LoadingSilently As Boolean

        ''' <summary>True while items are loaded without notifications (removals then are not deletions).</summary>
        Protected ReadOnly Property IsLoadingSilently As Boolean
            Get
                Return _LoadingSilently
            End Get
        End Property

#End Region

#Region "List change notifications"

        ''' <summary>
        ''' Holds back the list change notifications until <see cref="UnlockListChangedEvent"/> is called with the key
        ''' given here. Locks nest; when the last one is released and items were added or removed meanwhile, one Reset
        ''' notification is raised.
        ''' </summary>
        Public Function LockListChangedEvent() As Guid
            If _ListLocks Is Nothing Then _ListLocks = New List(Of Guid)
            If _ListLocks.Count = 0 Then
                _RaiseBeforeLock = RaiseListChangedEvents
                _ChangedWhileLocked = False
                RaiseListChangedEvents = False
            End If
            Dim key As Guid = Guid.NewGuid()
            _ListLocks.Add(key)
            Return key
        End Function

        ''' <summary>Releases the lock taken with <paramref name="listId"/>.</summary>
        Public Sub UnlockListChangedEvent(listId As Guid)
            If _ListLocks Is Nothing OrElse Not _ListLocks.Remove(listId) Then Return
            If _ListLocks.Count = 0 Then
                RaiseListChangedEvents = _RaiseBeforeLock
                If RaiseListChangedEvents AndAlso _ChangedWhileLocked Then
                    _ChangedWhileLocked = False
                    ResetBindings()
                End If
            End If
        End Sub

        ''' <summary>True while list change notifications are held back.</summary>
        Public ReadOnly Property IsListChangedLocked As Boolean
            Get
                Return _ListLocks IsNot Nothing AndAlso _ListLocks.Count > 0
            End Get
        End Property

        Private Sub NoteStructureChange()
            If IsListChangedLocked Then _ChangedWhileLocked = True
            If _IsSorted Then _IsSorted = False
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As T)
            MyBase.InsertItem(index, item)
            NoteStructureChange()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            If _Selection IsNot Nothing AndAlso index >= 0 AndAlso index < Count Then _Selection.Remove(Me(index))
            MyBase.RemoveItem(index)
            NoteStructureChange()
        End Sub

        Protected Overrides Sub ClearItems()
            _Selection?.Clear()
            MyBase.ClearItems()
            NoteStructureChange()
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As T)
            MyBase.SetItem(index, item)
            NoteStructureChange()
        End Sub

#End Region

#Region "Property change notifications"

        Public Custom Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
            AddHandler(value As PropertyChangedEventHandler)
                _PropertyChanged = DirectCast([Delegate].Combine(_PropertyChanged, value), PropertyChangedEventHandler)
            End AddHandler
            RemoveHandler(value As PropertyChangedEventHandler)
                _PropertyChanged = DirectCast([Delegate].Remove(_PropertyChanged, value), PropertyChangedEventHandler)
            End RemoveHandler
            RaiseEvent(sender As Object, e As PropertyChangedEventArgs)
                If _PropertyChanged IsNot Nothing Then _PropertyChanged.Invoke(sender, e)
            End RaiseEvent
        End Event

        Public Custom Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging
            AddHandler(value As PropertyChangingEventHandler)
                _PropertyChanging = DirectCast([Delegate].Combine(_PropertyChanging, value), PropertyChangingEventHandler)
            End AddHandler
            RemoveHandler(value As PropertyChangingEventHandler)
                _PropertyChanging = DirectCast([Delegate].Remove(_PropertyChanging, value), PropertyChangingEventHandler)
            End RemoveHandler
            RaiseEvent(sender As Object, e As PropertyChangingEventArgs)
                If _PropertyChanging IsNot Nothing Then _PropertyChanging.Invoke(sender, e)
            End RaiseEvent
        End Event

        ''' <summary>Announces that the named properties of the collection are about to change.</summary>
        Protected Overridable Sub OnPropertyChanging(ParamArray propertyNames As String())
            If _PropertyChanging Is Nothing Then Return
            If propertyNames Is Nothing OrElse propertyNames.Length = 0 Then propertyNames = New String() {String.Empty}
            For Each name As String In propertyNames
                RaiseEvent PropertyChanging(Me, New PropertyChangingEventArgs(name))
            Next
        End Sub

        ''' <summary>Announces that the named properties of the collection have changed.</summary>
        Protected Overridable Sub OnPropertyChanged(ParamArray propertyNames As String())
            If _PropertyChanged Is Nothing Then Return
            If propertyNames Is Nothing OrElse propertyNames.Length = 0 Then propertyNames = New String() {String.Empty}
            For Each name As String In propertyNames
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
            Next
        End Sub

#End Region

#Region "Items, selection, tag"

        ''' <summary>The items that are not deleted.</summary>
        Public ReadOnly Property ActiveItems As IEnumerable(Of T)
            Get
                Return Items.Where(Function(i)
                                       Dim e As BaseEntity = TryCast(CObj(i), BaseEntity)
                                       Return e Is Nothing OrElse e.DataState <> DataState.Deleted
                                   End Function).ToList()
            End Get
        End Property

        ''' <summary>True when an item (a business entity) has something to save.</summary>
        Public Overridable ReadOnly Property IsDirty As Boolean Implements IEntityCollection.IsDirty
            Get
                Return Items.Any(Function(i)
                                     Dim e As BaseEntity = TryCast(CObj(i), BaseEntity)
                                     Return e IsNot Nothing AndAlso e.IsDirty
                                 End Function)
            End Get
        End Property

        ''' <summary>The items the user selected (in list order).</summary>
        Public ReadOnly Property SelectedItems As IEnumerable(Of T)
            Get
                If _Selection Is Nothing OrElse _Selection.Count = 0 Then Return New List(Of T)
                Return Items.Where(Function(i) _Selection.Contains(i)).ToList()
            End Get
        End Property

        ''' <summary>Selects or unselects an item of the collection.</summary>
        Public Sub SetSelected(item As T, selected As Boolean)
            If item Is Nothing Then Return
            If _Selection Is Nothing Then _Selection = New HashSet(Of T)
            If selected Then
                If Contains(item) Then _Selection.Add(item)
            Else
                _Selection.Remove(item)
            End If
        End Sub

        ''' <summary>Unselects every item.</summary>
        Public Sub ClearSelection()
            _Selection?.Clear()
        End Sub

        ''' <summary>Index of the entity whose ObjectId is <paramref name="objectId"/>, or -1.</summary>
        Public Function FindObjectIndexByGuid(objectId As Guid) As Integer
            For i As Integer = 0 To Count - 1
                Dim e As BaseEntity = TryCast(CObj(Items(i)), BaseEntity)
                If e IsNot Nothing AndAlso e.ObjectId = objectId Then Return i
            Next
            Return -1
        End Function

        ''' <summary>Free value the callers attach to the collection.</summary>
        Public Property Tag As Object
            Get
                Return _Tag
            End Get
            Set(value As Object)
                _Tag = value
            End Set
        End Property

#End Region

#Region "Sorting"

        Protected Overrides ReadOnly Property SupportsSortingCore As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides ReadOnly Property IsSortedCore As Boolean
            Get
                Return _IsSorted
            End Get
        End Property

        Protected Overrides ReadOnly Property SortPropertyCore As PropertyDescriptor
            Get
                Return _SortProperty
            End Get
        End Property

        Protected Overrides ReadOnly Property SortDirectionCore As ListSortDirection
            Get
                Return _SortDirection
            End Get
        End Property

        ''' <summary>Sorts the items on the named property (see <see cref="ApplySortCore"/>).</summary>
        Public Sub Sort(propertyName As String, direction As ListSortDirection)
            Dim prop As PropertyDescriptor = TypeDescriptor.GetProperties(GetType(T)).Find(propertyName, True)
            If prop Is Nothing Then Throw New ArgumentException("Propriété inconnue : " & propertyName, NameOf(propertyName))
            ApplySortCore(prop, direction)
        End Sub

        ''' <summary>
        ''' Sorts the items on a property, comparing its values as its SortTypeAttribute says (text with numbers,
        ''' amounts, dates...), then on the related properties the attribute names. A property marked not sortable
        ''' leaves the order as it is. Nothing sorts first.
        ''' </summary>
        Protected Overrides Sub ApplySortCore(prop As PropertyDescriptor, direction As ListSortDirection)
            ArgumentNullException.ThrowIfNull(prop, NameOf(prop))
            Dim keys As New List(Of Func(Of T, Object))
            Dim comparers As New List(Of Comparison(Of Object))
            Dim attr As SortTypeAttribute = SortAttributeOf(prop)
            If attr IsNot Nothing AndAlso Not attr.Sortable Then Return
            Dim byRelatedOnly As Boolean = attr IsNot Nothing AndAlso attr.SortType = SortType.Euh2 AndAlso attr.RelatedPropertyNames.Length > 0
            If Not byRelatedOnly Then
                keys.Add(Function(item) If(item Is Nothing, Nothing, prop.GetValue(item)))
                comparers.Add(ComparerFor(If(attr Is Nothing, SortType.Default, attr.SortType)))
            End If
            If attr IsNot Nothing Then
                Dim all As PropertyDescriptorCollection = TypeDescriptor.GetProperties(GetType(T))
                For Each related As String In attr.RelatedPropertyNames
                    Dim rp As PropertyDescriptor = all.Find(related, True)
                    If rp Is Nothing Then Continue For
                    Dim ra As SortTypeAttribute = SortAttributeOf(rp)
                    keys.Add(Function(item) If(item Is Nothing, Nothing, rp.GetValue(item)))
                    comparers.Add(ComparerFor(If(ra Is Nothing, SortType.Default, ra.SortType)))
                Next
            End If
            Dim sign As Integer = If(direction = ListSortDirection.Descending, -1, 1)
            Dim sorted As List(Of T) = Items.ToList()
            ' A stable sort: equal items keep their order.
            Dim indexed = sorted.Select(Function(item, idx) New With {.Item = item, .Index = idx}).ToList()
            indexed.Sort(Function(a, b)
                             For k As Integer = 0 To keys.Count - 1
                                 Dim c As Integer = comparers(k)(keys(k)(a.Item), keys(k)(b.Item))
                                 If c <> 0 Then Return sign * c
                             Next
                             Return a.Index.CompareTo(b.Index)
                         End Function)
            Dim raise As Boolean = RaiseListChangedEvents
            RaiseListChangedEvents = False
            Try
                Items.Clear()
                For Each x In indexed
                    Items.Add(x.Item)
                Next
            Finally
                RaiseListChangedEvents = raise
            End Try
            _IsSorted = True
            _SortProperty = prop
            _SortDirection = direction
            If raise Then OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))
        End Sub

        Protected Overrides Sub RemoveSortCore()
            _IsSorted = False
            _SortProperty = Nothing
        End Sub

        Private Shared Function SortAttributeOf(prop As PropertyDescriptor) As SortTypeAttribute
            Return prop.Attributes.OfType(Of SortTypeAttribute)().FirstOrDefault()
        End Function

        ''' <summary>The comparison of two property values for a sort type (Nothing/DBNull first).</summary>
        Public Shared Function ComparerFor(sortType As SortType) As Comparison(Of Object)
            Return Function(a As Object, b As Object) As Integer
                       Dim aNull As Boolean = a Is Nothing OrElse TypeOf a Is DBNull
                       Dim bNull As Boolean = b Is Nothing OrElse TypeOf b Is DBNull
                       If aNull OrElse bNull Then Return If(aNull, If(bNull, 0, -1), 1)
                       Try
                           Select Case sortType
                               Case SortType.StringLogical
                                   Return CompareLogical(a.ToString(), b.ToString())
                               Case SortType.String
                                   Return String.Compare(a.ToString(), b.ToString(), StringComparison.CurrentCultureIgnoreCase)
                               Case SortType.Decimal, SortType.Currency, SortType.Integer
                                   Return ToDecimal(a).CompareTo(ToDecimal(b))
                               Case SortType.Date, SortType.ShortDate, SortType.SortByDate
                                   Dim da As DateTime = ToDate(a), db As DateTime = ToDate(b)
                                   If sortType = SortType.ShortDate Then Return da.Date.CompareTo(db.Date)
                                   Return da.CompareTo(db)
                               Case SortType.Boolean
                                   Return Convert.ToBoolean(a, Globalization.CultureInfo.InvariantCulture).CompareTo(Convert.ToBoolean(b, Globalization.CultureInfo.InvariantCulture))
                           End Select
                       Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                           ' Values of another kind than the sort type says: compared as text below.
                       End Try
                       If TypeOf a Is IComparable AndAlso a.GetType() Is b.GetType() Then Return DirectCast(a, IComparable).CompareTo(b)
                       Return String.Compare(a.ToString(), b.ToString(), StringComparison.CurrentCultureIgnoreCase)
                   End Function
        End Function

        Private Shared Function ToDecimal(v As Object) As Decimal
            ' A label ("1 234,50 €") is read without its currency or unit text.
            If TypeOf v Is String Then Return Decimal.Parse(New String(DirectCast(v, String).Where(Function(c) Char.IsDigit(c) OrElse "-.,".Contains(c)).ToArray()),
                                                            Globalization.NumberStyles.Number, Globalization.CultureInfo.CurrentCulture)
            Return Convert.ToDecimal(v, Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Shared Function ToDate(v As Object) As DateTime
            If TypeOf v Is DateOnly Then Return DirectCast(v, DateOnly).ToDateTime(TimeOnly.MinValue)
            If TypeOf v Is DateTimeOffset Then Return DirectCast(v, DateTimeOffset).DateTime
            If TypeOf v Is String Then Return DateTime.Parse(DirectCast(v, String), Globalization.CultureInfo.CurrentCulture)
            Return Convert.ToDateTime(v, Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Shared ReadOnly _Chunks As New Regex("\d+|\D+", RegexOptions.Compiled)

        ''' <summary>Compares texts taking their runs of digits as numbers ("A2" before "A10"), case ignored.</summary>
        Public Shared Function CompareLogical(a As String, b As String) As Integer
            Dim ca As MatchCollection = _Chunks.Matches(a)
            Dim cb As MatchCollection = _Chunks.Matches(b)
            For i As Integer = 0 To Math.Min(ca.Count, cb.Count) - 1
                Dim x As String = ca(i).Value, y As String = cb(i).Value
                Dim c As Integer
                If Char.IsDigit(x(0)) AndAlso Char.IsDigit(y(0)) Then
                    Dim tx As String = x.TrimStart("0"c), ty As String = y.TrimStart("0"c)
                    c = tx.Length.CompareTo(ty.Length)
                    If c = 0 Then c = String.CompareOrdinal(tx, ty)
                    If c = 0 Then c = x.Length.CompareTo(y.Length)
                Else
                    c = String.Compare(x, y, StringComparison.CurrentCultureIgnoreCase)
                End If
                If c <> 0 Then Return c
            Next
            Return ca.Count.CompareTo(cb.Count)
        End Function

#End Region

    End Class

End Namespace
