' Stand-in for the GallaTor framework (GallaTor.Objets.Editions): only the members Lordaren.Facturation calls.
Imports System.Runtime.Serialization

Namespace GallaTor.Objets.Editions

    ''' <summary>
    ''' Link from a historised edition to the object it documents: the object's id and its type (a
    ''' module-defined enumeration stored as an Integer).
    ''' </summary>
    <Serializable()>
    Public MustInherit Class BaseEditLinkedObject
        Inherits GallaTor.Objets.Core.SerializableObject

        Private _Id As Integer
        Private _TypeObjet As Integer

        Protected Sub New(id As Integer, typeObjet As Integer)
            MyBase.New()
            _Id = id
            _TypeObjet = typeObjet
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.Write(_Id)
            writer.Write(_TypeObjet)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As GallaTor.FastSerializer.SerializationReader, context As Object)
            MyBase.InternalDeserializeOwnedData(reader, context)
            _Id = reader.ReadInt32()
            _TypeObjet = reader.ReadInt32()
        End Sub

        ''' <summary>Id of the documented object (0 or less: no link).</summary>
        Public ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        ''' <summary>Type of the documented object, as the module's enumeration value.</summary>
        Public Property TypeObjet As Integer
            Get
                Return _TypeObjet
            End Get
            Set(value As Integer)
                _TypeObjet = value
            End Set
        End Property

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, BaseEditLinkedObject)
            Return other IsNot Nothing AndAlso other.GetType() Is Me.GetType() AndAlso other._Id = _Id AndAlso other._TypeObjet = _TypeObjet
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return HashCode.Combine(_Id, _TypeObjet)
        End Function

        Public Overrides Function ToString() As String
            Return $"{_TypeObjet}:{_Id}"
        End Function
    End Class

End Namespace
