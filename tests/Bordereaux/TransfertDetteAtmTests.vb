Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets
Imports Xunit

Namespace Bordereaux

    ''' <summary>CVO debt-transfer slips to the ATM, their contributions and sendings.</summary>
    Public Class TransfertDetteAtmTests
        Inherits BordereauxTestBase

        ''' <summary>
        ''' Builds an unsaved slip for the organisation with accounting year and campaign both 2026;
        ''' the rules test raises the campaign to 2027 to see it refused.
        ''' </summary>
        Private Shared Function NouveauBordereau() As BordereauTransDetteAtm
            Dim bord As New BordereauTransDetteAtm()
            bord.Organisme = Orga
            bord.AnneeComptable = New Annee(2026)
            bord.Campagne = New Annee(2026)
            bord.Description = "Transfert CVO bovine 2026"
            Return bord
        End Function

        <Fact>
        Public Sub DebtTransferSlip_TakesAContribution_IsValidatedAndUnvalidated_AndRecordsItsSendings()
            ' A contribution with its bovine CVO (10 cows) can be transferred.
            Dim cotis = CotisationEnregistree(12, 10)
            Dim typCot = TypeCotisation.GetTypeCotisation(1)
            ' With TriState.UseDefault the one CVO-bearing contribution is a candidate; with
            ' TriState.True the query returns none.
            Dim candidates = BilanCvoCotisationCollection.LoadForTransfertDetteCvo(typCot, TriState.UseDefault)
            Assert.Single(candidates)
            Assert.Empty(BilanCvoCotisationCollection.LoadForTransfertDetteCvo(typCot, TriState.True))

            Dim bord = NouveauBordereau()
            AssertSaved(bord.SaveToDatabase())
            Dim relu = BordereauTransDetteAtm.Load(bord.IdBordereauTransDetteAtm)
            ' The first slip saved for the organisation and year receives order number 1, and
            ' holding no contribution it is not used.
            Assert.Equal(CByte(1), relu.NumeroOrdre)
            Assert.False(relu.EstUtilise)

            ' The contribution moves into the slip.
            Assert.True(relu.MajElement(candidates(0), ActionTransfertAtm.TranfererAtm))
            Assert.Equal(bord.IdBordereauTransDetteAtm, CInt(Sql("SELECT cdtransfertdetteatm FROM dbo.fac_compl_cotisation WHERE idcomplcotisation = $1", cotis.IdComplementCotisation)))
            Assert.Empty(BilanCvoCotisationCollection.LoadForTransfertDetteCvo(typCot, TriState.UseDefault))
            Assert.Equal(1, relu.NombreCotisations)
            Assert.True(relu.EstUtilise)
            ' The slip's CVO is its contribution's.
            Dim cvoCotisation = CDec(Sql("SELECT cvototalht FROM dbo.fac_bilan_cvo WHERE typepiece = 6 AND codeexterne = $1", cotis.IdComplementCotisation))
            Assert.True(cvoCotisation > 0D)
            Assert.Equal(cvoCotisation, relu.CvoTotal.HT)
            Assert.Equal(cvoCotisation, CDec(Sql("SELECT cvototalht FROM dbo.fac_bilan_cvo WHERE typepiece = 5 AND codeexterne = $1", bord.IdBordereauTransDetteAtm)))
            Assert.Equal({cotis.IdComplementCotisation}, CotisationCollection.Load(relu, False).Select(Function(c) c.IdComplementCotisation).ToArray())
            Assert.Equal({cotis.Facture.IdFacture}, FactureCollection.Load(relu).Select(Function(f) f.IdFacture).ToArray())
            ' The slip is found by organisation and year, by accounting and year, and by
            ' organisation alone.
            Assert.Single(BordereauTransDetteAtmCollection.Load(Orga, New Annee(2026)))
            Assert.Single(BordereauTransDetteAtmCollection.Load(ComptaCab, New Annee(2026)))
            Assert.Single(BordereauTransDetteAtmCollection.Load(Orga))

            ' Validated, then unvalidated.
            relu.ValiderBordereauAtm()
            Assert.True(BordereauTransDetteAtm.Load(bord.IdBordereauTransDetteAtm).HasValidation)
            relu.OterValidationBordereauAtm()
            Assert.False(BordereauTransDetteAtm.Load(bord.IdBordereauTransDetteAtm).HasValidation)

            ' Its sendings to the ATM.
            Dim envoi As New BordereauTransDetteAtmEnvoi(relu, New Date(2026, 5, 4, 10, 30, 0), "TEST")
            AssertSaved(envoi.SaveToDatabase())
            ' A sending is found by slip and exact send time; 2026-05-05 at midnight is not the 4
            ' May 10:30 sending.
            Assert.True(BordereauTransDetteAtmEnvoi.IdExists(relu, New Date(2026, 5, 4, 10, 30, 0)))
            Assert.False(BordereauTransDetteAtmEnvoi.IdExists(relu, New Date(2026, 5, 5)))
            Assert.Equal("TEST", BordereauTransDetteAtmEnvoi.Load(envoi.IdBordereauTransDetteAtmEnvoi).UserEnvoi)
            Assert.True(BordereauTransDetteAtm.Load(bord.IdBordereauTransDetteAtm).HasEnvois)

            ' Taken out again, the contribution is free and the slip unused.
            relu = BordereauTransDetteAtm.Load(bord.IdBordereauTransDetteAtm)
            ' OterTransfertAtm on the slip's whole list sets the link column back to NULL, so the
            ' slip is unused and the contribution a candidate again.
            Assert.True(relu.MajElement(relu.Cotisations, ActionTransfertAtm.OterTransfertAtm))
            Assert.True(Sql("SELECT cdtransfertdetteatm FROM dbo.fac_compl_cotisation WHERE idcomplcotisation = $1", cotis.IdComplementCotisation) Is DBNull.Value)
            Assert.False(relu.EstUtilise)
            Assert.Single(BilanCvoCotisationCollection.LoadForTransfertDetteCvo(typCot, TriState.UseDefault))
        End Sub

        <Fact>
        Public Sub NewDebtTransferSlip_KeepsTheNumberTheDatabaseGaveIt_AndSavesTheSendingsAddedBeforeItsFirstSave()
            Dim bord = NouveauBordereau()
            ' The sending is added before the slip has an id; the first save must store the slip
            ' before its sendings, which the IdExists check proves.
            bord.Envois.Add(New BordereauTransDetteAtmEnvoi(bord, New Date(2026, 5, 4, 10, 30, 0), "TEST"))
            AssertSaved(bord.SaveToDatabase())
            ' The label pads order number 1 to three digits and appends the accounting and the
            ' last two digits of 2026.
            Assert.Equal("TDATM001-CAB26", bord.LibelleNumeroBordereauTransDetteAtmComplet)
            Assert.True(BordereauTransDetteAtmEnvoi.IdExists(bord, New Date(2026, 5, 4, 10, 30, 0)))

            bord.Description = "Transfert CVO 2026"
            ' An update must keep the order number given by the first save rather than draw a new
            ' one.
            AssertSaved(bord.SaveToDatabase())
            Assert.Equal(CByte(1), BordereauTransDetteAtm.Load(bord.IdBordereauTransDetteAtm).NumeroOrdre)
        End Sub

        <Fact>
        Public Sub DebtTransferSlip_Rules_RefuseACampaignAfterTheYear_AContributionWithoutCvo_AndDeletingAUsedSlip()
            Dim bord = NouveauBordereau()
            bord.Campagne = New Annee(2027)
            ' Campaign 2027 is after the accounting year 2026 and is refused; set back to 2026,
            ' the same slip saves.
            Assert.False(bord.SaveToDatabase())
            AssertMessage("ne peut être supérieure")
            bord.Campagne = New Annee(2026)
            AssertSaved(bord.SaveToDatabase())

            ' A contribution billing no CVO cannot be transferred.
            Dim sansCvo = CotisationEnregistree(5, 0)
            ' CotisationEnregistree(5, 0) bills no CVO, so the transfer returns False with that
            ' message.
            Assert.False(sansCvo.TransfererDetteCvoAtm(bord))
            AssertMessage("il n'y a pas de C.V.O")

            ' A slip holding a contribution cannot be deleted; an empty one can.
            Dim cotis = CotisationEnregistree(12, 10)
            Dim relu = BordereauTransDetteAtm.Load(bord.IdBordereauTransDetteAtm)
            Dim lue = Cotisation.Load(cotis.IdComplementCotisation)
            Assert.True(lue.TransfererDetteCvoAtm(relu))
            AssertSaved(lue.SaveToDatabase())
            ' Already in a slip, it cannot go into another one.
            Dim autre = NouveauBordereau()
            AssertSaved(autre.SaveToDatabase())
            ' Reloaded, the contribution already belongs to the first slip, so another slip is
            ' refused, and the first slip refuses deletion while the contribution is attached.
            Assert.False(Cotisation.Load(cotis.IdComplementCotisation).TransfererDetteCvoAtm(autre))
            AssertMessage("appartient d")
            Assert.False(relu.Delete())
            AssertMessage("rattach")
            lue = Cotisation.Load(cotis.IdComplementCotisation)
            Assert.True(lue.OterTransfertDetteCvoAtm())
            AssertSaved(lue.SaveToDatabase())
            relu = BordereauTransDetteAtm.Load(bord.IdBordereauTransDetteAtm)
            ' Once the contribution is taken out and saved, the slip is empty; Delete succeeds,
            ' and after the save Load returns Nothing.
            Assert.True(relu.Delete())
            AssertSaved(relu.SaveToDatabase())
            Assert.Null(BordereauTransDetteAtm.Load(bord.IdBordereauTransDetteAtm))
        End Sub

    End Class

End Namespace
