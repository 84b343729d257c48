Namespace Editions
    ''' <summary>
    ''' Modèle de la liste des factures impayées d'un tiers.
    ''' </summary>
    Public Enum ModeleListeFactureImpaye
        ''' <summary>Liste standard des factures impayées.</summary>
        Standard = 0
        ''' <summary>Liste limitée aux factures IPG, avec l'information de blocage des passeports.</summary>
        BloquePasseportIpg = 1
    End Enum
End Namespace
