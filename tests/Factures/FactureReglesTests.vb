Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets
Imports Xunit

Namespace Factures

    ''' <summary>
    ''' Invoice jobs that rest on other records: direct-debit membership, payment lots and the
    ''' reductions and payments of a period for a CVO recall.
    ''' </summary>
    Public Class FactureReglesTests
        Inherits FactureTestBase

        <Fact>
        Public Sub DirectDebitMembership_SwitchesTheInvoiceTypeAndSavesIt()
            Dim fact = NouvelleFacture(TiersGaec, "F", 2, 0)
            ' The invoice is saved first so its id exists for the SQL reads that check the stored
            ' type.
            Assert.True(fact.SaveToDatabase())
            ' No membership: a plain invoice stays as it is.
            Assert.False(fact.DeterminerPrelevementAuto())

            Sql("INSERT INTO dbo.fac_adh_prel_auto (typetiers, numerotiers, numdetenteur, cdorganisme, cdcatprest, dtdebutautorisation, dtfinautorisation, iban, bic) " &
                "VALUES (2, '67123001', 'FR67001', 'CA67', 'IDEN', '2020-01-01', NULL, 'FR7600000000000000000000000', 'BILLFRPP')")
            ' Returns True when it switches the type, and the switch is written to the database at
            ' once. A second call with nothing to change returns False.
            Assert.True(fact.DeterminerPrelevementAuto())
            Assert.Equal("P", fact.TypeFacture)
            Assert.Equal("P", CStr(Sql("SELECT typefacture FROM dbo.fac_facture WHERE idfacture = $1", fact.IdFacture)))
            Assert.False(fact.DeterminerPrelevementAuto())

            ' Membership ended before the invoice's value date: back to a plain invoice.
            Sql("UPDATE dbo.fac_adh_prel_auto SET dtfinautorisation = '2025-12-31'")
            ' Moving the membership end before the invoice's value date makes the call switch
            ' back, returning True and storing "F" again.
            Assert.True(fact.DeterminerPrelevementAuto())
            Assert.Equal("F", CStr(Sql("SELECT typefacture FROM dbo.fac_facture WHERE idfacture = $1", fact.IdFacture)))

            ' A receipt is never switched.
            Sql("UPDATE dbo.fac_adh_prel_auto SET dtfinautorisation = NULL")
            Dim recu = NouvelleFacture(TiersGaec, "R", 1, 0)
            ' Even with an open-ended membership, the receipt is not switched.
            Assert.False(recu.DeterminerPrelevementAuto())
        End Sub

        <Fact>
        Public Sub PaymentLot_TakesReceiptsOnly_InDistinctOrder()
            Dim lot As New LotPaiements With {.Organisme = Orga, .Annee = New Annee(2026), .DateCreation = New DateOnly(2026, 3, 1), .Libelle = "Lot de mars"}
            ' The lot is saved before anything is attached, so it has an id that the receipts can
            ' refer to.
            Assert.True(lot.SaveToDatabase())
            Dim recu = NouvelleFacture(TiersGaec, "R", 1, 0) : Assert.True(recu.SaveToDatabase())
            ' Attaching with order 1 only changes the receipt in memory. Saving it is what makes
            ' FactureCollection.Load(lot) find it.
            Assert.True(recu.RattacherLotPaiements(lot, 1S))
            Assert.True(recu.SaveToDatabase())
            Assert.Equal(recu.IdFacture, Assert.Single(FactureCollection.Load(lot)).IdFacture)
            ' A receipt in a lot cannot be deleted.
            Assert.False(Facture.Load(recu.IdFacture).Delete())

            Dim autre = NouvelleFacture(TiersEarl, "R", 1, 0) : Assert.True(autre.SaveToDatabase())
            Assert.True(autre.RattacherLotPaiements(lot, 1S))
            ' Order 1 already belongs to the saved receipt, so the existence check is True for
            ' "autre". After detaching and reattaching with order 2, the check is False.
            Assert.True(Facture.OrdreDansLotPaiementsExists(autre))
            Assert.True(autre.OterRattachementLotPaiements())
            Assert.True(autre.RattacherLotPaiements(lot, 2S))
            Assert.False(Facture.OrdreDansLotPaiementsExists(autre))

            ' Only receipts, with articles, not cancelled.
            Dim fact = NouvelleFacture(TiersGaec, "F", 1, 0)
            Assert.False(fact.RattacherLotPaiements(lot, 3S))
            Dim vide = NouvelleFacture(TiersGaec, "R", 0, 0)
            ' The refusals cover a type F invoice and a receipt with no articles.
            Assert.False(vide.RattacherLotPaiements(lot, 3S))

            Dim relu = Facture.Load(recu.IdFacture)
            ' Detaching the reloaded receipt and saving it empties the lot, which reverses the
            ' first attachment.
            Assert.True(relu.OterRattachementLotPaiements())
            Assert.True(relu.SaveToDatabase())
            Assert.Empty(FactureCollection.Load(lot))
        End Sub

        <Fact>
        Public Sub ReductionsOfAPeriod_ForACvoRecall_OfAnInvoiceOrOfAGroupOfInvoices()
            Dim f1 = NouvelleFacture(TiersGaec, "F", 0, 4)
            Dim d1 As New Diminution With {.Commentaire = "CVO non due"}
            ' Each invoice has no plain units, only CVO: 4 on f1 and 2 on f2. A reduction is built
            ' from that CVO, and RecalculTotaux runs before the save so the stored totals include
            ' it.
            d1.MajDiminution(f1.CvoBovin)
            f1.Diminutions.Add(d1)
            f1.RecalculTotaux()
            Assert.True(f1.SaveToDatabase())
            Dim f2 = NouvelleFacture(TiersGaec, "F", 0, 2)
            Dim d2 As New Diminution With {.Commentaire = "CVO non due"}
            d2.MajDiminution(f2.CvoBovin)
            f2.Diminutions.Add(d2)
            f2.RecalculTotaux()
            Assert.True(f2.SaveToDatabase())
            f1 = Facture.Load(f1.IdFacture)
            f2 = Facture.Load(f2.IdFacture)
            Assert.Equal(4D, f1.Diminutions(0).NombreUbe)

            ' The invoices' value date is 2 March 2026.
            Dim mars = f1.GetPaiementDiminutionPeriode(New Date(2026, 3, 1), New Date(2026, 3, 31), Nothing).ToList()
            ' The March reduction of f1 is 4 CVO at 3 HT, which is 12 HT. At 1.055 that gives
            ' 12.66 TTC, and nothing falls in April.
            Assert.Equal(12.66D, Assert.Single(mars).Total.Ttc)
            Assert.Empty(f1.GetPaiementDiminutionPeriode(New Date(2026, 4, 1), New Date(2026, 4, 30), Nothing))

            ' A group of the two invoices (Muse export of a herd) gives the reductions of both.
            Dim groupe = New FactureRegroupementMuse(f1) + f2
            ' Adding f2 to a group built on f1 yields a consolidated group of 2 articles, one from
            ' each invoice.
            Assert.True(groupe.IsConsolidee)
            Assert.Equal(2, groupe.Articles.Count)
            ' The group is never written over its first invoice.
            Assert.Equal(1, CInt(Sql("SELECT nbarticles FROM dbo.fac_facture WHERE idfacture = $1", f1.IdFacture)))
            Assert.Equal(1L, CLng(Sql("SELECT count(*) FROM dbo.fac_article WHERE cdfacture = $1", f1.IdFacture)))
            ' The group returns the March reductions of both invoices, one each.
            Assert.Equal(2, groupe.GetPaiementDiminutionPeriode(New Date(2026, 3, 1), New Date(2026, 3, 31), Nothing).Count())

            ' A reduction settled by its "Z" payment is no longer available.
            f1.Paiements.Add(New Paiement With {.CodeFacture = f1.IdFacture, .DatePaiement = New DateOnly(2026, 3, 5), .MontantPaye = -12.66D,
                                                .CodeTypePaiement = "Z", .Origine = "MUSE", .EstAutomatique = True})
            ' An automatic "Z" payment of −12.66 matches the reduction's TTC. Once it is saved and
            ' the invoice reloaded, March returns nothing.
            Assert.True(f1.SaveToDatabase())
            Assert.Empty(Facture.Load(f1.IdFacture).GetPaiementDiminutionPeriode(New Date(2026, 3, 1), New Date(2026, 3, 31), Nothing))
        End Sub

        <Fact>
        Public Sub Editions_GiveTheFirstAndLastPrintDates_AndForbidTheDeletion()
            Dim fact = NouvelleFacture(TiersGaec, "F", 1, 0)
            Assert.True(fact.SaveToDatabase())
            ' With no print history, the first print date for model 7 is Date.MinValue rather than
            ' an error.
            Assert.Equal(Date.MinValue, fact.GetDateFirstEdition(CType(7, Lordaren.Facturation.Editions.IdPublipostage)))

            ' The invoice letter (model 7) printed on 5 March, its reminder on 2 April; another model on 1 March.
            Sql("INSERT INTO dbo.fac_edi_modele (idmodele, typedocument, libmodele) VALUES (7, 1, 'Facture'), (8, 1, 'Lettre')")
            ' Model 7 gets one history row linked to the invoice, with follow-up ranks 0 and 1 on
            ' 5 March and 2 April. Those give its first and last print dates.
            Dim idEdit = CInt(Sql("INSERT INTO dbo.fac_edi_histo (cdmodele, typeedition, extlinkid, extlinktype, typetiers, numerotiers, cdannee, cdorganisme) " &
                                  "VALUES (7, 0, $1, 1, 2, '67123001', '26', 'CA67 ') RETURNING idedithisto", fact.IdFacture))
            Sql("INSERT INTO dbo.fac_edi_histo_suivi (cdedithisto, rang, dtheedition) VALUES ($1, 0, '2026-03-05 10:00'), ($1, 1, '2026-04-02 09:00')", idEdit)
            ' The model 8 row printed on 1 March is earlier than either model 7 date. It only
            ' counts when model 8 is passed as well.
            Dim idAutre = CInt(Sql("INSERT INTO dbo.fac_edi_histo (cdmodele, typeedition, extlinkid, extlinktype, typetiers, numerotiers, cdannee, cdorganisme) " &
                                   "VALUES (8, 0, $1, 1, 2, '67123001', '26', 'CA67 ') RETURNING idedithisto", fact.IdFacture))
            Sql("INSERT INTO dbo.fac_edi_histo_suivi (cdedithisto, rang, dtheedition) VALUES ($1, 0, '2026-03-01 08:00')", idAutre)

            Dim relue = Facture.Load(fact.IdFacture)
            Assert.Equal(2, relue.EditHistos.Count)
            Assert.Equal(New Date(2026, 3, 5, 10, 0, 0), relue.GetDateFirstEdition(CType(7, Lordaren.Facturation.Editions.IdPublipostage)))
            Assert.Equal(New Date(2026, 4, 2, 9, 0, 0), relue.GetDateLastEdition(CType(7, Lordaren.Facturation.Editions.IdPublipostage)))
            ' With both models passed, the first print date is the earliest across them, which is
            ' 1 March.
            Assert.Equal(New Date(2026, 3, 1, 8, 0, 0), relue.GetDateFirstEdition(CType(7, Lordaren.Facturation.Editions.IdPublipostage), CType(8, Lordaren.Facturation.Editions.IdPublipostage)))
            ' Delete returns False once print history exists, and the invoice still loads
            ' afterwards.
            Assert.False(relue.Delete())
            Assert.NotNull(Facture.Load(fact.IdFacture))
        End Sub

    End Class

End Namespace
