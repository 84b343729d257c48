Imports System.IO
Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Process.Export
Imports Lordaren.InterServices.Objets
Imports Xunit

Namespace Exports

    ''' <summary>The Muse interface files of a billing request, the tiers checks, the discount reset.</summary>
    Public Class MuseExportTests
        Inherits ExportTestBase

        ''' <summary>The line of a Muse tiers in MS_TIERS.TXT (mode A: update or create), without its discount figure.</summary>
        Private Shared Function LigneTiers(code As String, raisonSociale As String, codePostal As String) As String
            Return "A 067 M " & code.PadRight(15) & " " & raisonSociale.PadRight(40) & " " & codePostal & " " & "Strasbourg".PadRight(30) & " "
        End Function

        ''' <summary>The start of an article line of FACTU.TXT for a tag tariff (BOUCLE-ID, unit price 10 written).</summary>
        Private Shared Function DebutLigneArticle(codeOctagri As String, numeroTiers As String, quantite As String, Optional detenteur As Boolean = False) As String
            Return If(detenteur, numeroTiers.PadRight(9), Space(9)) & " " & codeOctagri.PadRight(15) & " " & Space(9) & " " & Space(5) & " " & numeroTiers & " " & " " & " " &
                   "02032026" & " " & "BOUCLE-ID".PadRight(15) & " " & quantite & " " & "10.000".PadLeft(13) & " " & Space(13) & " "
        End Function

        <Fact>
        Public Sub InvoiceExport_OfABillingRequest_ZipsTheTiersAndInvoiceFiles_TheListAndThePdf()
            Dim f1 = FactureEnregistree(TiersGaec, "F", 2, 0)
            Dim f2 = FactureEnregistree(TiersEarl, "F", 1, 0, 0.05D)
            Dim dem = DemandeEnregistree("F", "Boucles 2026", f1, f2)
            Assert.Equal("DF001-CAB26", dem.LibelleNumeroDemandeComplet)

            Dim res = New ExportMuse(dem).ExporterInterfaceFacture(Destination, 0)

            Assert.NotNull(res)
            Assert.Equal(Destination & "\Edition de titres - DF001-CAB26.zip", res.ZipFile.FullName)
            Assert.True(res.ZipFile.Exists)
            Assert.False(res.HasTiersExternes)
            Dim zip = LireZip(res.ZipFile.FullName)
            Assert.Equal({"DF001-CAB26.pdf", "FACTU.TXT", "Liste factures DF001-CAB26.xls", "MS_TIERS.TXT"}, zip.Keys.OrderBy(Function(k) k, StringComparer.Ordinal).ToArray())
            ' Only a tiers whose invoices carry a discount gets a tiers line.
            Dim tiers = Assert.Single(Lignes(zip("MS_TIERS.TXT")))
            Assert.StartsWith(LigneTiers("OCT002", "Earl des Vergers", "67100"), tiers)
            Assert.NotEqual("00000", tiers.Substring(tiers.Length - 5))
            ' One line per article; the unit price is written (EXP_MUSE_FILL_PX_HT); a holder-less tiers leaves the first zone blank.
            Dim factu = Lignes(zip("FACTU.TXT"))
            Assert.Equal(2, factu.Length)
            Assert.StartsWith(DebutLigneArticle("OCT001", "67123001", "000002", True), factu(0))
            Assert.StartsWith(DebutLigneArticle("OCT002", "67456002", "000001"), factu(1))
            Assert.Equal(factu(0).Length, factu(1).Length)
            Assert.Contains("GAEC du Tilleul", Text.Encoding.UTF8.GetString(zip("Liste factures DF001-CAB26.xls")))
            Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(zip("DF001-CAB26.pdf"), 0, 4))
            ' The temporary files are gone; the zip is left.
            Assert.DoesNotContain(FichiersEcrits, Function(f) f.EndsWith(".TXT", StringComparison.Ordinal))

            ' Without the fill parameter, a tariff that is not an old one leaves the price zone blank.
            Sql("UPDATE interservices.ref_param_divers SET nombre = 0 WHERE cdparam = 'EXP_MUSE_FILL_PX_HT'")
            res = New ExportMuse(dem).ExporterInterfaceFacture(Destination, 0)
            Assert.Contains(" 000002 " & Space(13) & " ", Lignes(LireZip(res.ZipFile.FullName)("FACTU.TXT"))(0))

            ' With a sample of one company, its files (and a PDF of it) go to "1 premiers", the other company's to "reste";
            ' the full list and PDF stay at the top.
            res = New ExportMuse(dem).ExporterInterfaceFacture(Destination, 1)
            Using archive = System.IO.Compression.ZipFile.OpenRead(res.ZipFile.FullName)
                Dim noms = archive.Entries.Select(Function(e) e.FullName).ToArray()
                Assert.Equal(6, noms.Length)
                Assert.Single(noms, Function(n) n.StartsWith("1 premiers\", StringComparison.Ordinal) AndAlso n.EndsWith("FACTU.TXT", StringComparison.Ordinal))
                Assert.Single(noms, Function(n) n.StartsWith("1 premiers\", StringComparison.Ordinal) AndAlso n.EndsWith("Echantillon.pdf", StringComparison.Ordinal))
                Assert.Single(noms, Function(n) n.StartsWith("reste\", StringComparison.Ordinal) AndAlso n.EndsWith("FACTU.TXT", StringComparison.Ordinal))
                Assert.Single(noms, Function(n) n.StartsWith("reste\", StringComparison.Ordinal) AndAlso n.EndsWith("MS_TIERS.TXT", StringComparison.Ordinal))
            End Using
        End Sub

        <Fact>
        Public Sub InvoiceExport_RefusesProductsUnknownOrPricedOtherwise_AndTiersWithTwoDiscounts()
            Dim f1 = FactureEnregistree(TiersGaec, "F", 2, 0)
            Dim dem = DemandeEnregistree("F", "Boucles 2026", f1)

            ' A product with no Octagri price at the invoice's value date.
            Sql("UPDATE octagri.tarif_produit SET dtdebut = '2026-04-01' WHERE idproduit = 1")
            Assert.Null(New ExportMuse(dem).ExporterInterfaceFacture(Destination, 0))
            Assert.True(MessageShown("Pas de correspondance dans la base Octagri."))
            Assert.Empty(FichiersEcrits)

            ' A price that differs in Octagri (12 € against 10 €).
            TarifArticle.ResetDictionary()
            Sql("UPDATE octagri.tarif_produit SET dtdebut = '2020-01-01', prixunitaireht = 12 WHERE idproduit = 1")
            Assert.Null(New ExportMuse(DemandeEnregistree("F", "Boucles 2026", FactureEnregistree(TiersGaec, "F", 1, 0))).ExporterInterfaceFacture(Destination, 0))
            Assert.True(MessageShown("Tarif différent dans la base Octagri."))

            ' A product Muse does not know.
            TarifArticle.ResetDictionary()
            Sql("UPDATE octagri.tarif_produit SET prixunitaireht = 10 WHERE idproduit = 1")
            Sql("DELETE FROM muse.produit WHERE coprod = 'BOUCLE-ID'")
            Assert.Null(New ExportMuse(DemandeEnregistree("F", "Boucles 2026", FactureEnregistree(TiersGaec, "F", 1, 0))).ExporterInterfaceFacture(Destination, 0))
            Assert.True(MessageShown("Pas de correspondance dans la base Muse."))
            Assert.Empty(FichiersEcrits)

            ' Two invoices of one tiers with different discounts cannot make one tiers line.
            TarifArticle.ResetDictionary()
            Sql("INSERT INTO muse.produit (coetab, cocomp, coprod, libell) VALUES ('067', '01', 'BOUCLE-ID', 'Boucle')")
            Dim deux = DemandeEnregistree("F", "Boucles 2026", FactureEnregistree(TiersEarl, "F", 1, 0, 0.05D), FactureEnregistree(TiersEarl, "F", 2, 0, 0.1D))
            Assert.Null(New ExportMuse(deux).ExporterInterfaceFacture(Destination, 0))
            Assert.True(MessageShown("dont le taux de remise n'est pas identique"))
            Assert.DoesNotContain(FichiersEcrits, Function(f) f.EndsWith(".zip", StringComparison.Ordinal))
        End Sub

        <Fact>
        Public Sub InvoiceExport_TiersKnownOnlyAsExternalMuseTiers_IsListedForTheMail()
            Sql("DELETE FROM muse.tiers WHERE cotier = 'OCT002'")
            Sql("INSERT INTO muse.tiers_externe (coetab, idtiers, natier, cotier, raisoc, commun) VALUES ('067', 4711, 'M', 'OCT002', 'Earl des Vergers', 'Strasbourg')")
            Dim dem = DemandeEnregistree("F", "Boucles 2026", FactureEnregistree(TiersGaec, "F", 2, 0, 0.05D), FactureEnregistree(TiersEarl, "F", 1, 0, 0.05D))

            Dim res = New ExportMuse(dem).ExporterInterfaceFacture(Destination, 0)

            Assert.NotNull(res)
            Assert.True(res.HasTiersExternes)
            Assert.Equal(4711, Assert.Single(res.TiersExternes).IdTiers)
            Assert.StartsWith(LigneTiers("OCT001", "GAEC du Tilleul", "67000"), Assert.Single(Lignes(LireZip(res.ZipFile.FullName)("MS_TIERS.TXT"))))

            ' A tiers Muse does not know at all stops the export.
            Sql("DELETE FROM muse.tiers_externe")
            Assert.Null(New ExportMuse(dem).ExporterInterfaceFacture(Destination, 0))
            Assert.True(MessageShown("n'a pas pû être chargé correctement depuis la base Muse"))
        End Sub

        <Fact>
        Public Sub TiersCheck_DirectDebitInvoiceWithoutSepaRib_FailsTheRequest_AndAddressesAreComparedWithOctagri()
            ' Both tiers pay by direct debit; only the herd's Muse tiers has the SEPA RIB of its membership's IBAN.
            Dim cat = CategoriePrestation.GetCategoriePrestation(Orga, "IDEN")
            For Each t In {TiersGaec, TiersEarl}
                Dim adh As New AdhesionPrelAuto(Orga, cat, t)
                adh.CodeBanque = "12345" : adh.CodeGuichet = "00001" : adh.NumCompte = "00000000001" : adh.CleRib = "93"
                adh.NomBanque = "Banque de l'Ill" : adh.Bic = "BILLFRPPXXX"
                adh.DateDebutAutorisation = New DateOnly(2020, 1, 1)
                Assert.True(adh.SaveToDatabase())
            Next
            Dim iban = AdhesionPrelAuto.Load(TiersGaec, cat, New DateOnly(2026, 3, 2)).Iban
            Sql("INSERT INTO muse.rib (coetab, natier, cotier, nurib, tyrib, iban, bic, rum) VALUES ('067', 'M', 'OCT001', 1, 'PR', $1, 'BILLFRPPXXX', 'RUM-OCT001-1')", iban)
            Dim fGaec = FactureEnregistree(TiersGaec, "P", 2, 0)
            Dim fEarl = FactureEnregistree(TiersEarl, "P", 1, 0)

            Dim export As New ExportMuse(DemandeEnregistree("P", "Prélèvements 2026", fGaec, fEarl))
            Assert.False(export.ValiderTiers())
            Assert.Contains(Messages, Function(m) m.Contains("Aucun RIB actif de type ""PR""", StringComparison.Ordinal) AndAlso m.Contains("Earl des Vergers", StringComparison.Ordinal))
            Assert.DoesNotContain(Messages, Function(m) m.Contains("Aucun RIB", StringComparison.Ordinal) AndAlso m.Contains("GAEC du Tilleul", StringComparison.Ordinal))
            Assert.True(MessageShown("pour 1 facture(s)"))

            ' A RIB without mandate (RUM) is not set up for SEPA.
            Sql("INSERT INTO muse.rib (coetab, natier, cotier, nurib, tyrib, iban, bic, rum) VALUES ('067', 'M', 'OCT002', 1, 'PR', $1, 'BILLFRPPXXX', NULL)", iban)
            Assert.False(export.ValiderTiers())
            Assert.True(MessageShown("n'est pas correctement initialisé pour le mode SEPA"))
            Sql("UPDATE muse.rib SET rum = 'RUM-OCT002-1' WHERE cotier = 'OCT002'")
            Assert.True(export.ValiderTiers())

            ' An inactive Octagri company fails its invoice.
            Sql("UPDATE octagri.entreprise SET actif = 0 WHERE codeoctagri = 'OCT002'")
            Assert.False(export.ValiderTiers())
            Assert.True(MessageShown("possède un statut ""Inactif"" dans OCTAGRI"))
            Sql("UPDATE octagri.entreprise SET actif = 1")

            ' Addresses: the one Octagri keeps elsewhere is returned with its company.
            Assert.Empty(export.VerifierAdressesAvecOctagri())
            Sql("UPDATE octagri.entreprise SET adressevoie = '5 rue Neuve' WHERE codeoctagri = 'OCT002'")
            Dim diff = export.VerifierAdressesAvecOctagri()
            Dim kv = Assert.Single(diff)
            Assert.Equal(fEarl.IdFacture, kv.Key.IdFacture)
            Assert.Equal("5 rue Neuve", kv.Value.AdresseVoie)
            ' An invoice whose company Octagri does not know is returned without company.
            Sql("DELETE FROM octagri.entreprise WHERE codeoctagri = 'OCT001'")
            diff = export.VerifierAdressesAvecOctagri()
            Assert.Equal(2, diff.Count)
            Assert.Null(diff.Single(Function(x) x.Key.IdFacture = fGaec.IdFacture).Value)
        End Sub

        <Fact>
        Public Sub DiscountReset_WritesEveryMuseTiersWithADiscount_AtZero()
            Sql("UPDATE muse.tiers SET remise = 7.5")
            Sql("INSERT INTO muse.tiers (coetab, natier, cotier, raisoc, copost, commun, remise) VALUES ('067', 'M', 'OCT003', 'Sans remise', '67000', 'Strasbourg', 0)")

            Dim fichier = New ExportMuse(ComptaCA67).ExporterInterfaceTiers(Destination, 0)

            Assert.NotNull(fichier)
            Assert.Equal(Destination & "\Nettoyage remise tiers - Comptabilité Chambre 67 - " & Date.Now.ToString("dd-MM-yyyy", Globalization.CultureInfo.InvariantCulture) & ".zip", fichier.FullName)
            Assert.Equal({LigneTiers("OCT001", "GAEC du Tilleul", "67000") & "00000", LigneTiers("OCT002", "Earl des Vergers", "67100") & "00000"},
                         Lignes(LireZip(fichier.FullName)("MS_TIERS.TXT")))

            ' With a sample of one, the first tiers goes to its own file and the other to the rest.
            fichier = New ExportMuse(ComptaCA67).ExporterInterfaceTiers(Destination, 1)
            Using archive = System.IO.Compression.ZipFile.OpenRead(fichier.FullName)
                Assert.Equal(2, archive.Entries.Count)
                Assert.StartsWith("1 premiers\", archive.Entries(0).FullName)
                Assert.StartsWith("reste\", archive.Entries(1).FullName)
            End Using

            ' No tiers with a discount: nothing to write.
            Sql("UPDATE muse.tiers SET remise = 0")
            Assert.Null(New ExportMuse(ComptaCA67).ExporterInterfaceTiers(Destination, 0))
            Assert.True(MessageShown("aucun tiers ne comporte de remise"))
        End Sub

    End Class

End Namespace
