Namespace Objets
    ''' <summary>
    ''' État d'une facture, déduit de son code statut (voir <see cref="StatutFacture"/>).
    ''' </summary>
    Public Enum EtatFacture
        NonDefini = 0
        ''' <summary>En attente de paiement.</summary>
        Attente = 1
        ''' <summary>Payée.</summary>
        Paye = 2
        ''' <summary>Impayée.</summary>
        Impaye = 3
        ''' <summary>Annulée.</summary>
        Annule = 4
        ''' <summary>En attente mais hors délai de paiement (contentieux).</summary>
        Contentieux = 5
        ''' <summary>Gratuite.</summary>
        Gratuit = 6
        ''' <summary>Dette transférée.</summary>
        TransfertDette = 7
        ''' <summary>Transmise à la comptabilité ou à Octagri.</summary>
        Transmis = 8
    End Enum
End Namespace
