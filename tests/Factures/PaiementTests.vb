Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets
Imports Xunit

Namespace Factures

    ''' <summary>Payments and reductions of an invoice, and the account state of its tiers.</summary>
    Public Class PaiementTests
        Inherits FactureTestBase

        ''' <summary>An invoice of 36.66 € (2 tags and 4 CVO), saved and put into billing.</summary>
        Private Shared Function FactureEnFacturation(tiers As Lordaren.InterServices.Objets.IdentifiantTiers) As Facture
            Dim fact = NouvelleFacture(tiers, "F", 2, 4)
            ' Billing is put in place before the first save, so the invoice reaches the database
            ' already billed, with a 10 April limit.
            Assert.True(fact.MettreFacturation(New DateOnly(2026, 3, 10), New DateOnly(2026, 4, 10), Nothing))
            Assert.True(fact.SaveToDatabase())
            Return fact
        End Function

        ''' <summary>
        ''' Every payment built here is dated 20 March, has type C and origin SERV, and carries a
        ''' cheque detail. Only the amount varies, and the validation test blanks one field at a
        ''' time from this base.
        ''' </summary>
        Private Shared Function NouveauPaiement(fact As Facture, montant As Decimal) As Paiement
            Return New Paiement With {.CodeFacture = fact.IdFacture, .DatePaiement = New DateOnly(2026, 3, 20), .MontantPaye = montant,
                                      .CodeTypePaiement = "C", .Detail = "Chèque 123", .Origine = "SERV"}
        End Function

        <Fact>
        Public Sub Payment_ChangesStatusAndBalance_AndLoadsBack()
            Dim fact = FactureEnFacturation(TiersGaec)
            Dim statutImpaye = fact.Statut
            ' Billed and unpaid, the invoice is expected to be in EtatFacture.Attente.
            Assert.Equal(EtatFacture.Attente, fact.Etat)

            ' The payment goes in through the invoice's Paiements and is written by the invoice's
            ' save. TotalPaye becomes 20 and RestePayer 36.66 - 20 = 16.66.
            fact.Paiements.Add(NouveauPaiement(fact, 20D))
            Assert.True(fact.SaveToDatabase())
            Assert.Equal(20D, fact.TotalPaye)
            Assert.Equal(16.66D, fact.RestePayer)

            ' A single partial payment gives status PP. The reload keeps that status, along with
            ' the payment count and the last payment date.
            Assert.Equal("PP", fact.Statut)
            Dim relue = Facture.Load(fact.IdFacture)
            Assert.Equal(16.66D, relue.RestePayer)
            Assert.Equal("PP", relue.Statut)
            Assert.Equal(1, relue.NombrePaiements)
            Assert.Equal(New DateOnly(2026, 3, 20), relue.DerniereDatePaiement)
            ' The collection and Paiement.Load read back the same stored payment, detail included.
            Dim paie = Assert.Single(PaiementCollection.Load(relue))
            Assert.Equal(20D, Paiement.Load(paie.IdPaiement).MontantPaye)
            Assert.Equal("Chèque 123", paie.Detail)

            ' A second payment settles it: with more than one payment the status is the default "AT".
            relue.Paiements.Add(NouveauPaiement(relue, 16.66D))
            ' 16.66 is exactly the balance left, so RestePayer reaches 0 in memory and resteapayer
            ' reaches 0 in the row.
            Assert.True(relue.SaveToDatabase())
            Assert.Equal(0D, relue.RestePayer)
            Assert.Equal("AT", relue.Statut)
            Assert.Equal(0D, CDec(Sql("SELECT resteapayer FROM dbo.fac_facture WHERE idfacture = $1", fact.IdFacture)))
            Assert.Equal(2, PaiementCollection.Load(relue).Count)

            ' One payment of the whole amount: paid.
            Dim autre = FactureEnFacturation(TiersEarl)
            ' A single payment of the full 36.66 gives Etat Paye and the stored statut PA, unlike
            ' the two-payment case above.
            autre.Paiements.Add(NouveauPaiement(autre, 36.66D))
            Assert.True(autre.SaveToDatabase())
            Assert.Equal(EtatFacture.Paye, autre.Etat)
            Assert.Equal("PA", CStr(Sql("SELECT statut FROM dbo.fac_facture WHERE idfacture = $1", autre.IdFacture)))
        End Sub

        <Fact>
        Public Sub Payment_Validation_RefusesMissingOrZeroValues_AndAnOverpayment()
            Dim fact = FactureEnFacturation(TiersGaec)
            ' Each payment here is saved on its own and must be refused: amount 0, no origin, no
            ' payment type, and invoice code 0. The final count proves none of them reached
            ' fac_paiement.
            Dim sansMontant = NouveauPaiement(fact, 0D)
            Assert.False(sansMontant.SaveToDatabase())
            Dim sansOrigine = NouveauPaiement(fact, 5D) : sansOrigine.Origine = Nothing
            Assert.False(sansOrigine.SaveToDatabase())
            Dim sansType = NouveauPaiement(fact, 5D) : sansType.CodeTypePaiement = Nothing
            Assert.False(sansType.SaveToDatabase())
            Dim sansFacture = NouveauPaiement(fact, 5D) : sansFacture.CodeFacture = 0
            Assert.False(sansFacture.SaveToDatabase())
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_paiement")))

            ' More than the invoice total: the invoice refuses to be saved.
            fact.Paiements.Add(NouveauPaiement(fact, 50D))
            ' 50 exceeds the 36.66 total, so the invoice save returns False.
            Assert.False(fact.SaveToDatabase())
        End Sub

        <Fact>
        Public Sub Reduction_AddedToAStoredInvoice_LowersTheTotalAndBalance_AndLoadsBack()
            ' The invoice is reloaded from the database before the reduction is added, so the
            ' reduction joins a stored invoice.
            Dim fact = Facture.Load(FactureEnFacturation(TiersGaec).IdFacture)
            Dim dimi As New Diminution With {.CodeFacture = fact.IdFacture, .Commentaire = "Geste commercial"}
            ' The reduction amount is built from its HT. AppliqueTva(0.2) on 10 HT gives 2 of VAT
            ' and 12 TTC, which MajDiminution hands to the reduction.
            Dim mt As New Montant With {.HT = 10D}
            mt.AppliqueTva(0.2D)
            dimi.MajDiminution(mt)
            fact.Diminutions.Add(dimi)
            Assert.True(fact.SaveToDatabase())
            ' The 12 TTC comes off both the balance and the stored total: 36.66 - 12 = 24.66. So
            ' totalttc holds the amount after reduction.
            Assert.Equal(12D, fact.Diminution.Ttc)
            Assert.Equal(24.66D, fact.RestePayer)
            Assert.Equal(24.66D, CDec(Sql("SELECT totalttc FROM dbo.fac_facture WHERE idfacture = $1", fact.IdFacture)))

            Dim relue = Facture.Load(fact.IdFacture)
            Assert.Equal(24.66D, relue.RestePayer)
            ' The reduction loads back both through the collection and alone by its id, with its
            ' comment.
            Dim lue = Assert.Single(DiminutionCollection.Load(relue))
            Assert.Equal(12D, Diminution.Load(lue.IdDiminution).Total.Ttc)
            Assert.Equal("Geste commercial", lue.Commentaire)
        End Sub

        <Fact>
        Public Sub AccountState_OfATiers_CountsItsInvoicesByState()
            ' Three GAEC invoices are set up in three states: one paid in full, one paid 6.66 of
            ' 36.66, and one of a single tag (12 TTC) that is cancelled. One EARL invoice is
            ' added, which the GAEC lists must leave out.
            Dim payee = FactureEnFacturation(TiersGaec)
            payee.Paiements.Add(NouveauPaiement(payee, 36.66D))
            Assert.True(payee.SaveToDatabase())
            Dim partielle = FactureEnFacturation(TiersGaec)
            partielle.Paiements.Add(NouveauPaiement(partielle, 6.66D))
            Assert.True(partielle.SaveToDatabase())
            ' This invoice is saved once before cancelling, so the cancel reaches an invoice that
            ' is already stored.
            Dim annulee = NouvelleFacture(TiersGaec, "F", 1, 0)
            Assert.True(annulee.SaveToDatabase())
            annulee.Annule = True
            Assert.True(annulee.SaveToDatabase())
            Dim autreTiers = FactureEnFacturation(TiersEarl)

            ' The per-tiers view holds only the GAEC's three invoices. VisuFacture.Load by id, and
            ' by order number, year and organisation, finds the same invoices.
            Dim visu = VisuFactureCollection.Load(TiersGaec)
            Assert.Equal(3, visu.Count)
            Assert.Equal(payee.IdFacture, VisuFacture.Load(payee.IdFacture).IdFacture)
            Assert.Equal(partielle.IdFacture, VisuFacture.Load(partielle.NumeroOrdre, "26", Orga).IdFacture)

            Dim etat = visu.EtatCompte(Orga.IdOrganisme)
            Assert.Equal(1, etat.NombreFacturePaye)
            Assert.Equal(1, etat.NombreFactureAnnule)
            ' The organisation is an EDE: without a title or an Octagri order an invoice is never overdue, so the
            ' partly paid one still waits (for its whole amount).
            Assert.Equal(1, etat.NombreFactureAttente)
            Assert.Equal(36.66D, etat.SommeAttente)
            ' SommePaye is 36.66, the fully paid invoice only; the 6.66 paid on the waiting
            ' invoice is not added. SommeAnnule is the cancelled invoice's 12 TTC.
            Assert.Equal(36.66D, etat.SommePaye)
            Assert.Equal(12D, etat.SommeAnnule)
            Assert.Equal(3, etat.NombreFactureTotal)

            ' ToFactures(False) turns the view rows into full invoices, and their own EtatCompte
            ' must agree on SommePaye.
            Dim factures = visu.ToFactures(False)
            Assert.Equal(3, factures.Count)
            Assert.Equal(etat.SommePaye, factures.EtatCompte(Orga.IdOrganisme).SommePaye)
        End Sub

    End Class

End Namespace
