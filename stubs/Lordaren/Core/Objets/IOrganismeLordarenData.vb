' Stand-in for the product's Lordaren.Core module (Lordaren.Core.Objets): only the members Lordaren.Facturation calls.
Namespace Lordaren.Core.Objets

    ''' <summary>Data that belongs to one organisation (5-character organisation code).</summary>
    Public Interface IOrganismeLordarenData
        Property CodeOrganisme As String
    End Interface

End Namespace
