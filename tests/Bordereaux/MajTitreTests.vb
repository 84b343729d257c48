Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets
Imports Xunit

Namespace Bordereaux

    ''' <summary>The titles of a billing request's invoices entered in bulk (attach, replace, detach).</summary>
    Public Class MajTitreTests
        Inherits BordereauxTestBase

        <Fact>
        Public Sub BulkTitleEntry_AttachesReplacesAndDetaches_CreatingAndDeletingTheTitles()
            Dim f1 = FactureEnregistree(2, 0)
            Dim f2 = FactureEnregistree(1, 0)
            Dim idTitre = MettreSousTitre(f1, 1)
            Dim idDem = CInt(Sql("SELECT cddemandefact FROM dbo.fac_facture WHERE idfacture = $1", f1.IdFacture))
            ' Both invoices in the same request, with no title yet.
            Sql("UPDATE dbo.fac_facture SET cddemandefact = $1, cdmusetitre = NULL, dtmiseenfact = '2026-03-05', dtlimitepaiement = '2026-04-30' " &
                "WHERE idfacture IN ($2, $3)", idDem, f1.IdFacture, f2.IdFacture)
            Sql("DELETE FROM dbo.fac_muse_titre WHERE idmusetitre = $1", idTitre)
            Dim demFact = DemandeFacturation.Load(idDem)

            ' Both under the title 801 of 10 June 2026: the title is created with the two invoices.
            Dim col = FactureMajTitreCollection.Load(demFact)
            Assert.Equal(2, col.Count)
            For Each f In col
                f.DateTitre = New DateOnly(2026, 6, 10)
                f.NumeroTitre = 801
                Assert.Equal(ActionFactureTitreMuse.RattacherTitreMuse, f.SaveAction)
            Next
            AssertSaved(col.SaveToDatabase())
            Dim t801 = TitreMuse.Load(ComptaCab, New Annee(2026), 801)
            Assert.NotNull(t801)
            Assert.Equal(36D, t801.TotalTtc)
            Assert.Equal(2L, CLng(Sql("SELECT count(*) FROM dbo.fac_facture WHERE cdmusetitre = $1", t801.IdMuseTitre)))

            ' The second invoice moves to the title 802, the first one's date changes.
            col = FactureMajTitreCollection.Load(demFact)
            Dim m1 = col.First(Function(f) f.IdFacture = f1.IdFacture)
            Dim m2 = col.First(Function(f) f.IdFacture = f2.IdFacture)
            m2.DateTitre = New DateOnly(2026, 6, 10)
            m2.AnneeTitre = New Annee(2026)
            m2.NumeroTitre = 802
            m1.DateTitre = New DateOnly(2026, 6, 10)
            m1.AnneeTitre = New Annee(2026)
            m1.NumeroTitre = 801
            Assert.Equal(ActionFactureTitreMuse.RemplacerTitreMuse, m2.SaveAction)
            Assert.Equal(ActionFactureTitreMuse.RienFaire, m1.SaveAction)
            AssertSaved(col.SaveToDatabase())
            Dim t802 = TitreMuse.Load(ComptaCab, New Annee(2026), 802)
            Assert.Equal(t802.IdMuseTitre, CInt(Sql("SELECT cdmusetitre FROM dbo.fac_facture WHERE idfacture = $1", f2.IdFacture)))
            Assert.Equal(24D, TitreMuse.Load(t801.IdMuseTitre).TotalTtc)

            ' The first invoice's title cleared: it leaves the title 801, which goes with its last invoice.
            col = FactureMajTitreCollection.Load(demFact)
            m1 = col.First(Function(f) f.IdFacture = f1.IdFacture)
            m1.DateTitre = Nothing
            m1.NumeroTitre = 0
            Assert.Equal(ActionFactureTitreMuse.DetacherTitreMuse, m1.SaveAction)
            AssertSaved(col.SaveToDatabase())
            Assert.Null(TitreMuse.Load(t801.IdMuseTitre))
            Assert.True(Sql("SELECT cdmusetitre FROM dbo.fac_facture WHERE idfacture = $1", f1.IdFacture) Is DBNull.Value)
        End Sub

    End Class

End Namespace
