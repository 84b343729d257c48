Imports System.IO
Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Process.Export
Imports Xunit
Imports Xunit.Abstractions

Namespace Exports

    Public Class MuseExportTests
        Inherits ExportTestBase

        Private ReadOnly _Out As ITestOutputHelper

        Public Sub New(out As ITestOutputHelper)
            _Out = out
        End Sub

        <Fact>
        Public Sub Explore()
            ProduitsConnus()
            Sql("UPDATE muse.tiers SET remise = 0")
            Dim f1 = FactureEnregistree(TiersGaec, "F", 2, 0)
            Dim f2 = FactureEnregistree(TiersEarl, "F", 1, 0)
            Dim dem = DemandeEnregistree("F", "Boucles 2026", f1, f2)
            _Out.WriteLine("dem {0} {1} n={2}", dem.IdDemandeFacturation, dem.LibelleNumeroDemandeComplet, dem.Factures.Count)
            Dim res = New ExportMuse(dem).ExporterInterfaceFacture(Destination, 0)
            For Each m In Messages : _Out.WriteLine(m) : Next
            For Each f In FichiersEcrits : _Out.WriteLine("file: " & f) : Next
            Assert.NotNull(res)
            For Each kv In LireZip(res.ZipFile.FullName)
                _Out.WriteLine("== " & kv.Key & " " & kv.Value.Length)
                If kv.Key.EndsWith(".TXT") Then _Out.WriteLine(Text.Encoding.UTF8.GetString(kv.Value))
            Next
        End Sub

    End Class

End Namespace
