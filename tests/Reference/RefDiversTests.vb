Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Objets.DictionarySpecialized
Imports Xunit

Namespace Reference

    ''' <summary>The reference codes of REF_DIVERS, read by list code and through the code dictionaries.</summary>
    Public Class RefDiversTests
        Inherits ReferenceTestBase

        <Fact>
        Public Sub ReferenceCodes_AreReadByListCode_FilteredByValue_AndThroughTheDictionaries()
            Dim types = RefFacturationDiversCollection.Load(BaseMvtDocCirc.CODE_REF_TYPE_OPERATION)
            Assert.Equal({"A", "D", "E", "L", "R"}, types.Select(Function(r) r.ValRef).ToArray())
            Assert.Equal("Livraison de l'imprimeur", types.First(Function(r) r.ValRef = "L").LibRef)
            Assert.Empty(RefFacturationDiversCollection.Load("XXXXXX"))

            ' Only the values asked, in the order asked; unknown ones are skipped.
            Dim filtre = RefFacturationDiversCollection.Load("FATYPE", New List(Of String) From {"R", "Q", "F"})
            Assert.Equal({"R", "F"}, filtre.Select(Function(r) r.ValRef).ToArray())
            Assert.Null(RefFacturationDiversCollection.Load("FATYPE", New List(Of String)))

            ' The dictionaries give the codes stored under their list code.
            Assert.Equal({"C", "P", "T", "Z"}, TypePaiementDictionary.NewInstance().Keys.OrderBy(Function(k) k).ToArray())
            Assert.Equal("Diminution", TypePaiementDictionary.NewInstance()("Z").LibRef)
            Assert.Contains("DOOC", TypeSpecialReferenceArticleDictionary.NewInstance().Keys)
            Assert.Contains("CVO", TypeSpecialPrestationDictionary.NewInstance().Keys)
            Assert.Equal("Annuel", TarifArticle.GetTarifArticle(1).RythmeFacturationLibelle)
            Assert.Equal("Sans mois", MoisCLDictionary.NewInstance(TypePeriodeFacturation.ToutesPeriodes)("00").LibRef)

            ' Every invoice status the module sets has its short and long label.
            For Each code In {"AA", "AC", "AF", "AN", "AO", "AT", "CJ", "CX", "DP", "DT", "ND", "NV", "PA", "PG", "PJ", "PP", "PR", "PT", "PX",
                              "TI", "TL", "TP", "TR", "VA", "XA", "XO"}
                Dim statut As New StatutFacture(code, False)
                Assert.False(String.IsNullOrEmpty(statut.LibelleStatutCourt), code)
                Assert.False(String.IsNullOrEmpty(statut.LibelleStatutLong), code)
            Next
            Assert.Equal("Facture payée", New StatutFacture("PA", False).LibelleStatutLong)
        End Sub

    End Class

End Namespace
