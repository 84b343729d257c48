Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets
Imports Xunit

Namespace Cotisations

    Public Class CommandeTests
        Inherits CotisationTestBase

        ''' <summary>An order of the prestation IPG for the farm: 3 tags (10 € HT) and 5 units of CVO (3 € HT).</summary>
        Private Shared Function NouvelleCommande() As Commande
            Dim cde As New Commande()
            cde.Annee = New Annee(2026)
            cde.Organisme = Orga
            cde.NumeroTiers = TiersEarl
            cde.Prestation = Lordaren.Facturation.Objets.Prestation.GetPrestation(Orga, "IPG")
            cde.TypeFacture = "F"
            cde.DateValeur = New DateOnly(2026, 3, 2)
            cde.Articles.Add(New CdeArticle With {.TarifArticle = TarifArticle.GetTarifArticle(1), .NombreElement = 3D})
            cde.Articles.Add(New CdeArticle With {.TarifArticle = TarifArticle.GetTarifArticle(2), .NombreElement = 5D})
            Return cde
        End Function

        ''' <summary>An order with two articles saved; its number is given and its invoice follows.</summary>
        <Fact>
        Public Sub SaveToDatabase_NouvelleCommande_NumeroteEtFacture()
            Dim cde = NouvelleCommande()

            Assert.True(cde.SaveToDatabase())

            Dim id = cde.IdCommande
            Assert.True(id > 0)
            Assert.Equal(2L, CLng(Sql("SELECT count(*) FROM dbo.fac_cde_article WHERE cdcommande = $1", id)))
            Assert.Equal(1, CInt(Sql("SELECT numcommande FROM dbo.fac_cde_commande WHERE idcommande = $1", id)))
            Assert.Equal(1S, cde.NumeroCommande)
            Dim idFact = CInt(Sql("SELECT idfacture FROM dbo.fac_facture WHERE cdcommande = $1", id))
            Assert.Equal(cde.Facture.IdFacture, idFact)
            Assert.Equal(2L, CLng(Sql("SELECT count(*) FROM dbo.fac_article WHERE cdfacture = $1", idFact)))
            Assert.Equal(30D + 15D, cde.Facture.Articles.Sum(Function(a) a.Net.HT))

            ' A second order of the year takes the next number.
            Dim autre = NouvelleCommande()
            Assert.True(autre.SaveToDatabase())
            Assert.Equal(2, CInt(Sql("SELECT numcommande FROM dbo.fac_cde_commande WHERE idcommande = $1", autre.IdCommande)))

            ' A changed quantity regenerates the invoice lines.
            cde.Articles(0).NombreElement = 4D
            Assert.True(cde.SaveToDatabase())
            Assert.Equal(40D + 15D, Commande.Load(id).Facture.Articles.Sum(Function(a) a.Net.HT))
            Assert.Equal(1, CInt(Sql("SELECT numcommande FROM dbo.fac_cde_commande WHERE idcommande = $1", id)))
        End Sub

        ''' <summary>A saved order found by its id, its number, and in the lists; its lines read back.</summary>
        <Fact>
        Public Sub Load_CommandeEnregistree_SeRetrouveParIdNumeroEtCollections()
            Dim cde = NouvelleCommande()
            Assert.True(cde.SaveToDatabase())
            Dim id = cde.IdCommande

            Dim lue = Commande.Load(id)
            Assert.Equal(id, lue.IdCommande)
            Assert.Equal(1S, lue.NumeroCommande)
            Assert.Equal("00001", Commande.BuildNumeroCommande(lue.NumeroCommande))
            Assert.Equal("N/A", Commande.BuildNumeroCommande(0))
            Assert.Equal("67456002", lue.NumeroTiers.Numero)
            Assert.Equal("F", lue.TypeFacture)
            lue.LoadAllRelated()
            Assert.Equal(2, lue.Articles.Count)
            Assert.Equal(cde.Facture.IdFacture, lue.Facture.IdFacture)
            Assert.Equal(cde.Facture.IdFacture, Commande.Load(id).CodeFacture)
            Assert.Equal(id, Commande.Load(1S, "26", Orga).IdCommande)
            Assert.Null(Commande.Load(2S, "26", Orga))

            Assert.Equal({id}, CommandeCollection.Load(TiersEarl, False).Select(Function(c) c.IdCommande))
            Assert.Equal({id}, CommandeCollection.Load(New Annee(2026), "F", Orga, True).Select(Function(c) c.IdCommande))
            Assert.Empty(CommandeCollection.Load(New Annee(2026), "P", Orga, False))
            Dim cat = New Lordaren.PaiementEnLigne.Objets.CategoriePrestation("IDEN", Orga.IdOrganisme, "Identification")
            Assert.Single(CommandeCollection.LoadEncoursForLotCde(Orga, New Annee(2026), cat, True, False, False, False, False, Departement.BAS_RHIN, False))
            Assert.Empty(CommandeCollection.LoadEncoursForLotCde(Orga, New Annee(2026), cat, False, True, True, True, True, Departement.BAS_RHIN, False))

            ' The orders of an order batch and of a payment batch (their invoice's).
            Dim idLot = CInt(Sql("INSERT INTO dbo.fac_lotc_lot_commandes (cdorganisme, cdannee, numlot, dtcreation) VALUES ('CA67 ', '26', 1, '2026-03-03') RETURNING idlotcommandes"))
            Sql("UPDATE dbo.fac_cde_commande SET cdlotcommandes = $1 WHERE idcommande = $2", idLot, id)
            Assert.Equal({id}, CommandeCollection.Load(LotCde.Load(idLot), False).Select(Function(c) c.IdCommande))
            Assert.Empty(CommandeCollection.LoadEncoursForLotCde(Orga, New Annee(2026), cat, True, False, False, False, False, Departement.BAS_RHIN, False))
            Dim idLotPaie = CInt(Sql("INSERT INTO dbo.fac_lot_paiements (cdorganisme, annee, numlot, dtcreation) VALUES ('CA67 ', '26', 1, '2026-03-03') RETURNING idlotpaiements"))
            Sql("UPDATE dbo.fac_facture SET cdlotpaiements = $1, ordrelotpaiements = 1 WHERE cdcommande = $2", idLotPaie, id)
            Assert.Equal({id}, CommandeCollection.Load(LotPaiements.Load(idLotPaie), False).Select(Function(c) c.IdCommande))

            Dim lignes = CdeArticleCollection.Load(id)
            Assert.Equal({3D, 5D}, lignes.Select(Function(a) a.NombreElement))
            Assert.Equal(5D, CdeArticle.Load(lignes(1).IdArticle).NombreElement)
        End Sub

        ''' <summary>A cancelled order's invoice is stamped with the current user; deleting the order deletes its invoice.</summary>
        <Fact>
        Public Sub AnnulerPuisSupprimer_Commande()
            Dim cde = NouvelleCommande()
            Assert.True(cde.SaveToDatabase())
            Dim id = cde.IdCommande
            Dim idFact = cde.Facture.IdFacture

            cde.FactureAnnule = True
            Assert.Equal("TEST", cde.FactureUserAnnulation)
            Assert.True(cde.SaveToDatabase())
            Assert.True(CBool(Sql("SELECT annule FROM dbo.fac_facture WHERE idfacture = $1", idFact)))

            Dim lue = Commande.Load(id)
            Assert.True(lue.Delete())
            Assert.True(lue.SaveToDatabase())
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_cde_commande WHERE idcommande = $1", id)))
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_cde_article WHERE cdcommande = $1", id)))
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_facture WHERE idfacture = $1", idFact)))
        End Sub

        ''' <summary>
        ''' The rules: an order needs its prestation, a value date not after its entry date and a payment
        ''' type for a receipt; a direct debit without a membership is billed as an invoice; an order in a billing request is
        ''' validated and cannot be deleted; a receipt carries its payment.
        ''' </summary>
        <Fact>
        Public Sub Regles_Commande()
            ' A new order, with no year nor tiers yet, reads both codes as empty.
            Dim neuve As New Commande()
            Assert.Equal(String.Empty, neuve.CodeAnnee)
            Assert.Equal(String.Empty, neuve.IdentifiantTiers)

            Dim sansPrestation = NouvelleCommande()
            sansPrestation.Prestation = Nothing
            Assert.False(sansPrestation.SaveToDatabase())

            Dim dateFuture = NouvelleCommande()
            dateFuture.DateValeur = DateOnly.FromDateTime(Date.Today).AddDays(1)
            Assert.False(dateFuture.SaveToDatabase())

            Dim recuSansPaiement = NouvelleCommande()
            recuSansPaiement.TypeFacture = "R"
            recuSansPaiement.TypePaiement = String.Empty
            Assert.False(recuSansPaiement.SaveToDatabase())
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_cde_commande")))

            ' A receipt is paid by cheque unless told otherwise; its invoice carries the payment.
            Dim recu = NouvelleCommande()
            recu.TypeFacture = "R"
            Assert.Equal("C", recu.TypePaiement)
            Assert.True(recu.SaveToDatabase())
            Assert.Equal("C", CStr(Sql("SELECT typepaiement FROM dbo.fac_cde_commande WHERE idcommande = $1", recu.IdCommande)))
            Assert.Equal("C", CStr(Sql("SELECT p.cdtypepaiement FROM dbo.fac_paiement p JOIN dbo.fac_facture f ON f.idfacture = p.cdfacture WHERE f.cdcommande = $1", recu.IdCommande)))

            ' No direct-debit membership for the tiers: the order is billed as an invoice.
            Dim prelevement = NouvelleCommande()
            prelevement.TypeFacture = "P"
            Assert.True(prelevement.SaveToDatabase())
            Assert.Equal("F", CStr(Sql("SELECT typefacture FROM dbo.fac_cde_commande WHERE idcommande = $1", prelevement.IdCommande)))
            Assert.Equal("F", CStr(Sql("SELECT typefacture FROM dbo.fac_facture WHERE cdcommande = $1", prelevement.IdCommande)))

            ' Once its invoice is in a billing request the order is validated: it is not deleted.
            Dim idDemande = CInt(Sql("INSERT INTO dbo.fac_demande_facturation (cdorganisme, annee, numdemande) VALUES ('CA67 ', '26', 1) RETURNING iddemfact"))
            Sql("UPDATE dbo.fac_facture SET cddemandefact = $1 WHERE cdcommande = $2", idDemande, prelevement.IdCommande)
            Dim validee = Commande.Load(prelevement.IdCommande)
            Assert.True(validee.CommandeValidee)
            Assert.False(validee.Delete())
            Assert.Equal(1L, CLng(Sql("SELECT count(*) FROM dbo.fac_cde_commande WHERE idcommande = $1", prelevement.IdCommande)))
        End Sub

        ''' <summary>
        ''' A direct-debit order of a tiers with a membership stays a direct debit, and its discountable articles
        ''' take the prestation's direct-debit discount, in the order and in its invoice.
        ''' </summary>
        <Fact>
        Public Sub Prelevement_AvecAdhesion_RemiseDePrestation()
            Sql("UPDATE dbo.fac_prestations SET tauxremiseprelauto = 0.1 WHERE codeprestation = 'IPG'")
            Lordaren.Facturation.Objets.Prestation.ResetDictionary()
            Sql("INSERT INTO dbo.fac_adh_prel_auto (typetiers, numerotiers, cdorganisme, cdcatprest, dtdebutautorisation, iban, bic) VALUES (1, '67456002', 'CA67', 'IDEN', '2020-01-01', 'FR7630001007941234567890185', 'BDFEFRPPXXX')")
            Dim cde = NouvelleCommande()
            cde.TypeFacture = "P"

            Assert.True(cde.SaveToDatabase())

            Assert.Equal("P", CStr(Sql("SELECT typefacture FROM dbo.fac_cde_commande WHERE idcommande = $1", cde.IdCommande)))
            ' The tags (discountable) take 10 %, the CVO (not discountable) none.
            Assert.Equal({0.1D, 0D}, cde.Articles.Select(Function(a) a.TauxRemise))
            Dim idFact = CInt(Sql("SELECT idfacture FROM dbo.fac_facture WHERE cdcommande = $1", cde.IdCommande))
            Assert.Equal("P", CStr(Sql("SELECT typefacture FROM dbo.fac_facture WHERE idfacture = $1", idFact)))
            Assert.Equal(0.1D, CDec(Sql("SELECT a.tauxremise FROM dbo.fac_article a JOIN dbo.fac_tarif_article t ON t.idtarifarticle = a.cdtarifarticle WHERE a.cdfacture = $1 AND t.cdreference = 'BOUCLE'", idFact)))
            Assert.Equal(27D + 15D, cde.Facture.Articles.Sum(Function(a) a.Net.HT))
        End Sub

    End Class

End Namespace
