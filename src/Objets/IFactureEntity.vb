' Declares the members an entity exposes on top of IEntitySaveSupport: NumeroTiers and Tiers,
' TypeFacture with five read-only Est flags, Prestation, DateValeur, and the operations
' RecalculTotaux and DeterminerPrelevementAuto, whose behaviour each implementer defines.
Imports GallaTor.Objets.References
Imports Lordaren.InterServices.Objets

Namespace Objets
    Public Interface IFactureEntity
        Inherits GallaTor.Objets.Core.IEntitySaveSupport


        Property NumeroTiers As IdentifiantTiers
        ReadOnly Property Tiers As Tiers

        Property TypeFacture As String
        ReadOnly Property EstFacture As Boolean
        ReadOnly Property EstPrelevement As Boolean
        ReadOnly Property EstRecu As Boolean
        ReadOnly Property EstGratuit As Boolean
        ReadOnly Property EstOctagri As Boolean

        Property Prestation As Prestation

        Property DateValeur As DateOnly

        Sub RecalculTotaux()
        Function DeterminerPrelevementAuto() As Boolean

    End Interface

End Namespace
