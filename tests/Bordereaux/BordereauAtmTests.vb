Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets
Imports Xunit

Namespace Bordereaux

    ''' <summary>ATM reversal bordereaux, their yearly lines and the invoices reversed into them.</summary>
    Public Class BordereauAtmTests
        Inherits BordereauxTestBase

        ''' <summary>
        ''' Builds an unsaved ATM bordereau of CA67 for the accounting year 2026, closing its
        ''' account on 31 March 2026; each test saves it itself, so it can first change the closing
        ''' date.
        ''' </summary>
        Private Shared Function NouveauBordereauAtm() As BordereauAtm
            Dim bordAtm As New BordereauAtm()
            bordAtm.Organisme = Orga
            bordAtm.AnneeComptable = New Annee(2026)
            bordAtm.DateClotureCompte = New DateOnly(2026, 3, 31)
            bordAtm.Description = "Reversement CVO 1er trimestre"
            Return bordAtm
        End Function

        ''' <summary>
        ''' Checks the contribution side of what an ATM reversal can take: a billed contribution is
        ''' offered only once its invoice sits under a title of the year.
        ''' </summary>
        <Fact>
        Public Sub ContributionsAvailableForReversal_AreTheContributionsWhoseInvoiceHasATitleOfTheYear()
            ' Twelve tags and the bovine CVO on ten cows, so the contribution has CVO to reverse.
            Dim cotis = CotisationEnregistree(12, 10)
            ' Billed but with no billing request or title yet, the contribution is not offered.
            Assert.Empty(BilanCvoCotisationCollection.LoadDispoForReversementAtm(New Annee(2026), Orga))
            MettreSousTitre(cotis.Facture, 502)
            ' Exactly one record comes back, typed as a contribution and pointing at the
            ' contribution just saved.
            Dim dispo = Assert.Single(BilanCvoCotisationCollection.LoadDispoForReversementAtm(New Annee(2026), Orga))
            Assert.Equal(TypeBilanCvo.Cotisation, dispo.TypePiece)
            Assert.Equal(cotis.IdComplementCotisation, dispo.Cotisation.IdComplementCotisation)
        End Sub

        ''' <summary>
        ''' Follows one invoice into the bordereau, then the yearly line that sums its CVO, the
        ''' deletion of that line and the validation that then locks the bordereau.
        ''' </summary>
        <Fact>
        Public Sub AtmBordereau_WithAYearlyLine_TakesAnInvoiceReversedIntoIt_AndSumsItsCvo()
            Dim bordAtm = NouveauBordereauAtm()
            Assert.True(bordAtm.SaveToDatabase())
            ' The database is laid anew, so the first ATM bordereau of the year is number 1 and
            ' the next one is number 2.
            Assert.Equal(1S, bordAtm.NumeroOrdre)

            ' A paid CVO invoice (4 × 3 € HT) under a title of 2026 is available for a reversal.
            Dim fact = FactureEnregistree(1, 4)
            MettreSousTitre(fact, 501)
            ' 24.66 is the whole TTC: one tag at 10 € HT + 20 % = 12.00 and four CVO units at 3 €
            ' HT + 5.5 % = 12 × 1.055 = 12.66, so nothing remains to pay.
            PaiementValide(fact, 24.66D, New Date(2026, 3, 20))
            Dim dispo = BilanCvoFactureCollection.LoadDispoForReversementAtm(New Annee(2026), Orga)
            ' The array comparison asserts that this invoice is the only one offered.
            Assert.Equal({fact.IdFacture}, dispo.Select(Function(b) b.CodeFacture).ToArray())

            Dim lue = Facture.Load(fact.IdFacture)
            lue.RecalculTotaux()
            Assert.Equal(0D, lue.RestePayer)
            ' ReverserAtm only accepts the invoice in memory; the link shows in the table only
            ' after the save that follows.
            Assert.True(lue.ReverserAtm(bordAtm))
            AssertSaved(lue.SaveToDatabase())
            Assert.Equal(bordAtm.IdBordereauAtm, CInt(Sql("SELECT cdbordereauatm FROM dbo.fac_facture WHERE idfacture = $1", fact.IdFacture)))
            ' Once linked, the invoice leaves the list of what is available.
            Assert.Equal(0, BilanCvoFactureCollection.LoadDispoForReversementAtm(New Annee(2026), Orga).Count)
            ' Reversed once, it cannot go into another ATM bordereau.
            Dim autre = NouveauBordereauAtm()
            Assert.True(autre.SaveToDatabase())
            Assert.Equal(2S, autre.NumeroOrdre)
            ' The invoice is read again, so the refusal comes from the stored link and not from
            ' the object already used.
            Assert.False(Facture.Load(fact.IdFacture).ReverserAtm(autre))
            AssertMessage("autre bordereau de reversement ATM")

            ' The yearly line of 2026 sums the CVO of what the bordereau holds for that year.
            Dim detail As New BordereauAtmDetail(bordAtm, New Annee(2026))
            ' Saving the yearly line computes its CVO summary from what the bordereau holds for
            ' 2026.
            Assert.True(detail.SaveToDatabase())
            Assert.True(BordereauAtmDetail.IdExists(bordAtm, New Annee(2026)))
            ' A line is found by bordereau and year, so 2025 has none.
            Assert.False(BordereauAtmDetail.IdExists(bordAtm, New Annee(2025)))
            ' 12 € HT is the four CVO units at 3 €; the tag's 10 € HT is not CVO and is left out.
            Assert.Equal(12D, detail.CvoTotal.HT)
            ' The line's summary is the row of type 4 whose external code is the line's id.
            Assert.Equal(12D, CDec(Sql("SELECT cvototalht FROM dbo.fac_bilan_cvo WHERE typepiece = 4 AND codeexterne = $1", detail.IdBordereauAtmDetail)))

            Dim relu = BordereauAtm.Load(bordAtm.IdBordereauAtm)
            Assert.Equal(1, relu.NombreFactures)
            ' No payment bordereau was reversed into it, so only the invoice counts.
            Assert.Equal(0, relu.NombreBordereaux)
            Assert.Equal(12D, relu.CvoTotal.HT)
            Assert.Equal(1, relu.Details.Count)
            Assert.True(BordereauAtmDetailDictionary.Load(relu).Count = 1)
            Assert.Equal({fact.IdFacture}, FactureCollection.Load(False, relu).Select(Function(f) f.IdFacture).ToArray())
            ' Both ATM bordereaux of 2026 for CA67 are listed, the empty second one included.
            Assert.Equal(2, BordereauAtmCollection.Load(New Annee(2026), Orga).Count)

            ' A yearly line deleted goes with its CVO summary.
            Dim ligne = BordereauAtmDetail.Load(detail.IdBordereauAtmDetail)
            ' Delete only marks the line; the save that follows removes it together with its type
            ' 4 summary.
            Assert.True(ligne.Delete())
            AssertSaved(ligne.SaveToDatabase())
            Assert.False(BordereauAtmDetail.IdExists(bordAtm, New Annee(2026)))
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_bilan_cvo WHERE typepiece = 4")))

            ' Validated, it cannot be deleted; an empty one can.
            Assert.True(relu.ValiderBordereauAtm())
            Assert.True(BordereauAtm.Load(bordAtm.IdBordereauAtm).HasValidation)
            Assert.False(relu.Delete())
            AssertMessage("est valid")
            ' The second bordereau holds nothing and is not validated, so Delete and then the save
            ' remove it, and Load then gives Nothing.
            Assert.True(autre.Delete())
            Assert.True(autre.SaveToDatabase())
            Assert.Null(BordereauAtm.Load(autre.IdBordereauAtm))
        End Sub

        ''' <summary>
        ''' A validated payment bordereau whose invoice carries CVO can be reversed whole; once
        ''' reversed it stays validated, and the yearly line sums its CVO.
        ''' </summary>
        <Fact>
        Public Sub AtmBordereau_TakesAValidatedPaymentBordereauWithCvo_AndItsYearlyLineSumsIt()
            ' A paid contribution with its bovine CVO, in a validated payment bordereau.
            Dim cotis = CotisationEnregistree(2, 10)
            ' The whole TTC is paid, so the payment is validated and a bordereau can take it.
            PaiementValide(cotis.Facture, cotis.Facture.Total.Ttc, New Date(2026, 3, 20))
            Dim typCot = TypeCotisation.GetTypeCotisation(1)
            Dim bord As New Bordereau(typCot, "C", New Annee(2026))
            AssertSaved(bord.SaveToDatabase())
            ' The CVO of the invoice, read from its summary row (type 1, external code the invoice
            ' id), is the amount every later total must equal.
            Dim cvoFacture = CDec(Sql("SELECT cvototalht FROM dbo.fac_bilan_cvo WHERE typepiece = 1 AND codeexterne = $1", cotis.Facture.IdFacture))
            Assert.True(cvoFacture > 0D)
            ' Not validated yet, it is not available for a reversal.
            Assert.Empty(BilanCvoBordereauCollection.LoadDispoForReversementAtm(New Annee(2026), Orga, New Date(2026, 12, 31)))
            Assert.True(bord.ValiderBordereau())
            Dim dispo = BilanCvoBordereauCollection.LoadDispoForReversementAtm(New Annee(2026), Orga, Date.Today)
            Assert.Equal({bord.IdBordereau}, dispo.Select(Function(b) b.CodeBordereau).ToArray())
            ' The offered bordereau carries the same CVO as its single invoice.
            Assert.Equal(cvoFacture, dispo(0).CvoTotal.HT)

            Dim bordAtm = NouveauBordereauAtm()
            AssertSaved(bordAtm.SaveToDatabase())
            Dim lu = Bordereau.Load(bord.IdBordereau)
            Assert.True(lu.ReverserAtm(bordAtm))
            ' After the save it is no longer offered, and the ATM bordereau lists it as its only
            ' payment bordereau.
            AssertSaved(lu.SaveToDatabase())
            Assert.Empty(BilanCvoBordereauCollection.LoadDispoForReversementAtm(New Annee(2026), Orga, Date.Today))
            Assert.Equal({bord.IdBordereau}, BordereauCollection.Load(bordAtm, False).Select(Function(b) b.IdBordereau).ToArray())
            ' Reversed, its validation stays.
            Assert.False(Bordereau.Load(bord.IdBordereau).OterValidationBordereau())
            AssertMessage("ATM")

            Dim detail As New BordereauAtmDetail(bordAtm, New Annee(2026))
            ' The yearly line, the reloaded bordereau and its first detail all give the invoice's
            ' CVO.
            AssertSaved(detail.SaveToDatabase())
            Dim relu = BordereauAtm.Load(bordAtm.IdBordereauAtm)
            Assert.Equal(1, relu.NombreBordereaux)
            Assert.Equal(cvoFacture, relu.CvoTotal.HT)
            Assert.Equal(cvoFacture, relu.Details(0).CvoTotal.HT)
        End Sub

        <Fact>
        Public Sub AtmBordereau_Rules_ClosingAfterCreation_AndInvoicesWithoutRequestOrTitle_AreRefused()
            Dim bordAtm = NouveauBordereauAtm()
            ' A closing one day after the creation date is refused; set back to 31 March, the same
            ' object saves.
            bordAtm.DateClotureCompte = bordAtm.DateCreation.AddDays(1)
            Assert.False(bordAtm.SaveToDatabase())
            AssertMessage("ne peut être postérieure à sa date de création")
            bordAtm.DateClotureCompte = New DateOnly(2026, 3, 31)
            Assert.True(bordAtm.SaveToDatabase())

            Dim fact = FactureEnregistree(1, 4)
            ' A saved invoice with no billing request is refused.
            Assert.False(fact.ReverserAtm(bordAtm))
            AssertMessage("demande de facturation")
            ' In a billing request of before the Qualiac start (2030) but with no title.
            MettreSousTitre(fact, 502)
            ' MettreSousTitre sets both the billing request and the title; clearing the title
            ' leaves the request alone, which is refused too.
            Sql("UPDATE dbo.fac_facture SET cdmusetitre = NULL WHERE idfacture = $1", fact.IdFacture)
            Assert.False(Facture.Load(fact.IdFacture).ReverserAtm(bordAtm))
            AssertMessage("rattach")

            ' A bordereau still holding an invoice cannot be deleted; once it is taken out, it can.
            Sql("UPDATE dbo.fac_facture SET cdbordereauatm = $1 WHERE idfacture = $2", bordAtm.IdBordereauAtm, fact.IdFacture)
            ' The link is written straight into the table, past ReverserAtm's checks, so that the
            ' bordereau holds an invoice.
            Dim relu = BordereauAtm.Load(bordAtm.IdBordereauAtm)
            Assert.False(relu.Delete())
            AssertMessage("contient encore des")
            Dim lue = Facture.Load(fact.IdFacture)
            ' Taking the invoice out and saving frees the bordereau; it is then read again before
            ' the delete.
            Assert.True(lue.OterReversementAtm())
            AssertSaved(lue.SaveToDatabase())
            relu = BordereauAtm.Load(bordAtm.IdBordereauAtm)
            Assert.True(relu.Delete())
            Assert.True(relu.SaveToDatabase())
            ' This test made only one ATM bordereau, so an empty table shows it is gone.
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_bordereau_atm")))
        End Sub

    End Class

End Namespace
