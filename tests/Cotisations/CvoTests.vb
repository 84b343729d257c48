Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Process.Export
Imports Xunit

Namespace Cotisations

    Public Class CvoTests
        Inherits CotisationTestBase

        ''' <summary>The CVO summaries of a contribution and of its invoice, built from their lines, stored and read back.</summary>
        <Fact>
        Public Sub BilanCvo_CotisationEtFacture()
            Dim cotis = NouvelleCotisation(TiersEarl)
            Assert.True(cotis.SaveToDatabase())

            Dim bilanCotis = BilanCvoCotisation.Load(cotis.IdComplementCotisation)
            Assert.True(bilanCotis.HasCvo)
            Assert.Equal(35.1D, bilanCotis.CvoBovin.HT)
            Assert.Equal(35.1D, bilanCotis.CvoTotal.HT)
            Assert.Equal(35.1D, cotis.CvoTotal.HT)

            Dim bilanFact = BilanCvoFacture.Load(cotis.Facture.IdFacture)
            Assert.True(bilanFact.HasCvo)
            Assert.Equal(35.1D, bilanFact.CvoBovin.HT)
            ' One contribution is one piece.
            Assert.Equal(1, bilanFact.CvoTotal.NombrePieces)
            Assert.Equal(35.1D, New BilanCvoFacture(cotis.Facture).CvoTotal.HT)

            ' Without CVO the contribution's summary is dropped when it is saved again.
            cotis.AvecCvoBovins = False
            Assert.True(cotis.SaveToDatabase())
            Assert.False(cotis.HasCvo)
            Assert.Null(BilanCvoCotisation.Load(cotis.IdComplementCotisation))
        End Sub

        ''' <summary>
        ''' A contribution's CVO debt put on a transfer slip to the ATM; the slip's CVO summary adds up its
        ''' contributions and the slip's contributions are listed.
        ''' </summary>
        <Fact>
        Public Sub BilanCvo_BordereauTransfertDetteAtm()
            Dim cotis = NouvelleCotisation(TiersEarl)
            Assert.True(cotis.SaveToDatabase())
            Dim bord As New BordereauTransDetteAtm()
            bord.Organisme = Orga
            bord.AnneeComptable = New GallaTor.Objets.References.Annee(2026)
            bord.Campagne = New GallaTor.Objets.References.Annee(2026)
            bord.Description = "Transfert CVO 2026"
            Assert.True(bord.SaveToDatabase())

            ' The unpaid contributions of the type still to transfer, with or without a Muse title.
            Dim nd = GallaTor.Objets.Core.TriState.Flag_Par_Defaut
            Assert.Single(CotisationCollection.LoadForTransfertDetteCvo(TypeIpg, nd, False))
            Assert.Single(CotisationCollection.LoadForTransfertDetteCvo(TypeIpg, GallaTor.Objets.Core.TriState.Faux, False))
            Assert.Empty(CotisationCollection.LoadForTransfertDetteCvo(TypeIpg, GallaTor.Objets.Core.TriState.Vrai, False))

            Assert.True(bord.MajElement(BilanCvoCotisation.Load(cotis.IdComplementCotisation), ActionTransfertAtm.TranfererAtm))

            Assert.Equal(bord.IdBordereauTransDetteAtm, CInt(Sql("SELECT cdtransfertdetteatm FROM dbo.fac_compl_cotisation WHERE idcomplcotisation = $1", cotis.IdComplementCotisation)))
            Assert.Equal({cotis.IdComplementCotisation}, CotisationCollection.Load(bord, False).Select(Function(c) c.IdComplementCotisation))
            Assert.Empty(CotisationCollection.LoadForTransfertDetteCvo(TypeIpg, nd, False))
            Dim bilan = BilanCvoBordereauTransDetteAtm.Load(bord.IdBordereauTransDetteAtm)
            Assert.Equal(35.1D, bilan.CvoBovin.HT)
            Assert.Equal(35.1D, New BilanCvoBordereauTransDetteAtm(bord).CvoTotal.HT)
            ' A contribution whose debt went to the ATM is not deleted.
            Dim lue = Cotisation.Load(cotis.IdComplementCotisation)
            Assert.True(lue.HasDetteCvoTransfereAtm)
            Assert.False(lue.Delete())
        End Sub

        ''' <summary>The CVO/CIE billing settings, and the refusal of an invalid placement or a too long mention line.</summary>
        <Fact>
        Public Sub ParamCvo_LitLesParametresEtRefuseLesValeursInvalides()
            Dim cvo = ParamCvo.NewInstance()
            Assert.Equal("CIE", cvo.SuffixeFactCie)
            Assert.Equal("FACTCIE", cvo.UserFactCie)
            Assert.Equal(TypeLigneExportOctagri.Pied, cvo.MentionAtmPlace)
            Assert.Equal(New DateOnly(2030, 1, 1), cvo.DateDebutQualiac)
            Assert.True(cvo.HasMentionAtm)
            Assert.Equal({1, 2}, cvo.MentionAtm.Keys)
            Assert.Equal("Accord interprofessionnel étendu", cvo.MentionAtm(2))

            Sql("UPDATE interservices.ref_param_divers SET texte = 'CE' WHERE cdparam = 'MENTION_ATM_PLACE'")
            Assert.Equal(TypeLigneExportOctagri.Entete, ParamCvo.NewInstance().MentionAtmPlace)
            Sql("UPDATE interservices.ref_param_divers SET nombre = 0 WHERE cdparam = 'MENTION_ATM_NB_LIG'")
            Assert.Empty(ParamCvo.NewInstance().MentionAtm)

            Sql("UPDATE interservices.ref_param_divers SET texte = 'XX' WHERE cdparam = 'MENTION_ATM_PLACE'")
            Dim ex = Assert.Throws(Of InvalidOperationException)(Function() ParamCvo.NewInstance())
            Assert.Contains("<'XX'>", ex.Message)

            Sql("UPDATE interservices.ref_param_divers SET texte = 'CP' WHERE cdparam = 'MENTION_ATM_PLACE'")
            Sql("UPDATE interservices.ref_param_divers SET nombre = 2 WHERE cdparam = 'MENTION_ATM_NB_LIG'")
            Sql("UPDATE interservices.ref_param_divers SET texte = $1 WHERE cdparam = 'MENTION_ATM_L2'", New String("x"c, 51))
            ex = Assert.Throws(Of InvalidOperationException)(Function() ParamCvo.NewInstance())
            Assert.Contains("MENTION_ATM_L2", ex.Message)
            Sql("UPDATE interservices.ref_param_divers SET texte = $1 WHERE cdparam = 'MENTION_ATM_L2'", New String("x"c, 50))
            Assert.Equal(50, ParamCvo.NewInstance().MentionAtm(2).Length)
        End Sub

    End Class

End Namespace
