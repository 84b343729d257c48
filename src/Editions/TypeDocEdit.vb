Namespace Editions
    ''' <summary>
    ''' Type de document produit par un modèle d'édition du module Facturation.
    ''' </summary>
    ''' <remarks>NonDefini est la valeur zéro par défaut ; la valeur est stockée (entier) avec chaque modèle d'édition.</remarks>
    Public Enum TypeDocEdit
        NonDefini = 0
        ''' <summary>Reçu de paiement d'une facture.</summary>
        Recu = 1
        ''' <summary>Avis de prélèvement.</summary>
        AvisPrelevement = 2
        ''' <summary>Lettre de renvoi d'un chèque (anomalie de paiement).</summary>
        RenvoiCheque = 3
        ''' <summary>Copie du détail d'un titre.</summary>
        DetailTitre = 4
        ''' <summary>Appel de cotisation bovine.</summary>
        AppelCotisationBovin = 5
        ''' <summary>Appel de cotisation ovine/caprine.</summary>
        AppelCotisationOC = 6
        ''' <summary>Appel de cotisation volaille.</summary>
        AppelCotisationVolaille = 7
        ''' <summary>Lettre d'abandon de CVO.</summary>
        LettreAbandonCvo = 8
        ''' <summary>Bon de commande adressé au fabricant.</summary>
        BonCommandeFabricant = 9
        ''' <summary>Courrier de gestion des prélèvements automatiques.</summary>
        GestionPrelAuto = 10
    End Enum
End Namespace
