Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets
Imports Xunit

Namespace Reference

    ''' <summary>Article categories, references, carry-over and tariffs.</summary>
    Public Class ArticleTests
        Inherits ReferenceTestBase

        ''' <summary>
        ''' IDEN is reloaded on each call, so every use sees the current cached or stored state and
        ''' not an object the test holds on to.
        ''' </summary>
        Private Shared Function Iden() As CategorieArticle
            Return CategorieArticle.GetCategorieArticle(Orga, "IDEN")
        End Function

        ''' <summary>A new tariff of the reference (category IDEN), on the accounts 1 and the VAT sector 1.</summary>
        Private Shared Function NouveauTarif(reference As String, montant As Decimal, debut As DateOnly, fin As DateOnly) As TarifArticle
            ' Every field the save checks is filled with a valid value, so a test that wants a
            ' refusal breaks just one field. An end of DateOnly.MinValue means an open-ended
            ' tariff: it is stored as a NULL dtfinvalidite.
            Return New TarifArticle With {
                .CodeOrganisme = Orga.IdOrganisme, .CodeCategorie = "IDEN", .CodeReference = reference, .Libelle = "Tarif " & reference,
                .MontantUnitHT = montant, .DateDebutValidite = debut, .DateFinValidite = fin, .Remisable = True,
                .CodeCompteBudgetaire = 1, .CodeCompteAnalytique = 1, .CodeIdSecteurTva = 1, .RythmeFacturation = "A"}
        End Function

        ''' <summary>
        ''' Tariffs 1 and 2 exist beforehand, both in IDEN. Tariff 1 is on BOUCLE at 10, starting
        ''' 2000-01-01 with no end.
        ''' </summary>
        <Fact>
        Public Sub ArticleCategory_IsCreatedChangedAndDeleted_GivesItsTariffsOnADate_AndItsSaveResetsTheCaches()
            Dim cat As New CategorieArticle With {.Organisme = Orga, .IdCategorie = "MAT", .LibelleCategorie = "Matériel"}
            Assert.True(cat.SaveToDatabase())
            ' Load(Orga) gives the codes in the order IDEN, MAT. The Load without arguments counts
            ' every organisation, which here gives the same two.
            Assert.Equal({"IDEN", "MAT"}, CategorieArticleCollection.Load(Orga).Select(Function(c) c.IdCategorie).ToArray())
            Assert.Equal(2, CategorieArticleCollection.Load().Count)
            Assert.Equal("Matériel", CategorieArticle.GetCategorieArticle(Orga, "MAT").LibelleCategorie)

            ' The tariffs in force on a date, of this organisation only.
            Assert.Equal({1, 2}, Iden().GetTarifsOnDate(New DateOnly(2026, 1, 1)).Select(Function(t) t.IdTarifArticle).OrderBy(Function(i) i).ToArray())
            ' On a date before any tariff starts, GetTarifsOnDate returns an empty list.
            Assert.Empty(Iden().GetTarifsOnDate(New DateOnly(1999, 1, 1)))

            ' The tariff and reference caches keep what they read until a category is saved.
            Assert.Equal(10D, TarifArticle.GetTarifArticle(1).MontantUnitHT)
            Assert.Equal("Boucle d'identification", ReferenceArticle.GetReferenceArticle(Iden(), "BOUCLE").LibelleReference)
            Sql("UPDATE dbo.fac_tarif_article SET montantunitht = 11 WHERE idtarifarticle = 1")
            Sql("UPDATE dbo.fac_reference_articles SET libreference = 'Boucle' WHERE idreference = 'BOUCLE'")
            Assert.Equal(10D, TarifArticle.GetTarifArticle(1).MontantUnitHT)
            cat.LibelleCategorie = "Matériel d'élevage"
            ' Saving any category, even the unrelated MAT, clears the tariff and reference caches.
            ' That is why the next reads return 11 and "Boucle".
            Assert.True(cat.SaveToDatabase())
            Assert.Equal(11D, TarifArticle.GetTarifArticle(1).MontantUnitHT)
            Assert.Equal("Boucle", ReferenceArticle.GetReferenceArticle(Iden(), "BOUCLE").LibelleReference)
            Assert.Equal("Matériel d'élevage", CategorieArticle.GetCategorieArticle(Orga, "MAT").LibelleCategorie)

            ' A code already there is refused; IDEN, which holds references and tariffs, cannot be deleted; MAT can.
            Assert.False(New CategorieArticle With {.Organisme = Orga, .IdCategorie = "MAT", .LibelleCategorie = "Bis"}.SaveToDatabase())
            ' Only a fragment of each message is matched, so the test does not depend on the rest
            ' of the wording.
            Assert.True(MessageShown("n'est pas valide car"))
            ' EstUtilise is true for IDEN because it holds references and tariffs. Delete then
            ' refuses it and shows a message naming the category.
            Assert.True(Iden().EstUtilise)
            Assert.False(Iden().Delete())
            Assert.True(MessageShown("La catégorie 'IDEN' ne peut"))
            Assert.True(cat.Delete())
            Assert.False(CategorieArticle.CategorieArticleExists(Orga, "MAT"))
            ' Only IDEN remains in the table.
            Assert.Equal(1L, Sql("SELECT count(*) FROM dbo.fac_categorie_article"))
        End Sub

        <Fact>
        Public Sub ArticleReference_IsCreatedChangedAndDeleted_WithItsExternalCodeChecked()
            ' The offer is saved first, so that its generated IdOffreService exists for the
            ' reference to point at.
            Dim offre As New OffreService With {.Organisme = Orga, .Intitule = "Pack identification", .TypeContrat = "ABO"}
            Assert.True(offre.SaveToDatabase())
            Dim ref As New ReferenceArticle With {
                .Categorie = Iden(), .IdReference = "PINCE", .LibelleReference = "Pince à boucles", .ReferenceFournisseur = "P-01",
                .CodeExterne = "CA67-PINCE", .CodeOffreService = offre.IdOffreService}
            Assert.True(ref.SaveToDatabase())
            Assert.True(ReferenceArticle.IdExists(Orga, Iden(), ref))
            ' References come back sorted by code, with PINCE after BOUCLE and CVOBOV, which are
            ' already there. Loading by organisation also counts the same three.
            Assert.Equal({"BOUCLE", "CVOBOV", "PINCE"}, ReferenceArticleCollection.Load(Iden()).Select(Function(r) r.IdReference).ToArray())
            Assert.Equal(3, ReferenceArticleCollection.Load(Orga).Count)
            Dim lue = ReferenceArticle.GetReferenceArticle(Iden(), "PINCE")
            Assert.Equal("Pack identification", lue.OffreServiceIntitule)
            ' PINCE has no tariff yet, so PossedeTarifActif is false. BOUCLE, below, has one.
            Assert.False(lue.PossedeTarifActif)

            lue.LibelleReference = "Pince"
            Assert.True(lue.SaveToDatabase())
            Assert.Equal("Pince", ReferenceArticle.GetReferenceArticle(Iden(), "PINCE").LibelleReference)

            ' The external code must start with the prefix of the accounting (CA67) and be its own.
            lue.CodeExterne = "XX-PINCE"
            Assert.False(lue.SaveToDatabase())
            Assert.True(MessageShown("devrait commencer par 'CA67'"))
            lue.CodeExterne = "CA67-BOUCLE"
            ' "CA67-BOUCLE" has the right prefix but already belongs to BOUCLE, so this save fails
            ' on uniqueness rather than on the prefix.
            Assert.False(lue.SaveToDatabase())
            Assert.True(MessageShown("Le code externe 'CA67-BOUCLE' n'est pas valide"))
            ' Neither refused save changed the stored external code.
            Assert.Equal("CA67-PINCE", CStr(Sql("SELECT codeexterne FROM dbo.fac_reference_articles WHERE idreference = 'PINCE'")))
            ' The same IdReference in the same category is refused as a duplicate.
            Assert.False(New ReferenceArticle With {.Categorie = Iden(), .IdReference = "PINCE", .LibelleReference = "Bis"}.SaveToDatabase())
            Assert.True(MessageShown("Le code 'PINCE' n'est pas valide"))

            ' A reference with tariffs cannot be deleted, nor an offer a reference uses.
            Dim boucle = ReferenceArticle.GetReferenceArticle(Iden(), "BOUCLE")
            Assert.True(boucle.PossedeTarifActif)
            Assert.False(boucle.Delete())
            Assert.True(MessageShown("tarifications"))
            ' The offer stays in use while PINCE points at it. The order matters: PINCE must be
            ' deleted before the offer's Delete can succeed.
            Assert.True(offre.EstUtilise)
            Assert.False(offre.Delete())
            Assert.True(ReferenceArticle.GetReferenceArticle(Iden(), "PINCE").Delete())
            ' BOUCLE and CVOBOV remain.
            Assert.Equal(2L, Sql("SELECT count(*) FROM dbo.fac_reference_articles"))
            Assert.True(offre.Delete())
            Assert.Empty(OffreServiceCollection.Load(Orga))
        End Sub

        <Fact>
        Public Sub Tariff_IsCreatedChangedAndDeleted_OnlyOnePeriodAtATime_AndNotWhenInvoiced()
            ' A second open tariff of BOUCLE overlaps the one of 2000: refused.
            Dim nouveau = NouveauTarif("BOUCLE", 12D, New DateOnly(2030, 1, 1), DateOnly.MinValue)
            ' Tariff 1 of BOUCLE is open-ended from 2000, and the new one would also be open from
            ' 2030. The two periods overlap, so EstChevauchement is true and the save is refused.
            Assert.True(TarifArticle.EstChevauchement(nouveau))
            Assert.False(nouveau.SaveToDatabase())
            Assert.True(MessageShown("incompatible avec les autres"))

            ' Once the old one is closed the day before, the new one is saved.
            Dim ancien = TarifArticle.GetTarifArticle(1)
            ' Ending tariff 1 on 2029-12-31, the day before the new one starts, leaves neither a
            ' gap nor an overlap. Both saves then pass.
            ancien.DateFinValidite = New DateOnly(2029, 12, 31)
            Assert.True(ancien.SaveToDatabase())
            Assert.True(nouveau.SaveToDatabase())
            ' The generated id is above 2 because tariffs 1 and 2 already exist.
            Assert.True(nouveau.IdTarifArticle > 2)
            Dim boucle = ReferenceArticle.GetReferenceArticle(Iden(), "BOUCLE")
            ' Load(date, reference) picks the tariff whose period holds the date. 2029-12-31 gives
            ' tariff 1 and 2030-01-01 gives the new one.
            Assert.Equal(1, TarifArticle.Load(New DateOnly(2029, 12, 31), boucle).IdTarifArticle)
            Assert.Equal(nouveau.IdTarifArticle, TarifArticle.Load(New DateOnly(2030, 1, 1), boucle).IdTarifArticle)
            Assert.Equal(2, TarifArticleCollection.Load(boucle).Count)
            ' On 2030-06-01, IDEN has two tariffs in force: the new BOUCLE one and tariff 2.
            ' Filtering on BOUCLE leaves one. Without a date, all three of IDEN count.
            Assert.Equal(2, TarifArticleCollection.Load(New DateOnly(2030, 6, 1), "IDEN").Count)
            Assert.Single(TarifArticleCollection.Load(New DateOnly(2030, 6, 1), "IDEN", "BOUCLE"))
            Assert.Equal(3, TarifArticleCollection.Load(Iden()).Count)
            Assert.Equal(3, TarifArticleCollection.Load().Count)
            ' For the same date and organisation, TriState.UseDefault keeps both tariffs in force
            ' and TriState.False keeps none of them.
            Assert.Equal(2, TarifArticleCollection.Load(New DateOnly(2030, 6, 1), Orga, TriState.UseDefault).Count)
            Assert.Empty(TarifArticleCollection.Load(New DateOnly(2030, 6, 1), Orga, TriState.False))

            ' The rank and the previous amount of each tariff of the reference; the new amount makes the old one "old".
            Assert.True(nouveau.EstDernierDansCategorie)
            ' The new tariff is last among BOUCLE's tariffs, and LastMontantHT gives the amount of
            ' the tariff before it, 10.
            Assert.Equal(10D, nouveau.LastMontantHT)
            Assert.True(ancien.EstPremierDansCategorie)
            ' On 2030-03-01 for the year 2030, the old tariff, which ended with 2029, counts as
            ' old. The tariff in force does not.
            Assert.True(ancien.EstAncienTarif(New DateOnly(2030, 3, 1), New Annee(2030)))
            Assert.False(nouveau.EstAncienTarif(New DateOnly(2030, 3, 1), New Annee(2030)))

            ' An invoice line of 2 March 2026 at the old tariff: it cannot be deleted nor lose that date.
            Dim idFact = FactureEnBase(1, New Date(2026, 3, 2))
            ' This adds an invoice line of 2 units at tariff 1 on an invoice dated 2026-03-02.
            ' That line is what makes the tariff used.
            Sql("INSERT INTO dbo.fac_article (cdfacture, cdtarifarticle, nbelement) VALUES ($1, 1, 2)", idFact)
            Assert.True(ancien.EstUtilise)
            Assert.False(ancien.Delete())
            Assert.True(MessageShown("utilis"))
            ' A start of 2026-06-01 would leave the invoice of 2026-03-02 before the tariff's
            ' period. EstIncoherentDateFacture detects this, and the save is refused.
            ancien.DateDebutValidite = New DateOnly(2026, 6, 1)
            Assert.True(TarifArticle.EstIncoherentDateFacture(ancien))
            Assert.False(ancien.SaveToDatabase())
            Assert.True(MessageShown("des factures utilisant ce tarif"))
            ' The stored start is still 2000-01-01.
            Assert.Equal("2000-01-01", CStr(Sql("SELECT dtdebvalidite::text FROM dbo.fac_tarif_article WHERE idtarifarticle = 1")))

            ' An unused tariff is changed then deleted.
            nouveau.MontantUnitHT = 12.5D
            Assert.True(nouveau.SaveToDatabase())
            Assert.Equal(12.5D, TarifArticle.GetTarifArticle(nouveau.IdTarifArticle).MontantUnitHT)
            Assert.True(nouveau.Delete())
            ' Only tariffs 1 and 2 remain.
            Assert.Equal(2L, Sql("SELECT count(*) FROM dbo.fac_tarif_article"))
        End Sub

        <Fact>
        Public Sub Tariff_WithMissingOrInactiveParts_IsRefused()
            ' No billing rhythm, an end not after the start, a VAT sector closed before the start.
            Dim t = NouveauTarif("CVOBOV", 4D, New DateOnly(2031, 1, 1), DateOnly.MinValue)
            ' Each step restores the field broken by the previous one and breaks another, so each
            ' message points to exactly one rule.
            t.RythmeFacturation = ""
            Assert.False(t.SaveToDatabase())
            Assert.True(MessageShown("rythme de facturation"))
            t.RythmeFacturation = "A"
            ' An end equal to the start is refused.
            t.DateFinValidite = New DateOnly(2031, 1, 1)
            Assert.False(t.SaveToDatabase())
            Assert.True(MessageShown("ne peut"))
            ' The sector cache must be reset after the raw UPDATE, or the save would not see the
            ' new end. A sector closed on 2025-12-31 is not active on 2031-01-01.
            Sql("UPDATE dbo.fac_secteur_tva SET dtfinvalidite = '2025-12-31' WHERE idsecteurtva = 1")
            SecteurTva.ResetDictionary()
            t.DateFinValidite = DateOnly.MinValue
            Assert.False(t.SaveToDatabase())
            Assert.True(MessageShown("n'est pas actif"))
            ' None of the three refused tariffs was written.
            Assert.Equal(2L, Sql("SELECT count(*) FROM dbo.fac_tarif_article"))
        End Sub

        <Fact>
        Public Sub ReferenceArticle_CarriesTheTariffOverToTheNextYear()
            ' A reference whose tariff started on 1 January of the year three months ago, open-ended.
            Dim annee = Date.Now.AddMonths(-3).Year
            Dim ref As New ReferenceArticle With {.Categorie = Iden(), .IdReference = "TEST", .LibelleReference = "Test"}
            Assert.True(ref.SaveToDatabase())
            Assert.True(NouveauTarif("TEST", 7.5D, New DateOnly(annee, 1, 1), DateOnly.MinValue).SaveToDatabase())

            ' The carry-over ends the current tariff on 31 December and opens a new one from 1
            ' January of the next year. The new tariff has no end and copies the amount, the VAT
            ' sector and the rhythm, as the assertions below check.
            Assert.True(ref.ReconduireTarifAnneeSuivante())

            Dim tarifs = TarifArticleCollection.Load(ref).OrderBy(Function(t) t.DateDebutValidite).ToList()
            Assert.Equal(2, tarifs.Count)
            Assert.Equal(New DateOnly(annee, 12, 31), tarifs(0).DateFinValidite)
            Assert.Equal(New DateOnly(annee + 1, 1, 1), tarifs(1).DateDebutValidite)
            Assert.Equal(DateOnly.MinValue, tarifs(1).DateFinValidite)
            Assert.Equal(7.5D, tarifs(1).MontantUnitHT)
            Assert.Equal(1, tarifs(1).CodeIdSecteurTva)
            Assert.Equal("A", tarifs(1).RythmeFacturation)
        End Sub

        <Fact>
        Public Sub ReferenceArticle_CarryOver_StopsWhenAnAccountOrTheVatSectorEndsOrNoTariffIsInForce()
            Dim annee = Date.Now.AddMonths(-3).Year
            Dim ref As New ReferenceArticle With {.Categorie = Iden(), .IdReference = "TEST", .LibelleReference = "Test"}
            Assert.True(ref.SaveToDatabase())
            ' No tariff in force three months ago: nothing to carry over.
            Assert.False(ref.ReconduireTarifAnneeSuivante())

            Assert.True(NouveauTarif("TEST", 7.5D, New DateOnly(annee, 1, 1), DateOnly.MinValue).SaveToDatabase())
            ' The VAT sector ends with the year: the new tariff could not use it; nothing is saved.
            Sql("UPDATE dbo.fac_secteur_tva SET dtfinvalidite = $1 WHERE idsecteurtva = 1", New Date(annee, 12, 31))
            SecteurTva.ResetDictionary()
            ' Both caches are reset so that the carry-over reads the new sector end and reloads
            ' the tariff from the table.
            TarifArticle.ResetDictionary()
            Assert.False(ref.ReconduireTarifAnneeSuivante())
            Assert.Single(TarifArticleCollection.Load(ref))
            Assert.True(CBool(Sql("SELECT dtfinvalidite IS NULL FROM dbo.fac_tarif_article WHERE cdreference = 'TEST'")))

            ' The same with the analytic account.
            Sql("UPDATE dbo.fac_secteur_tva SET dtfinvalidite = NULL WHERE idsecteurtva = 1")
            ' The sector is reopened and analytic account 1 is closed instead. The result is the
            ' same, so each dependency is checked on its own.
            Sql("UPDATE dbo.fac_compte_analytique SET dtfinvalidite = $1 WHERE idcompteanalytique = 1", New Date(annee, 12, 31))
            SecteurTva.ResetDictionary()
            CompteAnalytique.ResetDictionary()
            Assert.False(ref.ReconduireTarifAnneeSuivante())
            Assert.Single(TarifArticleCollection.Load(ref))
        End Sub

    End Class

End Namespace
