Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.UIWorkers
Imports Xunit

Namespace Cotisations

    Public Class CotisationDetailTests
        Inherits CotisationTestBase

        ''' <summary>
        ''' Poultry details of a contribution saved, refused when their period overlaps another of the
        ''' same poultry type, read back; a CVO poultry article builds one sub-article per detail at its category's tariff.
        ''' </summary>
        <Fact>
        Public Sub DetailVolailles_EtSousArticlesCvo()
            Dim cotis = NouvelleCotisation(TiersEarl)
            ' The contribution is saved first so that IdComplementCotisation holds a database id,
            ' which each detail then takes as its CodeCotisation.
            Assert.True(cotis.SaveToDatabase())
            ' A poultry CVO reference, its tariff (2.5 € HT the thousand heads) and the ATM category of chickens.
            Sql("INSERT INTO dbo.fac_reference_articles (idreference, cdorganisme, cdcategorie, libreference, estarticlecotisation) VALUES ('CVOVOL', 'CA67 ', 'IDEN', 'CVO volailles', true)")
            ' This tariff's 2.5 € HT unit price is what ReelHT multiplies by below; its validity
            ' start in 2000 covers the 2026 value date passed to GetTarif.
            Dim idTarif = CInt(Sql("INSERT INTO dbo.fac_tarif_article (cdorganisme, libelle, montantunitht, dtdebvalidite, cdcategorie, cdreference, remisable, cdsecteurtva, rythmefacturation) VALUES ('CA67 ', 'CVO volailles', 2.5, '2000-01-01', 'IDEN', 'CVOVOL', false, 2, 'A') RETURNING idtarifarticle"))
            ' The assertions below expect a POUL detail to resolve to this category and, through
            ' its CVOVOL reference, to the tariff inserted just above.
            Dim idCat = CInt(Sql("INSERT INTO dbo.fac_categorie_atm_volaille (typevolaille, libcategorie, dtdebvalidite, cdorganisme, cdcategorie, cdreference) VALUES ('POUL', 'Poulets', '2020-01-01', 'CA67 ', 'IDEN', 'CVOVOL') RETURNING idcategorieatmvolaille"))

            ' A first poultry detail covers 1 January to 30 June 2026 with 2000 heads; its ATM
            ' category is already resolved at construction, before any CodeCotisation is set or
            ' anything is saved.
            Dim premier As New DetailCotisationVolaille(New CvoListeVolaille("POUL", New Date(2026, 1, 1), New Date(2026, 6, 30), 2000D))
            Assert.Equal(idCat, premier.CodeCategorieAtmVolaille)
            premier.CodeCotisation = cotis.IdComplementCotisation
            Assert.True(premier.SaveToDatabase())
            ' 2 March 2026 lies after both validity starts, the tariff's (2000) and the category's
            ' (2020), so the lookup returns the tariff inserted above.
            Assert.Equal(idTarif, premier.GetTarif(New DateOnly(2026, 3, 2)).IdTarifArticle)

            ' 1 June to 30 September shares June with the first detail of the same POUL type, so
            ' EstChevauchement is True and SaveToDatabase returns False rather than throwing.
            Dim chevauche As New DetailCotisationVolaille(New CvoListeVolaille("POUL", New Date(2026, 6, 1), New Date(2026, 9, 30), 500D))
            chevauche.CodeCotisation = cotis.IdComplementCotisation
            Assert.True(DetailCotisationVolaille.EstChevauchement(chevauche))
            Assert.False(chevauche.SaveToDatabase())
            ' Starting 1 July, the day after the first period ends, does not count as an overlap,
            ' so adjacent periods are accepted.
            Dim second As New DetailCotisationVolaille(New CvoListeVolaille("POUL", New Date(2026, 7, 1), New Date(2026, 12, 31), 1000D))
            second.CodeCotisation = cotis.IdComplementCotisation
            Assert.False(DetailCotisationVolaille.EstChevauchement(second))
            Assert.True(second.SaveToDatabase())

            ' The loaded details come back in save order, 2000 then 1000; the refused overlapping
            ' detail of 500 is not among them.
            Dim details = DetailCotisationVolailleCollection.Load(cotis.IdComplementCotisation)
            Assert.Equal({2000D, 1000D}, details.Select(Function(d) d.Quantite))
            ' Reload re-reads the saved row and returns True; the start date check confirms the
            ' period survived the round trip.
            Assert.True(second.Reload())
            Assert.Equal(New Date(2026, 7, 1), second.DateDebutPeriode)

            ' Adding a list line of the same category adds its quantity.
            Assert.Equal(2500D, premier.Add(New CvoListeVolaille("POUL", New Date(2026, 2, 1), New Date(2026, 3, 1), 500D)).Quantite)

            ' The CVO poultry article: one sub-article per detail, the quantity in thousands of heads.
            Dim art As New CotisationArticle("C", New DateOnly(2026, 3, 2), "CVOV", True, False, details)
            Assert.True(art.Selectionne)
            ' Each sub-article counts thousands of heads: 2000 gives 2 and 1000 gives 1. The list
            ' was loaded before premier.Add, and the expected 2 shows that the Add's 2500 does not
            ' reach it.
            Assert.Equal({2D, 1D}, art.SousArticles.Select(Function(a) a.NombreElement))
            ' (2 + 1) × 2.5 = 7.5 € HT.
            Assert.Equal((2D + 1D) * 2.5D, art.ReelHT)
            ' With CVOB in place of CVOV, the constructor throws InvalidOperationException instead
            ' of building sub-articles from poultry details.
            Assert.Throws(Of InvalidOperationException)(Function() New CotisationArticle("C", New DateOnly(2026, 3, 2), "CVOB", True, False, details))
        End Sub

        ''' <summary>
        ''' The contribution's articles follow its figures; the dictionary relays an article's change of selection;
        ''' articles are never saved nor reloaded on their own.
        ''' </summary>
        <Fact>
        Public Sub ArticlesTous_SuiventLaCotisationEtRelaientLesChangements()
            ' Nothing is saved in this test; the articles are derived in memory from the
            ' contribution's figures.
            Dim cotis = NouvelleCotisation(TiersEarl)
            ' ArticlesTous is indexed by article code. The "LB" tags article starts selected
            ' because AvecNombreBovins is True, and counts the 12 of NombreBovins.
            Dim boucles = cotis.ArticlesTous("LB")
            Assert.True(boucles.Selectionne)
            Assert.Equal(12D, boucles.NombreElement)
            ' The CVOB article takes its count from UbeVache, 11.7.
            Assert.Equal(11.7D, cotis.ArticlesTous("CVOB").NombreElement)
            ' The article object already fetched follows the change: boucles reads 15 without
            ' being looked up again.
            cotis.NombreBovins = 15D
            Assert.Equal(15D, boucles.NombreElement)
            cotis.AvecNombreBovins = False
            Assert.False(boucles.Selectionne)

            Dim relais As New List(Of CotisationArticleUpdatedEventArgs)
            AddHandler cotis.ArticlesTous.CotisationArticleUpdated, Sub(s, e) relais.Add(e)
            ' Reselecting the article raises exactly one CotisationArticleUpdated on the
            ' dictionary, and the event carries that same article instance.
            boucles.Selectionne = True
            Assert.Same(boucles, Assert.Single(relais).CurrentCotisationArticle)

            ' An article can neither be saved nor reloaded on its own; both calls throw
            ' NotSupportedException.
            Assert.Throws(Of NotSupportedException)(Function() boucles.SaveToDatabase())
            Assert.Throws(Of NotSupportedException)(Function() boucles.Reload())
        End Sub

        ''' <summary>The mass-edition search by billing mode and the check of bovine contributions.</summary>
        <Fact>
        Public Sub LoadForEditionEtLoadForVerif()
            Dim cotis = NouvelleCotisation(TiersEarl)
            cotis.NombreMouvementPapier = 3
            Assert.True(cotis.SaveToDatabase())
            Dim bas = GallaTor.Objets.References.Departement.BAS_RHIN
            ' Flag_Par_Defaut acts as "no filter" for a TriState criterion: with all four set to
            ' it, the search finds the contribution.
            Dim nd = GallaTor.Objets.Core.TriState.Flag_Par_Defaut

            ' The contribution was saved with TypeFacture "F", so the Facture and Tous modes find
            ' it and the Prelevement mode does not.
            Assert.Single(CotisationCollection.LoadForEdition(10, 1, TypeIpg, bas, ModeRechercheMasse.Facture))
            Assert.Single(CotisationCollection.LoadForEdition(10, 1, TypeIpg, bas, ModeRechercheMasse.Tous))
            Assert.Empty(CotisationCollection.LoadForEdition(10, 1, TypeIpg, bas, ModeRechercheMasse.Prelevement))
            ' The farm's contribution is found under BAS_RHIN, so HAUT_RHIN returns nothing.
            Assert.Empty(CotisationCollection.LoadForEdition(10, 1, TypeIpg, GallaTor.Objets.References.Departement.HAUT_RHIN, ModeRechercheMasse.Tous))
            ' With the four trailing flags set to True, no contribution other than this one may
            ' appear in the results.
            Assert.Empty(CotisationCollection.LoadForEdition(10, 1, TypeIpg, bas, ModeRechercheMasse.Tous, True, True, True, True).Where(Function(c) c.IdComplementCotisation <> cotis.IdComplementCotisation))

            Assert.Single(CotisationCollection.LoadForVerif(TypeIpg, nd, nd, nd, nd))
            ' Faux on the first flag and Vrai on the third still match, while Vrai on the fourth
            ' or the second excludes the contribution.
            Assert.Single(CotisationCollection.LoadForVerif(TypeIpg, GallaTor.Objets.Core.TriState.Faux, nd, GallaTor.Objets.Core.TriState.Vrai, nd))
            Assert.Empty(CotisationCollection.LoadForVerif(TypeIpg, nd, nd, nd, GallaTor.Objets.Core.TriState.Vrai))
            Assert.Empty(CotisationCollection.LoadForVerif(TypeIpg, nd, GallaTor.Objets.Core.TriState.Vrai, nd, nd))

            ' Once the invoice is cancelled, the contribution leaves the edition search but
            ' matches LoadForVerif with Vrai on the first flag, where before it matched Faux.
            cotis.FactureAnnule = True
            Assert.True(cotis.SaveToDatabase())
            Assert.Empty(CotisationCollection.LoadForEdition(10, 1, TypeIpg, bas, ModeRechercheMasse.Tous))
            Assert.Single(CotisationCollection.LoadForVerif(TypeIpg, GallaTor.Objets.Core.TriState.Vrai, nd, nd, nd))
        End Sub

    End Class

End Namespace
