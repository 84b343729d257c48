Imports Lordaren.Facturation.Objets
Imports Xunit

Namespace Reference

    ''' <summary>VAT sectors, analytic accounts, budget accounts and service offers.</summary>
    Public Class ComptaTests
        Inherits ReferenceTestBase

        <Fact>
        Public Sub VatSector_IsCreatedChangedAndDeleted_AndValidOnlyOnItsPeriod()
            Dim tva As New SecteurTva With {
                .Comptabilite = ComptaCab, .CodeTva = "T10", .TauxTva = 0.1D, .Libelle = "TVA intermédiaire 10 %",
                .DateDebutValidite = New DateOnly(2014, 1, 1), .DateFinValidite = New DateOnly(2025, 12, 31), .TypeSecteurTva = "N"}
            ' The generated id is above 2 because sectors 1 and 2 already exist.
            Assert.True(tva.SaveToDatabase())
            Assert.True(tva.IdSecteurTva > 2)
            ' IsValidForDate includes both ends of the period. The first and last days are valid;
            ' the day before the start and the day after the end are not.
            Assert.True(tva.IsValidForDate(New DateOnly(2014, 1, 1)))
            Assert.True(tva.IsValidForDate(New DateOnly(2025, 12, 31)))
            Assert.False(tva.IsValidForDate(New DateOnly(2026, 1, 1)))
            Assert.False(tva.IsValidForDate(New DateOnly(2013, 12, 31)))

            ' The sectors valid on a date, of all accountings or of one.
            Assert.Equal(3, SecteurTvaCollection.Load(New DateOnly(2020, 1, 1)).Count)
            ' On 2020-01-01 all three sectors are valid. On 2026-01-01 ComptaCab keeps only T20
            ' and T55, because the new T10 has ended by then.
            Assert.Equal({"T20", "T55"}, SecteurTvaCollection.Load(New DateOnly(2026, 1, 1), ComptaCab).Select(Function(s) s.CodeTva).ToArray())
            Assert.Equal(3, SecteurTvaCollection.Load().Count)

            ' A change seen through the cache, which the save reset.
            Assert.Equal(0.1D, SecteurTva.GetSecteurTva(tva.IdSecteurTva).TauxTva)
            tva.TauxTva = 0.085D
            Assert.True(tva.SaveToDatabase())
            Assert.Equal(0.085D, SecteurTva.GetSecteurTva(tva.IdSecteurTva).TauxTva)

            ' A second T10 over the same years overlaps: refused. One from 2026 is fine.
            Dim suivant As New SecteurTva With {
                .Comptabilite = ComptaCab, .CodeTva = "T10", .TauxTva = 0.1D, .Libelle = "TVA 10 %",
                .DateDebutValidite = New DateOnly(2025, 1, 1), .TypeSecteurTva = "N"}
            ' This T10 starts in 2025, while the first one runs to the end of 2025, so the periods
            ' overlap. Moving the start to 2026-01-01 removes the overlap.
            Assert.False(suivant.SaveToDatabase())
            Assert.True(MessageShown("les autres p"))
            suivant.DateDebutValidite = New DateOnly(2026, 1, 1)
            ' The sector type is mandatory under a Muse accounting.
            suivant.TypeSecteurTva = String.Empty
            Assert.False(suivant.SaveToDatabase())
            Assert.True(MessageShown("type de secteur TVA est obligatoire"))
            suivant.TypeSecteurTva = "N"
            ' The save passes once both the start and the type are valid.
            Assert.True(suivant.SaveToDatabase())

            ' The sector 1 bills the tariff 1 from 2000: it cannot start later, nor be deleted. T10 can.
            Dim t20 = SecteurTva.GetSecteurTva(1)
            Assert.True(t20.EstUtilise)
            ' Sector 1 bills tariff 1, which starts in 2000. A start in 2010 would leave that
            ' tariff outside the sector's period, so the save is refused.
            t20.DateDebutValidite = New DateOnly(2010, 1, 1)
            Assert.False(t20.SaveToDatabase())
            Assert.True(MessageShown("des tarifs utilisant"))
            ' Sector 2 also appears in tariffs, so its Delete is refused.
            Assert.False(SecteurTva.GetSecteurTva(2).Delete())
            Assert.True(MessageShown("dans des tarifs"))
            Assert.True(tva.Delete())
            ' Three sectors remain: the two already there plus the new T10 from 2026.
            Assert.Equal(3L, Sql("SELECT count(*) FROM dbo.fac_secteur_tva"))
        End Sub

        <Fact>
        Public Sub AnalyticAccount_IsCreatedChangedAndDeleted_OnePeriodPerNumber_AndNotWhileATariffUsesIt()
            Dim cpt As New CompteAnalytique With {
                .Comptabilite = ComptaCab, .NumeroCompte = "CONSEIL", .Libelle = "Conseil", .DateDebutValidite = New DateOnly(2020, 1, 1)}
            Assert.True(cpt.SaveToDatabase())
            ' Load(date, code, number) returns the account in force on the date. Before the 2020
            ' start it returns Nothing.
            Assert.Equal(cpt.IdCompteAnalytique, CompteAnalytique.Load(New Date(2024, 5, 1), "CAB", "CONSEIL").IdCompteAnalytique)
            Assert.Null(CompteAnalytique.Load(New Date(2019, 5, 1), "CAB", "CONSEIL"))
            ' On 2024-05-01 ComptaCab has two accounts, account 1 and CONSEIL. On 2019-05-01 there
            ' is only one.
            Assert.Equal(2, CompteAnalytiqueCollection.Load(New DateOnly(2024, 5, 1), ComptaCab).Count)
            Assert.Single(CompteAnalytiqueCollection.Load(New DateOnly(2019, 5, 1)))
            Assert.Equal(2, CompteAnalytiqueCollection.Load().Count)

            cpt.Libelle = "Conseil d'élevage"
            Assert.True(cpt.SaveToDatabase())
            Assert.Equal("Conseil d'élevage", CompteAnalytique.GetCompteAnalytique(cpt.IdCompteAnalytique).Libelle)

            Dim doublon As New CompteAnalytique With {
                .Comptabilite = ComptaCab, .NumeroCompte = "CONSEIL", .Libelle = "Bis", .DateDebutValidite = New DateOnly(2024, 1, 1)}
            ' CONSEIL is open-ended from 2020, so a second CONSEIL from 2024 overlaps it.
            Assert.False(doublon.SaveToDatabase())
            Assert.True(MessageShown("les autres périodes"))
            ' An account needs its accounting.
            Dim sansCompta As New CompteAnalytique With {
                .Comptabilite = Nothing, .NumeroCompte = "SANS", .Libelle = "Sans", .DateDebutValidite = New DateOnly(2020, 1, 1)}
            ' An account with no accounting is refused; only the result is checked.
            Assert.False(sansCompta.SaveToDatabase())

            ' The account 1 serves the tariffs from 2000: it cannot close in 2020 nor be deleted.
            Dim ident = CompteAnalytique.GetCompteAnalytique(1)
            ' Closing account 1 at the end of 2020 would cut off the tariffs that use it from 2000
            ' on.
            ident.DateFinValidite = New DateOnly(2020, 12, 31)
            Assert.False(ident.SaveToDatabase())
            Assert.True(MessageShown("utilisants ce compte"))
            Assert.False(ident.Delete())
            Assert.True(MessageShown("tarifications"))
            Assert.True(cpt.Delete())
            ' Only account 1 remains.
            Assert.Equal(1L, Sql("SELECT count(*) FROM dbo.fac_compte_analytique"))
        End Sub

        <Fact>
        Public Sub BudgetAccount_IsCreatedChangedAndDeleted_OnePeriodPerNumber_AndNotWhileATariffUsesIt()
            Dim cpt As New CompteBudgetaire With {
                .Comptabilite = ComptaCab, .NumeroCompte = "706200", .Libelle = "Ventes", .DateDebutValidite = New DateOnly(2020, 1, 1),
                .DateFinValidite = New DateOnly(2029, 12, 31)}
            Assert.True(cpt.SaveToDatabase())
            ' The end date 2029-12-31 is inclusive: Load finds the account on that day and returns
            ' Nothing on 2030-01-01.
            Assert.Equal(cpt.IdCompteBudgetaire, CompteBudgetaire.Load(New Date(2029, 12, 31), "CAB", "706200").IdCompteBudgetaire)
            Assert.Null(CompteBudgetaire.Load(New Date(2030, 1, 1), "CAB", "706200"))
            Assert.Equal(2, CompteBudgetaireCollection.Load(New DateOnly(2024, 5, 1), ComptaCab).Count)
            ' By 2030-05-01, 706200 has ended, which leaves a single account.
            Assert.Single(CompteBudgetaireCollection.Load(New DateOnly(2030, 5, 1)))
            Assert.True(cpt.IsValidForDate(New DateOnly(2029, 12, 31)))
            Assert.False(cpt.IsValidForDate(New DateOnly(2030, 1, 1)))

            cpt.Libelle = "Ventes de matériel"
            Assert.True(cpt.SaveToDatabase())
            Assert.Equal("Ventes de matériel", CompteBudgetaire.GetCompteBudgetaire(cpt.IdCompteBudgetaire).Libelle)

            Dim suivant As New CompteBudgetaire With {
                .Comptabilite = ComptaCab, .NumeroCompte = "706200", .Libelle = "Ventes", .DateDebutValidite = New DateOnly(2029, 6, 1)}
            Assert.False(suivant.SaveToDatabase())
            Assert.True(MessageShown("les autres périodes"))
            Dim sansCompta As New CompteBudgetaire With {
                .Comptabilite = Nothing, .NumeroCompte = "706300", .Libelle = "Sans", .DateDebutValidite = New DateOnly(2020, 1, 1)}
            Assert.False(sansCompta.SaveToDatabase())
            suivant.DateDebutValidite = New DateOnly(2030, 1, 1)
            Assert.True(suivant.SaveToDatabase())

            Dim ventes = CompteBudgetaire.GetCompteBudgetaire(1)
            ' Tariff 1 starts in 2000, so a start in 2001 for account 1 would leave part of that
            ' tariff outside the account's period.
            ventes.DateDebutValidite = New DateOnly(2001, 1, 1)
            Assert.False(ventes.SaveToDatabase())
            Assert.True(MessageShown("utilisants ce compte"))
            Assert.False(ventes.Delete())
            Assert.True(MessageShown("tarifications"))
            Assert.True(cpt.Delete())
            ' Account 1 and the 706200 from 2030 remain.
            Assert.Equal(2L, Sql("SELECT count(*) FROM dbo.fac_compte_budgetaire"))
        End Sub

        <Fact>
        Public Sub ServiceOffer_IsCreatedChangedAndDeleted_AndRefusedIncomplete()
            Dim offre As New OffreService With {.Organisme = Orga, .Intitule = "Pack naissance", .Detail = "Boucles et passeport", .TypeContrat = "ABO"}
            Assert.True(offre.SaveToDatabase())
            Assert.Equal({"Pack naissance"}, OffreServiceCollection.Load(Orga).Select(Function(o) o.Intitule).ToArray())
            Assert.Single(OffreServiceCollection.Load())
            ' OffreService.Load reads by id, and Detail comes back as it was saved.
            Assert.Equal("Boucles et passeport", OffreService.Load(offre.IdOffreService).Detail)

            offre.Intitule = "Pack veau"
            Assert.True(offre.SaveToDatabase())
            Assert.Equal("Pack veau", OffreService.GetOffreService(offre.IdOffreService).Intitule)

            ' An offer with no TypeContrat is refused, with a message about the contract type.
            Assert.False(New OffreService With {.Organisme = Orga, .Intitule = "Sans contrat"}.SaveToDatabase())
            Assert.True(MessageShown("type de contrat"))
            Assert.True(offre.Delete())
            Assert.Empty(OffreServiceCollection.Load(Orga))
        End Sub

    End Class

End Namespace
