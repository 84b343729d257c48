Imports System.ComponentModel
Imports GallaTor.FastSerializer
Imports Lordaren.Core
Imports Lordaren.Facturation.Objets
Imports IdentifiantTiers = Lordaren.InterServices.Objets.IdentifiantTiers
Imports Organisme = Lordaren.InterServices.Objets.Organisme
Imports Xunit

Namespace Framework

    ''' <summary>
    ''' What every entity of the module rests on: the serialization of its own data, the property tracking and the
    ''' validation, the current user and its roles, and the services the application hands over.
    ''' </summary>
    Public Class EntityTests
        Inherits DatabaseTest

        <Fact>
        Public Sub SerializationRoundTrip_OfALoadedPrestation_GivesItBackIdentical()
            ' The same object is written twice. The reader is expected to rebuild it once as a new
            ' instance and return that same instance on the second read.
            Dim prest = Prestation.GetPrestation(Organisme.GetOrganisme("CA67 "), "IPG")
            Dim writer As New SerializationWriter()
            writer.WriteObject(prest)
            writer.WriteObject(prest)
            Dim reader As New SerializationReader(writer.ToArray())
            Dim back = DirectCast(reader.ReadObject(), Prestation)

            Assert.NotSame(prest, back)
            Assert.Same(back, reader.ReadObject())
            ' Each listed field of the copy must equal the loaded prestation, with CodePrestation
            ' IPG.
            Assert.Equal(prest.IdPrestation, back.IdPrestation)
            Assert.Equal("IPG", back.CodePrestation)
            Assert.Equal(prest.LibellePrestation, back.LibellePrestation)
            Assert.Equal(prest.CodeCategorie, back.CodeCategorie)
            Assert.Equal(prest.DateDebutValidite, back.DateDebutValidite)
            Assert.Equal(prest.CodeOrganisme, back.CodeOrganisme)
        End Sub

        <Fact>
        Public Sub PropertyChange_IsTracked_AndAnIncompleteEntityIsRefusedWithItsReason()
            ' The category has only its organisation. Setting its label raises PropertyChanged
            ' through INotifyPropertyChanged, but the save is refused as incomplete.
            Dim cat As New CategorieArticle With {.Organisme = Organisme.GetOrganisme("CA67 ")}
            Dim changed As New List(Of String)
            AddHandler DirectCast(cat, INotifyPropertyChanged).PropertyChanged, Sub(s, e) changed.Add(e.PropertyName)

            cat.LibelleCategorie = "Vaccins"
            Assert.Contains("LibelleCategorie", changed)

            ' The refusal returns False, shows a message containing obligatoire, and writes no
            ' row.
            Assert.False(cat.SaveToDatabase())
            Assert.True(MessageShown("obligatoire"))
            Assert.Equal(0L, CLng(TestDatabase.Scalar("SELECT count(*) FROM dbo.fac_categorie_article WHERE libcategorie = $1", "Vaccins")))
        End Sub

        <Fact>
        Public Sub NewInvoice_TakesTheCurrentUsersShortName_AndAUserWithoutTheRoleIsRefusedTheSave()
            ' The user's only role is CAISSE. The short name is the login upper-cased and cut to
            ' 10 characters, so jdupont-compta gives JDUPONT-CO.
            UserContext.SignIn(New LordarenUser("Jeanne Dupont", "jdupont-compta", {"CAISSE"}, "jd@localhost"))
            Dim fact As New Facture()
            Assert.Equal("JDUPONT-CO", fact.UserCreation)

            Dim demFact As New DemandeFacturation With {.Organisme = Organisme.GetOrganisme("CA67 ")}
            ' The save of a billing request is refused for this user, and no row is written.
            Assert.False(demFact.SaveToDatabase())
            Assert.Equal(0L, CLng(TestDatabase.Scalar("SELECT count(*) FROM dbo.fac_demande_facturation")))
        End Sub

        <Fact>
        Public Sub TiersOrganismeAndAccounting_LoadThroughTheServicesTheApplicationRegistered()
            Dim fact As New Facture With {.Organisme = Organisme.GetOrganisme("CA67 "),
                                          .NumeroTiers = New IdentifiantTiers("67123001", Lordaren.Core.Entities.TypeTiersEnum.Cheptel)}
            ' Tiers is read from its number alone, and the organisation's accounting gives access
            ' to options valid at a given date.
            Assert.Equal("GAEC du Tilleul", fact.Tiers.Denomination)
            Assert.Equal("67000", fact.Tiers.CodePostal)
            Assert.Equal("Chambre d'agriculture du Bas-Rhin", fact.Organisme.LibelleLong)
            Assert.Equal("CAB", fact.Comptabilite.IdComptabilite)
            Assert.Equal("CA67", fact.Comptabilite.GetOptions(DateOnly.FromDateTime(Date.Today)).OctagriPrefixeCodeExterne)

            ' An unknown tiers number gives Nothing rather than an exception.
            Dim unknown As New Facture With {.NumeroTiers = New IdentifiantTiers("99999999", Lordaren.Core.Entities.TypeTiersEnum.Cheptel)}
            Assert.Null(unknown.Tiers)

            ' Initialize(Nothing) removes the provider, so reading Tiers on a new invoice then
            ' throws DIMissingInitialisationException instead of returning Nothing.
            ApplicationServices.Initialize(Nothing)
            Dim other As New Facture With {.NumeroTiers = New IdentifiantTiers("67456002", Lordaren.Core.Entities.TypeTiersEnum.Exploitation)}
            Assert.Throws(Of GallaTor.Hosting.DIMissingInitialisationException)(Function() other.Tiers)
        End Sub

    End Class

End Namespace
