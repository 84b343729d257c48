Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets
Imports Lordaren.InterServices.Objets
Imports Microsoft.Extensions.DependencyInjection
Imports Xunit

Namespace Factures

    ''' <summary>
    ''' Base of the invoice tests: the database laid anew, the tiers read from it (as the application registers its
    ''' tiers loader), and an invoice made as the module makes one (Facture.LoadFactureFromCommande).
    ''' </summary>
    Public MustInherit Class FactureTestBase
        Inherits DatabaseTest

        ''' <summary>The tiers of 90_example_data.sql: GAEC du Tilleul.</summary>
        Protected Shared ReadOnly TiersGaec As New IdentifiantTiers("67123001", CType(2, TypeTiersEnum))
        Protected Shared ReadOnly TiersEarl As New IdentifiantTiers("67456002", CType(1, TypeTiersEnum))

        Protected Sub New()
            Dim services As New ServiceCollection()
            services.AddSingleton(Of ITiersLoader, DatabaseTiersLoader)()
            Lordaren.Core.ApplicationServices.Initialize(services.BuildServiceProvider())
        End Sub

        Protected Shared ReadOnly Property Orga As Organisme
            Get
                Return Organisme.GetOrganisme("CA67 ")
            End Get
        End Property

        ''' <summary>A new invoice of the prestation IPG for a tiers, with a tag (10 € HT, VAT 20 %) and a CVO (3 € HT, VAT 5.5 %) line.</summary>
        Protected Shared Function NouvelleFacture(tiers As IdentifiantTiers, typeFacture As String, nbBoucles As Decimal, nbCvo As Decimal) As Facture
            Dim fact As New Facture()
            fact.NumeroTiers = tiers
            fact.Prestation = Prestation.GetPrestation(1)
            fact.Annee = New Annee(2026)
            fact.Organisme = Orga
            fact.OrigineCreation = "C"
            fact.SetDateValeur(New DateOnly(2026, 3, 2))
            fact.TypeFacture = typeFacture
            For Each ligne In {(1, nbBoucles), (2, nbCvo)}
                If ligne.Item2 <> 0 Then
                    fact.Articles.Add(New Article With {.CodeFacture = -1, .NombreElement = ligne.Item2, .TarifArticle = TarifArticle.GetTarifArticle(ligne.Item1)})
                End If
            Next
            fact.RecalculTotaux()
            Return fact
        End Function

        Protected Shared Function Sql(query As String, ParamArray values As Object()) As Object
            Return TestDatabase.Scalar(query, values)
        End Function

    End Class

    Public Class FactureTests
        Inherits FactureTestBase

        <Fact>
        Public Sub Invoice_WithTwoVatRates_IsSavedWithItsTotals_AndLoadsBackByIdAndNumber()
            Dim fact = NouvelleFacture(TiersGaec, "F", 2, 4)
            ' Brut: 2 x 10 at 20 % and 4 x 3 at 5.5 %
            Assert.Equal(32D, fact.Brut.HT)
            Assert.Equal(4.66D, fact.Brut.Tva)
            Assert.Equal(36.66D, fact.Net.Ttc)
            Assert.Equal(2, fact.GroupesTva.Count)
            Assert.True(fact.SaveToDatabase())
            Assert.True(fact.IdFacture > 0)
            Assert.Equal(1S, fact.NumeroOrdre)

            Dim relue = Facture.Load(fact.IdFacture)
            Assert.NotNull(relue)
            Assert.Equal(2, relue.Articles.Count)
            Assert.Equal(36.66D, relue.MontantTotal)
            Assert.Equal(36.66D, relue.RestePayer)
            Assert.Equal("67123001", relue.NumeroTiers.Numero)
            Assert.Equal(36.66D, CDec(Sql("SELECT totalttc FROM dbo.fac_facture WHERE idfacture = $1", fact.IdFacture)))

            Dim parNumero = Facture.Load("1", "26", Orga)
            Assert.Equal(fact.IdFacture, parNumero.IdFacture)
            Assert.Null(Facture.Load("2", "26", Orga))
        End Sub

    End Class

End Namespace
