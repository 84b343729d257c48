Namespace Objets
    ''' <summary>
    ''' Action réalisée lors de la validation d'une facture pour un bordereau.
    ''' </summary>
    Public Enum ActionValidation
        NonDefini = 0
        ''' <summary>La facture (ou son paiement) est validée.</summary>
        Validation = 1
        ''' <summary>La validation est annulée.</summary>
        AnnulationValidation = 2
    End Enum
End Namespace
