Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Editions
Imports Xunit

Namespace Editions

    ''' <summary>Edit history of the invoice letters: document groups, reminders, views, searches.</summary>
    Public Class EditHistoTests
        Inherits EditionsTestBase

        Private Shared Function CompterSuivis(idEdit As Integer) As Long
            Return CLng(Sql("SELECT count(*) FROM dbo.fac_edi_histo_suivi WHERE cdedithisto = $1", idEdit))
        End Function

        <Fact>
        Public Sub InvoiceLetter_History_Reminder_ReadBack_AndLastRankDeleted()
            Dim fact = NouvelleFactureEnregistree(TiersGaec, 2, 4)
            Dim grp As New GrpLettreFactureTest(New Annee(2026))

            ' The first letter: an edition linked to the invoice with its rank 0, waiting for an answer.
            Dim edit = DirectCast(grp.HistoriserEdition(fact, ModeEdition.Ponctuelle, True), EditHistoFact)
            Assert.True(edit.Id > 0)
            Assert.Equal(1L, CLng(Sql("SELECT count(*) FROM dbo.fac_edi_histo WHERE idedithisto = $1 AND extlinktype = 1 AND extlinkid = $2 " &
                                       "AND cdmodele = 101 AND typeedition = 1 AND cdannee = '26' AND numerotiers = '67123001' AND typetiers = 2 AND cdorganisme = 'CA67'",
                                       edit.Id, fact.IdFacture)))
            Assert.Equal(1L, CompterSuivis(edit.Id))

            ' The reminder: rank 0 answered "RE", rank 1 added and waiting.
            Assert.Same(edit, grp.HistoriserRelance(edit, True))
            Assert.Equal(2L, CompterSuivis(edit.Id))
            Assert.Equal("RE", CStr(Sql("SELECT cdreponse FROM dbo.fac_edi_histo_suivi WHERE cdedithisto = $1 AND rang = 0", edit.Id)))
            Assert.True(CBool(Sql("SELECT suivireponse AND cdreponse IS NULL FROM dbo.fac_edi_histo_suivi WHERE cdedithisto = $1 AND rang = 1", edit.Id)))

            ' Read back: one view per rank, from the invoice link, from the tiers, and by id and rank.
            Dim lien As New EditLinkedObjectFact(fact.IdFacture, LinkedObject.Facture)
            Dim vues = EditHistoViewFactCollection.Load(lien)
            Assert.Equal({0, 1}, vues.Select(Function(v) CInt(v.Rang)).OrderBy(Function(r) r).ToArray())
            Assert.All(vues, Sub(v) Assert.Equal("GAEC du Tilleul", v.DenominationTiers))
            Assert.All(vues, Sub(v) Assert.Equal(fact.IdFacture, v.LinkedFacture.IdFacture))
            Assert.Equal(TypeDocEdit.RenvoiCheque, vues(0).Modele.TypeDocument)
            Assert.Equal(2, EditHistoViewFactCollection.Load(fact.Tiers).Count)
            Assert.Equal(2, EditHistoViewFactCollection.Load(fact.Tiers, Orga).Count)
            Assert.Equal(edit.Id, EditHistoFactCollection.Load(lien).Single().Id)
            Assert.Empty(EditHistoFactCollection.Load(New EditLinkedObjectFact(fact.IdFacture, LinkedObject.Commande)))
            Dim relue = EditHistoFact.Load(edit.Id)
            ' Its tiers comes through the loader the application registered, and through no other.
            Dim services = Lordaren.Core.ApplicationServices.Services
            Lordaren.Core.ApplicationServices.Initialize(Nothing)
            Assert.Throws(Of GallaTor.Hosting.DIMissingInitialisationException)(Function() EditHistoFact.Load(edit.Id).Tiers)
            Lordaren.Core.ApplicationServices.Initialize(services)
            Assert.Equal("GAEC du Tilleul", relue.Tiers.Denomination)
            Assert.Equal(New Byte() {0, 1}, relue.Suivis.Select(Function(s) s.Rang).ToArray())
            Assert.Equal("RE", relue.Suivis(0).CodeReponse)
            Assert.Equal(CByte(1), EditHistoSuiviFact.Load(edit.Id, 0).RangMaximum)
            Assert.Null(EditHistoViewFact.Load(edit.Id, 2))

            ' Only the last rank can be deleted; deleting it cancels the reminder's answer on rank 0.
            Assert.False(vues.Single(Function(v) v.Rang = 0).Delete())
            Assert.True(vues.Single(Function(v) v.Rang = 1).Delete())
            Assert.Equal(1L, CompterSuivis(edit.Id))
            Assert.True(CBool(Sql("SELECT suivireponse AND cdreponse IS NULL AND dtreponse IS NULL FROM dbo.fac_edi_histo_suivi WHERE cdedithisto = $1 AND rang = 0", edit.Id)))

            ' With rank 0 alone, deleting it deletes the whole history.
            Assert.True(EditHistoViewFact.Load(edit.Id, 0).Delete())
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_edi_histo WHERE idedithisto = $1", edit.Id)))
            Assert.Equal(0L, CompterSuivis(edit.Id))
            Assert.Empty(EditHistoViewFactCollection.Load(lien))
        End Sub

        <Fact>
        Public Sub Searches_FindLettersWaitingForAnAnswer_AndUnpaidInvoicesToRemind()
            Dim payee = NouvelleFactureEnregistree(TiersGaec, 1, 0)
            Dim impayee = NouvelleFactureEnregistree(TiersGaec, 2, 0)
            Dim recente = NouvelleFactureEnregistree(TiersEarl, 3, 0)
            Dim grp As New GrpLettreFactureTest(New Annee(2026))
            Dim edits = {payee, impayee, recente}.Select(Function(f) DirectCast(grp.HistoriserEdition(f, ModeEdition.Ponctuelle, True), EditHistoFact)).ToArray()
            ' Two letters were printed 40 days ago; the first invoice is paid off since.
            For Each e In edits.Take(2)
                Sql("UPDATE dbo.fac_edi_histo_suivi SET dtheedition = now() - interval '40 days' WHERE cdedithisto = $1", e.Id)
            Next
            Sql("UPDATE dbo.fac_facture SET totalpaye = totalttc, resteapayer = 0 WHERE idfacture = $1", payee.IdFacture)
            ' A letter of another model is never found.
            Dim autre As New EditHistoFact With {.CodeModele = 999, .Annee = New Annee(2026), .TypeEdition = ModeEdition.Ponctuelle,
                                                 .ExternalLink = New EditLinkedObjectFact(impayee.IdFacture, LinkedObject.Facture), .Tiers = impayee.Tiers}
            autre.AddSuivi(New EditHistoSuiviFact With {.Rang = 0, .DateHeureEdition = Date.Now.AddDays(-50), .SuiviReponse = True})
            Assert.True(autre.SaveToDatabase())

            ' Waiting for an answer at a date: the letters printed by then whose last rank expects one.
            Dim attente = EditHistoViewFactCollection.LoadAttenteReponse(Date.Now.AddDays(-30), ModelesTest.CodeLettreFacture, New Annee(2026), Departement.Aucun)
            Assert.Equal({edits(0).Id, edits(1).Id}, attente.Select(Function(v) v.Id).OrderBy(Function(i) i).ToArray())
            Assert.Equal(3, EditHistoViewFactCollection.LoadAttenteReponse(Date.Now.AddMinutes(1), ModelesTest.CodeLettreFacture, New Annee(2026), Departement.Aucun).Count)
            Assert.Empty(EditHistoViewFactCollection.LoadAttenteReponse(Date.Now.AddMinutes(1), ModelesTest.CodeLettreFacture, New Annee(2025), Departement.Aucun))
            ' The department filter is applied on the tiers identifier (both tiers are of the 67).
            Assert.Empty(EditHistoViewFactCollection.LoadAttenteReponse(Date.Now.AddMinutes(1), ModelesTest.CodeLettreFacture, New Annee(2026), Departement.HAUT_RHIN))
            ' The record limit of LoadARelancer is applied in memory.
            Assert.Equal(3, EditHistoFactCollection.LoadARelancer(0, ModelesTest.CodeLettreFacture, New Annee(2026), 0, Departement.Aucun).Count)
            Assert.Single(EditHistoFactCollection.LoadARelancer(0, ModelesTest.CodeLettreFacture, New Annee(2026), 1, Departement.Aucun))

            ' Invoices to remind after 30 days: the unpaid one only.
            Dim aRelancer = EditHistoFactCollection.LoadFactureARelancer(30, ModelesTest.CodeLettreFacture, New Annee(2026), True, True, True, True, 0)
            Assert.Equal(edits(1).Id, aRelancer.Single().Id)
            Assert.Equal(2, EditHistoFactCollection.LoadFactureARelancer(0, ModelesTest.CodeLettreFacture, New Annee(2026), True, True, True, True, 0).Count)
            Assert.Single(EditHistoFactCollection.LoadFactureARelancer(0, ModelesTest.CodeLettreFacture, New Annee(2026), True, True, True, True, 1))

            ' Once reminded, the letter waits for the answer to the reminder, which is not due yet.
            grp.HistoriserRelance(edits(1), True)
            Assert.Empty(EditHistoFactCollection.LoadFactureARelancer(30, ModelesTest.CodeLettreFacture, New Annee(2026), True, True, True, True, 0))
            Dim vue = EditHistoViewFactCollection.LoadAttenteReponse(Date.Now.AddMinutes(1), ModelesTest.CodeLettreFacture, New Annee(2026), Departement.Aucun).
                      Single(Function(v) v.Id = edits(1).Id)
            Assert.Equal(CByte(1), vue.Rang)
        End Sub

        <Fact>
        Public Sub FollowUpRanks_AreSavedByKey_AndTheHistoryOfAnUnknownIdIsNothing()
            Dim fact = NouvelleFactureEnregistree(TiersEarl, 1, 0)
            Dim edit As New EditHistoFact With {.CodeModele = ModelesTest.CodeLettreFacture, .Annee = New Annee(2026), .TypeEdition = ModeEdition.Masse,
                                                .ExternalLink = New EditLinkedObjectFact(fact.IdFacture, LinkedObject.Facture), .Tiers = fact.Tiers, .CodeOrganisme = "CA67 "}
            ' Without a step the history cannot say which rank is the last.
            Assert.True(edit.SaveToDatabase())
            Assert.Equal(0L, CompterSuivis(edit.Id))
            Assert.Equal(0, CInt(Sql("SELECT dbo.sp_getmax_fac_edi_histo_suivi($1)", edit.Id)))

            Dim suivi As New EditHistoSuiviFact With {.CodeEditHisto = edit.Id, .Rang = 0, .DateHeureEdition = New Date(2026, 3, 2, 10, 30, 0), .SuiviReponse = False}
            Assert.True(suivi.SaveToDatabase())
            ' An answer recorded on the step is saved with it.
            suivi.CodeReponse = "OK"
            suivi.DateReponse = New Date(2026, 3, 9)
            Assert.True(suivi.SaveToDatabase())
            Dim relu = EditHistoSuiviFact.Load(edit.Id, 0)
            Assert.Equal("OK", relu.CodeReponse)
            Assert.Equal(New Date(2026, 3, 9), relu.DateReponse)
            Assert.Equal(New Date(2026, 3, 2, 10, 30, 0), relu.DateHeureEdition)
            Assert.True(relu.HasReponse)
            Assert.Single(EditHistoSuiviFactCollection.Load(edit.Id))
            Assert.Null(EditHistoSuiviFact.Load(edit.Id, 5))
            Assert.Null(EditHistoFact.Load(edit.Id + 1000))
            Assert.Null(EditHistoFact.Load(0))

            ' A history read back by tiers and organisation (procedure named with a trailing space in the code).
            Assert.Single(EditHistoFactCollection.Load(fact.Tiers, Orga))
            Assert.Empty(EditHistoFactCollection.Load(fact.Tiers, Lordaren.InterServices.Objets.Organisme.GetOrganisme("ATMRU")))
            Assert.Single(EditHistoFactCollection.Load(fact.Tiers))
        End Sub

        <Fact>
        Public Sub DocumentGroups_OfContributionsAndTiers_LinkTheirHistoryToTheInvoice_OrToNothing()
            Dim cotis = CotisationEnregistree(TiersEarl, 2)
            Dim grpCotis As New GrpAppelCotisationTest(New Annee(2026))
            ' The call for contribution: linked to the contribution's invoice, which finds it among its editions.
            Dim appel = DirectCast(grpCotis.HistoriserEdition(cotis, ModeEdition.Masse, True), EditHistoFact)
            Assert.Equal(LinkedObject.Facture, appel.ExternalLink.TypeObjet)
            Assert.Equal(cotis.Facture.IdFacture, appel.ExternalLink.Id)
            Assert.Equal(appel.Id, Lordaren.Facturation.Objets.Facture.Load(cotis.Facture.IdFacture).EditionAppelCotisation.Id)
            Assert.Equal(Date.MinValue, Lordaren.Facturation.Objets.Facture.Load(cotis.Facture.IdFacture).DateDerniereRelance)
            ' Reminded: the invoice's last reminder is that one.
            grpCotis.HistoriserRelance(appel, True)
            Dim relue = Lordaren.Facturation.Objets.Facture.Load(cotis.Facture.IdFacture)
            Assert.Equal(Date.Today, relue.DateDerniereRelance)
            Assert.Equal("Rappel cotisation n°1", relue.LibelleTypeDerniereRelance)

            ' A letter to the tiers: linked to nothing, found through the tiers; no answer awaited.
            Dim grpTiers As New GrpCourrierTiersTest(New Annee(2026))
            Dim courrier = DirectCast(grpTiers.HistoriserEdition(cotis.Tiers, ModeEdition.Ponctuelle, False), EditHistoFact)
            Assert.Equal(LinkedObject.NoLink, courrier.ExternalLink.TypeObjet)
            Assert.Equal(0L, CLng(Sql("SELECT extlinkid FROM dbo.fac_edi_histo WHERE idedithisto = $1", courrier.Id)))
            Assert.Equal({appel.Id, courrier.Id}, EditHistoFactCollection.Load(cotis.Tiers).Select(Function(h) h.Id).OrderBy(Function(i) i).ToArray())
            ' One view a rank, the newest first.
            Dim vues = EditHistoViewFactCollection.Load(cotis.Tiers)
            Assert.Equal(3, vues.Count)
            Assert.Equal(vues.OrderByDescending(Function(v) v.DateHeureEdition).Select(Function(v) (v.Id, v.Rang)), vues.Select(Function(v) (v.Id, v.Rang)))
            Assert.Empty(EditHistoViewFactCollection.LoadAttenteReponse(Date.Now.AddMinutes(1), ModelesTest.CodeCourrierTiers, New Annee(2026), Departement.Aucun))
            Assert.Single(EditHistoViewFactCollection.LoadAttenteReponse(Date.Now.AddMinutes(1), ModelesTest.CodeAppelCotisation, New Annee(2026), Departement.Aucun))

            ' A letter about a direct-debit membership: linked to nothing either, found through the membership's tiers.
            Dim adh As New Lordaren.Facturation.Objets.AdhesionPrelAuto(Lordaren.InterServices.Objets.Organisme.GetOrganisme("CA67 "),
                Lordaren.Facturation.Objets.CategoriePrestation.GetCategoriePrestation(Lordaren.InterServices.Objets.Organisme.GetOrganisme("CA67 "), "IDEN"),
                cotis.NumeroTiers)
            Dim lettre = DirectCast(New GrpAdhesionPrelAutoTest(New Annee(2026)).HistoriserEdition(adh, ModeEdition.Ponctuelle, False), EditHistoFact)
            Assert.Equal(LinkedObject.NoLink, lettre.ExternalLink.TypeObjet)
            Assert.Equal(ModelesTest.CodeAdhesionPrelAuto, CInt(Sql("SELECT cdmodele FROM dbo.fac_edi_histo WHERE idedithisto = $1", lettre.Id)))
            Assert.Contains(lettre.Id, EditHistoFactCollection.Load(cotis.Tiers).Select(Function(h) h.Id))
        End Sub

    End Class

End Namespace
