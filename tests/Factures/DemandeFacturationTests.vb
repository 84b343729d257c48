Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets
Imports Xunit

Namespace Factures

    ''' <summary>Billing requests and the attachment of invoices to them.</summary>
    Public Class DemandeFacturationTests
        Inherits FactureTestBase

        Private Shared Function NouvelleDemande(typeFacture As String) As DemandeFacturation
            Return New DemandeFacturation With {.Organisme = Orga, .Annee = New Annee(2026), .TypeFacture = typeFacture,
                                                .LibelleObjet = "Identification 2026", .ModeRegroupementFactures = "NORG"}
        End Function

        ''' <summary>A request of two saved invoices, attached as the application attaches them, and saved.</summary>
        Private Shared Function DemandeDeDeuxFactures(ByRef f1 As Facture, ByRef f2 As Facture) As DemandeFacturation
            ' Both invoices are saved before being attached so that each has an id, and they are
            ' handed back through the ByRef parameters so callers can reload them later. Two units
            ' for TiersGaec and one for TiersEarl give three units in the request.
            f1 = NouvelleFacture(TiersGaec, "F", 2, 0) : Assert.True(f1.SaveToDatabase())
            f2 = NouvelleFacture(TiersEarl, "F", 1, 0) : Assert.True(f2.SaveToDatabase())
            Dim dem = NouvelleDemande("F")
            ' Each invoice goes through DemanderFacturationCA67 before it is added to
            ' dem.Factures. The second request and the statistics test repeat these two steps in
            ' the same order.
            For Each f In {f1, f2}
                Assert.True(f.DemanderFacturationCA67(dem, Nothing))
                dem.Factures.Add(f)
            Next
            Assert.True(dem.SaveToDatabase())
            Return dem
        End Function

        <Fact>
        Public Sub Request_AttachesItsInvoices_IsNumbered_AndLoadsBackWithItsCounters()
            ' A new request, with no invoice and no grouping mode yet, shows zero totals and no grouping label.
            Dim vide = NouvelleDemande("F")
            ' A request with no invoice gives a total of zero rather than an error. A bare
            ' DemandeFacturation with no grouping mode gives an empty label rather than Nothing.
            Assert.Equal(0D, vide.TotalTtc)
            Assert.Equal(String.Empty, New DemandeFacturation().LibelleModeRegroupementFactures)

            Dim f1 As Facture = Nothing, f2 As Facture = Nothing
            Dim dem = DemandeDeDeuxFactures(f1, f2)
            ' Saving gives the request a positive id. The first request of the organisation and
            ' year is numbered 1, and the next one is numbered 2.
            Assert.True(dem.IdDemandeFacturation > 0)
            Assert.Equal(1S, dem.NumeroDemande)

            ' A plain invoice is put into billing today, due one month later.
            Dim relue = Facture.Load(f1.IdFacture)
            Assert.Equal(dem.IdDemandeFacturation, relue.CodeDemandeFacturation)
            ' For type F, the put-into-billing date is today and the due date is one month later.
            ' The direct-debit test below asserts two months for type P.
            Assert.Equal(GallaTor.TimeDateHelpers.DateOnlyHelper.Now, relue.DateMiseFacturation)
            Assert.Equal(DateOnly.FromDateTime(Date.Now.AddMonths(1)), relue.DateLimitePaiement)
            Assert.True(relue.DemandeFacturationEstTitres)

            Dim lue = DemandeFacturation.Load(dem.IdDemandeFacturation)
            Assert.Equal(2, lue.NombreFactures)
            Assert.Equal("Identification 2026", lue.LibelleObjet)
            ' The ids are sorted before comparing because the test does not rely on the order in
            ' which FactureCollection.Load returns invoices.
            Assert.Equal({f1.IdFacture, f2.IdFacture}, FactureCollection.Load(lue).Select(Function(f) f.IdFacture).OrderBy(Function(i) i).ToArray())

            Dim col = DemandeFacturationCollection.Load(New Annee(2026), Orga, True, True)
            Dim d = Assert.Single(col)
            Assert.Equal(2, d.Factures.Count)
            Assert.Equal(2, d.NombreTiers)
            ' 36 is the TTC of the three units in the request, which is 12 per unit. It is
            ' compared to two decimal places.
            Assert.Equal(36D, d.TotalTtc, 2)

            ' A second request of the organisation and year takes the next number.
            Dim f3 = NouvelleFacture(TiersGaec, "F", 1, 0) : Assert.True(f3.SaveToDatabase())
            Dim dem2 = NouvelleDemande("F")
            Assert.True(f3.DemanderFacturationCA67(dem2, Nothing))
            dem2.Factures.Add(f3)
            Assert.True(dem2.SaveToDatabase())
            Assert.Equal(2S, dem2.NumeroDemande)
        End Sub

        <Fact>
        Public Sub Attachment_Rules_TypeMustMatch_NoArticle_Cancelled()
            Dim dem = NouvelleDemande("F")
            Dim prel = NouvelleFacture(TiersGaec, "P", 2, 0)
            ' A type P invoice cannot join a type F request. The refused call leaves the invoice
            ' not put into billing, just as the next two refusals do for an invoice with no
            ' articles and for a cancelled one.
            Assert.False(prel.DemanderFacturationCA67(dem, Nothing))
            Assert.False(prel.EstMiseFacturation)
            Dim vide = NouvelleFacture(TiersGaec, "F", 0, 0)
            Assert.False(vide.DemanderFacturationCA67(dem, Nothing))
            Dim annulee = NouvelleFacture(TiersGaec, "F", 1, 0)
            annulee.Annule = True
            Assert.False(annulee.DemanderFacturationCA67(dem, Nothing))

            ' A request without invoice, or of type F with a due date, is not saved.
            Assert.False(NouvelleDemande("F").SaveToDatabase())
            Dim f = NouvelleFacture(TiersGaec, "F", 1, 0) : Assert.True(f.SaveToDatabase())
            Dim avecEcheance = NouvelleDemande("F")
            avecEcheance.DateEcheance = New DateOnly(2027, 1, 1)
            ' Attaching to a request with a due date succeeds, so the refusal comes from the
            ' request's own save rule for type F.
            Assert.True(f.DemanderFacturationCA67(avecEcheance, Nothing))
            avecEcheance.Factures.Add(f)
            Assert.False(avecEcheance.SaveToDatabase())
            ' The zero count shows that neither refused save wrote a row, including the empty
            ' request two steps earlier.
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_demande_facturation")))
        End Sub

        <Fact>
        Public Sub Validation_BlocksDeletion_ThenUnvalidatedRequestIsDeletedAndItsInvoicesDetached()
            Dim f1 As Facture = Nothing, f2 As Facture = Nothing
            ' The request is reloaded from the database so that validation works on its stored
            ' state, not on the objects built by the helper.
            Dim dem = DemandeFacturation.Load(DemandeDeDeuxFactures(f1, f2).IdDemandeFacturation)

            ' ValiderDemande only sets the validation date in memory. SaveToDatabase and the
            ' reload are what make HasValidation true.
            Assert.True(dem.ValiderDemande())
            Assert.Equal(GallaTor.TimeDateHelpers.DateOnlyHelper.Now, dem.DateValidation)
            Assert.True(dem.SaveToDatabase())
            dem = DemandeFacturation.Load(dem.IdDemandeFacturation)
            Assert.True(dem.HasValidation)
            ' Delete returns False while the request is validated. Removing the validation and
            ' saving first is what lets the later Delete succeed.
            Assert.False(dem.Delete())

            Assert.True(dem.OterValidationDemande())
            Assert.True(dem.SaveToDatabase())
            Dim id = dem.IdDemandeFacturation
            dem = DemandeFacturation.Load(id)
            Assert.True(dem.Delete())
            Assert.Null(DemandeFacturation.Load(id))
            ' Deleting the request detaches each of its invoices: the request code goes back to 0
            ' and the invoice is no longer put into billing.
            For Each f In {f1, f2}
                Dim relue = Facture.Load(f.IdFacture)
                Assert.Equal(0, relue.CodeDemandeFacturation)
                Assert.False(relue.EstMiseFacturation)
            Next
        End Sub

        <Fact>
        Public Sub DirectDebitRequest_NeedsAFutureDueDate_AndInvoicesWithATitleStayAttached()
            Dim f = NouvelleFacture(TiersGaec, "P", 2, 0) : Assert.True(f.SaveToDatabase())
            Dim dem = NouvelleDemande("P")
            Assert.True(f.DemanderFacturationCA67(dem, Nothing))
            ' Type P: due two months later.
            Assert.Equal(DateOnly.FromDateTime(Date.Now.AddMonths(2)), f.DateLimitePaiement)
            dem.Factures.Add(f)
            ' Before validation, a direct-debit request may have neither its due date nor its settlement date.
            Assert.True(dem.SaveToDatabase())
            dem.DateEcheance = GallaTor.TimeDateHelpers.DateOnlyHelper.Now
            dem.DateReglement = GallaTor.TimeDateHelpers.DateOnlyHelper.Now.AddDays(20)
            Assert.True(dem.SaveToDatabase())

            ' Validated today: the due date must come later.
            Assert.False(dem.ValiderDemande())
            ' A refused ValiderDemande leaves HasValidation false. Moving the due date ten days
            ' ahead then satisfies the rule that it must come after today.
            Assert.False(dem.HasValidation)
            dem.DateEcheance = GallaTor.TimeDateHelpers.DateOnlyHelper.Now.AddDays(10)
            Assert.True(dem.ValiderDemande())
            Assert.True(dem.SaveToDatabase())

            ' Once the accounting issued a title for the invoice, neither the invoice nor the validation can be taken back.
            Dim idTitre = CInt(Sql("INSERT INTO dbo.fac_muse_titre (cdcomptabilite, typefacture, exercice, numtitre, dttitre) VALUES ('CAB', 'P', '2026', 501, '2026-06-01') RETURNING idmusetitre"))
            ' The title is linked to the invoice directly in SQL. The reloaded invoice therefore
            ' reports HasTitre, and that blocks both detaching the invoice and removing the
            ' validation.
            Sql("UPDATE dbo.fac_facture SET cdmusetitre = $1 WHERE idfacture = $2", idTitre, f.IdFacture)
            Dim relue = Facture.Load(f.IdFacture)
            Assert.True(relue.HasTitre)
            Assert.False(relue.OterDemandeFacturationCA67())
            dem = DemandeFacturation.Load(dem.IdDemandeFacturation)
            Assert.Equal(1, dem.NombreTitresRenseignes)
            Assert.False(dem.OterValidationDemande())
        End Sub

        <Fact>
        Public Sub Statistics_GroupTheInvoicesOfAHerd_WithoutTouchingTheInvoices()
            Dim f1 = NouvelleFacture(TiersGaec, "F", 2, 0) : Assert.True(f1.SaveToDatabase())
            Dim f2 = NouvelleFacture(TiersGaec, "F", 1, 0) : Assert.True(f2.SaveToDatabase())
            Dim f3 = NouvelleFacture(TiersEarl, "F", 1, 0) : Assert.True(f3.SaveToDatabase())
            Dim dem = NouvelleDemande("F")
            ' Grouping mode "CHEP" is set before saving. Two of the three invoices belong to
            ' TiersGaec, so the grouping has something to merge.
            dem.ModeRegroupementFactures = "CHEP"
            For Each f In {f1, f2, f3}
                Assert.True(f.DemanderFacturationCA67(dem, Nothing))
                dem.Factures.Add(f)
            Next
            Assert.True(dem.SaveToDatabase())

            dem = DemandeFacturation.Load(dem.IdDemandeFacturation)
            ' After LoadStatitiques(True), the request has 3 invoices but 2 tiers. The TTC is 48,
            ' which is 12 per unit over 2 + 1 + 1 units, and the tariff counts add up to the same
            ' 4 units.
            dem.LoadStatitiques(True)
            Assert.Equal(3, dem.NombreFactures)
            Assert.Equal(2, dem.NombreTiers)
            Assert.Equal(48D, dem.TotalTtc, 2)
            Assert.Equal(4D, dem.Tarifications.Values.Sum(Function(t) t.Nombre))
            ' The grouping of the herd's two invoices is never written over the first one.
            Assert.Equal(24D, CDec(Sql("SELECT totalttc FROM dbo.fac_facture WHERE idfacture = $1", f1.IdFacture)))
            ' The stored rows of f1 are unchanged: one article and nbarticles 1, next to its TTC
            ' of 24 for two units. The merged view therefore lives only in memory.
            Assert.Equal(1L, CLng(Sql("SELECT count(*) FROM dbo.fac_article WHERE cdfacture = $1", f1.IdFacture)))
            Assert.Equal(1L, CLng(Sql("SELECT count(*) FROM dbo.fac_article WHERE cdfacture = $1", f2.IdFacture)))
            Assert.Equal(1, CInt(Sql("SELECT nbarticles FROM dbo.fac_facture WHERE idfacture = $1", f1.IdFacture)))

            ' Grouped by Octagri company instead (no company row: each invoice's own tiers), the statistics are saved with the request.
            dem.ModeRegroupementFactures = "COMP"
            ' Recomputing under "COMP" still finds 2 tiers. The SQL read shows that this call
            ' wrote the new mode to the request row.
            dem.LoadStatitiques(True)
            Assert.Equal(2, dem.NombreTiers)
            Assert.Equal("COMP", CStr(Sql("SELECT moderegroupementfact FROM dbo.fac_demande_facturation WHERE iddemfact = $1", dem.IdDemandeFacturation)))
        End Sub

        <Fact>
        Public Sub EvaluateStatutFactures_StoresEachInvoiceStatus()
            Dim f1 As Facture = Nothing, f2 As Facture = Nothing
            Dim dem = DemandeDeDeuxFactures(f1, f2)
            ' Every invoice status is forced to 'ND' in SQL. EvaluateStatutFactures on the
            ' reloaded request must rewrite each one, and f1's stored value must match the status
            ' held in memory.
            Sql("UPDATE dbo.fac_facture SET statut = 'ND'")
            DemandeFacturation.Load(dem.IdDemandeFacturation).EvaluateStatutFactures()
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_facture WHERE statut = 'ND'")))
            Assert.Equal(f1.Statut, CStr(Sql("SELECT statut FROM dbo.fac_facture WHERE idfacture = $1", f1.IdFacture)))
        End Sub

    End Class

End Namespace
