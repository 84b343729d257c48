Imports System.IO.Abstractions
Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets
Imports Xunit

Namespace Bordereaux

    ''' <summary>A Muse balance file imported, its lines kept with their title, and the unpaid state applied.</summary>
    Public Class ResteMuseTests
        Inherits BordereauxTestBase

        <Fact>
        Public Sub BalanceFile_IsImported_ItsLinesFindTheirTitle_AndTheTitleMarksItsInvoiceUnpaidWithThePartPaid()
            ' The balance lines give the Muse establishment and accounting of their title (here 067/067), from which
            ' Muse knows the Lordaren accounting.
            Sql("UPDATE muse.comptabilite SET cocomp = '067' WHERE cdcomptabilite = 'CAB'")
            ' A title of June 2026 (no longer recent), issued by Muse for 24.00 TTC.
            Dim fact = FactureEnregistree(2, 0)
            Dim titre As New TitreMuse(ComptaCab, FacturePaiementMuse.Load(fact.IdFacture), New DateOnly(2026, 6, 1), 704)
            TitreMuseTests.TitreDansMuse(New DateOnly(2026, 6, 1), 704, 20D, 24D)
            titre.LoadFromMuse()
            AssertSaved(titre.SaveToDatabase())

            ' The balance export: two lines of the title (24.00 due, 4.00 paid), one of a title unknown here.
            Dim fichier = New FileSystem().FileInfo.New(IO.Path.Combine(TestDatabase.RepositoryFolder(), "tests", "Bordereaux", "reste_muse_2026.txt"))
            Dim lignes = ResteMuseImportCollection.Load(fichier)
            Assert.Equal(3, lignes.Count)
            Dim premiere = lignes(0)
            Assert.Equal("Titre 704  identification", premiere.MuseLibelleEcriture)
            Assert.Equal(24D, premiere.MuseMontantDebit)
            Assert.Equal(4D, lignes(1).MuseMontantCredit)
            Assert.Equal(New Date(2026, 10, 15), premiere.MuseDateDerniereRelance)
            Assert.Equal("OCT002", premiere.MuseCodeTiers)

            Dim restes = ResteMuseCollection.NewInstance(lignes)
            Assert.Equal({titre.IdMuseTitre, titre.IdMuseTitre, 0}, restes.Select(Function(r) r.CodeMuseTitre).ToArray())

            ' The title takes its lines: 20.00 remains, 4.00 is paid, reminder level 2.
            Dim relu = TitreMuse.Load(titre.IdMuseTitre)
            relu.NettoyerRestes()
            For Each r In restes.Where(Function(x) x.CodeMuseTitre = titre.IdMuseTitre)
                relu.IntegrerReste(r)
            Next
            Assert.Equal(20D, relu.ResteAPayer)
            Assert.Equal(4D, relu.TotalDejaPaye)
            Assert.Equal("2", relu.NiveauRelance)
            relu.DeterminerAction()
            Assert.Equal(ActionTitreMuse.MajEtatRecouvrement, relu.CodeAction)
            Assert.True(relu.AppliquerAction())
            AssertSaved(relu.SaveToDatabase())

            Assert.Equal(2, ResteMuseCollection.Load(relu).Count)
            Dim idReste = CInt(Sql("SELECT min(idmusereste) FROM dbo.fac_muse_reste WHERE cdmusetitre = $1", titre.IdMuseTitre))
            Dim reste = ResteMuse.Load(idReste)
            Assert.Equal("TR2026M704", reste.MuseLettrage)
            Assert.Equal(titre.IdMuseTitre, reste.MuseTitre.IdMuseTitre)
            ' The invoice is paid for the part Muse has received, and is in recovery for the rest.
            Dim lue = Facture.Load(fact.IdFacture)
            Assert.Equal(4D, lue.TotalPaye)
            Assert.Equal(20D, lue.RestePayer)

            ' A reimport starts from a clean title: its lines are deleted.
            relu = TitreMuse.Load(titre.IdMuseTitre)
            relu.NettoyerRestes()
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_muse_reste")))

            ' The line of the unknown title is kept, and reads back with no title.
            Dim sansTitre = restes(2)
            sansTitre.DeterminerTitre()
            AssertSaved(sansTitre.SaveToDatabase())
            Dim sansTitreLu = ResteMuse.Load(sansTitre.IdMuseReste)
            Assert.False(sansTitreLu.HasTitre)
            Assert.Equal("TR2026M999", sansTitreLu.MuseLettrage)
        End Sub

    End Class

End Namespace
