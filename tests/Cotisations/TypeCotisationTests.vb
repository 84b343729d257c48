Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Objets.ModeleCommande
Imports Lordaren.Facturation.Objets.ModeleCotisation
Imports Xunit

Namespace Cotisations

    ''' <summary>
    ''' Each test works on the seeded contribution type with id 1, exposed as TypeIpg, together with
    ''' what the test creates. Results are checked through the objects and also by direct SQL on the
    ''' fac_type_cotisation tables.
    ''' </summary>
    Public Class TypeCotisationTests
        Inherits CotisationTestBase

        ''' <summary>A new bovine contribution type of 2027 billing the tags, filled as the type screen fills it.</summary>
        Private Shared Function NouveauType() As TypeCotisation
            ' No article is added here, so the caller must add one before SaveToDatabase can
            ' succeed.
            Dim typ As New TypeCotisation()
            typ.Campagne = New Annee(2027)
            typ.Organisme = Orga
            typ.CodeOrganismePrestation = Orga.IdOrganisme
            typ.Prestation = Lordaren.Facturation.Objets.Prestation.GetPrestation(Orga, "IPG")
            typ.CodeEspece = "BO"
            typ.Libelle = "Cotisation identification bovine 2027"
            typ.CodeModeSelection = "LB"
            typ.CodeDepartementSelection = "67"
            typ.CodeSousTypeCotisation = "IPG"
            Return typ
        End Function

        ''' <summary>A contribution type looked up by campaign, species, organisation, department and sub-type, and by id.</summary>
        <Fact>
        Public Sub Load_TypeCotisation_ParCriteresEtParId()
            ' The organisation code is passed padded with a trailing space. Departement.Aucun
            ' still finds type 1 while HAUT_RHIN does not, so Aucun works as no department filter.
            Dim typ = TypeCotisation.Load(New Annee(2026), "BO", "CA67 ", Departement.BAS_RHIN, "IPG")
            Assert.Equal(1, typ.IdTypeCotisation)
            Assert.Equal("26", typ.CodeCampagne)
            Assert.Equal("BO", typ.CodeEspece)
            ' The articles come back in the order LB then CVOB, and the sequence assertion depends
            ' on that order.
            Assert.Equal({"LB", "CVOB"}, typ.Articles.Select(Function(a) a.ModeDecompte))
            Assert.Equal(1, TypeCotisation.Load(New Annee(2026), "BO", "CA67 ", Departement.Aucun, "IPG").IdTypeCotisation)
            Assert.Null(TypeCotisation.Load(New Annee(2026), "BO", "CA67 ", Departement.HAUT_RHIN, "IPG"))
            Assert.Null(TypeCotisation.Load(New Annee(2025), "BO", "CA67 ", Departement.BAS_RHIN, "IPG"))
            Assert.Throws(Of ArgumentNullException)(Function() TypeCotisation.Load(Nothing, "BO", "CA67 ", Departement.BAS_RHIN, "IPG"))

            ' GetTypeCotisation hands back the same cached instance on each call. This is why the
            ' split tests call ResetDictionary before reading a type created behind the cache.
            Assert.Same(TypeCotisation.GetTypeCotisation(1), TypeCotisation.GetTypeCotisation(1))
            Assert.True(TypeCotisation.TypeCotisationExists(1))
            Assert.False(TypeCotisation.TypeCotisationExists(99))
            Assert.Null(TypeCotisation.GetTypeCotisation(99))
        End Sub

        ''' <summary>
        ''' A new type saved with its article and a poultry detail; a type needs an article; a type in use cannot be
        ''' deleted, an unused one is deleted with its articles.
        ''' </summary>
        <Fact>
        Public Sub SaveEtDelete_TypeCotisation()
            Dim typ = NouveauType()
            Assert.False(typ.SaveToDatabase()) ' no article yet
            Dim art = typ.NewArticle()
            art.ModeDecompte = "LB"
            art.TarifArticle = TarifArticle.GetTarifArticle(1)
            typ.Articles.Add(art)
            Dim detail = typ.NewDetailCoupDurVolaille()
            detail.TypeVolaille = "POUL"
            typ.DetailsCoupDurVolaille.Add(detail)

            ' One save writes the type, its article and its poultry detail; the counts and the
            ' reload below check each table.
            Assert.True(typ.SaveToDatabase())

            Dim id = typ.IdTypeCotisation
            ' The 2027 campaign is stored as its two-digit code "27".
            Assert.Equal("27", CStr(Sql("SELECT cdcampagne FROM dbo.fac_type_cotisation WHERE idtypecotisation = $1", id)))
            Assert.Equal(1L, CLng(Sql("SELECT count(*) FROM dbo.fac_type_cotisation_article WHERE cdtypecotisation = $1", id)))
            Dim details = TypeCotisationCoupDurVolailleDetailCollection.Load(id)
            Assert.Equal({"POUL"}, details.Select(Function(d) d.TypeVolaille))
            Assert.Equal(id, TypeCotisationCoupDurVolailleDetail.Load(details(0).IdTypeCotisationDetailCoupDurVolaille).TypeCotisation.IdTypeCotisation)

            ' Two articles on the same tariff are refused.
            Dim doublon = typ.NewArticle()
            doublon.ModeDecompte = "SQ"
            doublon.TarifArticle = TarifArticle.GetTarifArticle(1)
            typ.Articles.Add(doublon)
            Assert.False(typ.SaveToDatabase())
            ' The duplicate is removed so the in-memory type matches what was saved before it is
            ' deleted further down.
            typ.Articles.Remove(doublon)

            ' The type of 91_example_cotisation.sql is in use once a contribution has it.
            Assert.True(NouvelleCotisation(TiersEarl).SaveToDatabase())
            ' Saving one contribution of TypeIpg is enough to make IsUsed true. Delete then
            ' returns False and leaves the row in place.
            Assert.True(TypeCotisation.IsUsed(TypeIpg))
            Assert.False(TypeIpg.Delete())
            Assert.Equal(1L, CLng(Sql("SELECT count(*) FROM dbo.fac_type_cotisation WHERE idtypecotisation = 1")))

            Dim lu = TypeCotisation.GetTypeCotisation(id)
            Assert.False(TypeCotisation.IsUsed(lu))
            ' Delete returns True, but the rows disappear only after the following SaveToDatabase,
            ' as the zero counts show. The type's article and poultry detail rows go with it.
            Assert.True(lu.Delete())
            Assert.True(lu.SaveToDatabase())
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_type_cotisation WHERE idtypecotisation = $1", id)))
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_type_cotisation_article WHERE cdtypecotisation = $1", id)))
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_type_cotisation_detail_cdvol WHERE cdtypecotisation = $1", id)))
        End Sub

        ''' <summary>The ATM transfer type copies only the CVO articles, and a type gets one transfer type at most.</summary>
        <Fact>
        Public Sub CreateTypeCotisationPourTransfertAtm_UneSeuleFois()
            Dim typ = TypeIpg
            ' The new transfer type's id is written into cdtypecotistrfatm of type 1. Its label
            ' carries the campaign year 2026, and CVOB is its only article.
            Assert.True(typ.CreateTypeCotisationPourTransfertAtm())
            Assert.True(typ.HasTransfertAtm)
            Assert.Equal(typ.CodeTypeCotisationTransfertAtm, CInt(Sql("SELECT cdtypecotistrfatm FROM dbo.fac_type_cotisation WHERE idtypecotisation = 1")))
            Assert.Equal("Transfert C.V.O Bovins 2026", CStr(Sql("SELECT libelle FROM dbo.fac_type_cotisation WHERE idtypecotisation = $1", typ.CodeTypeCotisationTransfertAtm)))
            Assert.Equal("ATMRU", CStr(Sql("SELECT cdorganisme FROM dbo.fac_type_cotisation WHERE idtypecotisation = $1", typ.CodeTypeCotisationTransfertAtm)))
            Assert.Equal("CVOB", CStr(Sql("SELECT string_agg(modedecompte, ',') FROM dbo.fac_type_cotisation_article WHERE cdtypecotisation = $1", typ.CodeTypeCotisationTransfertAtm)))

            ' A second call returns False and creates nothing, so the table still holds two types:
            ' the original and its transfer type.
            Assert.False(typ.CreateTypeCotisationPourTransfertAtm())
            Assert.Equal(2L, CLng(Sql("SELECT count(*) FROM dbo.fac_type_cotisation")))
        End Sub

        ''' <summary>Compta list versions numbered max + 1 and stamped with the user; only the last one can be deleted.</summary>
        <Fact>
        Public Sub VersionListeCompta_NumeroteeEtSeuleLaDerniereSeSupprime()
            Dim typ = TypeIpg
            ' With no version saved the maximum is 0, so the constructor numbers the first version
            ' 0 + 1 = 1 and stamps the user "TEST" before any save.
            Assert.Equal(0, VersionListeCompta.GetMaxNumVersion(typ))
            Dim v1 As New VersionListeCompta(typ)
            Assert.Equal(1, v1.NumeroVersion)
            Assert.Equal("TEST", v1.Utilisateur)
            Assert.True(v1.SaveToDatabase())
            Dim v2 As New VersionListeCompta(typ) With {.Commentaire = "Seconde liste"}
            ' v2 is built after v1 is saved, so the maximum is 1 and it gets number 2.
            Assert.Equal(2, v2.NumeroVersion)
            Assert.True(v2.SaveToDatabase())

            Assert.Equal(2, VersionListeCompta.GetMaxNumVersion(typ))
            Assert.Equal(v2.IdVersion, VersionListeCompta.LoadLast(typ).IdVersion)
            Assert.Equal("Seconde liste", VersionListeCompta.Load(typ, 2).Commentaire)
            Assert.Equal("TEST", VersionListeCompta.Load(v1.IdVersion).Utilisateur)
            Assert.Equal({1, 2}, VersionListeComptaCollection.Load(typ).Select(Function(v) CInt(v.NumeroVersion)))

            Dim premiere = VersionListeCompta.Load(v1.IdVersion)
            Assert.False(premiere.EstDernier)
            ' Version 1 is not the last, so Delete refuses it and nothing changes.
            Assert.False(premiere.Delete())
            Dim derniere = VersionListeCompta.Load(v2.IdVersion)
            Assert.True(derniere.Delete())
            ' The delete takes effect on this save. The maximum falls from 2 back to 1, and
            ' version 1 becomes the last again.
            Assert.True(derniere.SaveToDatabase())
            Assert.Equal(1, VersionListeCompta.GetMaxNumVersion(typ))
            Assert.True(VersionListeCompta.Load(v1.IdVersion).EstDernier)
        End Sub

        ''' <summary>The voucher and order-form catalogues are singletons built from the loaded assemblies.</summary>
        <Fact>
        Public Sub Catalogues_Bons_SansModele()
            Dim catCot = CatalogueBonCotisation.NewInstance()
            ' NewInstance returns the same catalogue object on every call, so ReloadAllBons
            ' refreshes the shared instance.
            Assert.Same(catCot, CatalogueBonCotisation.NewInstance())
            catCot.ReloadAllBons()
            ' No sealed BonCotisation subclass exists in the loaded assemblies: no voucher for the type of 2026.
            Assert.False(catCot.BonExists(Orga, New Annee(2026), "BO", "IPG"))
            Assert.Null(catCot.GetBon(Orga, New Annee(2026), "BO", "IPG"))
            ' With no voucher for the organisation, GetBons returns Nothing rather than an empty
            ' collection.
            Assert.Null(catCot.GetBons(Orga))

            Dim catCde = CatalogueBonCommande.NewInstance()
            Assert.Same(catCde, CatalogueBonCommande.NewInstance())
            catCde.ReloadAllBons()
            Dim ipg = Lordaren.Facturation.Objets.Prestation.GetPrestation(Orga, "IPG")
            ' The order-form catalogue behaves the same way. Looking up by prestation, year and
            ' date finds nothing and returns Nothing.
            Assert.Null(catCde.GetBon(ipg, New Annee(2026), New DateOnly(2026, 3, 2)))
            Assert.Null(catCde.GetBons(ipg))
        End Sub

    End Class

End Namespace
