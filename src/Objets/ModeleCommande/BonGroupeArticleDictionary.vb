' Keeps a bon's groups ordered by ascending Rang, with that rank as the key. Adding a second group
' with an existing rank throws an InvalidOperationException that names the bon.
Imports GallaTor.Extensions

Namespace Objets.ModeleCommande
Public NotInheritable Class BonGroupeArticleDictionary : Inherits SortedDictionary(Of Integer, BonGroupeArticle)
    Public Sub New()
    End Sub

    Public Overloads Sub Add(ByVal value As BonGroupeArticle)
        ArgumentNullException.ThrowIfNull(value, NameOf(value))
        If [ContainsKey](value.Rang) Then
            Throw New InvalidOperationException("Le bon {0} contient plus d'une fois un groupe de rang {1}".ToFormatInvariant(value.BonUniqueId, value.Rang))
        End If
        MyBase.Add(value.Rang, value)
    End Sub
End Class
End Namespace
