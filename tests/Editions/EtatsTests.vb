Imports System.Drawing.Printing
Imports GallaTor.Objets.References
Imports GallaTor.UI.Core
Imports Lordaren.Facturation.Editions
Imports Lordaren.Facturation.Editions.Etats
Imports Lordaren.Facturation.Objets
Imports Xunit

Namespace Editions

    ''' <summary>The four printed reports, built from data the tests make, printed to the PDF queue.</summary>
    Public Class EtatsTests
        Inherits EditionsTestBase

        Public Sub New()
            ' The reports print dates and amounts in the culture of the user, French for the application.
            _Culture = Globalization.CultureInfo.CurrentCulture
            Globalization.CultureInfo.CurrentCulture = Globalization.CultureInfo.GetCultureInfo("fr-FR")
        End Sub

        Private ReadOnly _Culture As Globalization.CultureInfo

        Public Overrides Sub Dispose()
            MyBase.Dispose()
            Globalization.CultureInfo.CurrentCulture = _Culture
        End Sub

        ''' <summary>Prints a report to the PDF queue and gives the PDF of its job (its text holds <paramref name="marqueur"/>).</summary>
        Private Function ImprimerEtat(etat As GallaTor.Objets.Editions.BaseEtat, marqueur As String) As String
            Dim avant = FichiersPdf()
            Assert.True(etat.Print(), "Messages : " & String.Join(" | ", Messages))
            Dim pdf = AttendrePdf(avant, marqueur)
            ' The PDF has the pages the report counted, and printed.
            Assert.True(etat.NombrePages > 0)
            Assert.Equal(etat.NombrePages, etat.NombrePagesImprimees)
            Assert.Equal(etat.NombrePages, PagesPdf(pdf))
            Return pdf
        End Function

        Private Shared Sub PaiementValide(fact As Facture, montant As Decimal, dtValidation As Date)
            Dim p As New Paiement()
            p.CodeFacture = fact.IdFacture
            p.DatePaiement = DateOnly.FromDateTime(dtValidation)
            p.MontantPaye = montant
            p.CodeTypePaiement = "C"
            p.CodeTypeValidation = "C"
            p.DateValidation = dtValidation
            p.Origine = "SERV"
            Assert.True(p.SaveToDatabase())
        End Sub

        <Fact>
        Public Sub BillingRequestListing_PrintsItsCover_AndOneBlockPerInvoice()
            Dim f1 = NouvelleFactureEnregistree(TiersGaec, 2, 4)
            Dim f2 = NouvelleFactureEnregistree(TiersEarl, 1, 0)
            Dim dem As New DemandeFacturation With {.Organisme = Orga, .Annee = New Annee(2026), .TypeFacture = "F",
                                                    .LibelleObjet = "Identification 2026", .ModeRegroupementFactures = "NORG"}
            For Each f In {f1, f2}
                Assert.True(f.DemanderFacturationCA67(dem, Nothing))
                dem.Factures.Add(f)
            Next
            Assert.True(dem.SaveToDatabase())
            ' The invoices put into billing by the request (written here too: saving them with their request is the
            ' job of the billing requests, not of this report).
            Sql("UPDATE dbo.fac_facture SET cddemandefact = $1, dtmiseenfact = coalesce(dtmiseenfact, current_date) WHERE idfacture IN ($2, $3)",
                dem.IdDemandeFacturation, f1.IdFacture, f2.IdFacture)
            dem = DemandeFacturation.Load(dem.IdDemandeFacturation)
            Assert.Equal(2, dem.Factures.Count)

            Using etat As New ListeDemandeFacturation(dem, Imprimante, 1, False)
                Dim pages = TextePdf(ImprimerEtat(etat, dem.LibelleNumeroDemandeComplet)).Split(ChrW(12))
                ' The cover: the request, its totals and the tariffs used; then the invoices.
                Assert.Contains("Demande de facturation n° " & dem.LibelleNumeroDemandeComplet, pages(0))
                Assert.Contains("Identification 2026", pages(0))
                Assert.Matches("Total T\.T\.C :\s+48,66", pages(0))
                Assert.Contains("CA67-CVOBOV", pages(0))
                ' Sent by post ("P", the default): the invoices by total, the smallest first.
                Dim detail = String.Join(ChrW(12), pages.Skip(1))
                Assert.Matches("(?s)Earl des Vergers.*Total TTC\s+12,00.*GAEC du Tilleul.*Total TTC\s+36,66", detail)
            End Using
            ' Sent by mail ("M"): the invoices by Octagri code (the GAEC's OCT001 first).
            Using etat As New ListeDemandeFacturation(dem, Imprimante, 1, "M", False)
                Dim detail = String.Join(ChrW(12), TextePdf(ImprimerEtat(etat, dem.LibelleNumeroDemandeComplet)).Split(ChrW(12)).Skip(1))
                Assert.Matches("(?s)GAEC du Tilleul.*Total TTC\s+36,66.*Earl des Vergers.*Total TTC\s+12,00", detail)
            End Using

            ' An invoice taller than a detail page is printed whole on its own page, and the printing ends.
            Dim longue = NouvelleFacture(TiersGaec, 1, 0)
            For n = 1 To 29
                longue.Articles.Add(New Article With {.CodeFacture = -1, .NombreElement = 1, .TarifArticle = TarifArticle.GetTarifArticle(1)})
            Next
            longue.RecalculTotaux()
            Assert.True(longue.SaveToDatabase())
            Dim dem2 As New DemandeFacturation With {.Organisme = Orga, .Annee = New Annee(2026), .TypeFacture = "F",
                                                     .LibelleObjet = "Identification 2026", .ModeRegroupementFactures = "NORG"}
            Assert.True(longue.DemanderFacturationCA67(dem2, Nothing))
            dem2.Factures.Add(longue)
            Assert.True(dem2.SaveToDatabase())
            Using etat As New ListeDemandeFacturation(dem2, Imprimante, 1, False)
                Assert.Equal(2, PagesPdf(ImprimerEtat(etat, dem2.LibelleNumeroDemandeComplet)))
            End Using
        End Sub

        <Fact>
        Public Sub Bordereau_PrintsItsCover_AndTheInvoiceDetailInLandscape_WhileAnEmptyOnePrintsNothing()
            Dim c1 = CotisationEnregistree(TiersEarl, 2)       ' 2 tags: 24.00 TTC
            Dim c2 = CotisationEnregistree(TiersGaec, 1)       ' 1 tag: 12.00 TTC
            PaiementValide(c1.Facture, 24D, New Date(2026, 4, 1))
            PaiementValide(c2.Facture, 12D, New Date(2026, 4, 2))
            Dim typCot = TypeCotisation.GetTypeCotisation(1)
            Dim bord As New Bordereau(typCot, "C", New Annee(2026))
            Assert.True(bord.SaveToDatabase())
            bord = Bordereau.Load(bord.IdBordereau)

            Using etat As New BordereauEtat(bord, Imprimante, 1)
                Dim pdf = ImprimerEtat(etat, bord.LibelleNumeroBordereauComplet)
                Dim texte = TextePdf(pdf)
                Dim pages = texte.Split(ChrW(12))
                ' The cover with the totals of the bordereau, then the invoices with what was paid.
                Assert.Contains(bord.LibelleNumeroBordereauComplet, pages(0))
                Assert.Matches("Total T\.T\.C :\s+36,00", pages(0))
                Assert.Matches("GAEC du Tilleul\s+12,00 €", pages(1))
                Assert.Matches("Earl des Vergers\s+24,00 €", pages(1))
                Assert.Contains("2,00 Boucle d'identification x 10,00 € = HT 20,00 € TVA 4,00 € TTC 24,00 €", pages(1))
            End Using

            ' The cover alone, written to a PDF file (ImprimerPdf) instead of the printer.
            Dim fichier = IO.Path.Combine(IO.Path.GetTempPath(), $"bordereau-{Guid.NewGuid():N}.pdf")
            Try
                Using etat As New BordereauEtat(bord, Imprimante, 1, "C", True)
                    Assert.True(etat.ImprimerPdf(fichier))
                    Assert.Equal(1, etat.NombrePagesImprimees)
                End Using
                Assert.Equal(1, PagesPdf(fichier))
                Assert.Matches("Total T\.T\.C :\s+36,00", TextePdf(fichier))
            Finally
                IO.File.Delete(fichier)
            End Try

            ' An invoice of more lines than a landscape page holds is printed whole on a page of its own, and the printing ends.
            Sql("INSERT INTO dbo.fac_article (cdfacture, cdtarifarticle, nbelement) SELECT $1, cdtarifarticle, nbelement FROM dbo.fac_article, generate_series(1, 48) WHERE cdfacture = $1",
                c1.Facture.IdFacture)
            Using etat As New BordereauEtat(Bordereau.Load(bord.IdBordereau), Imprimante, 1)
                ImprimerEtat(etat, bord.LibelleNumeroBordereauComplet)
            End Using

            ' A bordereau with no invoice prints nothing and says so.
            Dim vide As New Bordereau(typCot, "P", New Annee(2026))
            Assert.Equal(0, vide.Factures.Count)
            Dim avant = FichiersPdf()
            Messages.Clear()
            Using etat As New BordereauEtat(vide, Imprimante, 1)
                Assert.False(etat.Print())
                Assert.Equal(0, etat.NombrePagesImprimees)
            End Using
            Assert.NotEmpty(Messages)
            Threading.Thread.Sleep(2000)
            Assert.Empty(FichiersPdf().Where(Function(f) Not avant.Contains(f) AndAlso TextePdf(f).Contains("Cotisation identification bovine 2026")))

            ' A printer CUPS does not know: the framework's InvalidPrinterException.
            Using etat As New BordereauEtat(bord, "IMPRIMANTE_INCONNUE_WEDIT", 1)
                Assert.Throws(Of InvalidPrinterException)(Function() etat.Print())
            End Using
        End Sub

        ''' <summary>
        ''' A direct-debit invoice of a tiers put into billing, whose debit came back unpaid (an incident on a payment of
        ''' 1 €) or was paid; its statistics (status, paid, left to pay) as the module computes them.
        ''' </summary>
        Private Function FacturePrelevee(tiers As Lordaren.InterServices.Objets.IdentifiantTiers, nbBoucles As Decimal, nbCvo As Decimal, payee As Boolean) As Facture
            Dim f = NouvelleFacture(tiers, nbBoucles, nbCvo)
            f.TypeFacture = "P"
            Assert.True(f.MettreFacturation(New DateOnly(2026, 3, 2), New DateOnly(2026, 4, 2), Nothing))
            Assert.True(f.SaveToDatabase())
            Dim p As New Paiement()
            p.CodeFacture = f.IdFacture
            p.DatePaiement = New DateOnly(2026, 4, 2)
            p.MontantPaye = If(payee, f.MontantTotal, 1D)
            p.CodeTypePaiement = "P"
            p.Origine = "SERV"
            If Not payee Then p.DateConstatIncidentPaiement = New DateOnly(2026, 4, 10)
            Assert.True(p.SaveToDatabase(), String.Join(" | ", Messages))
            ' Stored as the invoice stores them (written here: saving a payment does not store them on its invoice).
            Dim relue = Facture.Load(f.IdFacture)
            relue.RecalculTotaux()
            Sql("UPDATE dbo.fac_facture SET statut = $2, totalpaye = $3, resteapayer = $4 WHERE idfacture = $1",
                relue.IdFacture, relue.Statut, relue.TotalPaye, relue.RestePayer)
            Return relue
        End Function

        <Fact>
        Public Sub UnpaidStatement_OfATiers_ListsItsUnpaidInvoices_AndTheBatchFormPrintsOneStatementPerTiers()
            Dim f1 = FacturePrelevee(TiersGaec, 2, 4, False)
            Dim f2 = FacturePrelevee(TiersGaec, 1, 0, False)
            FacturePrelevee(TiersGaec, 3, 0, True)
            Dim earl = FacturePrelevee(TiersEarl, 5, 0, False).Tiers
            Dim gaec = f1.Tiers
            ' The call for contribution of the first invoice was reminded once (model 103, rank 1 on 15/05/2026).
            Dim appel As New EditHistoFact With {.CodeModele = ModelesTest.CodeAppelCotisation, .Annee = New Annee(2026), .TypeEdition = GallaTor.Objets.Editions.ModeEdition.Masse,
                                                 .ExternalLink = New EditLinkedObjectFact(f1.IdFacture, LinkedObject.Facture), .Tiers = gaec, .CodeOrganisme = "CA67 "}
            appel.AddSuivi(New EditHistoSuiviFact With {.Rang = 0, .DateHeureEdition = New Date(2026, 3, 2), .SuiviReponse = True, .CodeReponse = "RE", .DateReponse = New Date(2026, 5, 15)})
            appel.AddSuivi(New EditHistoSuiviFact With {.Rang = 1, .DateHeureEdition = New Date(2026, 5, 15), .SuiviReponse = True})
            Assert.True(appel.SaveToDatabase())
            Dim duGaec = FactureCollection.Load(gaec)
            Assert.Equal({EtatFacture.Impaye, EtatFacture.Impaye, EtatFacture.Paye}, duGaec.OrderBy(Function(f) f.IdFacture).Select(Function(f) f.Etat).ToArray())

            Using etat As New ListeFactureImpayeTiers(duGaec, gaec, New Lordaren.InterServices.Objets.OrganismeCollection(), ModeleListeFactureImpaye.Standard, Imprimante, 1, True)
                Dim texte = TextePdf(ImprimerEtat(etat, "GAEC du Tilleul"))
                Assert.Contains("Liste des factures impayées", texte)
                ' The two unpaid invoices, oldest first, with what is left to pay; the paid one (36,00) is left out.
                ' Each cell of the invoice holds two lines: its number is under the amounts.
                Assert.Matches("(?s)36,66 €\s+36,66 €\s+" & f1.LibelleNumeroOrdreComplet & ".*12,00 €\s+12,00 €\s+" & f2.LibelleNumeroOrdreComplet, texte)
                Assert.Matches("Agent comptable de la Chambre 67.*48,66 €", texte)
                Assert.DoesNotContain("36,00", texte)
                Assert.Contains("Chambre d'agriculture du Bas-Rhin", texte)
                ' The last reminder of the first invoice's call for contribution.
                Assert.Matches("(?s)15/05/2026.*Rappel.*cotisation n°1", texte)
            End Using

            ' The batch form: one statement per tiers selected, each with its own invoices, in one run.
            Dim suivis As New SuiviImpayeCollection({gaec, earl})
            Dim avant = FichiersPdf()
            Using etat As New ListeFactureImpayeTiers(suivis, New Lordaren.InterServices.Objets.OrganismeCollection(), ModeleListeFactureImpaye.Standard, Imprimante, 1, False)
                Assert.True(etat.Print())
                Assert.Equal(2, etat.NombreDocumentsImprimes)
            End Using
            Dim pdfEarl = AttendrePdf(avant, "Earl des Vergers")
            Assert.Matches("60,00 €\s+60,00 €", TextePdf(pdfEarl))
            Assert.DoesNotContain("GAEC du Tilleul", TextePdf(pdfEarl))
            Assert.Contains("48,66 €", TextePdf(AttendrePdf(avant, "GAEC du Tilleul")))
            ' With none selected, nothing is printed.
            suivis.SelectNone()
            Using etat As New ListeFactureImpayeTiers(suivis, Nothing, ModeleListeFactureImpaye.Standard, Imprimante, 1, False)
                Assert.False(etat.Print())
            End Using
        End Sub

        <Fact>
        Public Sub AtmReversalBordereau_PrintsItsCvoCover_AndItsElements_OrItsHerds()
            ' A paid contribution with its bovine CVO, in a validated payment bordereau reversed into an ATM bordereau.
            Dim cotis As New Cotisation(TypeCotisation.GetTypeCotisation(1))
            cotis.NumeroTiers = TiersEarl
            cotis.Organisme = Orga
            cotis.CodeOrganismePrestation = Orga.IdOrganisme
            cotis.TypeFacture = "F"
            cotis.DateValeur = New DateOnly(2026, 3, 2)
            cotis.ModeNombreBovins = "SQ"
            cotis.NombreBovins = 2
            cotis.AvecNombreBovins = True
            cotis.UbeVache = 10
            cotis.AvecCvoBovins = True
            Assert.True(cotis.SaveToDatabase(), String.Join(" | ", Messages))
            PaiementValide(cotis.Facture, cotis.Facture.Total.Ttc, New Date(2026, 3, 20))
            Dim bord As New Bordereau(TypeCotisation.GetTypeCotisation(1), "C", New Annee(2026))
            Assert.True(bord.SaveToDatabase(), String.Join(" | ", Messages))
            Assert.True(bord.ValiderBordereau())

            Dim bordAtm As New BordereauAtm() With {.Organisme = Orga, .AnneeComptable = New Annee(2026), .DateClotureCompte = New DateOnly(2026, 3, 31),
                                                    .Description = "Reversement CVO 1er trimestre"}
            Assert.True(bordAtm.SaveToDatabase(), String.Join(" | ", Messages))
            Dim lu = Bordereau.Load(bord.IdBordereau)
            Assert.True(lu.ReverserAtm(bordAtm), String.Join(" | ", Messages))
            Assert.True(lu.SaveToDatabase(), String.Join(" | ", Messages))
            Assert.True(New BordereauAtmDetail(bordAtm, New Annee(2026)).SaveToDatabase(), String.Join(" | ", Messages))
            bordAtm = BordereauAtm.Load(bordAtm.IdBordereauAtm)
            Assert.Equal(1, bordAtm.NombreElements)
            Dim cvo = bordAtm.CvoTotal.HT.ToString("N2", Globalization.CultureInfo.GetCultureInfo("fr-FR"))

            ' The model of the payment bordereaux and titles: the cover, then the bordereau reversed.
            Using etat As New BordereauAtmEtat(bordAtm, Imprimante, 1, ModeleBordereauAtm.BordereauxTitres)
                Dim pages = TextePdf(ImprimerEtat(etat, bordAtm.LibelleNumeroBordereauAtmComplet)).Split(ChrW(12))
                Assert.Contains("Bordereau A.T.M n° " & bordAtm.LibelleNumeroBordereauAtmComplet, pages(0))
                Assert.Contains("Reversement CVO 1er trimestre", pages(0))
                Assert.Contains("31/03/2026", pages(0))
                Assert.Contains(cvo, pages(0))
                Assert.Contains(bord.LibelleNumeroBordereauComplet, String.Join(ChrW(12), pages.Skip(1)))
            End Using
            ' The model of the herds: the same cover, then the herds whose CVO is reversed.
            Using etat As New BordereauAtmEtat(bordAtm, Imprimante, 1, ModeleBordereauAtm.Cheptels)
                Dim pages = TextePdf(ImprimerEtat(etat, bordAtm.LibelleNumeroBordereauAtmComplet)).Split(ChrW(12))
                Assert.Contains("Earl des Vergers", String.Join(ChrW(12), pages.Skip(1)))
            End Using

            ' A model must be chosen; an ATM bordereau with nothing reversed prints nothing.
            Assert.Throws(Of InvalidOperationException)(Function() New BordereauAtmEtat(bordAtm, Imprimante, 1, ModeleBordereauAtm.NonDefini))
            Dim vide As New BordereauAtm() With {.Organisme = Orga, .AnneeComptable = New Annee(2026), .DateClotureCompte = New DateOnly(2026, 3, 31)}
            Assert.True(vide.SaveToDatabase())
            Messages.Clear()
            Using etat As New BordereauAtmEtat(vide, Imprimante, 1, ModeleBordereauAtm.Cheptels)
                Assert.False(etat.Print())
            End Using
            Assert.NotEmpty(Messages)
        End Sub

    End Class

End Namespace
