Namespace Editions
    ''' <summary>
    ''' Type de l'objet métier auquel une édition historisée est rattachée (lien externe).
    ''' </summary>
    ''' <remarks>La valeur est stockée telle quelle (entier) dans l'historique des éditions (ExtLinkType).</remarks>
    Public Enum LinkedObject
        ''' <summary>Édition non rattachée à un objet (courrier au tiers seul).</summary>
        NoLink = 0
        ''' <summary>Édition rattachée à une facture (IdFacture).</summary>
        Facture = 1
        ''' <summary>Édition rattachée à une commande (IdCommande).</summary>
        Commande = 2
    End Enum
End Namespace
