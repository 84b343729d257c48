Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets
Imports Xunit

Namespace Cotisations

    ''' <summary>
    ''' Each test saves through the public objects, then checks the stored rows with direct queries
    ''' through the Sql helper.
    ''' </summary>
    Public Class CotisationTests
        Inherits CotisationTestBase

        ''' <summary>A new contribution saved; its invoice is generated from its articles and saved with it.</summary>
        <Fact>
        Public Sub SaveToDatabase_NouvelleCotisation_GenereSaFactureEtSonBilanCvo()
            Dim cotis = NouvelleCotisation(TiersEarl)

            ' One SaveToDatabase writes the contribution, its invoice, the invoice lines and the
            ' CVO summary that the queries below read.
            Assert.True(cotis.SaveToDatabase())

            Assert.True(cotis.IdComplementCotisation > 0)
            Dim fact = cotis.Facture
            Assert.NotNull(fact)
            Assert.True(fact.IdFacture > 0)
            ' The invoice row points back to the contribution through cdcomplcotisation.
            Assert.Equal(cotis.IdComplementCotisation, CInt(Sql("SELECT cdcomplcotisation FROM dbo.fac_facture WHERE idfacture = $1", fact.IdFacture)))
            ' 12 tags at 10 € HT and 11.7 UBE of CVO at 3 € HT.
            Assert.Equal(12D, CDec(Sql("SELECT a.nbelement FROM dbo.fac_article a JOIN dbo.fac_tarif_article t ON t.idtarifarticle = a.cdtarifarticle WHERE a.cdfacture = $1 AND t.cdreference = 'BOUCLE'", fact.IdFacture)))
            Assert.Equal(11.7D, CDec(Sql("SELECT a.nbelement FROM dbo.fac_article a JOIN dbo.fac_tarif_article t ON t.idtarifarticle = a.cdtarifarticle WHERE a.cdfacture = $1 AND t.cdreference = 'CVOBOV'", fact.IdFacture)))
            ' 12 × 10 = 120 and 11.7 × 3 = 35.1, for 155.1 € HT in total.
            Assert.Equal(120D + 35.1D, fact.Articles.Sum(Function(a) a.Net.HT))
            ' The CVO summary of the contribution is stored beside it.
            Assert.Equal(35.1D, CDec(Sql("SELECT cvobovinht FROM dbo.fac_bilan_cvo WHERE typepiece = 6 AND codeexterne = $1", cotis.IdComplementCotisation)))

            ' A change regenerates the invoice lines.
            cotis.NombreBovins = 20D
            ' The query after this save uses the current Facture id, and the count that follows
            ' shows that one invoice remains for the contribution, not two.
            Assert.True(cotis.SaveToDatabase())
            Assert.Equal(20D, CDec(Sql("SELECT a.nbelement FROM dbo.fac_article a JOIN dbo.fac_tarif_article t ON t.idtarifarticle = a.cdtarifarticle WHERE a.cdfacture = $1 AND t.cdreference = 'BOUCLE'", cotis.Facture.IdFacture)))
            Assert.Equal(1L, CLng(Sql("SELECT count(*) FROM dbo.fac_facture WHERE cdcomplcotisation = $1", cotis.IdComplementCotisation)))
        End Sub

        ''' <summary>A saved contribution found again by its id, by tiers and type, and in the lists.</summary>
        <Fact>
        Public Sub Load_CotisationEnregistree_SeRetrouveParIdTiersEtCollections()
            Dim cotis = NouvelleCotisation(TiersEarl)
            Assert.True(cotis.SaveToDatabase())
            Dim id = cotis.IdComplementCotisation

            Dim lue = Cotisation.Load(id)
            Assert.Equal(id, lue.IdComplementCotisation)
            Assert.Equal("67456002", lue.NumeroTiers.Numero)
            Assert.Equal(2026, lue.Annee.AnneeNumber)
            Assert.Equal(12D, lue.NombreBovins)
            Assert.True(lue.AvecCvoBovins)
            ' LoadAllRelated is called before Facture is compared. On the next line, CodeFacture
            ' already gives the invoice id on a freshly loaded object without it.
            lue.LoadAllRelated()
            Assert.Equal(cotis.Facture.IdFacture, lue.Facture.IdFacture)
            Assert.Equal(cotis.Facture.IdFacture, Cotisation.Load(id).CodeFacture)
            Assert.Equal(id, Cotisation.Load(TiersEarl, TypeIpg).IdComplementCotisation)
            ' An id of 0, or an id past the saved one, returns Nothing rather than throwing.
            Assert.Null(Cotisation.Load(0))
            Assert.Null(Cotisation.Load(id + 1))

            Assert.Equal({id}, CotisationCollection.Load(TiersEarl, False).Select(Function(c) c.IdComplementCotisation))
            Assert.Equal({id}, CotisationCollection.Load(Orga, New Annee(2026), False).Select(Function(c) c.IdComplementCotisation))
            ' The same search with the year 2025 finds nothing.
            Assert.Empty(CotisationCollection.Load(Orga, New Annee(2025), False))
            ' The contributions paid on a payment slip.
            Dim idBord = CInt(Sql("INSERT INTO dbo.fac_bordereau (cdorganisme, anneecompta, numordre, dtemission, cdtypecotisation) VALUES ('CA67 ', '26', 1, '2026-04-01', 1) RETURNING idbordereau"))
            ' A new slip has no contributions until a payment row on the invoice references it
            ' through cdbordereau.
            Assert.Empty(CotisationCollection.Load(Bordereau.Load(idBord)))
            Sql("INSERT INTO dbo.fac_paiement (cdfacture, dtpaiement, montantpaye, cdtypepaiement, cdbordereau, estautomatique) VALUES ($1, '2026-04-01', 10, 'C', $2, false)", cotis.Facture.IdFacture, idBord)
            Assert.Equal({id}, CotisationCollection.Load(Bordereau.Load(idBord)).Select(Function(c) c.IdComplementCotisation))
            Dim parType = CotisationCollection.Load(TypeIpg, True)
            Assert.Equal({id}, parType.Select(Function(c) c.IdComplementCotisation))
            ' ForceLoadItemsRelatedElements fills each item's Facture, which is checked on the
            ' first one.
            parType.ForceLoadItemsRelatedElements()
            Assert.NotNull(parType(0).Facture)
        End Sub

        ''' <summary>
        ''' The multi-criteria search filters on the state of the invoice and the department; a cancelled
        ''' invoice is stamped with the current user and found among the cancelled ones.
        ''' </summary>
        <Fact>
        Public Sub LoadMultiCriteres_FiltreSurEtatFactureEtDepartement()
            Dim cotis = NouvelleCotisation(TiersEarl)
            Assert.True(cotis.SaveToDatabase())
            Dim an As New Annee(2026)
            Dim nd = GallaTor.Objets.Core.TriState.Flag_Par_Defaut
            Dim faux = GallaTor.Objets.Core.TriState.Faux
            Dim vrai = GallaTor.Objets.Core.TriState.Vrai
            Dim bas = Departement.BAS_RHIN
            Dim haut = Departement.HAUT_RHIN

            ' A new, unpaid, uncancelled invoice matches Faux on the first three state flags.
            Assert.Single(CotisationCollection.Load(an, TypeIpg, bas, faux, faux, faux, nd, True, True, True, True))
            Assert.Empty(CotisationCollection.Load(an, TypeIpg, haut, nd, nd, nd, nd, True, True, True, True))
            ' Vrai on the first flag, or on the second on the next line, excludes the
            ' contribution.
            Assert.Empty(CotisationCollection.Load(an, TypeIpg, bas, vrai, nd, nd, nd, True, True, True, True))
            Assert.Empty(CotisationCollection.Load(an, TypeIpg, bas, nd, vrai, nd, nd, True, True, True, True))
            ' This overload takes no contribution type. The typed overload throws
            ' ArgumentNullException when the type is Nothing.
            Assert.Empty(CotisationCollection.Load(New Annee(2025), bas, nd, nd, nd, nd, True, True, True, True))
            Assert.Throws(Of ArgumentNullException)(Sub() CotisationCollection.Load(an, CType(Nothing, TypeCotisation), bas, nd, nd, nd, nd, True, True, True, True))

            cotis.FactureAnnule = True
            ' Setting FactureAnnule fills FactureUserAnnulation with the current user immediately,
            ' before any save.
            Assert.Equal("TEST", cotis.FactureUserAnnulation)
            Assert.True(cotis.SaveToDatabase())
            Assert.True(CBool(Sql("SELECT annule FROM dbo.fac_facture WHERE cdcomplcotisation = $1", cotis.IdComplementCotisation)))
            ' After cancellation, Vrai on the first flag finds the contribution and Faux no longer
            ' does.
            Assert.Single(CotisationCollection.Load(an, bas, vrai, nd, nd, nd, True, True, True, True))
            Assert.Empty(CotisationCollection.Load(an, TypeIpg, bas, faux, nd, nd, nd, True, True, True, True))
        End Sub

        ''' <summary>Deleting a contribution deletes its invoice, its lines and its CVO summary.</summary>
        <Fact>
        Public Sub Delete_Cotisation_SupprimeFactureEtBilanCvo()
            Dim cotis = NouvelleCotisation(TiersEarl)
            Assert.True(cotis.SaveToDatabase())
            Dim id = cotis.IdComplementCotisation
            Dim idFact = cotis.Facture.IdFacture

            ' Delete is followed by SaveToDatabase, and only then are the rows checked gone; both
            ' calls return True.
            Assert.True(cotis.Delete())
            Assert.True(cotis.SaveToDatabase())

            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_compl_cotisation WHERE idcomplcotisation = $1", id)))
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_facture WHERE idfacture = $1", idFact)))
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_article WHERE cdfacture = $1", idFact)))
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_bilan_cvo WHERE typepiece = 6 AND codeexterne = $1", id)))
        End Sub

        ''' <summary>
        ''' The rules: the tiers must exist, the value date may not follow the entry date, an exceptional
        ''' discount needs its quantity; nothing is written when they fail.
        ''' </summary>
        <Fact>
        Public Sub Regles_Validation()
            ' This tiers number does not exist, so validation fails.
            Dim sansTiers = NouvelleCotisation(New Lordaren.InterServices.Objets.IdentifiantTiers("67999999", Lordaren.Core.Entities.TypeTiersEnum.Exploitation))
            Assert.False(sansTiers.SaveToDatabase())

            Dim dateFuture = NouvelleCotisation(TiersEarl)
            ' Tomorrow is later than the entry date, so the save is refused.
            dateFuture.DateValeur = DateOnly.FromDateTime(Date.Today).AddDays(1)
            Assert.False(dateFuture.SaveToDatabase())

            Dim remiseSansQuantite = NouvelleCotisation(TiersEarl)
            ' AvecRemise without its quantity fails validation.
            remiseSansQuantite.AvecRemise = True
            Assert.False(remiseSansQuantite.SaveToDatabase())

            ' These counts run over whole tables, so they show that none of the three refused
            ' saves wrote a contribution or an invoice.
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_compl_cotisation")))
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_facture")))
        End Sub

        ''' <summary>The rule: once a real payment is recorded the invoice is no longer regenerated.</summary>
        <Fact>
        Public Sub RegenererFacture_RefuseeApresUnPaiement()
            Dim cotis = NouvelleCotisation(TiersEarl)
            Assert.True(cotis.SaveToDatabase())
            Dim idFact = cotis.Facture.IdFacture
            Dim lue = Cotisation.Load(cotis.IdComplementCotisation)
            lue.NombreBovins = 20D
            ' Without a payment, regeneration is accepted; the save that follows stores the count
            ' of 20.
            Assert.True(lue.RegenererFacture())
            Assert.True(lue.SaveToDatabase())
            ' A cheque blocks it.
            Sql("INSERT INTO dbo.fac_paiement (cdfacture, dtpaiement, montantpaye, cdtypepaiement, estautomatique) VALUES ($1, '2026-04-02', 50, 'C', false)", idFact)
            ' Reloading picks up the payment inserted just above.
            lue = Cotisation.Load(cotis.IdComplementCotisation)
            lue.NombreBovins = 30D
            ' Regeneration is refused after the payment, and the stored line keeps 20 rather than
            ' 30.
            Assert.False(lue.RegenererFacture())
            Assert.Equal(20D, CDec(Sql("SELECT a.nbelement FROM dbo.fac_article a JOIN dbo.fac_tarif_article t ON t.idtarifarticle = a.cdtarifarticle WHERE a.cdfacture = $1 AND t.cdreference = 'BOUCLE'", idFact)))
        End Sub

        ''' <summary>The payment delay after a reminder shortens with its rank; rank 0 is no reminder.</summary>
        <Fact>
        Public Sub DonneDelaiPaiementRappel_SelonLeRang()
            ' Ranks map to 30, 21 and 14 days, and every rank from 3 up to 255 stays at 14.
            Assert.Equal(30, Cotisation.DonneDelaiPaiementRappel(1))
            Assert.Equal(21, Cotisation.DonneDelaiPaiementRappel(2))
            Assert.Equal(14, Cotisation.DonneDelaiPaiementRappel(3))
            Assert.Equal(14, Cotisation.DonneDelaiPaiementRappel(255))
            ' Rank 0 throws InvalidOperationException.
            Assert.Throws(Of InvalidOperationException)(Function() Cotisation.DonneDelaiPaiementRappel(0))
        End Sub

    End Class

End Namespace
