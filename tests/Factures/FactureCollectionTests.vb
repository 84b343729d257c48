Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets
Imports Xunit

Namespace Factures

    ''' <summary>
    ''' The invoice lists of a criterion and their totals, and the mass search of receipts.
    ''' </summary>
    Public Class FactureCollectionTests
        Inherits FactureTestBase

        <Fact>
        Public Sub Sort_OnAnAmountLabel_ComparesTheAmounts_NotTheText()
            ' 12,00 €, 120,00 € and 24,00 € as text; the label's SortType (Decimal) orders them as amounts.
            Dim col = FactureCollection.NewInstance()
            ' The unit counts 10, 1 and 2 give TTC amounts of 120, 12 and 24 at 12 per unit.
            ' Compared as text, "120,00 €" would come before "24,00 €".
            For Each nb In {10D, 1D, 2D}
                col.Add(NouvelleFacture(TiersGaec, "F", nb, 0))
            Next
            ' The sort takes the property name. Both directions are checked, so a text comparison
            ' would fail in each.
            col.Sort(NameOf(Facture.LibelleNetTtc), System.ComponentModel.ListSortDirection.Ascending)
            Assert.Equal({12D, 24D, 120D}, col.Select(Function(f) f.Net.Ttc).ToArray())
            col.Sort(NameOf(Facture.LibelleNetTtc), System.ComponentModel.ListSortDirection.Descending)
            Assert.Equal({120D, 24D, 12D}, col.Select(Function(f) f.Net.Ttc).ToArray())
        End Sub

        <Fact>
        Public Sub LotTotals_AllocationsTariffsAndCvo_AddUpTheInvoicesArticles()
            ' f1 has 2 units and 4 CVO, and f2 has 1 unit and 2 CVO. The sums below all come from
            ' these four numbers.
            Dim f1 = NouvelleFacture(TiersGaec, "F", 2, 4) : Assert.True(f1.SaveToDatabase())
            Dim f2 = NouvelleFacture(TiersEarl, "F", 1, 2) : Assert.True(f2.SaveToDatabase())
            Dim col = FactureCollection.Load(True, New Annee(2026), Orga)
            Assert.Equal(2, col.Count)

            Dim tarifs = col.Tarifications
            Assert.Equal(2, tarifs.Count)
            ' Tariff 1 counts 2 + 1 = 3 units for 30 HT, which is 10 per unit. Tariff 2 totals 18
            ' HT for 4 + 2 = 6 CVO, which is 3 each.
            Assert.Equal(3D, tarifs.Values.Single(Function(t) t.IdTarifArticle = 1).Nombre)
            Assert.Equal(30D, tarifs.Values.Single(Function(t) t.IdTarifArticle = 1).TotalHT)
            Assert.Equal(18D, tarifs.Values.Single(Function(t) t.IdTarifArticle = 2).TotalHT)

            ' Both tariffs are allocated to the same budget account and analytic section.
            Dim imputation = Assert.Single(col.ImputationsComptables.Values)
            ' The single allocation adds 30 + 18 = 48 HT. Its TTC applies 1.2 to the first tariff
            ' and 1.055 to the second: 36 + 18.99 = 54.99.
            Assert.Equal(48D, imputation.SommeHT)
            Assert.Equal(30D * 1.2D + 18D * 1.055D, imputation.SommeTtc)

            ' The CVO summary carries the same 18 HT as tariff 2 and 6 UBE, and it counts both
            ' invoices as pieces.
            Assert.Equal(18D, col.BilanCvo.CvoTotal.HT)
            Assert.Equal(6D, col.BilanCvo.CvoBovin.TotalUbe)
            Assert.Equal(2, col.BilanCvo.CvoTotal.NombrePieces)
            Assert.Equal(2, col.EtatCompte(Orga.IdOrganisme).NombreFactureTotal)
        End Sub

        <Fact>
        Public Sub Receipts_InProgressForAPaymentLot_AndTheMassSearchForPrinting()
            Dim recu1 = NouvelleFacture(TiersGaec, "R", 1, 0) : Assert.True(recu1.SaveToDatabase())
            Dim recu2 = NouvelleFacture(TiersEarl, "R", 2, 0) : Assert.True(recu2.SaveToDatabase())
            Dim facture = NouvelleFacture(TiersEarl, "F", 2, 0) : Assert.True(facture.SaveToDatabase())
            Dim annule = NouvelleFacture(TiersEarl, "R", 2, 0) : Assert.True(annule.SaveToDatabase())
            ' The cancelled receipt is saved once live and then saved again as cancelled, so it
            ' exists in the database but must be left out of every search below.
            annule.Annule = True : Assert.True(annule.SaveToDatabase())

            Dim prestIs = Lordaren.InterServices.Objets.Prestation.GetPrestation(1)
            ' Searched by year and prestation 1, only the two live receipts come back. The type F
            ' invoice and the cancelled receipt are excluded, and searching by category "IDEN"
            ' also gives 2.
            Dim enCours = FactureCollection.LoadEncoursForLotPaiements(New Annee(2026), prestIs)
            Assert.Equal({recu1.IdFacture, recu2.IdFacture}, enCours.Select(Function(f) f.IdFacture).OrderBy(Function(i) i).ToArray())
            Dim cat = CategoriePrestation.GetCategoriePrestation(Orga, "IDEN")
            Assert.Equal(2, FactureCollection.LoadEncoursForLotPaiements(New Annee(2026), cat).Count)

            ' At most one tiers: the receipts of the first one only.
            Dim prest = Lordaren.Facturation.Objets.Prestation.GetPrestation(1)
            Assert.Equal(2, FactureCollection.LoadForRecu(0, 1, New Annee(2026), prest).Count)
            ' With 0 as first argument both receipts come back. With 1, only recu2 of TiersEarl
            ' comes back.
            Dim un = FactureCollection.LoadForRecu(1, 1, New Annee(2026), prest)
            Assert.Equal(recu2.IdFacture, Assert.Single(un).IdFacture)
            ' A receipt already printed with the model is left out.
            Sql("INSERT INTO dbo.fac_edi_modele (idmodele, typedocument, libmodele) VALUES (1, 1, 'Reçu')")
            ' The history row ties model 1 to recu2 with link type 1. After that, the same search
            ' as before returns recu1 alone.
            Sql("INSERT INTO dbo.fac_edi_histo (cdmodele, extlinkid, extlinktype) VALUES (1, $1, 1)", recu2.IdFacture)
            Assert.Equal(recu1.IdFacture, Assert.Single(FactureCollection.LoadForRecu(0, 1, New Annee(2026), prest)).IdFacture)
        End Sub

        <Fact>
        Public Sub ContributionInvoices_AreSearchedByFilters_AndTheirValidatedPaymentsListedForABordereau()
            ' The bovine contribution type of 2026 (database/91_example_cotisation.sql).
            Dim idType = 1
            Dim f1 = NouvelleFacture(TiersGaec, "F", 2, 0) : Assert.True(f1.SaveToDatabase())
            Dim f2 = NouvelleFacture(TiersEarl, "F", 1, 0) : Assert.True(f2.SaveToDatabase())
            ' Invoice "autre" gets no contribution row, so it must stay out of every contribution
            ' search.
            Dim autre = NouvelleFacture(TiersEarl, "F", 1, 0) : Assert.True(autre.SaveToDatabase())
            For Each f In {f1, f2}
                ' The contribution row copies the tiers, organisation and creation date from its
                ' invoice and returns its new id. The next statement links that id back to the
                ' invoice.
                Dim idCotis = CInt(Sql("INSERT INTO dbo.fac_compl_cotisation (typetiers, numerotiers, cdannee, cdorganisme, cdtypecotisation, typefacture, dtcreation) " &
                                       "SELECT typetiers, numerotiers, '26', cdorganisme, $1, 'F', dtcreation FROM dbo.fac_facture WHERE idfacture = $2 RETURNING idcomplcotisation", idType, f.IdFacture))
                Sql("UPDATE dbo.fac_facture SET cdcomplcotisation = $1 WHERE idfacture = $2", idCotis, f.IdFacture)
            Next
            ' Only f1 gets a put-into-billing date. That is why the search with TriState.True in
            ' its fourth argument returns f1 alone.
            Sql("UPDATE dbo.fac_facture SET dtmiseenfact = '2026-03-10', dtlimitepaiement = '2026-04-10' WHERE idfacture = $1", f1.IdFacture)

            ' With every filter left at UseDefault and False, both contribution invoices come back
            ' from Bas_Rhin, and the Haut_Rhin search below comes back empty.
            Dim toutes = FactureCollection.LoadCotisations(New Annee(2026), Departement.Bas_Rhin, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault, False, False, False, False)
            Assert.Equal({f1.IdFacture, f2.IdFacture}, toutes.Select(Function(f) f.IdFacture).OrderBy(Function(i) i).ToArray())
            Dim misesEnFact = FactureCollection.LoadCotisations(New Annee(2026), Departement.Bas_Rhin, TriState.UseDefault, TriState.True, TriState.UseDefault, TriState.UseDefault, False, False, False, False)
            Assert.Equal(f1.IdFacture, Assert.Single(misesEnFact).IdFacture)
            Assert.Empty(FactureCollection.LoadCotisations(New Annee(2026), Departement.Haut_Rhin, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault, False, False, False, False))

            ' A validated payment of the contribution invoice waits for a bordereau; one not validated does not.
            Dim valide As New Paiement With {.CodeFacture = f1.IdFacture, .DatePaiement = New DateOnly(2026, 3, 20), .MontantPaye = 10D,
                                             .CodeTypePaiement = "C", .Origine = "SERV", .DateValidation = New Date(2026, 3, 21), .CodeTypeValidation = "C"}
            Assert.True(valide.SaveToDatabase())
            Dim nonValide As New Paiement With {.CodeFacture = f1.IdFacture, .DatePaiement = New DateOnly(2026, 3, 22), .MontantPaye = 5D,
                                                .CodeTypePaiement = "C", .Origine = "SERV"}
            Assert.True(nonValide.SaveToDatabase())
            ' Validated without its date: refused.
            Dim sansDate As New Paiement With {.CodeFacture = f1.IdFacture, .DatePaiement = New DateOnly(2026, 3, 22), .MontantPaye = 5D,
                                               .CodeTypePaiement = "C", .Origine = "SERV", .CodeTypeValidation = "C"}
            ' A validation type without a validation date is refused. A payment with neither field
            ' is accepted, as the previous save shows.
            Assert.False(sansDate.SaveToDatabase())
            Dim typCot = TypeCotisation.GetTypeCotisation(idType)
            ' Of the three payments on f1, only the validated one of 10 is listed. The unvalidated
            ' payment of 5 is left out, and the refused one was never stored.
            Dim valides = PaiementCollection.Load("C", typCot)
            Assert.Equal(10D, Assert.Single(valides).MontantPaye)
        End Sub

    End Class

End Namespace
