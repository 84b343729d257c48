Namespace Objets

    Partial Public Class Facture

#Region "Regroupement"

        ''' <summary>
        ''' Verrouille définitivement l'enregistrement des statistiques de cette facture. Une facture de
        ''' regroupement (<see cref="FactureRegroupementMuse"/>) porte l'identifiant de sa première facture
        ''' mais cumule les articles de plusieurs : ses statistiques ne doivent jamais être écrites sur
        ''' cette première facture.
        ''' </summary>
        Private Protected Sub VerrouillerEnregistrementStatistiques()
            _stats.LockStatsSaving()
        End Sub

#End Region

    End Class

End Namespace
