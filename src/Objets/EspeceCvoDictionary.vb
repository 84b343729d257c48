' A serializable Dictionary keyed by string with MontantCvo values. It uses the default
' case-sensitive string comparer, since no comparer is passed.
Option Explicit On
Option Strict On

Imports System.Runtime.Serialization

Namespace Objets

  ''' <summary>
  ''' Dictionnaire d'espèces CVO
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class EspeceCvoDictionary

    Inherits Dictionary(Of String, MontantCvo)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' This constructor is required by the ISerializable pattern; the base constructor restores the
    ''' entries from serializationInfo.
    ''' </summary>
    Private Sub New(ByVal serializationInfo As SerializationInfo, ByVal streamingContext As StreamingContext)
      MyBase.New(serializationInfo, streamingContext)
    End Sub

    <Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
      MyBase.GetObjectData(info, context)
    End Sub

  End Class

End Namespace
