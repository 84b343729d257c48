Imports System.Runtime.Serialization

Namespace Objets

    ''' <summary>
    ''' Facture de regroupement pour l'export Muse d'une demande de facturation : elle reprend les données de la
    ''' première facture du groupe (tiers Octagri, cheptel ou facture seule selon le mode de regroupement) et
    ''' cumule les articles de chaque facture ajoutée, qui devient une de ses cotes. Elle n'est jamais enregistrée.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class FactureRegroupementMuse
        Inherits Facture

        ''' <summary>Ouvre le regroupement sur la facture <paramref name="fact"/>.</summary>
        Public Sub New(fact As Facture)
            MyBase.New(ReadData(fact.IdFacture), 0)
            ' Le regroupement porte l'identifiant de sa première facture : ses statistiques ne sont jamais enregistrées.
            VerrouillerEnregistrementStatistiques()
            AjouterCote(fact)
        End Sub

        Private Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>Ajoute la facture <paramref name="fact"/> au regroupement : ses articles s'ajoutent aux siens.</summary>
        Public Shared Operator +(regroupement As FactureRegroupementMuse, fact As Facture) As FactureRegroupementMuse
            ArgumentNullException.ThrowIfNull(regroupement, NameOf(regroupement))
            ArgumentNullException.ThrowIfNull(fact, NameOf(fact))
            If Not regroupement.Cotes.Contains(fact) Then
                regroupement.AjouterCote(fact)
                For Each art As Article In fact.Articles
                    regroupement.Articles.Add(art)
                Next
                regroupement.RecalculTotaux()
            End If
            Return regroupement
        End Operator

    End Class

End Namespace
