Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets
Imports Lordaren.Core.Entities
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
        Protected Shared ReadOnly TiersGaec As New IdentifiantTiers("67123001", TypeTiersEnum.Cheptel, "FR67001")
        ''' <summary>
        ''' The second tiers is of type Exploitation and has no holder number, unlike TiersGaec. The
        ''' tests give it invoices so that lists filtered by tiers can be seen to leave them out,
        ''' and so that numbering can be seen to run across tiers.
        ''' </summary>
        Protected Shared ReadOnly TiersEarl As New IdentifiantTiers("67456002", TypeTiersEnum.Exploitation)

        ''' <summary>
        ''' Each test instance registers DatabaseTiersLoader as the ITiersLoader singleton and hands
        ''' the built provider to ApplicationServices.Initialize, so an invoice's Tiers is read from
        ''' the test database. xUnit builds a new class instance for each test method, so every test
        ''' starts with this registration in place.
        ''' </summary>
        Protected Sub New()
            Dim services As New ServiceCollection()
            services.AddSingleton(Of ITiersLoader, DatabaseTiersLoader)()
            Lordaren.Core.ApplicationServices.Initialize(services.BuildServiceProvider())
        End Sub

        ''' <summary>
        ''' Each access calls Organisme.GetOrganisme with the code exactly as written, trailing
        ''' space included. Tests pass Orga wherever an organisation filters a lookup or a list, and
        ''' compare its IdOrganisme in the account state checks.
        ''' </summary>
        Protected Shared ReadOnly Property Orga As Organisme
            Get
                Return Organisme.GetOrganisme("CA67 ")
            End Get
        End Property

        ''' <summary>A new invoice of the prestation IPG for a tiers, with a tag (10 € HT, VAT 20 %) and a CVO (3 € HT, VAT 5.5 %) line.</summary>
        Protected Shared Function NouvelleFacture(tiers As IdentifiantTiers, typeFacture As String, nbBoucles As Decimal, nbCvo As Decimal) As Facture
            Dim fact As New Facture()
            fact.NumeroTiers = tiers
            fact.Prestation = Lordaren.Facturation.Objets.Prestation.GetPrestation(1)
            fact.Annee = New Annee(2026)
            fact.Organisme = Orga
            fact.OrigineCreation = "C"
            ' The value date of 2 March 2026 is the lower bound the billing tests rely on: billing
            ' on 1 March is expected to be refused, and billing on 10 March to be accepted.
            fact.SetDateValeur(New DateOnly(2026, 3, 2))
            fact.TypeFacture = typeFacture
            ' Tariff 1 gives the tag line and tariff 2 the CVO line. A pair whose count is zero
            ' adds no line, so NouvelleFacture(t, "F", 0, 0) yields an invoice with no article at
            ' all, which the billing test uses to check a refusal.
            For Each ligne In {(1, nbBoucles), (2, nbCvo)}
                If ligne.Item2 <> 0 Then
                    ' Lines built here get CodeFacture -1. The article added in
                    ' Line_AddedToAStoredInvoice leaves it unset, and both cases are expected to
                    ' end up stored under the invoice's own id.
                    fact.Articles.Add(New Article With {.CodeFacture = -1, .NombreElement = ligne.Item2, .TarifArticle = TarifArticle.GetTarifArticle(ligne.Item1)})
                End If
            Next
            ' Totals are computed explicitly once the lines are in, so Brut, Net and GroupesTva
            ' can be read before any save.
            fact.RecalculTotaux()
            Return fact
        End Function

        ''' <summary>
        ''' This is a thin wrapper over TestDatabase.Scalar. The placeholders $1, $2 in the query
        ''' take the values in order, and the single result comes back as Object, which callers
        ''' convert with CDec, CLng or CStr.
        ''' </summary>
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
            ' VAT is summed per rate: 20 x 0.2 = 4 plus 12 x 0.055 = 0.66 gives 4.66. With no
            ' reduction, Net TTC is 32 + 4.66 = 36.66.
            Assert.Equal(4.66D, fact.Brut.Tva)
            Assert.Equal(36.66D, fact.Net.Ttc)
            ' There is one VAT group per distinct rate. Each group holds its own HT and VAT, so
            ' the two groups must add up to the Brut figures above.
            Assert.Equal(2, fact.GroupesTva.Count)
            Dim groupe20 = fact.GroupesTva.Values.Single(Function(g) g.TauxTva = 0.2D)
            Assert.Equal(20D, groupe20.TotalHT)
            Assert.Equal(4D, groupe20.TotalTva)
            Dim groupe55 = fact.GroupesTva.Values.Single(Function(g) g.TauxTva = 0.055D)
            Assert.Equal(12D, groupe55.TotalHT)
            Assert.Equal(0.66D, groupe55.TotalTva)
            ' Saving assigns IdFacture and NumeroOrdre. Order 1 is expected because this is the
            ' first invoice of the organisation and year in the freshly laid database.
            Assert.True(fact.SaveToDatabase())
            Assert.True(fact.IdFacture > 0)
            Assert.Equal(1S, fact.NumeroOrdre)

            ' Reloading by id brings back both lines. RestePayer equals the total because no
            ' payment exists yet.
            Dim relue = Facture.Load(fact.IdFacture)
            Assert.NotNull(relue)
            Assert.Equal(2, relue.Articles.Count)
            Assert.Equal(36.66D, relue.MontantTotal)
            Assert.Equal(36.66D, relue.RestePayer)
            Assert.Equal("67123001", relue.NumeroTiers.Numero)
            ' The herd keeps its holder number, and so does the tiers read through it.
            Assert.Equal("FR67001", relue.NumeroTiers.NumeroDetenteur)
            Assert.Equal("FR67001", relue.Tiers.NumeroTiers.NumeroDetenteur)
            ' This cross-checks the stored row: the TTC total is written to fac_facture.totalttc,
            ' not only held in memory.
            Assert.Equal(36.66D, CDec(Sql("SELECT totalttc FROM dbo.fac_facture WHERE idfacture = $1", fact.IdFacture)))

            ' Lookup is by order number and two-character year, both as strings, within the
            ' organisation. Order number 2 does not exist yet, and id 0 matches no invoice; both
            ' are expected to give Nothing rather than throw.
            Dim parNumero = Facture.Load("1", "26", Orga)
            Assert.Equal(fact.IdFacture, parNumero.IdFacture)
            Assert.Null(Facture.Load("2", "26", Orga))
            Assert.Null(Facture.Load(0))

            ' A second invoice of the organisation and year takes the next number.
            Dim seconde = NouvelleFacture(TiersEarl, "F", 1, 0)
            ' Numbering is shared across tiers: the EARL invoice still gets 2 after the GAEC one.
            Assert.True(seconde.SaveToDatabase())
            Assert.Equal(2S, seconde.NumeroOrdre)
        End Sub

        <Fact>
        Public Sub Line_AddedToAStoredInvoice_BelongsToIt_AndCounts()
            ' The stored invoice of 36.66 is reloaded, so the new line is added to an instance
            ' read from the database whose IdFacture is already set.
            Dim fact = NouvelleFacture(TiersGaec, "F", 2, 4)
            Assert.True(fact.SaveToDatabase())
            Dim relue = Facture.Load(fact.IdFacture)
            Dim annonces As New List(Of String)
            ' The handlers record only MontantTotal events, in arrival order. This lets the
            ' assertion check that PropertyChanging comes before PropertyChanged.
            AddHandler relue.PropertyChanging, Sub(s, e) If e.PropertyName = "MontantTotal" Then annonces.Add("changing")
            AddHandler relue.PropertyChanged, Sub(s, e) If e.PropertyName = "MontantTotal" Then annonces.Add("changed")
            ' The article carries no CodeFacture. Adding it to the collection alone is expected to
            ' change MontantTotal and raise both events, with no call to RecalculTotaux and before
            ' any save.
            relue.Articles.Add(New Article With {.NombreElement = 1, .TarifArticle = TarifArticle.GetTarifArticle(1)})
            ' The new total is announced before it is told.
            Assert.Equal({"changing", "changed"}, annonces.Take(2))
            Assert.True(relue.SaveToDatabase())
            ' This checks that the added line was not written with invoice code 0 but attached to
            ' the stored invoice.
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_article WHERE cdfacture = 0")))
            Dim troisLignes = Facture.Load(fact.IdFacture)
            Assert.Equal(3, troisLignes.Articles.Count)
            ' One more tag at 10 HT and 20 % adds 12 TTC, so 36.66 + 12 = 48.66, both on the
            ' reloaded invoice and in the stored row.
            Assert.Equal(48.66D, troisLignes.MontantTotal)
            Assert.Equal(48.66D, CDec(Sql("SELECT totalttc FROM dbo.fac_facture WHERE idfacture = $1", fact.IdFacture)))
        End Sub

        <Fact>
        Public Sub InvoiceOfAContribution_LoadsByItsContribution_AndByItsAtmTwin()
            ' Two contributions of type 1 are saved, one per tiers, each with 12 bovines in mode
            ' SQ. Facture.Load(cotisation) then finds an invoice for the first, so the
            ' contribution save is what produces it.
            Dim cotisations As New List(Of Cotisation)
            For Each tiers In {TiersGaec, TiersEarl}
                Dim cotis As New Cotisation(TypeCotisation.GetTypeCotisation(1))
                cotis.NumeroTiers = tiers
                cotis.Organisme = Orga
                cotis.CodeOrganismePrestation = Orga.IdOrganisme
                cotis.TypeFacture = "F"
                cotis.DateValeur = New DateOnly(2026, 3, 2)
                cotis.ModeNombreBovins = "SQ"
                cotis.NombreBovins = 12D
                cotis.AvecNombreBovins = True
                Assert.True(cotis.SaveToDatabase())
                cotisations.Add(cotis)
            Next
            Dim fact = Facture.Load(cotisations(0))
            Assert.Equal(cotisations(0).IdComplementCotisation, fact.CodeComplementCotisation)
            ' A count of 12 bovines is expected to give an invoice total of 144.
            Assert.Equal(144D, fact.MontantTotal)

            ' The second contribution is the ATM twin of the first one.
            Sql("UPDATE dbo.fac_compl_cotisation SET cdcomplcotistrfatm = $1 WHERE idcomplcotisation = $2",
                cotisations(1).IdComplementCotisation, cotisations(0).IdComplementCotisation)
            ' The twin is reloaded after the raw UPDATE, so it is built from the current rows.
            ' That UPDATE set the first contribution's cdcomplcotistrfatm to the second one's id.
            Dim jumelle = Cotisation.Load(cotisations(1).IdComplementCotisation)
            ' Given the second contribution, LoadFromTrfAtm finds the invoice of the contribution
            ' that points at it, which is the first. Given the first, it finds nothing, because no
            ' row points at the first.
            Assert.Equal(fact.IdFacture, Facture.LoadFromTrfAtm(New BilanCvoCotisation(jumelle)).IdFacture)
            Assert.Null(Facture.LoadFromTrfAtm(New BilanCvoCotisation(Cotisation.Load(cotisations(0).IdComplementCotisation))))
        End Sub

        <Fact>
        Public Sub Invoice_CvoSummary_ComesFromItsCvoArticle_AndIsSavedWithIt()
            ' The 4 CVO units at 3 HT make 12 HT of CVO, all of it bovine. The bovine UBE total
            ' equals the unit count, 4, and the ovine part stays at 0.
            Dim fact = NouvelleFacture(TiersGaec, "F", 2, 4)
            Assert.True(fact.HasCvo)
            Assert.Equal(12D, fact.CvoTotal.HT)
            Assert.Equal(12D, fact.CvoBovin.HT)
            Assert.Equal(4D, fact.CvoBovin.TotalUbe)
            Assert.Equal(0D, fact.CvoOvin.HT)
            Assert.True(fact.SaveToDatabase())
            ' After the save, the CVO bilan function returns exactly one row for this invoice.
            Assert.Equal(1L, CLng(Sql("SELECT count(*) FROM dbo.sp_get_v_fac_bilan_cvo_facture($1)", fact.IdFacture)))

            ' With no CVO line, HasCvo is False and CvoTotal is still a zero amount, not Nothing,
            ' so its HT can be read.
            Dim sansCvo = NouvelleFacture(TiersGaec, "F", 2, 0)
            Assert.False(sansCvo.HasCvo)
            Assert.Equal(0D, sansCvo.CvoTotal.HT)
        End Sub

        <Fact>
        Public Sub Collections_ByTiers_ByYearAndPrestation_AndWaitingForBilling()
            ' f1 holds one tag line and f2 two CVO units only, both for the GAEC; f3 holds three
            ' tags for the EARL. All three share the organisation, the year 2026 and prestation 1.
            Dim f1 = NouvelleFacture(TiersGaec, "F", 1, 0) : Assert.True(f1.SaveToDatabase())
            Dim f2 = NouvelleFacture(TiersGaec, "F", 0, 2) : Assert.True(f2.SaveToDatabase())
            Dim f3 = NouvelleFacture(TiersEarl, "F", 3, 0) : Assert.True(f3.SaveToDatabase())
            Dim prest = Lordaren.Facturation.Objets.Prestation.GetPrestation(1)

            Dim duGaec = FactureCollection.Load(TiersGaec)
            ' The array comparison checks order as well as content: f1 is expected before f2.
            Assert.Equal({f1.IdFacture, f2.IdFacture}, duGaec.Select(Function(f) f.IdFacture).ToArray())
            Assert.Single(FactureCollection.Load(TiersEarl, New Annee(2026), prest))
            ' Year filters combined with organisation or with prestation take all three invoices
            ' whatever the tiers; the year 2025 has none.
            Assert.Equal(3, FactureCollection.Load(New Annee(2026), Orga).Count)
            Assert.Equal(3, FactureCollection.Load(New Annee(2026), prest).Count)
            Assert.Empty(FactureCollection.Load(New Annee(2025)))

            ' Not yet put into billing: all three wait; once f3 is billed and saved it leaves the list.
            Assert.Equal(3, FactureCollection.LoadAttenteFacturation(prest, New Annee(2026), "F").Count)
            ' 10 March is after the 2 March value date, and the 10 April limit is after the
            ' billing date, so this call is accepted.
            Assert.True(f3.MettreFacturation(New DateOnly(2026, 3, 10), New DateOnly(2026, 4, 10), Nothing))
            Assert.True(f3.SaveToDatabase())
            Assert.Equal({f1.IdFacture, f2.IdFacture}, FactureCollection.LoadAttenteFacturation(prest, New Annee(2026), "F").Select(Function(f) f.IdFacture).ToArray())
        End Sub

        <Fact>
        Public Sub Cancel_StampsTheUser_ChangesTheStatus_AndIsKeptOnSave()
            Dim fact = NouvelleFacture(TiersGaec, "F", 2, 0)
            Assert.True(fact.SaveToDatabase())
            ' The status before cancelling is kept, to show that cancelling changes it and
            ' uncancelling restores it.
            Dim statutAvant = fact.Statut

            ' Setting Annule is expected to fill UserAnnulation and change Statut straight away,
            ' in memory, before any save.
            fact.Annule = True
            fact.MotifAnnulation = "Erreur de saisie"
            Assert.Equal("TEST", fact.UserAnnulation)
            Assert.NotEqual(statutAvant, fact.Statut)
            Assert.True(fact.SaveToDatabase())

            ' The reload shows that the flag, the reason, the user and the status were all written
            ' to the row.
            Dim relue = Facture.Load(fact.IdFacture)
            Assert.True(relue.Annule)
            Assert.Equal("Erreur de saisie", relue.MotifAnnulation)
            Assert.Equal("TEST", relue.UserAnnulation)
            Assert.Equal(fact.Statut, relue.Statut)

            ' A cancelled invoice cannot be put into billing.
            Assert.False(relue.MettreFacturation(New DateOnly(2026, 3, 10), Nothing, Nothing))

            ' Clearing Annule empties UserAnnulation to String.Empty rather than Nothing, and
            ' brings Statut back to its value from before the cancel.
            relue.Annule = False
            Assert.Equal(String.Empty, relue.UserAnnulation)
            Assert.Equal(statutAvant, relue.Statut)
        End Sub

        <Fact>
        Public Sub Billing_IsPutAndTakenOut_WithTheDateRules()
            Dim fact = NouvelleFacture(TiersGaec, "F", 2, 0)
            Assert.True(fact.SaveToDatabase())

            ' Before the value date (2 March 2026), or a limit before the billing date: refused, nothing changes.
            Assert.False(fact.MettreFacturation(New DateOnly(2026, 3, 1), Nothing, Nothing))
            ' The 9 March limit falls before the 10 March billing date, so this call is refused
            ' too; neither refusal leaves the invoice billed.
            Assert.False(fact.MettreFacturation(New DateOnly(2026, 3, 10), New DateOnly(2026, 3, 9), Nothing))
            Assert.False(fact.EstMiseFacturation)

            ' Billing on 10 March, after the value date, with a limit a month later, is accepted.
            Assert.True(fact.MettreFacturation(New DateOnly(2026, 3, 10), New DateOnly(2026, 4, 10), Nothing))
            Assert.True(fact.EstMiseFacturation)
            ' Once the invoice is billed, a limit before the billing date throws
            ' InvalidOperationException instead of returning False, while a later limit is taken
            ' and saved.
            Assert.Throws(Of InvalidOperationException)(Sub() fact.SetDateLimitePaiement(New DateOnly(2026, 3, 9)))
            fact.SetDateLimitePaiement(New DateOnly(2026, 5, 1))
            Assert.True(fact.SaveToDatabase())
            Dim relue = Facture.Load(fact.IdFacture)
            Assert.Equal(New DateOnly(2026, 3, 10), relue.DateMiseFacturation)
            Assert.Equal(New DateOnly(2026, 5, 1), relue.DateLimitePaiement)

            ' After billing is taken out, any limit date throws, even one that was valid while the
            ' invoice was billed, and the unbilled state is what gets saved.
            Assert.True(relue.OterMiseFacturation())
            Assert.False(relue.EstMiseFacturation)
            Assert.Throws(Of InvalidOperationException)(Sub() relue.SetDateLimitePaiement(New DateOnly(2026, 5, 1)))
            Assert.True(relue.SaveToDatabase())
            Assert.False(Facture.Load(fact.IdFacture).EstMiseFacturation)

            ' No article: refused.
            Dim vide = NouvelleFacture(TiersGaec, "F", 0, 0)
            Assert.False(vide.MettreFacturation(New DateOnly(2026, 3, 10), Nothing, Nothing))
        End Sub

        <Fact>
        Public Sub Delete_RemovesTheInvoiceAndItsLines_ButNotOnceItHasAPayment()
            ' The invoice has both a tag and a CVO line, so deletion has to clear its articles and
            ' its CVO summary as well as the invoice itself.
            Dim fact = NouvelleFacture(TiersGaec, "F", 2, 4)
            Assert.True(fact.SaveToDatabase())
            Dim id = fact.IdFacture
            Assert.True(Facture.Load(id).Delete())
            Assert.Null(Facture.Load(id))
            ' Both raw counts check the database side of Delete: no article and no CVO summary row
            ' remain under the old id.
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_article WHERE cdfacture = $1", id)))
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.sp_get_v_fac_bilan_cvo_facture($1)", id)))

            Dim payee = NouvelleFacture(TiersGaec, "F", 2, 0)
            Assert.True(payee.SaveToDatabase())
            payee.Paiements.Add(New Paiement With {.CodeFacture = payee.IdFacture, .DatePaiement = New DateOnly(2026, 3, 15),
                                                   .MontantPaye = 5D, .CodeTypePaiement = "C", .Origine = "SERV"})
            ' Saving the invoice writes the 5 € payment added to its Paiements. Once the invoice
            ' has that payment, the reloaded copy refuses Delete and can still be loaded.
            Assert.True(payee.SaveToDatabase())
            Dim relue = Facture.Load(payee.IdFacture)
            Assert.False(relue.Delete())
            Assert.NotNull(Facture.Load(payee.IdFacture))
        End Sub

        <Fact>
        Public Sub ReadOnlyInvoice_IsNotSaved()
            Dim fact = NouvelleFacture(TiersGaec, "F", 2, 0)
            Assert.True(fact.SaveToDatabase())
            ' In read-only mode the change to Observations is made in memory, but SaveToDatabase
            ' returns False. After UnsetFactureReadOnly the same pending change is saved, as the
            ' reload shows.
            fact.SetFactureReadOnly()
            fact.Observations = "modifiée"
            Assert.False(fact.SaveToDatabase())
            fact.UnsetFactureReadOnly()
            Assert.True(fact.SaveToDatabase())
            Assert.Equal("modifiée", Facture.Load(fact.IdFacture).Observations)
        End Sub

    End Class

End Namespace
