' Stand-in for the GallaTor framework (GallaTor.FastSerializer): only the members Lordaren.Facturation calls.
' A positional binary format: every value is read back in the order and with the type it was written.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization

Namespace GallaTor.FastSerializer

    ''' <summary>
    ''' An object that writes and reads its own data through the serializer (used by WriteObject/ReadObject).
    ''' </summary>
    Public Interface IOwnedDataSerializable
        Sub SerializeOwnedData(writer As SerializationWriter, context As Object)
        Sub DeserializeOwnedData(reader As SerializationReader, context As Object)
    End Interface

    ''' <summary>Tags written by WriteObject in front of each value.</summary>
    Friend Enum SerializedType As Byte
        NullType = 0
        DBNullType = 1
        BooleanType = 2
        ByteType = 3
        SByteType = 4
        Int16Type = 5
        UInt16Type = 6
        Int32Type = 7
        UInt32Type = 8
        Int64Type = 9
        UInt64Type = 10
        SingleType = 11
        DoubleType = 12
        DecimalType = 13
        CharType = 14
        StringType = 15
        DateTimeType = 16
        DateOnlyType = 17
        TimeSpanType = 18
        GuidType = 19
        EnumType = 20
        ByteArrayType = 21
        ArrayType = 22
        OwnedDataType = 23
        SerializableType = 24
        ListType = 25
        DictionaryType = 26
        TimeOnlyType = 27
        TypeType = 28
        FieldsType = 29
        BackReference = 30
        DateTimeOffsetType = 31
    End Enum

    ''' <summary>Shared helpers of the writer and the reader.</summary>
    Friend Module SerializerHelper

        Friend Const InternalSerializeName As String = "InternalSerializeOwnedData"
        Friend Const InternalDeserializeName As String = "InternalDeserializeOwnedData"

        Private ReadOnly _TypeCache As New Concurrent.ConcurrentDictionary(Of String, Type)

        Friend Function TypeName(t As Type) As String
            Return t.AssemblyQualifiedName
        End Function

        Friend Function FindType(name As String) As Type
            Return _TypeCache.GetOrAdd(name, Function(n)
                                                 Dim t As Type = Type.GetType(n, False)
                                                 If t Is Nothing Then
                                                     ' Look in the assemblies already loaded (name without version match).
                                                     Dim shortName As String = n.Split(","c)(0).Trim()
                                                     For Each asm As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                                                         t = asm.GetType(shortName, False)
                                                         If t IsNot Nothing Then Exit For
                                                     Next
                                                 End If
                                                 If t Is Nothing Then Throw New SerializationException("Type inconnu dans le flux : " & n)
                                                 Return t
                                             End Function)
        End Function

        ''' <summary>The most derived InternalSerializeOwnedData / InternalDeserializeOwnedData of a type, or Nothing.</summary>
        Friend Function FindOwnedDataMethod(t As Type, name As String, argType As Type) As MethodInfo
            Dim cur As Type = t
            While cur IsNot Nothing
                Dim m As MethodInfo = cur.GetMethod(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly,
                                                    Nothing, New Type() {argType, GetType(Object)}, Nothing)
                If m IsNot Nothing Then Return m
                cur = cur.BaseType
            End While
            Return Nothing
        End Function

        ''' <summary>Instance fields of a type and its bases that take part in the fields format.</summary>
        Friend Function SerializableFields(t As Type) As List(Of FieldInfo)
            Dim result As New List(Of FieldInfo)
            Dim cur As Type = t
            While cur IsNot Nothing AndAlso cur IsNot GetType(Object) AndAlso cur IsNot GetType(ValueType)
                For Each f As FieldInfo In cur.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                    If f.IsNotSerialized Then Continue For
                    If GetType([Delegate]).IsAssignableFrom(f.FieldType) Then Continue For
                    result.Add(f)
                Next
                cur = cur.BaseType
            End While
            Return result
        End Function

        Friend Function FieldKey(f As FieldInfo) As String
            Return f.DeclaringType.FullName & "::" & f.Name
        End Function

        Friend Function CreateEmpty(t As Type) As Object
            If t.IsValueType Then Return Activator.CreateInstance(t)
            Dim ctor As ConstructorInfo = t.GetConstructor(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, Type.EmptyTypes, Nothing)
            If ctor IsNot Nothing Then
                Try
                    Return ctor.Invoke(Nothing)
                Catch ex As TargetInvocationException
                    ' The constructor needs a context that is not there (services, database): the stream
                    ' holds the state anyway, so an object without constructor run is filled instead.
                End Try
            End If
            Return RuntimeHelpers.GetUninitializedObject(t)
        End Function

    End Module

    ''' <summary>
    ''' Writes values to a stream in a compact positional format. What is written is read back, in the same order
    ''' and with the matching Read* member, by <see cref="SerializationReader"/>.
    ''' </summary>
    Public NotInheritable Class SerializationWriter
        Implements IDisposable

        Private ReadOnly _Stream As Stream
        Private ReadOnly _Writer As BinaryWriter
        Private ReadOnly _Written As New Dictionary(Of Object, Integer)(ReferenceEqualityComparer.Instance)
        Private ReadOnly _Types As New Dictionary(Of Type, Integer)
        Private ReadOnly _Names As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Private ReadOnly _Context As Object

        Public Sub New()
            Me.New(New MemoryStream(), Nothing)
        End Sub

        Public Sub New(stream As Stream)
            Me.New(stream, Nothing)
        End Sub

        Public Sub New(stream As Stream, context As Object)
            ArgumentNullException.ThrowIfNull(stream)
            _Stream = stream
            _Writer = New BinaryWriter(stream, Text.Encoding.UTF8, True)
            _Context = context
        End Sub

        Public ReadOnly Property BaseStream As Stream
            Get
                Return _Stream
            End Get
        End Property

        ''' <summary>Context handed on to the objects written through WriteObject.</summary>
        Public ReadOnly Property Context As Object
            Get
                Return _Context
            End Get
        End Property

        Public Sub Flush()
            _Writer.Flush()
        End Sub

        ''' <summary>The bytes written so far (the stream must be a MemoryStream).</summary>
        Public Function ToArray() As Byte()
            _Writer.Flush()
            Dim ms As MemoryStream = TryCast(_Stream, MemoryStream)
            If ms Is Nothing Then Throw New InvalidOperationException("ToArray demande un MemoryStream.")
            Return ms.ToArray()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _Writer.Flush()
            _Writer.Dispose()
        End Sub

#Region " Write (plain, fixed size) "

        Public Sub Write(value As Boolean)
            _Writer.Write(value)
        End Sub

        Public Sub Write(value As Byte)
            _Writer.Write(value)
        End Sub

        Public Sub Write(value As SByte)
            _Writer.Write(value)
        End Sub

        Public Sub Write(value As Short)
            _Writer.Write(value)
        End Sub

        Public Sub Write(value As UShort)
            _Writer.Write(value)
        End Sub

        Public Sub Write(value As Integer)
            _Writer.Write(value)
        End Sub

        Public Sub Write(value As UInteger)
            _Writer.Write(value)
        End Sub

        Public Sub Write(value As Long)
            _Writer.Write(value)
        End Sub

        Public Sub Write(value As ULong)
            _Writer.Write(value)
        End Sub

        Public Sub Write(value As Single)
            _Writer.Write(value)
        End Sub

        Public Sub Write(value As Double)
            _Writer.Write(value)
        End Sub

        Public Sub Write(value As Decimal)
            _Writer.Write(value)
        End Sub

        Public Sub Write(value As Char)
            _Writer.Write(value)
        End Sub

        ''' <summary>A string, Nothing kept apart from the empty string.</summary>
        Public Sub Write(value As String)
            WriteOptimized(value)
        End Sub

        Public Sub Write(value As Date)
            _Writer.Write(value.ToBinary())
        End Sub

        Public Sub Write(value As DateOnly)
            _Writer.Write(value.DayNumber)
        End Sub

        Public Sub Write(value As TimeSpan)
            _Writer.Write(value.Ticks)
        End Sub

        Public Sub Write(value As Guid)
            _Writer.Write(value.ToByteArray())
        End Sub

        Public Sub Write(value As Byte())
            If value Is Nothing Then
                _Writer.Write7BitEncodedInt(-1)
            Else
                _Writer.Write7BitEncodedInt(value.Length)
                _Writer.Write(value)
            End If
        End Sub

#End Region

#Region " WriteOptimized (variable size) "

        ''' <summary>A string: 0 = Nothing, 1 = empty, 2 = text follows.</summary>
        Public Sub WriteOptimized(value As String)
            If value Is Nothing Then
                _Writer.Write(CByte(0))
            ElseIf value.Length = 0 Then
                _Writer.Write(CByte(1))
            Else
                _Writer.Write(CByte(2))
                _Writer.Write(value)
            End If
        End Sub

        Public Sub WriteOptimized(value As Boolean)
            _Writer.Write(value)
        End Sub

        Public Sub WriteOptimized(value As Byte)
            _Writer.Write(value)
        End Sub

        Public Sub WriteOptimized(value As Short)
            _Writer.Write7BitEncodedInt(CInt(value))
        End Sub

        Public Sub WriteOptimized(value As Integer)
            _Writer.Write7BitEncodedInt(value)
        End Sub

        Public Sub WriteOptimized(value As Long)
            _Writer.Write7BitEncodedInt64(value)
        End Sub

        Public Sub WriteOptimized(value As Decimal)
            ' Scale and sign in one byte, then the 96-bit integer as three 7-bit encoded parts.
            Dim bits As Integer() = Decimal.GetBits(value)
            Dim flags As Byte = CByte((bits(3) >> 16) And &HFF)
            If (bits(3) And &H80000000) <> 0 Then flags = flags Or CByte(&H80)
            _Writer.Write(flags)
            _Writer.Write7BitEncodedInt(bits(0))
            _Writer.Write7BitEncodedInt(bits(1))
            _Writer.Write7BitEncodedInt(bits(2))
        End Sub

        Public Sub WriteOptimized(value As Double)
            _Writer.Write(value)
        End Sub

        Public Sub WriteOptimized(value As Single)
            _Writer.Write(value)
        End Sub

        Public Sub WriteOptimized(value As Date)
            _Writer.Write7BitEncodedInt64(value.Ticks)
            _Writer.Write(CByte(value.Kind))
        End Sub

        Public Sub WriteOptimized(value As DateOnly)
            _Writer.Write7BitEncodedInt(value.DayNumber)
        End Sub

        Public Sub WriteOptimized(value As TimeSpan)
            _Writer.Write7BitEncodedInt64(value.Ticks)
        End Sub

        Public Sub WriteOptimized(value As Guid)
            Write(value)
        End Sub

#End Region

#Region " WriteObject (any value, Nothing allowed) "

        ''' <summary>
        ''' Writes any value with a tag saying what it is, so that ReadObject gives back an equal value (or the same
        ''' graph of objects: an object met twice is written once and then referred to).
        ''' </summary>
        Public Sub WriteObject(value As Object)
            If value Is Nothing Then
                WriteTag(SerializedType.NullType)
                Return
            End If
            If TypeOf value Is DBNull Then
                WriteTag(SerializedType.DBNullType)
                Return
            End If

            Dim t As Type = value.GetType()

            If t.IsEnum Then
                WriteTag(SerializedType.EnumType)
                WriteTypeName(t)
                _Writer.Write(Convert.ToInt64(value, Globalization.CultureInfo.InvariantCulture))
                Return
            End If

            Select Case True
                Case TypeOf value Is Boolean : WriteTag(SerializedType.BooleanType) : _Writer.Write(CBool(value)) : Return
                Case TypeOf value Is Byte : WriteTag(SerializedType.ByteType) : _Writer.Write(CByte(value)) : Return
                Case TypeOf value Is SByte : WriteTag(SerializedType.SByteType) : _Writer.Write(CSByte(value)) : Return
                Case TypeOf value Is Short : WriteTag(SerializedType.Int16Type) : WriteOptimized(CShort(value)) : Return
                Case TypeOf value Is UShort : WriteTag(SerializedType.UInt16Type) : _Writer.Write(CUShort(value)) : Return
                Case TypeOf value Is Integer : WriteTag(SerializedType.Int32Type) : WriteOptimized(CInt(value)) : Return
                Case TypeOf value Is UInteger : WriteTag(SerializedType.UInt32Type) : _Writer.Write(CUInt(value)) : Return
                Case TypeOf value Is Long : WriteTag(SerializedType.Int64Type) : WriteOptimized(CLng(value)) : Return
                Case TypeOf value Is ULong : WriteTag(SerializedType.UInt64Type) : _Writer.Write(CULng(value)) : Return
                Case TypeOf value Is Single : WriteTag(SerializedType.SingleType) : _Writer.Write(CSng(value)) : Return
                Case TypeOf value Is Double : WriteTag(SerializedType.DoubleType) : _Writer.Write(CDbl(value)) : Return
                Case TypeOf value Is Decimal : WriteTag(SerializedType.DecimalType) : WriteOptimized(CDec(value)) : Return
                Case TypeOf value Is Char : WriteTag(SerializedType.CharType) : _Writer.Write(CChar(value)) : Return
                Case TypeOf value Is String : WriteTag(SerializedType.StringType) : _Writer.Write(CStr(value)) : Return
                Case TypeOf value Is Date : WriteTag(SerializedType.DateTimeType) : WriteOptimized(CDate(value)) : Return
                Case TypeOf value Is DateOnly : WriteTag(SerializedType.DateOnlyType) : WriteOptimized(DirectCast(value, DateOnly)) : Return
                Case TypeOf value Is TimeOnly : WriteTag(SerializedType.TimeOnlyType) : _Writer.Write(DirectCast(value, TimeOnly).Ticks) : Return
                Case TypeOf value Is TimeSpan : WriteTag(SerializedType.TimeSpanType) : WriteOptimized(DirectCast(value, TimeSpan)) : Return
                Case TypeOf value Is DateTimeOffset
                    WriteTag(SerializedType.DateTimeOffsetType)
                    Dim dto As DateTimeOffset = DirectCast(value, DateTimeOffset)
                    _Writer.Write(dto.Ticks)
                    _Writer.Write(dto.Offset.Ticks)
                    Return
                Case TypeOf value Is Guid : WriteTag(SerializedType.GuidType) : Write(DirectCast(value, Guid)) : Return
                Case TypeOf value Is Type : WriteTag(SerializedType.TypeType) : WriteTypeName(DirectCast(value, Type)) : Return
            End Select

            ' Reference types: an object already written is referred to by its number.
            If Not t.IsValueType Then
                Dim index As Integer
                If _Written.TryGetValue(value, index) Then
                    WriteTag(SerializedType.BackReference)
                    _Writer.Write7BitEncodedInt(index)
                    Return
                End If
                _Written.Add(value, _Written.Count)
            End If

            If TypeOf value Is Byte() Then
                WriteTag(SerializedType.ByteArrayType)
                Write(DirectCast(value, Byte()))
                Return
            End If

            If t.IsArray Then
                Dim arr As Array = DirectCast(value, Array)
                If arr.Rank <> 1 Then Throw New SerializationException("Seuls les tableaux à une dimension sont sérialisables.")
                WriteTag(SerializedType.ArrayType)
                WriteTypeName(t.GetElementType())
                _Writer.Write7BitEncodedInt(arr.Length)
                For Each item As Object In arr
                    WriteObject(item)
                Next
                Return
            End If

            ' An object that writes its own data.
            Dim owned As IOwnedDataSerializable = TryCast(value, IOwnedDataSerializable)
            If owned IsNot Nothing Then
                WriteTag(SerializedType.OwnedDataType)
                WriteTypeName(t)
                owned.SerializeOwnedData(Me, _Context)
                Return
            End If
            Dim ownedMethod As MethodInfo = FindOwnedDataMethod(t, InternalSerializeName, GetType(SerializationWriter))
            If ownedMethod IsNot Nothing AndAlso FindOwnedDataMethod(t, InternalDeserializeName, GetType(SerializationReader)) IsNot Nothing Then
                WriteTag(SerializedType.OwnedDataType)
                WriteTypeName(t)
                Try
                    ownedMethod.Invoke(value, New Object() {Me, _Context})
                Catch ex As TargetInvocationException When ex.InnerException IsNot Nothing
                    Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                End Try
                Return
            End If

            ' Plain generic lists and dictionaries (their items).
            If t.IsGenericType AndAlso t.GetGenericTypeDefinition() Is GetType(List(Of )) Then
                WriteTag(SerializedType.ListType)
                WriteTypeName(t)
                Dim list As IList = DirectCast(value, IList)
                _Writer.Write7BitEncodedInt(list.Count)
                For Each item As Object In list
                    WriteObject(item)
                Next
                Return
            End If
            If t.IsGenericType AndAlso (t.GetGenericTypeDefinition() Is GetType(Dictionary(Of ,)) OrElse t.GetGenericTypeDefinition() Is GetType(SortedDictionary(Of ,))) Then
                WriteTag(SerializedType.DictionaryType)
                WriteTypeName(t)
                Dim dict As IDictionary = DirectCast(value, IDictionary)
                _Writer.Write7BitEncodedInt(dict.Count)
                For Each entry As DictionaryEntry In dict
                    WriteObject(entry.Key)
                    WriteObject(entry.Value)
                Next
                Return
            End If

            ' ISerializable objects (with their serialization constructor).
            If TypeOf value Is ISerializable AndAlso HasSerializationConstructor(t) Then
                WriteTag(SerializedType.SerializableType)
                WriteTypeName(t)
                Dim info As New SerializationInfo(t, New FormatterConverter())
                DirectCast(value, ISerializable).GetObjectData(info, New StreamingContext(StreamingContextStates.All, _Context))
                _Writer.Write7BitEncodedInt(info.MemberCount)
                For Each entry As SerializationEntry In info
                    WriteName(entry.Name)
                    WriteObject(entry.Value)
                Next
                Return
            End If

            ' Anything else: its fields.
            WriteTag(SerializedType.FieldsType)
            WriteTypeName(t)
            Dim fields As List(Of FieldInfo) = SerializableFields(t)
            _Writer.Write7BitEncodedInt(fields.Count)
            For Each f As FieldInfo In fields
                WriteName(FieldKey(f))
                WriteObject(f.GetValue(value))
            Next
        End Sub

        Private Shared Function HasSerializationConstructor(t As Type) As Boolean
            Return t.GetConstructor(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing,
                                    New Type() {GetType(SerializationInfo), GetType(StreamingContext)}, Nothing) IsNot Nothing
        End Function

        Private Sub WriteTag(tag As SerializedType)
            _Writer.Write(CByte(tag))
        End Sub

        ''' <summary>A member name: the text the first time (0 then the text), then its number (n + 1).</summary>
        Private Sub WriteName(name As String)
            Dim index As Integer
            If _Names.TryGetValue(name, index) Then
                _Writer.Write7BitEncodedInt(index + 1)
            Else
                _Writer.Write7BitEncodedInt(0)
                _Writer.Write(name)
                _Names.Add(name, _Names.Count)
            End If
        End Sub

        ''' <summary>A type: its name the first time (0 then the name), then its number in the stream (n + 1).</summary>
        Private Sub WriteTypeName(t As Type)
            Dim index As Integer
            If _Types.TryGetValue(t, index) Then
                _Writer.Write7BitEncodedInt(index + 1)
            Else
                _Writer.Write7BitEncodedInt(0)
                _Writer.Write(TypeName(t))
                _Types.Add(t, _Types.Count)
            End If
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Reads back, in the same order, what <see cref="SerializationWriter"/> wrote.
    ''' </summary>
    Public NotInheritable Class SerializationReader
        Implements IDisposable

        Private ReadOnly _Stream As Stream
        Private ReadOnly _Reader As BinaryReader
        Private ReadOnly _Read As New List(Of Object)
        Private ReadOnly _Types As New List(Of Type)
        Private ReadOnly _Names As New List(Of String)
        Private ReadOnly _Context As Object

        Public Sub New(data As Byte())
            Me.New(New MemoryStream(data, False), Nothing)
        End Sub

        Public Sub New(stream As Stream)
            Me.New(stream, Nothing)
        End Sub

        Public Sub New(stream As Stream, context As Object)
            ArgumentNullException.ThrowIfNull(stream)
            _Stream = stream
            _Reader = New BinaryReader(stream, Text.Encoding.UTF8, True)
            _Context = context
        End Sub

        Public ReadOnly Property BaseStream As Stream
            Get
                Return _Stream
            End Get
        End Property

        Public ReadOnly Property Context As Object
            Get
                Return _Context
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            _Reader.Dispose()
        End Sub

#Region " Read (plain) "

        Public Function ReadBoolean() As Boolean
            Return _Reader.ReadBoolean()
        End Function

        Public Function ReadByte() As Byte
            Return _Reader.ReadByte()
        End Function

        Public Function ReadSByte() As SByte
            Return _Reader.ReadSByte()
        End Function

        Public Function ReadInt16() As Short
            Return _Reader.ReadInt16()
        End Function

        Public Function ReadUInt16() As UShort
            Return _Reader.ReadUInt16()
        End Function

        Public Function ReadInt32() As Integer
            Return _Reader.ReadInt32()
        End Function

        Public Function ReadUInt32() As UInteger
            Return _Reader.ReadUInt32()
        End Function

        Public Function ReadInt64() As Long
            Return _Reader.ReadInt64()
        End Function

        Public Function ReadUInt64() As ULong
            Return _Reader.ReadUInt64()
        End Function

        Public Function ReadSingle() As Single
            Return _Reader.ReadSingle()
        End Function

        Public Function ReadDouble() As Double
            Return _Reader.ReadDouble()
        End Function

        Public Function ReadDecimal() As Decimal
            Return _Reader.ReadDecimal()
        End Function

        Public Function ReadChar() As Char
            Return _Reader.ReadChar()
        End Function

        Public Function ReadString() As String
            Return ReadOptimizedString()
        End Function

        Public Function ReadDateTime() As Date
            Return Date.FromBinary(_Reader.ReadInt64())
        End Function

        Public Function ReadDateOnly() As DateOnly
            Return DateOnly.FromDayNumber(_Reader.ReadInt32())
        End Function

        Public Function ReadTimeSpan() As TimeSpan
            Return New TimeSpan(_Reader.ReadInt64())
        End Function

        Public Function ReadGuid() As Guid
            Return New Guid(_Reader.ReadBytes(16))
        End Function

        Public Function ReadByteArray() As Byte()
            Dim length As Integer = _Reader.Read7BitEncodedInt()
            If length < 0 Then Return Nothing
            Return _Reader.ReadBytes(length)
        End Function

#End Region

#Region " ReadOptimized "

        Public Function ReadOptimizedString() As String
            Select Case _Reader.ReadByte()
                Case 0 : Return Nothing
                Case 1 : Return String.Empty
                Case 2 : Return _Reader.ReadString()
                Case Else : Throw New SerializationException("Chaîne attendue dans le flux.")
            End Select
        End Function

        Public Function ReadOptimizedBoolean() As Boolean
            Return _Reader.ReadBoolean()
        End Function

        Public Function ReadOptimizedByte() As Byte
            Return _Reader.ReadByte()
        End Function

        Public Function ReadOptimizedInt16() As Short
            Return CShort(_Reader.Read7BitEncodedInt())
        End Function

        Public Function ReadOptimizedInt32() As Integer
            Return _Reader.Read7BitEncodedInt()
        End Function

        Public Function ReadOptimizedInt64() As Long
            Return _Reader.Read7BitEncodedInt64()
        End Function

        Public Function ReadOptimizedDecimal() As Decimal
            Dim flags As Byte = _Reader.ReadByte()
            Dim lo As Integer = _Reader.Read7BitEncodedInt()
            Dim mid As Integer = _Reader.Read7BitEncodedInt()
            Dim hi As Integer = _Reader.Read7BitEncodedInt()
            Return New Decimal(lo, mid, hi, (flags And &H80) <> 0, CByte(flags And &H7F))
        End Function

        Public Function ReadOptimizedDouble() As Double
            Return _Reader.ReadDouble()
        End Function

        Public Function ReadOptimizedSingle() As Single
            Return _Reader.ReadSingle()
        End Function

        Public Function ReadOptimizedDateTime() As Date
            Dim ticks As Long = _Reader.Read7BitEncodedInt64()
            Dim kind As DateTimeKind = CType(_Reader.ReadByte(), DateTimeKind)
            Return New Date(ticks, kind)
        End Function

        Public Function ReadOptimizedDateOnly() As DateOnly
            Return DateOnly.FromDayNumber(_Reader.Read7BitEncodedInt())
        End Function

        Public Function ReadOptimizedTimeSpan() As TimeSpan
            Return New TimeSpan(_Reader.Read7BitEncodedInt64())
        End Function

        Public Function ReadOptimizedGuid() As Guid
            Return ReadGuid()
        End Function

#End Region

#Region " ReadObject "

        ''' <summary>Reads a value written by WriteObject (Nothing when Nothing was written).</summary>
        Public Function ReadObject() As Object
            Dim tag As SerializedType = CType(_Reader.ReadByte(), SerializedType)
            Select Case tag
                Case SerializedType.NullType : Return Nothing
                Case SerializedType.DBNullType : Return DBNull.Value
                Case SerializedType.BooleanType : Return _Reader.ReadBoolean()
                Case SerializedType.ByteType : Return _Reader.ReadByte()
                Case SerializedType.SByteType : Return _Reader.ReadSByte()
                Case SerializedType.Int16Type : Return ReadOptimizedInt16()
                Case SerializedType.UInt16Type : Return _Reader.ReadUInt16()
                Case SerializedType.Int32Type : Return ReadOptimizedInt32()
                Case SerializedType.UInt32Type : Return _Reader.ReadUInt32()
                Case SerializedType.Int64Type : Return ReadOptimizedInt64()
                Case SerializedType.UInt64Type : Return _Reader.ReadUInt64()
                Case SerializedType.SingleType : Return _Reader.ReadSingle()
                Case SerializedType.DoubleType : Return _Reader.ReadDouble()
                Case SerializedType.DecimalType : Return ReadOptimizedDecimal()
                Case SerializedType.CharType : Return _Reader.ReadChar()
                Case SerializedType.StringType : Return _Reader.ReadString()
                Case SerializedType.DateTimeType : Return ReadOptimizedDateTime()
                Case SerializedType.DateOnlyType : Return ReadOptimizedDateOnly()
                Case SerializedType.TimeOnlyType : Return New TimeOnly(_Reader.ReadInt64())
                Case SerializedType.TimeSpanType : Return ReadOptimizedTimeSpan()
                Case SerializedType.DateTimeOffsetType
                    Dim ticks As Long = _Reader.ReadInt64()
                    Return New DateTimeOffset(ticks, New TimeSpan(_Reader.ReadInt64()))
                Case SerializedType.GuidType : Return ReadGuid()
                Case SerializedType.TypeType : Return ReadTypeName()
                Case SerializedType.EnumType
                    Dim t As Type = ReadTypeName()
                    Return [Enum].ToObject(t, _Reader.ReadInt64())
                Case SerializedType.BackReference
                    Return _Read(_Reader.Read7BitEncodedInt())
                Case SerializedType.ByteArrayType
                    Dim slot As Integer = Reserve()
                    Dim bytes As Byte() = ReadByteArray()
                    _Read(slot) = bytes
                    Return bytes
                Case SerializedType.ArrayType
                    Dim slot As Integer = Reserve()
                    Dim elementType As Type = ReadTypeName()
                    Dim arr As Array = Array.CreateInstance(elementType, _Reader.Read7BitEncodedInt())
                    _Read(slot) = arr
                    For i As Integer = 0 To arr.Length - 1
                        arr.SetValue(ReadObject(), i)
                    Next
                    Return arr
                Case SerializedType.OwnedDataType
                    Dim slot As Integer = Reserve()
                    Dim t As Type = ReadTypeName()
                    Dim obj As Object = CreateEmpty(t)
                    _Read(slot) = obj
                    Dim owned As IOwnedDataSerializable = TryCast(obj, IOwnedDataSerializable)
                    If owned IsNot Nothing Then
                        owned.DeserializeOwnedData(Me, _Context)
                    Else
                        Dim m As MethodInfo = FindOwnedDataMethod(t, InternalDeserializeName, GetType(SerializationReader))
                        Try
                            m.Invoke(obj, New Object() {Me, _Context})
                        Catch ex As TargetInvocationException When ex.InnerException IsNot Nothing
                            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                        End Try
                    End If
                    Return obj
                Case SerializedType.ListType
                    Dim slot As Integer = Reserve()
                    Dim t As Type = ReadTypeName()
                    Dim list As IList = DirectCast(Activator.CreateInstance(t), IList)
                    _Read(slot) = list
                    Dim count As Integer = _Reader.Read7BitEncodedInt()
                    For i As Integer = 1 To count
                        list.Add(ReadObject())
                    Next
                    Return list
                Case SerializedType.DictionaryType
                    Dim slot As Integer = Reserve()
                    Dim t As Type = ReadTypeName()
                    Dim dict As IDictionary = DirectCast(Activator.CreateInstance(t), IDictionary)
                    _Read(slot) = dict
                    Dim count As Integer = _Reader.Read7BitEncodedInt()
                    For i As Integer = 1 To count
                        Dim key As Object = ReadObject()
                        dict.Add(key, ReadObject())
                    Next
                    Return dict
                Case SerializedType.SerializableType
                    Dim slot As Integer = Reserve()
                    Dim t As Type = ReadTypeName()
                    Dim info As New SerializationInfo(t, New FormatterConverter())
                    Dim count As Integer = _Reader.Read7BitEncodedInt()
                    For i As Integer = 1 To count
                        Dim name As String = ReadName()
                        Dim v As Object = ReadObject()
                        info.AddValue(name, v, If(v Is Nothing, GetType(Object), v.GetType()))
                    Next
                    Dim ctor As ConstructorInfo = t.GetConstructor(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing,
                                                                   New Type() {GetType(SerializationInfo), GetType(StreamingContext)}, Nothing)
                    Dim obj As Object
                    Try
                        obj = ctor.Invoke(New Object() {info, New StreamingContext(StreamingContextStates.All, _Context)})
                    Catch ex As TargetInvocationException When ex.InnerException IsNot Nothing
                        Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                        Throw
                    End Try
                    _Read(slot) = obj
                    Dim callback As IDeserializationCallback = TryCast(obj, IDeserializationCallback)
                    If callback IsNot Nothing Then callback.OnDeserialization(Me)
                    Return obj
                Case SerializedType.FieldsType
                    Dim t As Type = ReadTypeName()
                    Dim slot As Integer = -1
                    If Not t.IsValueType Then slot = Reserve()
                    ' A structure is filled through a ValueType reference: passed as an Object, Visual Basic would hand
                    ' SetValue a copy of it.
                    Dim struct As ValueType = If(t.IsValueType, CType(Activator.CreateInstance(t), ValueType), Nothing)
                    Dim obj As Object = If(t.IsValueType, Nothing, RuntimeHelpers.GetUninitializedObject(t))
                    If slot >= 0 Then _Read(slot) = obj
                    Dim fields As New Dictionary(Of String, FieldInfo)
                    For Each f As FieldInfo In SerializableFields(t)
                        fields(FieldKey(f)) = f
                    Next
                    Dim count As Integer = _Reader.Read7BitEncodedInt()
                    For i As Integer = 1 To count
                        Dim key As String = ReadName()
                        Dim v As Object = ReadObject()
                        Dim f As FieldInfo = Nothing
                        If fields.TryGetValue(key, f) Then
                            If struct IsNot Nothing Then f.SetValue(struct, v) Else f.SetValue(obj, v)
                        End If
                    Next
                    If struct IsNot Nothing Then Return struct
                    Return obj
                Case Else
                    Throw New SerializationException("Marqueur inconnu dans le flux : " & CInt(tag).ToString())
            End Select
        End Function

        Private Function ReadName() As String
            Dim index As Integer = _Reader.Read7BitEncodedInt()
            If index > 0 Then Return _Names(index - 1)
            Dim name As String = _Reader.ReadString()
            _Names.Add(name)
            Return name
        End Function

        Private Function ReadTypeName() As Type
            Dim index As Integer = _Reader.Read7BitEncodedInt()
            If index > 0 Then Return _Types(index - 1)
            Dim t As Type = FindType(_Reader.ReadString())
            _Types.Add(t)
            Return t
        End Function

        Private Function Reserve() As Integer
            _Read.Add(Nothing)
            Return _Read.Count - 1
        End Function

#End Region

    End Class

End Namespace
