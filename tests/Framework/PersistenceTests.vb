Imports Lordaren.Facturation.Objets
Imports Lordaren.InterServices.Objets
Imports Xunit

Namespace Framework

    ''' <summary>
    ''' The persistence every entity rests on: SaveToDatabase and Delete through an Action procedure, and the loads
    ''' through the read procedures, on PostgreSQL.
    ''' </summary>
    Public Class PersistenceTests
        Inherits DatabaseTest

        ''' <summary>
        ''' The category makes a full round trip of insert, read, change and delete. Each step is
        ''' checked through the entity and, where it matters, straight in the table, so a fault in
        ''' either the write path or the read path shows up.
        ''' </summary>
        <Fact>
        Public Sub CategorieArticle_IsAddedReadBackChangedAndDeleted()
            Dim orga = Organisme.GetOrganisme("CA67 ")
            Dim cat As New CategorieArticle With {.Organisme = orga, .IdCategorie = "VACC", .LibelleCategorie = "Vaccins"}
            Assert.True(cat.SaveToDatabase())

            Dim read = CategorieArticle.GetCategorieArticle(orga, "VACC")
            Assert.Equal("Vaccins", read.LibelleCategorie)

            read.LibelleCategorie = "Vaccins bovins"
            Assert.True(read.SaveToDatabase())
            ' Reading the raw column as well as reloading the object shows whether the change
            ' reached the table and not only the object in memory.
            Assert.Equal("Vaccins bovins", CStr(TestDatabase.Scalar("SELECT libcategorie FROM dbo.fac_categorie_article WHERE idcategorie = $1", "VACC")))
            Assert.Equal("Vaccins bovins", CategorieArticle.GetCategorieArticle(orga, "VACC").LibelleCategorie)

            Assert.True(read.Delete())
            ' After Delete the table holds no VACC row, and CategorieArticleExists must agree with
            ' that count.
            Assert.Equal(0L, CLng(TestDatabase.Scalar("SELECT count(*) FROM dbo.fac_categorie_article WHERE idcategorie = $1", "VACC")))
            Assert.False(CategorieArticle.CategorieArticleExists(orga, "VACC"))
        End Sub

        <Fact>
        Public Sub CategorieArticle_InUseIsNotDeletedAndAnExistingCodeIsRefused()
            Dim orga = Organisme.GetOrganisme("CA67 ")
            ' IDEN is already in the database and is in use, so Delete must return False and leave
            ' its one row in place.
            Dim used = CategorieArticle.GetCategorieArticle(orga, "IDEN")
            Assert.False(used.Delete())
            Assert.Equal(1L, CLng(TestDatabase.Scalar("SELECT count(*) FROM dbo.fac_categorie_article WHERE idcategorie = $1", "IDEN")))

            Dim twin As New CategorieArticle With {.Organisme = orga, .IdCategorie = "IDEN", .LibelleCategorie = "Doublon"}
            ' A new object with an existing code must be refused, not allowed to overwrite the
            ' stored label. The label still reads "Identification" afterwards, which proves the
            ' refused save wrote nothing.
            Assert.False(twin.SaveToDatabase())
            Assert.Equal("Identification", CStr(TestDatabase.Scalar("SELECT libcategorie FROM dbo.fac_categorie_article WHERE idcategorie = $1", "IDEN")))
        End Sub

    End Class

End Namespace
