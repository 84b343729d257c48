Namespace Objets

    ''' <summary>
    ''' Action à mener sur les factures d'un titre Muse après sa relecture dans la comptabilité
    ''' (TitreMuse.CodeAction). RienFaire = 0 est la valeur par défaut ; la valeur est sérialisée
    ''' comme un entier, l'ordre des membres ne doit donc pas changer.
    ''' </summary>
    Public Enum ActionTitreMuse
        ''' <summary>Aucune mise à jour à faire sur les factures du titre.</summary>
        RienFaire = 0
        ''' <summary>Le titre est soldé dans Muse : les factures sont à marquer payées.</summary>
        MettrePaye = 1
        ''' <summary>Le titre n'est plus soldé dans Muse : les paiements Muse des factures sont à retirer.</summary>
        MettreImpaye = 2
        ''' <summary>Le titre est partiellement recouvré : l'état de recouvrement des factures est à mettre à jour.</summary>
        MajEtatRecouvrement = 3
    End Enum

End Namespace
