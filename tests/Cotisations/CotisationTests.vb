Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets
Imports Xunit

Namespace Cotisations

    Public Class CotisationTests
        Inherits CotisationTestBase

        ''' <summary>Jobs 2.3 and 2.4: a new contribution saved; its invoice is generated from its articles and saved with it.</summary>
        <Fact>
        Public Sub SaveToDatabase_NouvelleCotisation_GenereSaFactureEtSonBilanCvo()
            Dim cotis = NouvelleCotisation(TiersEarl)

            Assert.True(cotis.SaveToDatabase())

            Assert.True(cotis.IdComplementCotisation > 0)
            Dim fact = cotis.Facture
            Assert.NotNull(fact)
            Assert.True(fact.IdFacture > 0)
            Assert.Equal(cotis.IdComplementCotisation, CInt(Sql("SELECT cdcomplcotisation FROM dbo.fac_facture WHERE idfacture = $1", fact.IdFacture)))
            ' 12 tags at 10 € HT and 11.7 UBE of CVO at 3 € HT.
            Assert.Equal(12D, CDec(Sql("SELECT a.nbelement FROM dbo.fac_article a JOIN dbo.fac_tarif_article t ON t.idtarifarticle = a.cdtarifarticle WHERE a.cdfacture = $1 AND t.cdreference = 'BOUCLE'", fact.IdFacture)))
            Assert.Equal(11.7D, CDec(Sql("SELECT a.nbelement FROM dbo.fac_article a JOIN dbo.fac_tarif_article t ON t.idtarifarticle = a.cdtarifarticle WHERE a.cdfacture = $1 AND t.cdreference = 'CVOBOV'", fact.IdFacture)))
            Assert.Equal(120D + 35.1D, fact.Articles.Sum(Function(a) a.Net.HT))
            ' The CVO summary of the contribution is stored beside it.
            Assert.Equal(35.1D, CDec(Sql("SELECT cvobovinht FROM dbo.fac_bilan_cvo WHERE typepiece = 6 AND codeexterne = $1", cotis.IdComplementCotisation)))
        End Sub

    End Class

End Namespace
