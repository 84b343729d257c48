' Serializable collection of BonCommande built on BaseGenericCollection. Both constructors are
' private, so instances come only from the NewInstance factories or from deserialization, which
' uses the SerializationInfo constructor. The query overload fills the new collection through
' InitializeCollection.
Imports System.Security
Imports System.Runtime.Serialization
Imports GallaTor.Objets.Core

Namespace Objets.ModeleCommande
<Serializable()>
Public NotInheritable Class BonCommandeCollection : Inherits BaseGenericCollection(Of BonCommande)
    Private Sub New()
        MyBase.New()
    End Sub

    Private Sub New(ByVal serializationInfo As SerializationInfo, ByVal streamingContext As StreamingContext)
        MyBase.New(serializationInfo, streamingContext)
    End Sub

    <SecurityCritical()>
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

    Shared Function NewInstance() As BonCommandeCollection
        Return (New BonCommandeCollection())
    End Function

    Shared Function NewInstance(ByVal queryResult As IEnumerable(Of BonCommande)) As BonCommandeCollection
        Dim col As New BonCommandeCollection
        col.InitializeCollection(queryResult)
        Return (col)
    End Function
End Class
End Namespace
