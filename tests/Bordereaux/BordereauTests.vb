Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets
Imports Xunit

Namespace Bordereaux

    ''' <summary>Payment bordereaux, what they hold and their totals.</summary>
    Public Class BordereauTests
        Inherits BordereauxTestBase

        ''' <summary>
        ''' Three validated payments on two invoices make one bordereau, numbered first for 2026;
        ''' its payments then leave the candidates, and its contents, totals and title state are
        ''' read back.
        ''' </summary>
        <Fact>
        Public Sub Bordereau_TakesTheValidatedPayments_IsNumbered_AndGivesItsInvoicesPaymentsAndTotals()
            Dim c1 = CotisationEnregistree(2, 0)       ' 2 tags: 24.00 TTC
            Dim c2 = CotisationEnregistree(1, 0)       ' 1 tag: 12.00 TTC
            PaiementValide(c1.Facture, 24D, New Date(2026, 4, 1))
            PaiementValide(c2.Facture, 10D, New Date(2026, 4, 2))
            ' The second invoice is paid in two parts, 10 + 2 = 12.
            PaiementValide(c2.Facture, 2D, New Date(2026, 4, 3))

            Dim typCot = TypeCotisation.GetTypeCotisation(1)
            Dim bord As New Bordereau(typCot, "C", New Annee(2026))
            ' Counted before any save, from the candidate payments: 3 payments, 2 invoices, 24 +
            ' 10 + 2 = 36.
            Assert.Equal(3, bord.NombrePaiements)
            Assert.Equal(2, bord.NombreFactures)
            Assert.Equal(36D, bord.MontantTotal)
            Assert.True(bord.SaveToDatabase())
            Assert.Equal(1S, bord.NumeroOrdre)
            Assert.Equal("BO001-CAB26", bord.LibelleNumeroBordereauComplet)
            ' The save writes the bordereau's id on each of the three payments.
            Assert.Equal(3L, CLng(Sql("SELECT count(*) FROM dbo.fac_paiement WHERE cdbordereau = $1", bord.IdBordereau)))
            ' Its payments are no longer candidates for another bordereau.
            Assert.Equal(0, PaiementCollection.Load("C", typCot).Count)

            ' A second bordereau of the year takes the next number.
            Dim c3 = CotisationEnregistree(1, 0)
            PaiementValide(c3.Facture, 12D, New Date(2026, 4, 5))
            Dim bord2 As New Bordereau(typCot, "C", New Annee(2026))
            Assert.True(bord2.SaveToDatabase())
            ' A new 12 € payment makes the second bordereau of the year, number 2.
            Assert.Equal(2S, bord2.NumeroOrdre)

            ' What the bordereau holds, read back.
            Dim relu = Bordereau.Load(bord.IdBordereau)
            Assert.Equal(3, PaiementCollection.Load(relu).Count)
            ' Ids are sorted before comparing, so the order in which they load does not matter.
            Assert.Equal({c1.Facture.IdFacture, c2.Facture.IdFacture}, FactureCollection.Load(relu).Select(Function(f) f.IdFacture).OrderBy(Function(i) i).ToArray())
            Assert.Equal({c1.IdComplementCotisation, c2.IdComplementCotisation}, CotisationCollection.Load(relu).Select(Function(c) c.IdComplementCotisation).OrderBy(Function(i) i).ToArray())
            Assert.Equal(36D, relu.MontantTotal)
            Assert.Equal(36D, relu.TotalTtc)
            ' Three tags at 10 € HT give 30 HT, and at 20 % VAT 36 TTC.
            Assert.Equal(30D, relu.TotalHT)
            Assert.Equal(typCot.IdTypeCotisation, relu.TypeCotisation.IdTypeCotisation)

            ' The bordereaux of the year with their cached totals.
            Dim col = BordereauCollection.Load(New Annee(2026), Orga, True)
            Assert.Equal(2, col.Count)
            ' 48 = 36 + 12 and 4 = 3 + 1 across the two bordereaux.
            Assert.Equal(48D, col.SommeTotale)
            Assert.Equal(4, col.NombreTotalPaiements)
            Assert.Equal(2, BordereauCollection.Load(False).Count)

            ' The bovine contribution invoices of 2026 paid through a bordereau in April.
            Dim bovins = RefFacturationDiversCollection.Load("COTESP").First(Function(r) r.ValRef = "BO")
            ' The payments of c1, c2 and c3 were all validated between 1 and 5 April, so all three
            ' invoices come back and May has none.
            Dim payees = FactureCollection.LoadCotisationsPayeBordereauPeriode(New Annee(2026), Orga, bovins, New Date(2026, 4, 1), New Date(2026, 4, 30))
            Assert.Equal(3, payees.Count)
            Assert.Empty(FactureCollection.LoadCotisationsPayeBordereauPeriode(New Annee(2026), Orga, bovins, New Date(2026, 5, 1), New Date(2026, 5, 31)))

            ' Bordereaux whose invoices all hold a Muse title: none until the titles are entered.
            Assert.Empty(BordereauCollection.LoadTitresCompletes(New Annee(2026), ComptaCab, False, False))
            For Each c In {c1, c2}
                ' 900 plus the contribution id gives each invoice its own title number; c3, in the
                ' second bordereau, gets no title, so only the first one is complete.
                MettreSousTitre(c.Facture, 900 + c.IdComplementCotisation)
            Next
            Assert.Equal({bord.IdBordereau}, BordereauCollection.LoadTitresCompletes(New Annee(2026), ComptaCab, False, False).Select(Function(b) b.IdBordereau).ToArray())
            ' With the Muse invoice number required, they wait for Muse.
            Assert.Empty(BordereauCollection.LoadTitresCompletes(New Annee(2026), ComptaCab, True, False))
        End Sub

        ''' <summary>
        ''' A validated bordereau refuses changes until its validation is removed; deleting it then
        ''' sends its payment back to the candidates.
        ''' </summary>
        <Fact>
        Public Sub Bordereau_Validation_LocksIt_AndAnUnvalidatedOneIsDeletedReleasingItsPayments()
            Dim c1 = CotisationEnregistree(2, 0)
            ' The payment is kept so that its bordereau column can be checked after the delete.
            Dim p = PaiementValide(c1.Facture, 24D, New Date(2026, 4, 1))
            Dim typCot = TypeCotisation.GetTypeCotisation(1)

            ' Without a payment there is nothing to put in a bordereau.
            Dim vide As New Bordereau(typCot, "P", New Annee(2026))
            ' The only payment was saved with code "C", so code "P" finds none and the save is
            ' refused.
            Assert.False(vide.SaveToDatabase())
            AssertMessage("au moins un paiement")

            Dim bord As New Bordereau(typCot, "C", New Annee(2026))
            Assert.True(bord.SaveToDatabase())
            Assert.True(bord.ValiderBordereau())
            Dim relu = Bordereau.Load(bord.IdBordereau)
            Assert.True(relu.HasValidation)
            ' Taking out a payment and deleting are both refused while the validation stands.
            Assert.False(relu.RetirerPaiement(relu.Paiements(0)))
            AssertMessage("est valid")
            Assert.False(relu.Delete())
            AssertMessage("est valid")

            Assert.True(relu.OterValidationBordereau())
            ' Removing the validation is stored, as the reload shows.
            Assert.False(Bordereau.Load(bord.IdBordereau).HasValidation)
            Assert.True(relu.Delete())
            Assert.True(relu.SaveToDatabase())
            Assert.Null(Bordereau.Load(bord.IdBordereau))
            ' Deleting the bordereau clears the payment's bordereau column, and the payment is a
            ' candidate once more.
            Assert.True(Sql("SELECT cdbordereau FROM dbo.fac_paiement WHERE idpaiement = $1", p.IdPaiement) Is DBNull.Value)
            Assert.Equal(1, PaiementCollection.Load("C", typCot).Count)
        End Sub

    End Class

End Namespace
