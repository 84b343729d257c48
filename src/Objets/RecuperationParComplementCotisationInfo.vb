Namespace Objets
    ''' <summary>
    ''' Récupération d'un paiement par un complément de cotisation : un paiement reçu pour une facture peut être
    ''' reporté sur la facture d'un complément de cotisation, où une diminution le solde.
    ''' </summary>
    Public NotInheritable Class RecuperationParComplementCotisationInfo

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Renvoie la facture sur laquelle le paiement <paramref name="paiement"/> de la facture
        ''' <paramref name="factureRecup"/> a été reporté, ou Nothing s'il ne l'a pas été.
        ''' </summary>
        ''' <remarks>
        ''' Un paiement est reporté quand la facture à laquelle il est rattaché (CodeFacture) n'est pas la facture
        ''' dont il est lu : c'est alors cette autre facture qui le porte.
        ''' </remarks>
        Public Shared Function GetFactureDestinationOfPaiement(ByVal factureRecup As Facture, ByVal paiement As Paiement) As Facture
            ArgumentNullException.ThrowIfNull(factureRecup)
            ArgumentNullException.ThrowIfNull(paiement)
            If paiement.CodeFacture <= 0 OrElse paiement.CodeFacture = factureRecup.IdFacture Then Return Nothing
            Return paiement.Facture
        End Function

    End Class
End Namespace
