Imports System.IO
Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Process.Export
Imports Xunit

Namespace Exports

    ''' <summary>The cells of a SpreadsheetML workbook written by the Excel stand-in: sheet name, and value by (row, column).</summary>
    Friend NotInheritable Class ClasseurLu

        Private Shared ReadOnly Ss As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"

        Public ReadOnly NomFeuille As String
        Public ReadOnly Cellules As New Dictionary(Of (Integer, Integer), String)
        ''' <summary>Cells that carry a border style.</summary>
        Public ReadOnly Encadrees As New HashSet(Of (Integer, Integer))

        Public Sub New(fichier As String)
            Dim doc = XDocument.Load(fichier)
            Dim feuille = doc.Root.Element(Ss + "Worksheet")
            NomFeuille = feuille.Attribute(Ss + "Name").Value
            For Each row In feuille.Element(Ss + "Table").Elements(Ss + "Row")
                Dim r = CInt(row.Attribute(Ss + "Index").Value)
                For Each cell In row.Elements(Ss + "Cell")
                    Dim c = CInt(cell.Attribute(Ss + "Index").Value)
                    Dim data = cell.Element(Ss + "Data")
                    If data IsNot Nothing Then Cellules((r, c)) = data.Value
                    If cell.Attribute(Ss + "StyleID") IsNot Nothing Then Encadrees.Add((r, c))
                Next
            Next
        End Sub

        ''' <summary>The values of row <paramref name="r"/> from column 1 to <paramref name="nbColonnes"/>.</summary>
        Public Function Ligne(r As Integer, nbColonnes As Integer) As String()
            Return Enumerable.Range(1, nbColonnes).Select(Function(c) If(Cellules.ContainsKey((r, c)), Cellules((r, c)), Nothing)).ToArray()
        End Function

    End Class

    ''' <summary>The accounting list of a billing request.</summary>
    Public Class ListeDemandeXlsTests
        Inherits ExportTestBase

        <Fact>
        Public Sub BillingRequestList_HasOneRowPerCompany_WithItsNetAmountAndTheObject()
            Dim dem = DemandeEnregistree("F", "Boucles 2026", FactureEnregistree(TiersEarl, "F", 1, 0), FactureEnregistree(TiersGaec, "F", 2, 0))
            Dim fichier = Destination & "-liste.xls"

            Assert.True(New DemFactListeComptaVersXls(fichier, dem).CreateFile())

            Dim xls As New ClasseurLu(fichier)
            Assert.Equal("Demande DF001-CAB26", xls.NomFeuille)
            Assert.Equal({"Nom Tiers", "Montant", "Objet"}, xls.Ligne(1, 3))
            ' Ordered by Octagri code: OCT001 (2 tags: 24.00 TTC) then OCT002 (12.00 TTC).
            Assert.Equal({"GAEC du Tilleul", "24.00", "Boucles 2026"}, xls.Ligne(2, 3))
            Assert.Equal({"Earl des Vergers", "12.00", "Boucles 2026"}, xls.Ligne(3, 3))
            Assert.Equal(9, xls.Cellules.Count)
            Assert.Equal(9, xls.Encadrees.Count)
        End Sub

    End Class

    ''' <summary>
    ''' For a bordereau: the Muse payments file (MS_ENCAI.TXT) and the accounting list of a bordereau of
    ''' contribution payments (the bordereau tests' base makes the contributions, their payments and their Muse titles).
    ''' </summary>
    Public Class BordereauExportTests
        Inherits Bordereaux.BordereauxTestBase

        Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "lordaren-exports-" & Guid.NewGuid().ToString("N"))

        Public Sub New()
            Directory.CreateDirectory(_Folder)
        End Sub

        Public Overrides Sub Dispose()
            MyBase.Dispose()
            If Directory.Exists(_Folder) Then Directory.Delete(_Folder, True)
        End Sub

        ''' <summary>A bordereau of two contributions of the farm (2 tags: 24.00 TTC, 1 tag: 12.00 TTC), each paid and under its Muse title.</summary>
        Private Function BordereauPaye() As Bordereau
            Dim c1 = CotisationEnregistree(2, 0)
            Dim c2 = CotisationEnregistree(1, 0)
            For Each x In {(c1, 101, 24D, New Date(2026, 4, 2)), (c2, 102, 12D, New Date(2026, 4, 1))}
                Dim idTitre = MettreSousTitre(x.Item1.Facture, x.Item2)
                Sql("UPDATE dbo.fac_muse_titre SET natier = 'M', cotier = 'OCT002', nufact = $1 WHERE idmusetitre = $2", "F26-" & x.Item2, idTitre)
                PaiementValide(x.Item1.Facture, x.Item3, x.Item4)
            Next
            Dim bord As New Bordereau(TypeCotisation.GetTypeCotisation(1), "C", New Annee(2026))
            Assert.True(bord.SaveToDatabase())
            Return Bordereau.Load(bord.IdBordereau)
        End Function

        ''' <summary>The line of a payment in MS_ENCAI.TXT.</summary>
        Private Shared Function LigneEncaissement(numero As Integer, numFacture As String, montant As String) As String
            Return "00001 01 " & Date.Now.Year & " RE " & numero.ToString().PadRight(7) & " RC " & Space(8) & " " & Date.Now.Month.ToString().PadRight(2) & " " &
                   Space(15) & " RT BU 2026 OR M " & "OCT002".PadRight(15) & " " & numFacture.PadRight(20) & " " & Space(20) & " " & Space(30) & " " & Space(30) & " " &
                   montant.PadLeft(17, "0"c) & " EUR " & Space(10) & " " & Space(10) & " "
        End Function

        <Fact>
        Public Sub PaymentsExport_WritesOneLinePerPayment_InValidationOrder()
            Dim bord = BordereauPaye()
            Dim dest = Path.Combine(_Folder, "out")

            Dim fichier = New ExportMuse(bord).ExporterInterfaceEncaissements(dest)

            Assert.Equal(dest & "\MS_ENCAI.TXT", fichier.FullName)
            Assert.True(fichier.Exists)
            ' The payment validated first (1 April, title 102) takes collection number 1.
            Assert.Equal({LigneEncaissement(1, "F26-102", "12"), LigneEncaissement(2, "F26-101", "24")}, File.ReadAllLines(fichier.FullName))

            ' A paid invoice without its Muse invoice number stops the export.
            Sql("UPDATE dbo.fac_muse_titre SET nufact = NULL WHERE numtitre = 101")
            Dim ex = Assert.Throws(Of InvalidOperationException)(Function() New ExportMuse(Bordereau.Load(bord.IdBordereau)).ExporterInterfaceEncaissements(dest))
            Assert.Contains("doit avoir un titre rattaché qui comporte un numéro de facture", ex.Message)

            ' A bordereau with no invoice writes no file, returns none and tells of none.
            Dim vide As New Bordereau(TypeCotisation.GetTypeCotisation(1), "P", New Annee(2026))
            Assert.Empty(vide.Factures)
            Messages.Clear()
            Assert.Null(New ExportMuse(vide).ExporterInterfaceEncaissements(dest & "-vide"))
            Assert.False(MessageShown("a été créé"))
        End Sub

        <Fact>
        Public Sub InvoiceExport_OfABordereau_ZipsTheInvoiceFile_TheListAndThePdf()
            Dim bord = BordereauPaye()
            Dim dest = Path.Combine(_Folder, "out")

            Dim res = New ExportMuse(bord).ExporterInterfaceFacture(dest, 0)

            Assert.NotNull(res)
            Dim lot As Objets.IExportableFacturation = bord
            Assert.Equal(dest & "\Bordereau " & lot.LibelleTypeLot & " - " & bord.LibelleNumeroBordereauComplet & ".zip", res.ZipFile.FullName)
            Using archive = System.IO.Compression.ZipFile.OpenRead(res.ZipFile.FullName)
                Dim noms = archive.Entries.Select(Function(e) e.FullName.Substring(e.FullName.LastIndexOf("\"c) + 1)).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray()
                ' No discount: no tiers line, so no MS_TIERS.TXT.
                Assert.Equal({bord.LibelleNumeroBordereauComplet & ".pdf", "FACTU.TXT", "Liste factures " & bord.LibelleNumeroBordereauComplet & ".xls"}, noms)
                Using r As New StreamReader(archive.Entries.First(Function(e) e.FullName.EndsWith("FACTU.TXT", StringComparison.Ordinal)).Open())
                    Dim lignes = r.ReadToEnd().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    ' One line per tag article of the two contributions (2 and 1 tags), for the farm (OCT002).
                    Assert.Equal(2, lignes.Length)
                    Assert.All(lignes, Sub(l) Assert.StartsWith(Space(10) & "OCT002".PadRight(15) & " ", l))
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub BordereauList_HasOneRankedRowPerInvoice_WithItsTotalAndTheContributionType()
            Dim bord = BordereauPaye()
            Dim fichier = Path.Combine(_Folder, "bordereau.xls")

            Assert.True(New BordereauListeComptaVersXls(fichier, bord).CreateFile())

            Dim xls As New ClasseurLu(fichier)
            Assert.Equal("Bordereau " & bord.LibelleNumeroBordereauComplet, xls.NomFeuille)
            Assert.Equal({"Rang", "Nom Tiers", "Montant", "Objet"}, xls.Ligne(1, 4))
            Dim objet = bord.LibelleTypeCotisation
            Assert.False(String.IsNullOrEmpty(objet))
            ' Ranked by the validation date of the invoice's payment: the one of 1 April (12.00 TTC) first.
            Assert.Equal({"1", "Earl des Vergers", "12.00", objet}, xls.Ligne(2, 4))
            Assert.Equal({"2", "Earl des Vergers", "24.00", objet}, xls.Ligne(3, 4))
            Assert.Equal(12, xls.Encadrees.Count)
        End Sub

    End Class

End Namespace
