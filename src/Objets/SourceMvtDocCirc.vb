Namespace Objets
    ''' <summary>
    ''' Source du document.
    ''' </summary>
    ''' <remarks>Indique sa provenance de construction.</remarks>
    Public Enum SourceMvtDocCirc
        ''' <summary>Du mouvement de la table MvtDocCirc.</summary>
        TableMvtDocCirc = 1
        ''' <summary>Des mouvements de création et suppression des commandes.</summary>
        Commande = 2
    End Enum
End Namespace
