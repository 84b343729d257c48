Namespace Objets.Enums

    ''' <summary>
    ''' Etat d'une diminution de facture (Diminution.Statut) vis-à-vis de son règlement.
    ''' EnCours = 0 est la valeur par défaut.
    ''' </summary>
    Public Enum EtatPaiementDimFact
        ''' <summary>La diminution n'est pas encore soldée par un paiement de diminution.</summary>
        EnCours = 0
        ''' <summary>Un paiement de diminution ("Z") de même montant la solde.</summary>
        Solde = 1
        ''' <summary>La facture de la diminution est annulée.</summary>
        Annule = 2
    End Enum

End Namespace
