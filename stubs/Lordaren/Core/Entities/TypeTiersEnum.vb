' Stand-in for the product's Lordaren.Core module (Lordaren.Core.Entities): only the members Lordaren.Facturation calls.
Namespace Lordaren.Core.Entities

    ''' <summary>Kind of tiers an invoice, an order or a cotisation is made out to (stored as an integer in TypeTiers columns).</summary>
    Public Enum TypeTiersEnum As Integer
        Tiers = 0
        Exploitation = 1
        Cheptel = 2
        ''' <summary>The same kind as <see cref="Cheptel"/>: the tiers that carries a holder number.</summary>
        Detenteur = Cheptel
        CGA = 4
        Adherent = 5
        tiersEts = 6
        tiersPerso = 7
    End Enum

End Namespace
