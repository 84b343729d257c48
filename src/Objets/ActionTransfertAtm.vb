Namespace Objets

    ''' <summary>
    ''' Action demandée sur une cotisation d'un bordereau de transfert de dette ATM
    ''' (BordereauTransDetteAtm.MajElement). NonDefini = 0 est la valeur par défaut et est refusée.
    ''' </summary>
    Public Enum ActionTransfertAtm
        ''' <summary>Aucune action : refusée par MajElement.</summary>
        NonDefini = 0
        ''' <summary>Transférer la dette CVO de la cotisation dans le bordereau.</summary>
        TranfererAtm = 1
        ''' <summary>Oter le transfert de dette CVO de la cotisation.</summary>
        OterTransfertAtm = 2
    End Enum

End Namespace
