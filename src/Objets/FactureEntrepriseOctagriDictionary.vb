Imports Lordaren.Octagri.Objets

Namespace Objets
''' <summary>
''' Marked serializable so the base dictionary's serialization path can rebuild the map through the
''' private constructor below.
''' </summary>
<Serializable>
Public NotInheritable Class FactureEntrepriseOctagriDictionary
    Inherits Dictionary(Of Facture, EntrepriseOctagri)

    ''' <summary>
    ''' Creates an empty map that compares Facture keys with their default equality comparer.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' Deserialization constructor that only forwards to the base dictionary.
    ''' </summary>
    Private Sub New(ByVal serializationInfo As System.Runtime.Serialization.SerializationInfo, ByVal streamingContext As System.Runtime.Serialization.StreamingContext)
        MyBase.New(serializationInfo, streamingContext)
    End Sub

    <Security.SecurityCritical()> _
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Adds no data of its own, so the private constructor reads back exactly what the base
        ' dictionary writes.
        MyBase.GetObjectData(info, context)

    End Sub
End Class
End Namespace
