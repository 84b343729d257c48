Imports System.IO
Imports GallaTor.UI.Core
Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Process.Export
Imports Lordaren.Octagri.Process
Imports Xunit

Namespace Exports

    ''' <summary>The Octagri export of a billing request of Octagri invoices (type O).</summary>
    Public Class OctagriExportTests
        Inherits ExportTestBase

        ''' <summary>The article line of the CSV (no tiers number for these tiers types, no unit price, no comment).</summary>
        Private Shared Function LigneArticle(cleRdo As String, titre As String, dateCreation As String, codeExterne As String, quantite As String, utilisateur As String) As String
            Return $"{cleRdo};CH67;AR;;;;;;{titre};{dateCreation};{dateCreation};{codeExterne};{quantite};;;{utilisateur};;IDENT;" & New String(";"c, 21)
        End Function

        <Fact>
        Public Sub OctagriExport_WritesOneCsvLinePerArticle_WithTheListAndThePdf()
            Dim f1 = FactureEnregistree(TiersGaec, "O", 2, 0)
            Dim f2 = FactureEnregistree(TiersEarl, "O", 1, 0)
            Dim dem = DemandeEnregistree("O", "Boucles 2026", f1, f2)

            Dim res = ExportOctagri.ExporterOctagri(dem, Destination, AnomalieTiersSet.Aucune)

            Assert.NotNull(res)
            Assert.Equal(Destination & "\Edition de titres - DF001-CAB26.zip", res.ZipFile.FullName)
            Dim zip = LireZip(res.ZipFile.FullName)
            Dim csvNom = Assert.Single(zip.Keys, Function(k) k.StartsWith("FACTEXT_", StringComparison.Ordinal))
            Assert.Matches("^FACTEXT_\d{14}\.csv$", csvNom)
            Assert.Contains("Liste factures DF001-CAB26.xls", zip.Keys)
            Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(zip("DF001-CAB26.pdf"), 0, 4))
            ' UTF-8 without byte order mark, lines in the order of the RDO keys, no newline after the last.
            Dim csv = zip(csvNom)
            Assert.NotEqual(&HEF, csv(0))
            Dim texte = Text.Encoding.UTF8.GetString(csv)
            Assert.False(texte.EndsWith(vbLf, StringComparison.Ordinal))
            Dim arts = {Facture.Load(f1.IdFacture), Facture.Load(f2.IdFacture)}.Select(Function(f) (Fact:=f, Art:=f.Articles(0))).OrderBy(Function(x) x.Art.OctagriCleRdo).ToArray()
            Dim attendu = arts.Select(Function(x) LigneArticle(x.Art.OctagriCleRdo, "CA67_ID_Boucles 2026", x.Fact.DateCreation.ToShortDateString(), "CA67-BOUCLE",
                                                              If(x.Fact.IdFacture = f1.IdFacture, "2.00", "1.00"), "OCTUSER1")).ToArray()
            Assert.Equal(attendu, texte.Split(Environment.NewLine))
            Assert.StartsWith("CA67_", arts(0).Art.OctagriCleRdo)
        End Sub

        <Fact>
        Public Sub OctagriExport_Rules_NoOctagriPrice_TiersAnomaly_LongTitle_AndTheCvoMention()
            Dim dem = DemandeEnregistree("O", "Boucles 2026", FactureEnregistree(TiersGaec, "O", 2, 0))

            ' A product with no Octagri price at the invoice's value date is refused.
            Sql("DELETE FROM octagri.tarif_produit WHERE idproduit = 1")
            Assert.Null(ExportOctagri.ExporterOctagri(dem, Destination, AnomalieTiersSet.Aucune))
            Assert.True(MessageShown("Pas de correspondance dans la base OCTAGRI."))
            Assert.Empty(FichiersEcrits)
            Sql("INSERT INTO octagri.tarif_produit (idproduit, dtdebut, dtfin, prixunitaireht) VALUES (1, '2020-01-01', NULL, 10)")

            ' A tariff whose reference has no external code is refused.
            Sql("UPDATE dbo.fac_reference_articles SET codeexterne = NULL WHERE idreference = 'BOUCLE'")
            ReferenceArticle.ResetDictionary()
            TarifArticle.ResetDictionary()
            Assert.Null(ExportOctagri.ExporterOctagri(DemandeEnregistree("O", "Boucles 2026", FactureEnregistree(TiersGaec, "O", 1, 0)), Destination, AnomalieTiersSet.Aucune))
            Assert.True(MessageShown("La référence du tarif ne dispose pas de code externe."))
            Sql("UPDATE dbo.fac_reference_articles SET codeexterne = 'CA67-BOUCLE' WHERE idreference = 'BOUCLE'")
            ReferenceArticle.ResetDictionary()
            TarifArticle.ResetDictionary()

            ' An inactive Octagri company is refused unless that anomaly is ignored.
            dem = DemandeEnregistree("O", "Boucles 2026", FactureEnregistree(TiersGaec, "O", 2, 0))
            Sql("UPDATE octagri.entreprise SET actif = 0 WHERE codeoctagri = 'OCT001'")
            Assert.Null(ExportOctagri.ExporterOctagri(dem, Destination, AnomalieTiersSet.Aucune))
            Assert.True(MessageShown("pour 1 facture(s), le tiers présente des anomalies"))
            Assert.NotNull(ExportOctagri.ExporterOctagri(dem, Destination, New AnomalieTiersSet({AnomalieTiers.EntrepriseInactive})))
            Sql("UPDATE octagri.entreprise SET actif = 1")

            ' An order title over 50 characters is cut only if the user says yes; the default answer (no) stops the export.
            Dim longue = DemandeEnregistree("O", "Boucles d'identification de la campagne 2026", FactureEnregistree(TiersGaec, "O", 1, 0))
            Assert.Null(ExportOctagri.ExporterOctagri(longue, Destination, AnomalieTiersSet.Aucune))
            Assert.True(MessageShown("va s'arrêter car une erreur s'est produite"))
            UserMessage.InputReader = New StringReader("o" & vbLf)
            Dim res = ExportOctagri.ExporterOctagri(longue, Destination, AnomalieTiersSet.Aucune)
            Dim csv = Text.Encoding.UTF8.GetString(LireZip(res.ZipFile.FullName).First(Function(kv) kv.Key.StartsWith("FACTEXT_", StringComparison.Ordinal)).Value)
            Assert.Contains(";CA67_ID_Boucles d'identification de la campagne 20;", csv)

            ' An invoice with CVO is sent under the CIE user, and the ATM mention follows its first CVO article once (foot lines, CP).
            Dim cvo = DemandeEnregistree("O", "Boucles 2026", FactureEnregistree(TiersEarl, "O", 1, 2))
            res = ExportOctagri.ExporterOctagri(cvo, Destination, AnomalieTiersSet.Aucune)
            Assert.NotNull(res)
            Dim lignes = Text.Encoding.UTF8.GetString(LireZip(res.ZipFile.FullName).First(Function(kv) kv.Key.StartsWith("FACTEXT_", StringComparison.Ordinal)).Value).Split(Environment.NewLine)
            Assert.Equal(4, lignes.Length)
            Assert.All(lignes.Take(2), Sub(l) Assert.Contains(";AR;", l))
            Assert.All(lignes.Skip(2), Sub(l) Assert.Contains(";CP;", l))
            Assert.All(lignes, Sub(l) Assert.Contains(";FACTCIE;", l))
            Assert.Contains(";CIE collectée pour le compte de l'ATM Ruminants;", lignes(2))
            Assert.Contains(";Accord interprofessionnel étendu;", lignes(3))
        End Sub

    End Class

End Namespace
