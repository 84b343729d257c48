' Search modes passed to RechercherMasse; NonDefini is 0, the default.
Namespace UIWorkers
    Public Enum ModeRechercheMasse
        NonDefini
        Tous
        Facture
        Prelevement
        FactureAndPrelTitre
        PrelTitre
        PrelSansTitre
    End Enum
End Namespace
