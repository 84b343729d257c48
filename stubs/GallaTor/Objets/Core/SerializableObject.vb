' Stand-in for the GallaTor framework (GallaTor.Objets.Core): only the members Lordaren.Facturation calls.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GallaTor.FastSerializer

Namespace GallaTor.Objets.Core

    ''' <summary>
    ''' Base of the serializable objects: each class writes its own fields in InternalSerializeOwnedData and reads
    ''' them back, in the same order, in InternalDeserializeOwnedData (base class data first). GetObjectData stores
    ''' those bytes in the SerializationInfo; the fast serializer (WriteObject/ReadObject) and
    ''' <see cref="CopyCore"/> use them directly.
    ''' </summary>
    <Serializable>
    Public MustInherit Class SerializableObject
        Implements ISerializable, IDeserializationCallback, IOwnedDataSerializable

        Private Const OwnedDataKey As String = "GallaTor.OwnedData"

        ''' <summary>Bytes read by the serialization constructor, applied by OnDeserialization.</summary>
        <NonSerialized> Private _PendingOwnedData As Byte()
        <NonSerialized> Private _PendingContext As Object

        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Serialization constructor. The owned data are read once the object is fully built (OnDeserialization),
        ''' so that the field initialisers of the derived classes do not overwrite them.
        ''' </summary>
        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            ArgumentNullException.ThrowIfNull(info, NameOf(info))
            For Each entry As SerializationEntry In info
                If entry.Name = OwnedDataKey Then
                    _PendingOwnedData = TryCast(entry.Value, Byte())
                    _PendingContext = context.Context
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>Stores the owned data (InternalSerializeOwnedData) in <paramref name="info"/>.</summary>
        Public Overridable Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
            ArgumentNullException.ThrowIfNull(info, NameOf(info))
            Using writer As New SerializationWriter()
                InternalSerializeOwnedData(writer, context.Context)
                info.AddValue(OwnedDataKey, writer.ToArray())
            End Using
        End Sub

        ''' <summary>Applies the owned data read by the serialization constructor.</summary>
        Public Sub OnDeserialization(sender As Object) Implements IDeserializationCallback.OnDeserialization
            Dim data As Byte() = _PendingOwnedData
            If data Is Nothing Then Return
            _PendingOwnedData = Nothing
            Using reader As New SerializationReader(data)
                DeserializeOwnedDataCore(reader, _PendingContext)
            End Using
            _PendingContext = Nothing
        End Sub

        ''' <summary>Writes the data of this class (override: call the base first, then write the own fields).</summary>
        Protected Overridable Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
        End Sub

        ''' <summary>Reads the data of this class, in the order InternalSerializeOwnedData wrote them.</summary>
        Protected Overridable Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
        End Sub

        ''' <summary>Called once the owned data have been read back (deserialization or copy).</summary>
        Protected Overridable Sub OnOwnedDataDeserialized()
        End Sub

        Private Sub DeserializeOwnedDataCore(reader As SerializationReader, context As Object)
            InternalDeserializeOwnedData(reader, context)
            OnOwnedDataDeserialized()
        End Sub

        Private Sub SerializeOwnedData(writer As SerializationWriter, context As Object) Implements IOwnedDataSerializable.SerializeOwnedData
            InternalSerializeOwnedData(writer, context)
        End Sub

        Private Sub DeserializeOwnedData(reader As SerializationReader, context As Object) Implements IOwnedDataSerializable.DeserializeOwnedData
            DeserializeOwnedDataCore(reader, context)
        End Sub

        ''' <summary>
        ''' A deep copy of this object: its owned data written and read back into a new instance of the same type
        ''' (objects it refers to are copied too).
        ''' </summary>
        Protected Overridable Function CopyCore() As Object
            Dim data As Byte()
            Using writer As New SerializationWriter()
                writer.WriteObject(Me)
                data = writer.ToArray()
            End Using
            Using reader As New SerializationReader(data)
                Return reader.ReadObject()
            End Using
        End Function

        ''' <summary>Gives <see cref="CopyCore"/> to the other classes of the framework (collections copying items).</summary>
        Friend Function CreateCopy() As Object
            Return CopyCore()
        End Function

    End Class

    ''' <summary>
    ''' A serializable object that reports its property changes (INotifyPropertyChanging / INotifyPropertyChanged).
    ''' </summary>
    <Serializable>
    Public MustInherit Class SerializablePropertyTrackingObject
        Inherits SerializableObject
        Implements INotifyPropertyChanged, INotifyPropertyChanging

        <NonSerialized> Private _PropertyChanged As PropertyChangedEventHandler
        <NonSerialized> Private _PropertyChanging As PropertyChangingEventHandler

        Protected Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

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

        ''' <summary>Announces that the named properties are about to change (one PropertyChanging event each).</summary>
        Protected Overridable Sub OnPropertyChanging(ParamArray propertyNames As String())
            RaisePropertyChanging(propertyNames)
        End Sub

        ''' <summary>Announces that the named properties have changed (one PropertyChanged event each).</summary>
        Protected Overridable Sub OnPropertyChanged(ParamArray propertyNames As String())
            RaisePropertyChanged(propertyNames)
        End Sub

        ''' <summary>Raises PropertyChanging for each name (an empty list raises it once for "all properties").</summary>
        Protected Sub RaisePropertyChanging(ParamArray propertyNames As String())
            If _PropertyChanging Is Nothing Then Return
            If propertyNames Is Nothing OrElse propertyNames.Length = 0 Then
                RaiseEvent PropertyChanging(Me, New PropertyChangingEventArgs(String.Empty))
                Return
            End If
            For Each name As String In propertyNames
                RaiseEvent PropertyChanging(Me, New PropertyChangingEventArgs(name))
            Next
        End Sub

        ''' <summary>Raises PropertyChanged for each name (an empty list raises it once for "all properties").</summary>
        Protected Sub RaisePropertyChanged(ParamArray propertyNames As String())
            If _PropertyChanged Is Nothing Then Return
            If propertyNames Is Nothing OrElse propertyNames.Length = 0 Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
                Return
            End If
            For Each name As String In propertyNames
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
            Next
        End Sub

    End Class

End Namespace
