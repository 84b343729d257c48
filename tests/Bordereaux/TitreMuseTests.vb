Imports GallaTor.Objets.References
Imports GallaTor.TimeDateHelpers
Imports Lordaren.Facturation.Objets
Imports Xunit

Namespace Bordereaux

    ''' <summary>Muse titles, their refresh from Muse accounting, their SEPA record and the payment status.</summary>
    Public Class TitreMuseTests
        Inherits BordereauxTestBase

        ''' <summary>
        ''' The receipt title Muse issued for the farm (Muse tiers M/OCT002) with the number <paramref name="numTitre"/> in the
        ''' accounting 067 (Muse establishment and accounting of muse.comptabilite), and its sale piece 12 paid by direct debit from the RIB 3 (mandate RUM-OCT002-3).
        ''' </summary>
        Friend Shared Sub TitreDansMuse(dtTitre As DateOnly, numTitre As Integer, montantHt As Decimal, montantTtc As Decimal)
            Sql("INSERT INTO muse.liquidation (coetab, cocomp, tyliqu, exerci, joliqu, nuliqu, numand, nutitr, dtliqu, natier, cotier, nufact, " &
                "mtht, mtttc, lettra, nupiec) SELECT c.coetab, c.cocomp, 'TR', $1, 'VT', $2, $3, $4, $5, 'M', 'OCT002', $6, $7, $8, NULL, 12 " &
                "FROM muse.comptabilite c WHERE c.cdcomptabilite = 'CAB'",
                dtTitre.Year, "L" & numTitre, CStr(numTitre), numTitre, dtTitre.ToDateTime(TimeOnly.MinValue), "F-" & numTitre, montantHt, montantTtc)
            Sql("INSERT INTO muse.piece_vente (coetab, cocomp, exerci, nupiec, dtpiec, natier, cotier, nurib) SELECT c.coetab, c.cocomp, $1, 12, $2, 'M', " &
                "'OCT002', 3 FROM muse.comptabilite c WHERE c.cdcomptabilite = 'CAB'",
                dtTitre.Year, dtTitre.ToDateTime(TimeOnly.MinValue))
            Sql("INSERT INTO muse.rib (coetab, natier, cotier, nurib, tyrib, iban, bic, libban, rum) VALUES " &
                "('067', 'M', 'OCT002', 3, 'PR', 'FR7612345000010000000000193', 'BILLFRPPXXX', 'Banque de l''Ill', 'RUM-OCT002-3')")
        End Sub

        <Fact>
        Public Sub Title_CreatedWithTwoInvoices_IsRefreshedFromMuse_AndItsPaymentStatusMarksTheInvoicesPaid()
            Dim f1 = FactureEnregistree(2, 0)       ' 24.00 TTC
            Dim f2 = FactureEnregistree(1, 4)       ' 12.00 + 12.66 TTC
            Dim dtTitre = DateOnlyHelper.Now.AddDays(-5)
            Dim titre As New TitreMuse(ComptaCab, FacturePaiementMuse.Load(f1.IdFacture), dtTitre, 701)
            titre.AjouterFacture(FacturePaiementMuse.Load(f2.IdFacture))
            Assert.Equal(48.66D, titre.TotalTtc)
            Assert.Equal(42D, titre.TotalHT)
            Assert.Equal(IndicateurSynchroTitreMuse.NonSynchronise, titre.IndicateurSynchroMuse)
            AssertSaved(titre.SaveToDatabase())
            Assert.Equal(2L, CLng(Sql("SELECT count(*) FROM dbo.fac_facture WHERE cdmusetitre = $1", titre.IdMuseTitre)))

            ' Looked up by id and by number; the number is taken in its accounting and year.
            Dim relu = TitreMuse.Load(titre.IdMuseTitre)
            Assert.Equal(2, relu.Factures.Count)
            Assert.Equal(48.66D, relu.TotalTtc)
            Assert.True(relu.TitreRecent)
            Assert.True(relu.EstUtilise)
            Assert.Equal(titre.IdMuseTitre, TitreMuse.Load(ComptaCab, New Annee(dtTitre), 701).IdMuseTitre)
            Assert.True(TitreMuse.NumTitreExists(ComptaCab, New Annee(dtTitre), 701, 0))
            Assert.False(TitreMuse.NumTitreExists(ComptaCab, New Annee(dtTitre), 701, titre.IdMuseTitre))
            Assert.True(Facture.TitreExists(Facture.Load(f1.IdFacture)))
            Assert.Equal(0, TitreMuse.GetCountPaiements(relu, "MUSE"))

            ' Muse has issued it (2 cents more than the invoices: within the accepted gap).
            TitreDansMuse(dtTitre, 701, 42D, 48.68D)
            relu.LoadFromMuse()
            Assert.Equal(IndicateurSynchroTitreMuse.SynchroOk, relu.IndicateurSynchroMuse)
            Assert.Equal("F-701", relu.NumeroFacture)
            Assert.Equal("OCT002", relu.CodeTiers)
            Assert.Equal(48.68D, relu.MontantTTC)
            ' A recent title owes its whole Muse amount.
            Assert.Equal(48.68D, relu.ResteAPayer)
            ' An F title takes no SEPA record.
            Assert.Null(relu.Sepa)
            AssertSaved(relu.SaveToDatabase())
            Dim parCle = TitreMuse.Load(relu.IdentifiantTitre)
            Assert.Equal(titre.IdMuseTitre, parCle.IdMuseTitre)
            Assert.Equal("701", parCle.IdentifiantTitre.NumeroMandat)

            ' No balance line in Muse: the invoices are paid through the title.
            relu.DeterminerAction()
            Assert.Equal(ActionTitreMuse.MettrePaye, relu.CodeAction)
            Assert.True(relu.AppliquerAction())
            AssertSaved(relu.SaveToDatabase())
            Assert.Equal(2, TitreMuse.GetCountPaiements(relu, "MUSE"))
            For Each f In {f1, f2}
                Dim lue = Facture.Load(f.IdFacture)
                Assert.Equal(0D, lue.RestePayer)
                Assert.Equal("T", CStr(Sql("SELECT cdtypepaiement FROM dbo.fac_paiement WHERE cdfacture = $1 AND origine = 'MUSE'", f.IdFacture)))
            Next
            ' Paid, the title has nothing more to do.
            Dim apres = TitreMuse.Load(titre.IdMuseTitre)
            apres.DeterminerAction()
            Assert.Equal(ActionTitreMuse.RienFaire, apres.CodeAction)
        End Sub

        <Fact>
        Public Sub Title_GapWithMuse_GoesInWholeCentsToTheNonAtmInvoices()
            ' One cent over two invoices (24.00 and 12.00 TTC) goes whole to the first, which owes it.
            Dim f1 = FactureEnregistree(2, 0)
            Dim f2 = FactureEnregistree(1, 0)
            Dim dtTitre = DateOnlyHelper.Now.AddDays(-5)
            Dim titre As New TitreMuse(ComptaCab, FacturePaiementMuse.Load(f1.IdFacture), dtTitre, 706)
            titre.AjouterFacture(FacturePaiementMuse.Load(f2.IdFacture))
            AssertSaved(titre.SaveToDatabase())
            TitreDansMuse(dtTitre, 706, 30D, 36.01D)
            titre.LoadFromMuse()
            Assert.Equal({24.01D, 12D}, titre.Factures.Select(Function(f) f.RestePayer))

            ' Invoices of an ATM organisation take no share.
            Sql("UPDATE dbo.fac_facture SET cdorganisme = 'ATMRU' WHERE idfacture IN ($1, $2)", f1.IdFacture, f2.IdFacture)
            titre = TitreMuse.Load(titre.IdMuseTitre)
            titre.LoadFromMuse()
            Assert.Equal(36D, titre.TotalTtc)

            ' A lone invoice takes the whole gap; its payment short of the total by the gap is raised to the total and
            ' the invoice owes nothing.
            Dim seule = FactureEnregistree(2, 0)
            PaiementValide(seule, 23.99D, Date.Today.AddDays(-1))
            Dim titreSeul As New TitreMuse(ComptaCab, FacturePaiementMuse.Load(seule.IdFacture), dtTitre, 707)
            AssertSaved(titreSeul.SaveToDatabase())
            Sql("INSERT INTO muse.liquidation (coetab, cocomp, tyliqu, exerci, joliqu, nuliqu, numand, nutitr, dtliqu, natier, cotier, nufact, mtht, mtttc, nupiec) " &
                "VALUES ('067', '01', 'TR', $1, 'VT', 'L707', '707', 707, $2, 'M', 'OCT002', 'F-707', 20, 24.01, 12)", dtTitre.Year, dtTitre.ToDateTime(TimeOnly.MinValue))
            titreSeul.LoadFromMuse()
            Assert.Equal(24D, titreSeul.Factures(0).Paiements(0).MontantPaye)
            Assert.Equal(0D, titreSeul.Factures(0).RestePayer)
        End Sub

        <Fact>
        Public Sub DirectDebitTitle_RefreshedFromMuse_KeepsItsSepaMandate()
            Dim fact = FactureEnregistree(1, 0, "P")
            Dim dtTitre = DateOnlyHelper.Now.AddDays(-3)
            Dim titre As New TitreMuse(ComptaCab, FacturePaiementMuse.Load(fact.IdFacture), dtTitre, 702)
            AssertSaved(titre.SaveToDatabase())
            TitreDansMuse(dtTitre, 702, 10D, 12D)

            Dim relu = TitreMuse.Load(titre.IdMuseTitre)
            relu.LoadFromMuse()
            Assert.NotNull(relu.Sepa)
            Assert.Equal("RUM-OCT002-3", relu.Sepa.ReferenceUniqueMandat)
            AssertSaved(relu.SaveToDatabase())
            Assert.Equal("FR7612345000010000000000193", CStr(Sql("SELECT iban FROM dbo.fac_muse_sepa WHERE cdmusetitre = $1", titre.IdMuseTitre)))

            Dim sepa = SepaMuse.Load(TitreMuse.Load(titre.IdMuseTitre))
            Assert.Equal("BILLFRPPXXX", sepa.Bic)
            Assert.Equal(3, sepa.NumeroRibMuse)
            Assert.Equal("Banque de l'Ill", sepa.NomBanque)
            Assert.Equal(titre.IdMuseTitre, SepaMuse.LoadFirst("RUM-OCT002-3").CodeMuseTitre)
            Assert.Single(SepaMuseCollection.Load("RUM-OCT002-3"))
            Assert.Empty(SepaMuseCollection.Load("RUM-AUTRE"))

            ' A mandate without its unique reference (RUM) is not kept.
            sepa.ReferenceUniqueMandat = String.Empty
            Assert.False(sepa.SaveToDatabase())
            AssertMessage("RUM")

            ' A direct-debit title older than two months takes no SEPA data from Muse.
            Dim ancienne = FactureEnregistree(2, 0, "P")
            Dim dtAncien = DateOnlyHelper.Now.AddMonths(-3)
            Dim titreAncien As New TitreMuse(ComptaCab, FacturePaiementMuse.Load(ancienne.IdFacture), dtAncien, 705)
            AssertSaved(titreAncien.SaveToDatabase())
            Sql("INSERT INTO muse.liquidation (coetab, cocomp, tyliqu, exerci, joliqu, nuliqu, numand, nutitr, dtliqu, natier, cotier, nufact, mtht, mtttc, nupiec) " &
                "VALUES ('067', '01', 'TR', $1, 'VT', 'L705', '705', 705, $2, 'M', 'OCT002', 'F-705', 20, 24, 12)", dtAncien.Year, dtAncien.ToDateTime(TimeOnly.MinValue))
            titreAncien = TitreMuse.Load(titreAncien.IdMuseTitre)
            titreAncien.LoadFromMuse()
            Assert.Equal("F-705", titreAncien.NumeroFacture)
            Assert.Null(titreAncien.Sepa)
        End Sub

        <Fact>
        Public Sub Title_Rules_RefuseADuplicateNumber_AnInvoiceOfAnotherType_AndTheDeletionOfAUsedTitle()
            Dim f1 = FactureEnregistree(2, 0)
            Dim dtTitre = New DateOnly(2026, 6, 1)
            Dim titre As New TitreMuse(ComptaCab, FacturePaiementMuse.Load(f1.IdFacture), dtTitre, 703)
            AssertSaved(titre.SaveToDatabase())

            ' The same number again in the same accounting and year.
            Dim f2 = FactureEnregistree(1, 0)
            Dim doublon As New TitreMuse(ComptaCab, FacturePaiementMuse.Load(f2.IdFacture), dtTitre, 703)
            Assert.False(doublon.SaveToDatabase())
            AssertMessage("Il existe d")

            ' An invoice already under a title, or of another type.
            Dim relu = TitreMuse.Load(titre.IdMuseTitre)
            relu.AjouterFacture(FacturePaiementMuse.Load(f1.IdFacture))
            AssertMessage("est d")
            Assert.Equal(1, relu.Factures.Count)
            Dim fP = FactureEnregistree(1, 0, "P")
            Assert.Throws(Of InvalidOperationException)(Sub() relu.AjouterFacture(FacturePaiementMuse.Load(fP.IdFacture)))

            ' A title holding invoices cannot be deleted; taking out its last invoice deletes it.
            Assert.False(relu.Delete())
            relu = TitreMuse.Load(titre.IdMuseTitre)
            relu.RetirerFacture(relu.Factures(0))
            AssertSaved(relu.SaveToDatabase())
            Assert.Null(TitreMuse.Load(titre.IdMuseTitre))
            Assert.True(Sql("SELECT cdmusetitre FROM dbo.fac_facture WHERE idfacture = $1", f1.IdFacture) Is DBNull.Value)
        End Sub

    End Class

End Namespace
