Option Explicit On
Option Infer Off
Option Strict On

Imports System.Runtime.Serialization
Imports System.Security
Imports GallaTor.Objets.Editions

Namespace Editions
''' <summary>
''' Represents a link to the object for which we edit or view.
''' </summary>
''' <remarks>This class makes no sense alone ; it is meant to be used indirectly while editing or viewing
''' through the <see cref="BaseEditHistoView"/> class derivates.</remarks>
<Serializable()> _
Public NotInheritable Class EditLinkedObjectFact
    Inherits BaseEditLinkedObject

    ''' <summary>
    ''' Creates a new <see cref="EditLinkedObjectFact"/> object.
    ''' </summary>
    ''' <param name="id">ID of the documented object.</param>
    ''' <param name="type">Type of the documented object.</param>
    Public Sub New(ByVal id As Integer, ByVal type As LinkedObject)
        ' The base class stores the type as an Integer. The enum is converted here so both the
        ' typed and untyped views hold the same value.
        MyBase.New(id, CInt(type))
    End Sub

#Region " Serialization "

    ''' <summary>
    ''' Private constructor to be used during binary deserialization.
    ''' </summary>
    ''' <param name="info">The serialization info.</param>
    ''' <param name="context">The serialization context.</param>
    Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' This class adds no fields, so deserialization is left entirely to the base class.
        MyBase.New(info, context)
    End Sub


    ''' <summary>
    ''' Provides binary serialization of object data.
    ''' </summary>
    ''' <exception cref="ArgumentNullException"><paramref name="info"/> is <see langword="null"/>.</exception>
    <SecurityCritical()> _
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' All state lives in the base class, which writes it.
        MyBase.GetObjectData(info, context)
    End Sub

#End Region


#Region " Properties "
    ''' <summary>
    ''' The object type.
    ''' </summary>
    ''' <remarks>This is the correctly typed <see cref="BaseEditLinkedObject.TypeObjet"/> property.</remarks>
    Public Property TypeObjet As LinkedObject
        Get
            ' Converting an Integer to an enum does not check that the value is defined. A stored
            ' number with no matching LinkedObject member comes back unchanged.
            Return CType(MyBase.TypeObjet, LinkedObject)
        End Get
        Set(value As LinkedObject)
            ' The value is written through the base Integer property, so both views stay in step.
            MyBase.TypeObjet = CInt(value)
        End Set
    End Property

#End Region

End Class
End Namespace
