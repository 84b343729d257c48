Imports GallaTor.Objets.Core
Imports Lordaren.Facturation.Objets

Namespace Objets
    ''' <summary>
    ''' Selects the article line layout, with or without the VAT columns.
    ''' </summary>
    Public Enum TypeChaineArticle
        NonDefini
        ''' <summary>Chaine standard pour les articles sur facture ou relevé de compte. Avec TVA - Quantité, Libellé, Prix Unitaire, Total HT, Total TVA, Total TTC.</summary>
        QuantiteLibellePrixTotauxAvecTva
        ''' <summary>Chaine standard pour les articles sur facture ou relevé de compte. Sans TVA - Quantité, Libellé, Prix Unitaire, Total.</summary>
        QuantiteLibellePrixTotauxSansTva
    End Enum
End Namespace
