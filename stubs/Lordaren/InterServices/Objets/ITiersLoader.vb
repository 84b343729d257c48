' Stand-in for the product's Lordaren.InterServices module (Lordaren.InterServices.Objets): only the members Lordaren.Facturation calls.
Namespace Lordaren.InterServices.Objets

    ''' <summary>
    ''' Loads a tiers from its identifier. The application registers an implementation in its
    ''' service provider (e.g. <see cref="DatabaseTiersLoader"/>); the module resolves it with
    ''' Services.GetRequiredService.
    ''' </summary>
    Public Interface ITiersLoader

        ''' <summary>The tiers of that identifier (with its holder number when it has one), Nothing when none.</summary>
        Function LoadTiers(numeroTiers As IdentifiantTiers) As Tiers

        ''' <summary>The tiers of that type and number active on <paramref name="dtValeur"/>, Nothing when none.</summary>
        Function LoadTiers(numeroTiers As IdentifiantTiers, dtValeur As DateOnly) As Tiers

    End Interface

End Namespace
