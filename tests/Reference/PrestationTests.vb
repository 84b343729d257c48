Imports Lordaren.Facturation.Objets
Imports Xunit

Namespace Reference

    ''' <summary>Prestations and prestation categories.</summary>
    Public Class PrestationTests
        Inherits ReferenceTestBase

        ''' <summary>
        ''' The test adds CVOP next to IPG, the one prestation of the example data (category IDEN,
        ''' valid from 2000-01-01), and checks the lookups, the dated and pattern loads, a change
        ''' and a deletion.
        ''' </summary>
        <Fact>
        Public Sub Prestation_IsCreatedChangedAndDeleted_AndFoundByTheLoadsAndLookups()
            Dim prest As New Prestation With {
                .Categorie = CategoriePrestation.GetCategoriePrestation(Orga, "IDEN"),
                .CodePrestation = "CVOP",
                .LibellePrestation = "CVO des petits ruminants",
                .LibellePrestationForPrint = "CVO",
                .DateDebutValidite = New Date(2020, 1, 1),
                .DateFinValidite = New Date(2030, 12, 31),
                .TypeSpecial = "CVOO"}
            ' The save gives the new prestation its id from the database, and IdExists then finds
            ' it by organisation and code.
            Assert.True(prest.SaveToDatabase())
            Assert.True(prest.IdPrestation > 1)
            Assert.True(Prestation.IdExists(Orga, "CVOP"))

            Dim parCode = Prestation.GetPrestation(Orga, "CVOP")
            Assert.Equal(prest.IdPrestation, parCode.IdPrestation)
            Assert.Equal("IDEN", parCode.CodeCategorie)
            Assert.Equal(New Date(2030, 12, 31), parCode.DateFinValidite)

            ' Without a date both prestations come back, in code order.
            Assert.Equal({"CVOP", "IPG"}, PrestationCollection.Load(Orga).Select(Function(p) p.CodePrestation).ToArray())
            ' On 2019-06-01 only IPG is valid, because CVOP starts on 2020-01-01.
            Assert.Equal({"IPG"}, PrestationCollection.Load(Orga, New Date(2019, 6, 1)).Select(Function(p) p.CodePrestation).ToArray())
            ' On 2021-06-01 both are valid, but the pattern CVO% keeps only the codes that begin
            ' with CVO.
            Assert.Equal({"CVOP"}, PrestationCollection.Load(Orga, New Date(2021, 6, 1), "CVO%").Select(Function(p) p.CodePrestation).ToArray())
            Assert.Equal({"CVOP"}, PrestationCollection.Load(Orga, "CVO%").Select(Function(p) p.CodePrestation).ToArray())
            ' Loading by category IDEN and loading with no argument both give the two prestations
            ' of the data.
            Assert.Equal(2, PrestationCollection.Load(parCode.Categorie).Count)
            Assert.Equal(2, PrestationCollection.Load().Count)

            ' A change is saved and seen through the lookup by id: the save dropped the cached copy.
            Dim parId = Prestation.GetPrestation(prest.IdPrestation)
            ' The change goes through parCode, a separate object from parId, so the check below
            ' reads the saved row and not the edited instance.
            parCode.LibellePrestation = "CVO ovine et caprine"
            Assert.True(parCode.SaveToDatabase())
            Assert.Equal("CVO ovine et caprine", Prestation.GetPrestation(prest.IdPrestation).LibellePrestation)
            ' The row in the table holds the new label too, read with the id passed as parameter
            ' $1.
            Assert.Equal("CVO ovine et caprine", CStr(Sql("SELECT libprestation FROM dbo.fac_prestations WHERE idprestation = $1", prest.IdPrestation)))

            ' The deletion removes the row, so IdExists turns false.
            Assert.True(parCode.Delete())
            Assert.Equal(0L, Sql("SELECT count(*) FROM dbo.fac_prestations WHERE codeprestation = 'CVOP'"))
            Assert.False(Prestation.IdExists(Orga, "CVOP"))
        End Sub

        ''' <summary>
        ''' CTRL has no end date; an invoice dated 2026-03-02 is then inserted for it to test the
        ''' checks of use and period.
        ''' </summary>
        <Fact>
        Public Sub Prestation_InUseOrWithAnInvoiceOutsideItsPeriod_IsRefused()
            Dim prest As New Prestation With {
                .Categorie = CategoriePrestation.GetCategoriePrestation(Orga, "IDEN"), .CodePrestation = "CTRL",
                .LibellePrestation = "Contrôle", .LibellePrestationForPrint = "Contrôle", .DateDebutValidite = New Date(2020, 1, 1)}
            Assert.True(prest.SaveToDatabase())
            Assert.False(prest.EstUtilise)
            ' Inserting an invoice that bills CTRL is enough to make EstUtilise true.
            FactureEnBase(prest.IdPrestation, New Date(2026, 3, 2))
            Assert.True(prest.EstUtilise)

            ' Deletion refused while an invoice bills it.
            Assert.False(prest.Delete())
            ' MessageShown checks that the refusal gave its reason and then clears the kept
            ' messages, so each later check sees only the new ones.
            Assert.True(MessageShown("La prestation 'CTRL' ne peut"))
            Assert.Equal(1L, Sql("SELECT count(*) FROM dbo.fac_prestations WHERE codeprestation = 'CTRL'"))

            ' A period that leaves the invoice of 2 March 2026 out is refused; one that keeps it is saved.
            prest.DateFinValidite = New Date(2025, 12, 31)
            ' An end on 2025-12-31 falls before the invoice of 2026-03-02, so the period is
            ' incoherent and the save is refused.
            Assert.True(Prestation.EstIncoherent(prest))
            Assert.False(prest.SaveToDatabase())
            Assert.True(MessageShown("incompatible avec d'autres"))
            ' A start on 2026-03-03 falls one day after the invoice, so the period is still
            ' incoherent.
            prest.DateDebutValidite = New Date(2026, 3, 3)
            prest.DateFinValidite = New Date(2026, 12, 31)
            Assert.True(Prestation.EstIncoherent(prest))
            ' A start on the invoice day itself is accepted, so the bounds of the period include
            ' the invoice date.
            prest.DateDebutValidite = New Date(2026, 3, 2)
            Assert.False(Prestation.EstIncoherent(prest))
            Assert.True(prest.SaveToDatabase())

            ' An end before the start, and a code the organisation already has, are refused before any save.
            prest.DateFinValidite = New Date(2026, 1, 1)
            Assert.False(prest.SaveToDatabase())
            Assert.True(MessageShown("ne peut pas"))
            Dim doublon As New Prestation With {
                .Categorie = prest.Categorie, .CodePrestation = "IPG", .LibellePrestation = "Autre", .LibellePrestationForPrint = "Autre",
                .DateDebutValidite = New Date(2020, 1, 1)}
            ' IPG already exists for CA67 in the example data.
            Assert.False(doublon.SaveToDatabase())
            Assert.True(MessageShown("n'est pas valide car"))
            Assert.Equal(1L, Sql("SELECT count(*) FROM dbo.fac_prestations WHERE codeprestation = 'IPG'"))
            ' The row keeps the last period that was saved, so the refused saves left the database
            ' unchanged.
            Assert.Equal("2026-03-02 2026-12-31", CStr(Sql("SELECT dtdebvalidite::date || ' ' || dtfinvalidite::date FROM dbo.fac_prestations WHERE codeprestation = 'CTRL'")))
        End Sub

        ''' <summary>
        ''' The test adds CONS and the special category [ALL] next to IDEN, checks the loads and
        ''' lookups, then checks the refusals and the deletion.
        ''' </summary>
        <Fact>
        Public Sub PrestationCategory_IsCreatedChangedAndDeleted_AndRefusedWhileAPrestationUsesIt()
            Dim cat As New CategoriePrestation With {.Organisme = Orga, .IdCategorie = "CONS", .LibelleCategorie = "Conseil", .PrefixeCategorieOctagri = "CO"}
            Assert.True(cat.SaveToDatabase())
            ' [ALL] is accepted only when EstTypeSpecial is set, as the refused save of mauvaise
            ' below shows.
            Dim toutes As New CategoriePrestation With {.Organisme = Orga, .IdCategorie = "[ALL]", .LibelleCategorie = "Toutes", .EstTypeSpecial = True}
            Assert.True(toutes.SaveToDatabase())

            ' With False the special category is left out, which gives CONS and IDEN in code
            ' order; with True all three come back.
            Assert.Equal({"CONS", "IDEN"}, CategoriePrestationCollection.Load(Orga, False).Select(Function(c) c.IdCategorie).ToArray())
            Assert.Equal(3, CategoriePrestationCollection.Load(Orga, True).Count)
            Assert.Equal(2, CategoriePrestationCollection.Load(False).Count)
            ' GetCategorieToutesPrestations finds the [ALL] category that was just saved.
            Assert.True(CategoriePrestation.IsToutesPrestations(CategoriePrestation.GetCategorieToutesPrestations(Orga)))
            Assert.Equal("Conseil", CategoriePrestation.GetCategoriePrestation(Orga, "CONS").LibelleCategorie)

            ' The save drops the cached category: the lookup gives the new label.
            cat.LibelleCategorie = "Conseil d'élevage"
            Assert.True(cat.SaveToDatabase())
            Assert.Equal("Conseil d'élevage", CategoriePrestation.GetCategoriePrestation(Orga, "CONS").LibelleCategorie)

            ' The same code again, and [ALL] without the special flag, are refused.
            Assert.False(New CategoriePrestation With {.Organisme = Orga, .IdCategorie = "CONS", .LibelleCategorie = "Bis"}.SaveToDatabase())
            Assert.True(MessageShown("n'est pas valide car"))
            Dim mauvaise As New CategoriePrestation With {.Organisme = Orga, .IdCategorie = "[ALL]", .LibelleCategorie = "Toutes"}
            Assert.False(mauvaise.SaveToDatabase())
            Assert.True(MessageShown("'[ALL]'"))

            ' IDEN holds the prestation IPG: its deletion is refused; CONS holds none.
            Dim iden = CategoriePrestation.GetCategoriePrestation(Orga, "IDEN")
            ' IDEN holds IPG, so it counts as used.
            Assert.True(iden.EstUtilise)
            Assert.False(iden.Delete())
            Assert.True(MessageShown("ne peut"))
            Assert.True(cat.Delete())
            ' After the deletion the lookup gives Nothing, so the deletion also dropped the cached
            ' category.
            Assert.Null(CategoriePrestation.GetCategoriePrestation(Orga, "CONS"))
            ' Two categories remain, IDEN and [ALL].
            Assert.Equal(2L, Sql("SELECT count(*) FROM dbo.fac_categorie_prestations"))
        End Sub

    End Class

End Namespace
