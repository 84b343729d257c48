Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets
Imports Lordaren.InterServices.Objets
Imports Xunit

Namespace Factures

    ''' <summary>
    ''' Invoices with a Muse title and invoices transmitted to Octagri: the lists and the
    ''' payment lines written on them.
    ''' </summary>
    Public Class TitreOctagriPaiementTests
        Inherits FactureTestBase

        ''' <summary>A billed invoice of 24 € to which the accounting gave the Muse title n° 777 of 2026.</summary>
        Private Shared Function FactureAvecTitre() As Facture
            ' Two tags with no CVO give 20 HT and 24 TTC, the amounts of the title row inserted
            ' below.
            Dim fact = NouvelleFacture(TiersGaec, "F", 2, 0)
            Assert.True(fact.MettreFacturation(New DateOnly(2026, 3, 10), New DateOnly(2026, 4, 10), Nothing))
            Assert.True(fact.SaveToDatabase())
            ' The title row is inserted by raw SQL, and the id from RETURNING is written into the
            ' invoice's cdmusetitre. The in-memory Facture returned here does not carry that link,
            ' so tests reload the invoice whenever they need the title.
            Dim idTitre = CInt(Sql("INSERT INTO dbo.fac_muse_titre (cdcomptabilite, typefacture, exercice, numtitre, dttitre, totalht, totalttc, resteapayer) " &
                                   "VALUES ('CAB', 'F', '2026', 777, '2026-03-12', 20, 24, 24) RETURNING idmusetitre"))
            Sql("UPDATE dbo.fac_facture SET cdmusetitre = $1 WHERE idfacture = $2", idTitre, fact.IdFacture)
            Return fact
        End Function

        <Fact>
        Public Sub TitlePayment_IsWrittenAndTakenBack_AndTheTitleListsFollow()
            Dim fact = FactureAvecTitre()
            ' The EARL invoice without a title must stay out of every title list.
            Dim sansTitre = NouvelleFacture(TiersEarl, "F", 1, 0) : Assert.True(sansTitre.SaveToDatabase())

            ' With TriState.False only the unpaid title comes back, the GAEC invoice with title
            ' 777. UseDefault, in the next lists, takes titles whether paid or not.
            Dim aPayer = FacturePaiementMuseCollection.Load(New Annee(2026), Orga, TriState.False)
            Dim lue = Assert.Single(aPayer)
            Assert.Equal(fact.IdFacture, lue.IdFacture)
            Assert.Equal(777, lue.NumeroTitre)
            Assert.Single(FactureCollection.LoadTitres(New Annee(2026), Orga, TriState.UseDefault))
            Assert.Single(FacturePaiementMuseCollection.LoadTitres(Comptabilite.GetComptabilite("CAB"), TriState.UseDefault))
            Assert.False(Facture.TitreExists(Facture.Load(fact.IdFacture)))
            ' TitreMuse is read from a fresh load, since only the database row carries
            ' cdmusetitre. That title then finds its single invoice through both collections.
            Dim titre = Facture.Load(fact.IdFacture).TitreMuse
            Assert.Equal(fact.IdFacture, Assert.Single(FactureCollection.Load(titre)).IdFacture)
            Assert.Single(FacturePaiementMuseCollection.Load(titre))

            ' EnregistrePaiementTitre writes a payment for the whole balance in memory, so
            ' RestePayer falls to 0 before the save. The stored line has type T, origin MUSE and
            ' the title's 24.
            lue.EnregistrePaiementTitre()
            Assert.True(lue.HasPaiementTitre)
            Assert.Equal(0D, lue.RestePayer)
            Assert.True(lue.SaveToDatabase())
            Dim paie = Assert.Single(PaiementCollection.Load(Facture.Load(fact.IdFacture)))
            Assert.Equal("T", paie.CodeTypePaiement)
            Assert.Equal("MUSE", paie.Origine)
            Assert.Equal(24D, paie.MontantPaye)
            ' Once paid, the invoice moves from the TriState.False list to the TriState.True list.
            Assert.Empty(FactureCollection.LoadTitres(New Annee(2026), Orga, TriState.False))
            Assert.Single(FactureCollection.LoadTitres(New Annee(2026), Orga, TriState.True))

            ' Taking the payment back works on a fresh FacturePaiementMuse. After the save no
            ' payment row remains, and resteapayer is back to 24.
            Dim relue = FacturePaiementMuse.Load(fact.IdFacture)
            Assert.True(relue.HasPaiementTitre)
            relue.OterPaiementTitre()
            Assert.False(relue.HasPaiementTitre)
            Assert.True(relue.SaveToDatabase())
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_paiement WHERE cdfacture = $1", fact.IdFacture)))
            Assert.Equal(24D, CDec(Sql("SELECT resteapayer FROM dbo.fac_facture WHERE idfacture = $1", fact.IdFacture)))

            ' Taking back a title payment that does not exist changes nothing.
            relue.OterPaiementTitre()
            Assert.Equal(24D, relue.RestePayer)
        End Sub

        <Fact>
        Public Sub PaymentIncident_IsDatedOnTheServicePayment_AndNoLongerCounts()
            ' The invoice is reloaded so it carries the title link set by SQL before the service
            ' payment is added.
            Dim fact = FactureAvecTitre()
            fact = Facture.Load(fact.IdFacture)
            fact.Paiements.Add(New Paiement With {.CodeFacture = fact.IdFacture, .DatePaiement = New DateOnly(2026, 3, 20), .MontantPaye = 24D,
                                                  .CodeTypePaiement = "C", .Origine = "SERV"})
            ' A cheque payment of the full 24 from the service is saved first, and it is this
            ' payment that the incident will be dated on.
            Assert.True(fact.SaveToDatabase())

            Dim muse = FacturePaiementMuse.Load(fact.IdFacture)
            ' A service payment stands: the title payment is not written.
            muse.EnregistrePaiementTitre()
            Assert.False(muse.HasPaiementTitre)
            ' The incident is dated on the existing service payment. After RecalculTotaux the 24
            ' counts as unpaid again, and the saved payment keeps the incident date.
            muse.EnregistreIncidentPaiement(New DateOnly(2026, 4, 2))
            muse.RecalculTotaux()
            Assert.Equal(24D, muse.RestePayer)
            Assert.True(muse.SaveToDatabase())
            Assert.Equal(New DateOnly(2026, 4, 2), Assert.Single(PaiementCollection.Load(muse)).DateConstatIncidentPaiement)
        End Sub

        <Fact>
        Public Sub OctagriInvoice_IsBilledWithItsRdoKey_ListedOnceTransmitted_AndPaid()
            ' Type O is the same type the billing request below carries. The invoice is saved
            ' before billing is requested.
            Dim fact = NouvelleFacture(TiersGaec, "O", 2, 0)
            Assert.True(fact.SaveToDatabase())
            Dim dem = New DemandeFacturation With {.Organisme = Orga, .Annee = New Annee(2026), .TypeFacture = "O",
                                                   .LibelleObjet = "Octagri 2026", .ModeRegroupementFactures = "NORG"}
            ' The request is expected to stamp the Octagri creation user and give the first
            ' article an RDO key starting with CA67_. CA67 is the OctagriPrefixeCodeExterne that
            ' the accounting options return in EntityTests.
            Assert.True(fact.DemanderFacturationCA67(dem, Nothing))
            ' The signed-in user of the settings is registered with their Octagri identifier.
            Assert.Equal("OCTUSER1", fact.OctagriUserCreation)
            Assert.StartsWith("CA67_", fact.Articles(0).OctagriCleRdo)
            ' The invoice is added to the request and saved through it; the key then shows up in
            ' fac_article.
            dem.Factures.Add(fact)
            Assert.True(dem.SaveToDatabase())
            Assert.StartsWith("CA67_", CStr(Sql("SELECT octagriclerdo FROM dbo.fac_article WHERE cdfacture = $1", fact.IdFacture)))

            ' Not transmitted yet: not listed.
            Assert.Empty(FacturePaiementOctagriCollection.Load(New Annee(2026), Orga, TriState.UseDefault, Nothing))
            ' Setting a transmission date and mode W, then saving the request, is what puts the
            ' invoice on the Octagri lists.
            dem.DateTransmission = Date.Now
            dem.ModeTransmission = "W"
            Assert.True(dem.SaveToDatabase())
            Dim lue = Assert.Single(FacturePaiementOctagriCollection.Load(New Annee(2026), Orga, TriState.False, Nothing))
            Assert.Single(FacturePaiementOctagriCollection.Load(Comptabilite.GetComptabilite("CAB"), TriState.UseDefault))
            ' The listed key matches the key of the invoice's first article.
            Assert.Equal(fact.FactureCleRdoOrEmpty(), lue.FactureCleRDO)

            ' The Octagri payment is written with origin OCTA for the full 24, after which the
            ' unpaid list is empty.
            lue.EnregistrePaiementOctagri()
            Assert.True(lue.HasPaiementOctagri)
            Assert.True(lue.SaveToDatabase())
            Dim paie = Assert.Single(PaiementCollection.Load(lue))
            Assert.Equal("OCTA", paie.Origine)
            Assert.Equal(24D, paie.MontantPaye)
            Assert.Empty(FacturePaiementOctagriCollection.Load(New Annee(2026), Orga, TriState.False, Nothing))

            ' OterPaiementOctagri on a freshly loaded invoice removes the stored payment once the
            ' invoice is saved.
            Dim relue = FacturePaiementOctagri.Load(fact.IdFacture)
            relue.OterPaiementOctagri()
            Assert.True(relue.SaveToDatabase())
            Assert.Empty(PaiementCollection.Load(relue))
        End Sub

    End Class

    ''' <summary>
    ''' The module and its function are Friend, so the extension can only be used inside this
    ''' assembly.
    ''' </summary>
    Friend Module FactureTestExtensions
        ''' <summary>The Octagri RDO key of an invoice's first article.</summary>
        <Runtime.CompilerServices.Extension>
        Friend Function FactureCleRdoOrEmpty(fact As Facture) As String
            ' An invoice without articles gives String.Empty instead of failing on index 0.
            Return If(fact.Articles.Count = 0, String.Empty, fact.Articles(0).OctagriCleRdo)
        End Function
    End Module

End Namespace
