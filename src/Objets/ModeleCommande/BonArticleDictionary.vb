' Keeps a group's articles ordered by ascending Rang, with that rank as the key. Adding a second
' article with the same rank throws an InvalidOperationException that names the bon and the group.
Imports GallaTor.Extensions

Namespace Objets.ModeleCommande
Public NotInheritable Class BonArticleDictionary : Inherits SortedDictionary(Of Integer, BonArticle)
    Public Sub New()
    End Sub

    Public Overloads Sub Add(ByVal value As BonArticle)
        ArgumentNullException.ThrowIfNull(value, NameOf(value))
        If [ContainsKey](value.Rang) Then
            Throw New InvalidOperationException("Le bon {0} contient plus d'une fois au sein du groupe de rang n°{1} un article de rang {2}".ToFormatInvariant(value.BonUniqueId, value.RangGroupe, value.Rang))
        End If
        MyBase.Add(value.Rang, value)
    End Sub
End Class
End Namespace
