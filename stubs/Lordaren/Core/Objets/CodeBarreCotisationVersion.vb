' Stand-in for the product's Lordaren.Core module (Lordaren.Core.Objets): only the members Lordaren.Facturation calls.
Namespace Lordaren.Core.Objets

    ''' <summary>Version of the bar code printed on cotisation slips (stored as an integer, column CodeBarreVersion).</summary>
    Public Enum CodeBarreCotisationVersion As Integer
        NonDefini = -1
        NoVersion = 0
        SansArticleFacultatif = 1
        AvecArticleFacultatif = 2
    End Enum

End Namespace
