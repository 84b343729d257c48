' Keeps Facture objects keyed by their IdFacture, so each invoice id is held at most once. The
' one-argument Add takes the key from the invoice itself.
Namespace Objets
<Serializable>
Public NotInheritable Class FactureDictionary
    Inherits Dictionary(Of Integer, Facture)

    Public Sub New()
        MyBase.New
    End Sub

    Public Overloads Sub Add(ByVal fact As Facture)
        If fact Is Nothing Then Throw New ArgumentNullException("fact")
        ' A second invoice with an id that is already present is silently ignored, so the first
        ' one added stays. The inherited two-argument Add would throw on a duplicate key instead.
        If Not Me.ContainsKey(fact.IdFacture) Then
            MyBase.Add(fact.IdFacture, fact)
        End If
    End Sub

    ''' <summary>
    ''' The serializer calls this to rebuild the dictionary's entries.
    ''' </summary>
    Private Sub New(ByVal serializationInfo As System.Runtime.Serialization.SerializationInfo, ByVal streamingContext As System.Runtime.Serialization.StreamingContext)
        MyBase.New(serializationInfo, streamingContext)
    End Sub

    <Security.SecurityCritical()> _
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)

    End Sub
End Class
End Namespace
