Option Explicit On
Option Strict On

Namespace Objets

  Partial Public NotInheritable Class Diminution

#Region "Etat de la diminution"

    ''' <summary>
    ''' Date de valeur de la diminution : celle de sa facture (Date.MinValue sans facture).
    ''' </summary>
    Public ReadOnly Property DateValeur As Date
      Get
        Dim fact As Facture = Me.Facture
        If fact Is Nothing OrElse fact.DateValeur = DateOnly.MinValue Then Return Date.MinValue
        Return fact.DateValeur.ToDateTime(TimeOnly.MinValue)
      End Get
    End Property

    ''' <summary>
    ''' Le paiement de diminution (type "Z", montant opposé au T.T.C de la diminution) de la
    ''' facture qui solde cette diminution ; Nothing s'il n'y en a pas.
    ''' </summary>
    Public ReadOnly Property PaiementToSolde As Paiement
      Get
        Dim fact As Facture = Me.Facture
        If fact Is Nothing OrElse fact.Paiements Is Nothing OrElse Me.Total Is Nothing Then Return Nothing
        Dim attendu As Decimal = Decimal.Negate(Me.Total.Ttc)
        For Each p As Paiement In fact.Paiements
          If p.IsPaiementDiminution AndAlso p.MontantPaye = attendu Then Return p
        Next
        Return Nothing
      End Get
    End Property

    ''' <summary>
    ''' Annule quand la facture est annulée, Solde quand un paiement de diminution la solde,
    ''' EnCours sinon.
    ''' </summary>
    Public ReadOnly Property Statut As Enums.EtatPaiementDimFact
      Get
        Dim fact As Facture = Me.Facture
        If fact IsNot Nothing AndAlso fact.Annule Then Return Enums.EtatPaiementDimFact.Annule
        If Me.PaiementToSolde IsNot Nothing Then Return Enums.EtatPaiementDimFact.Solde
        Return Enums.EtatPaiementDimFact.EnCours
      End Get
    End Property

    ''' <summary>
    ''' Rappel de cotisation (bilan C.V.O) auquel la diminution a déjà été imputée. Aucune
    ''' imputation n'est enregistrée pour une diminution dans ce module : toujours Nothing, une
    ''' diminution est donc toujours disponible pour un rappel.
    ''' </summary>
    Public ReadOnly Property RappelCoti As BilanCvoCotisation
      Get
        Return Nothing
      End Get
    End Property

#End Region

  End Class

End Namespace
