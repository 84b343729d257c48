Imports System.Drawing.Printing
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.UI.Core
Imports Lordaren.Facturation.Editions
Imports Xunit

Namespace Editions

    ''' <summary>Mail merges of invoice and order letters printed to the PDF queue, with their edit history.</summary>
    Public Class PublipostageTests
        Inherits EditionsTestBase

        Private Shared Function Historiques(fact As Lordaren.Facturation.Objets.Facture) As EditHistoFactCollection
            Return EditHistoFactCollection.Load(New EditLinkedObjectFact(fact.IdFacture, LinkedObject.Facture))
        End Function

        Private Shared Function NombreElements(publipostage As IBasePublipostage) As Integer
            Return DirectCast(publipostage.UntypedItems, ICollection).Count
        End Function

        <Fact>
        Public Sub MailMerge_OfTwoInvoices_PrintsTwoLetters_ToThePdfQueue_AndRecordsTheirHistory()
            Dim f1 = NouvelleFactureEnregistree(TiersGaec, 2, 4)
            Dim f2 = NouvelleFactureEnregistree(TiersEarl, 1, 0)
            Dim bon As New BonCotisationTest()
            bon.LoadPublipostageRenvoiCheque(f1)
            Dim lettre = Assert.IsType(Of LettreFactureTest)(bon.Publipostage)
            Assert.Equal(New Annee(2026), lettre.Annee)
            bon.AjouterElement(f1)
            bon.AjouterElement(f2)
            Assert.Equal(2, NombreElements(bon.Publipostage))

            Dim avant = FichiersPdf()
            bon.Print(New ChoosePrinterEventArgs(Imprimante))
            Dim pdf = AttendrePdf(avant, "Earl des Vergers")
            ' One merged letter a page, in the order the invoices were added.
            Assert.Equal(2, PagesPdf(pdf))
            Dim pages = TextePdf(pdf).Split(ChrW(12))
            Assert.Contains("GAEC du Tilleul", pages(0))
            Assert.Contains("36,66", pages(0))
            Assert.Contains("facture n° " & f1.NumeroOrdre, pages(0))
            Assert.Contains("Earl des Vergers", pages(1))
            Assert.Contains("12,00", pages(1))
            Assert.DoesNotContain("«", pages(0) & pages(1))
            ' Printed letters leave the mail merge.
            Assert.Equal(0, NombreElements(bon.Publipostage))

            ' One edit history each, of the letter model, rank 0 waiting for an answer.
            For Each f In {f1, f2}
                Dim h = Historiques(f).Single()
                Assert.Equal(ModelesTest.CodeLettreFacture, h.CodeModele)
                Assert.Equal(ModeEdition.Ponctuelle, h.TypeEdition)
                Assert.Equal(f.NumeroTiers.Numero, h.NumeroTiers.Numero)
                Dim suivi = h.Suivis.Single()
                Assert.Equal(CByte(0), suivi.Rang)
                Assert.True(suivi.SuiviReponse)
                Assert.False(suivi.HasReponse)
                ' The invoice finds the letter among its editions.
                Dim relue = Lordaren.Facturation.Objets.Facture.Load(f.IdFacture)
                Assert.True(relue.HasEditionLettreAnomalie)
                Assert.Equal(h.Id, relue.EditionLettreAnomalie.Id)
            Next

            ' A reprint of a historised letter prints it again without a new history.
            Dim vue = EditHistoViewFactCollection.Load(New EditLinkedObjectFact(f1.IdFacture, LinkedObject.Facture)).Single()
            avant = FichiersPdf()
            bon.Reedition(vue)
            pdf = AttendrePdf(avant, "GAEC du Tilleul")
            Assert.Equal(1, PagesPdf(pdf))
            Assert.Equal(2L, CLng(Sql("SELECT count(*) FROM dbo.fac_edi_histo_suivi")))
        End Sub

        <Fact>
        Public Sub Reminders_AndAnswers_AreSearched_Printed_AndRecorded_ThroughTheMailMerge()
            Dim f1 = NouvelleFactureEnregistree(TiersGaec, 2, 0)
            Dim f2 = NouvelleFactureEnregistree(TiersEarl, 1, 0)
            Dim lettre As New LettreFactureTest(New Annee(2026))
            Assert.True(lettre.CanEditPonctuelle)
            Assert.True(lettre.CanEditRelance)
            Assert.True(lettre.CanSuiviReponse)
            Assert.False(lettre.CanEditMasse)
            Assert.Equal(CType(ModelesTest.CodeLettreFacture, IdPublipostage), DirectCast(lettre, IFacturationCapaciteEdition).FacturationEditionId)
            lettre.AjouterElement(f1)
            lettre.AjouterElement(f2)
            Dim avant = FichiersPdf()
            Assert.Equal(2, lettre.Print(True, True, New ChoosePrinterEventArgs(Imprimante)))
            AttendrePdf(avant, "Earl des Vergers")

            ' Nothing to remind before the delay is over.
            lettre.RechercherRelances(0, 30)
            Assert.Empty(lettre.RelanceItems)
            ' 40 days later, both invoices are still unpaid: both letters are found, unselected.
            Sql("UPDATE dbo.fac_edi_histo_suivi SET dtheedition = now() - interval '40 days'")
            lettre.RechercherRelances(0, 30)
            Assert.Equal(2, lettre.RelanceItems.Count)
            ' The reminder of the GAEC's letter only is printed and recorded as rank 1.
            lettre.RelanceItems.Single(Function(i) DirectCast(i.Element, EditHistoFact).ExternalLink.Id = f1.IdFacture).Selected = True
            avant = FichiersPdf()
            Assert.Equal(1, lettre.Print(True, True, New ChoosePrinterEventArgs(Imprimante)))
            Dim pdf = AttendrePdf(avant, "GAEC du Tilleul")
            Assert.Equal(1, PagesPdf(pdf))
            Dim h1 = Historiques(f1).Single()
            Assert.Equal(New Byte() {0, 1}, h1.Suivis.Select(Function(s) s.Rang).ToArray())
            Assert.Equal("RE", h1.Suivis(0).CodeReponse)
            Assert.Single(Historiques(f2).Single().Suivis)

            ' Letters waiting for an answer now: the reminder of the GAEC and the first letter of the Earl.
            lettre.RechercherNonReponses(Departement.Aucun)
            Assert.Equal(2, lettre.AttenteReponseItems.Count)
            Dim attenteEarl = lettre.AttenteReponseItems.Single(Function(i) DirectCast(i.Element, EditHistoViewFact).Id = Historiques(f2).Single().Id)
            attenteEarl.Selected = True
            Assert.Equal(1, lettre.ValiderReponses("OK", New Date(2026, 4, 20)))
            Dim suiviEarl = Historiques(f2).Single().Suivis.Single()
            Assert.Equal("OK", suiviEarl.CodeReponse)
            Assert.Equal(New Date(2026, 4, 20), suiviEarl.DateReponse)
            ' Once answered, the Earl's letter is neither waiting nor to remind.
            lettre.RechercherNonReponses(Departement.Aucun)
            Assert.Single(lettre.AttenteReponseItems)
            lettre.RechercherRelances(0, 0)
            Assert.Equal(h1.Id, DirectCast(lettre.RelanceItems.Single().Element, EditHistoFact).Id)
        End Sub

        <Fact>
        Public Sub Print_ToAnUnknownPrinter_Fails_AndRecordsNothing_WhileRefusedLoadsKeepOrDropTheModel()
            Dim f1 = NouvelleFactureEnregistree(TiersGaec, 1, 0)
            Dim bon As New BonCotisationTest()
            bon.LoadPublipostageRenvoiCheque(f1)
            bon.AjouterElement(f1)

            ' A printer CUPS does not know: the framework's InvalidPrinterException, no history, the letter stays.
            Assert.Throws(Of InvalidPrinterException)(Sub() bon.Print(New ChoosePrinterEventArgs("IMPRIMANTE_INCONNUE_WEDIT")))
            Assert.Empty(Historiques(f1))
            Assert.Equal(1, NombreElements(bon.Publipostage))
            ' A printer choice given up prints nothing; nothing selected prints nothing either.
            Dim abandon As New ChoosePrinterEventArgs(Imprimante) With {.Cancel = True}
            Assert.Equal(0, bon.Publipostage.Print(True, True, abandon))
            bon.Publipostage.SelectNone()
            Assert.Equal(0, bon.Publipostage.Print(True, True, New ChoosePrinterEventArgs(Imprimante)))
            Assert.Empty(Historiques(f1))

            ' A receipt letter refused for an invoice that is no receipt keeps the loaded mail merge...
            Dim charge = bon.Publipostage
            bon.LoadPublipostageRecu(f1)
            Assert.Same(charge, bon.Publipostage)
            ' ...while a receipt whose voucher has no receipt model drops it.
            Dim recu = NouvelleFacture(TiersGaec, 1, 0)
            recu.TypeFacture = "R"
            Assert.True(recu.EstRecu)
            bon.LoadPublipostageRecu(recu)
            Assert.Null(bon.Publipostage)
            ' Without a loaded mail merge, adding and printing do nothing.
            bon.AjouterElement(f1)
            bon.Print(New ChoosePrinterEventArgs(Imprimante))
            Assert.Empty(Historiques(f1))

            ' The CVO abandon letter of a 2010 contribution is for an invoice that still has CVO.
            Dim sansCvo = NouvelleFacture(TiersGaec, 1, 0) : sansCvo.Annee = New Annee(2010)
            bon.LoadPublipostageLettreAbandonCvo(sansCvo)
            Assert.Null(bon.Publipostage)
            Dim avecCvo = NouvelleFacture(TiersGaec, 1, 4) : avecCvo.Annee = New Annee(2010)
            bon.LoadPublipostageLettreAbandonCvo(avecCvo)
            Assert.IsType(Of LettreFactureTest)(bon.Publipostage)
        End Sub

        <Fact>
        Public Sub MassReceiptSearch_FindsTheReceiptsOfTheYearAndPrestation_ForAtMostTheTiersAsked()
            Dim recus As New List(Of Lordaren.Facturation.Objets.Facture)
            For Each t In {TiersGaec, TiersGaec, TiersEarl, TiersEarl}
                Dim f = NouvelleFacture(t, 1, 0)
                f.TypeFacture = "R"
                Assert.True(f.SaveToDatabase())
                recus.Add(f)
            Next
            ' An invoice that is no receipt, and a cancelled receipt, are never searched.
            NouvelleFactureEnregistree(TiersGaec, 2, 0)
            recus(3).Annule = True
            recus(3).MotifAnnulation = "Doublon"
            Assert.True(recus(3).SaveToDatabase())
            Dim prest = Lordaren.Facturation.Objets.Prestation.GetPrestation(1)

            Dim tous = Lordaren.Facturation.Objets.FactureCollection.LoadForRecu(0, ModelesTest.CodeLettreFacture, New Annee(2026), prest)
            Assert.Equal(recus.Take(3).Select(Function(f) f.IdFacture).OrderBy(Function(i) i), tous.Select(Function(f) f.IdFacture).OrderBy(Function(i) i))
            ' At most one tiers: all the receipts of that tiers.
            Dim unTiers = Lordaren.Facturation.Objets.FactureCollection.LoadForRecu(1, ModelesTest.CodeLettreFacture, New Annee(2026), prest)
            Assert.Single(unTiers.Select(Function(f) f.NumeroTiers.Numero).Distinct())
            Assert.Empty(Lordaren.Facturation.Objets.FactureCollection.LoadForRecu(0, ModelesTest.CodeLettreFacture, New Annee(2025), prest))
        End Sub

        <Fact>
        Public Sub OrderFormLetters_OfTwoOrders_ArePrinted_AndHistorisedOnTheOrders()
            ' The order form the application ships (read from its assembly's resource), with its mail merge.
            Dim bon = Assert.IsType(Of BonCommandeTest)(New GroupeBonsTest().Bons.Single())
            Assert.Equal("BON-IPG-2026", bon.UniqueId)
            Dim commandes As New List(Of Lordaren.Facturation.Objets.Commande)
            For Each t In {TiersEarl, TiersGaec}
                Dim cde As New Lordaren.Facturation.Objets.Commande()
                cde.Annee = New Annee(2026)
                cde.Organisme = Orga
                cde.NumeroTiers = t
                cde.Prestation = Lordaren.Facturation.Objets.Prestation.GetPrestation(Orga, "IPG")
                cde.TypeFacture = "F"
                cde.DateValeur = New DateOnly(2026, 3, 2)
                cde.Articles.Add(New Lordaren.Facturation.Objets.CdeArticle With {.TarifArticle = Lordaren.Facturation.Objets.TarifArticle.GetTarifArticle(1), .NombreElement = 3D})
                Assert.True(cde.SaveToDatabase())
                ' Read back: the order saved has its number (given by the database) only once reloaded.
                commandes.Add(Lordaren.Facturation.Objets.Commande.Load(cde.IdCommande))
            Next

            ' The CVO abandon letter is for an invoice that still has CVO.
            bon.LoadPublipostageLettreAbandonCvo(NouvelleFacture(TiersEarl, 1, 0))
            Assert.Null(bon.Publipostage)
            bon.LoadPublipostageLettreAbandonCvo(NouvelleFacture(TiersEarl, 1, 4))
            Assert.IsType(Of LettreFactureTest)(bon.Publipostage)

            bon.LoadPublipostageBonFabricant(commandes(0))
            Assert.IsType(Of BonFabricantTest)(bon.Publipostage)
            Assert.Equal(ModelesTest.CodeBonFabricant, bon.Publipostage.CodeModele)
            For Each cde In commandes
                bon.AjouterElement(cde)
            Next
            Dim avant = FichiersPdf()
            bon.Print(New ChoosePrinterEventArgs(Imprimante))
            Dim pdf = AttendrePdf(avant, "Bon de commande fabricant")
            Assert.Equal(2, PagesPdf(pdf))
            Dim pages = TextePdf(pdf).Split(ChrW(12))
            Assert.Contains("commande n° " & CInt(Sql("SELECT numcommande FROM dbo.fac_cde_commande WHERE idcommande = $1", commandes(0).IdCommande)), pages(0))
            Assert.Contains("commande n° " & CInt(Sql("SELECT numcommande FROM dbo.fac_cde_commande WHERE idcommande = $1", commandes(1).IdCommande)), pages(1))
            Assert.Contains("Earl des Vergers", pages(0))
            Assert.Contains("36,00", pages(0))
            Assert.Contains("GAEC du Tilleul", pages(1))

            ' Each letter is historised on its order.
            For Each cde In commandes
                Dim h = EditHistoFactCollection.Load(New EditLinkedObjectFact(cde.IdCommande, LinkedObject.Commande)).Single()
                Assert.Equal(ModelesTest.CodeBonFabricant, h.CodeModele)
                Assert.Equal(cde.IdCommande, h.LinkedCommande.IdCommande)
                Assert.Single(h.Suivis)
            Next
            ' Reset, the form has no mail merge: adding and printing do nothing.
            bon.ResetPublipostage()
            Assert.Null(bon.Publipostage)
            bon.AjouterElement(commandes(0))
            bon.Print(New ChoosePrinterEventArgs(Imprimante))
            Assert.Equal(2L, CLng(Sql("SELECT count(*) FROM dbo.fac_edi_histo")))
        End Sub

    End Class

End Namespace
