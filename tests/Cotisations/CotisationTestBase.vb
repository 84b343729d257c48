Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets
Imports Lordaren.InterServices.Objets
Imports Microsoft.Extensions.DependencyInjection

Namespace Cotisations

    ''' <summary>
    ''' Base of the contribution and order tests: the database laid anew, the tiers read from it (as the application
    ''' registers its tiers loader), the contribution type of 91_example_cotisation.sql (tags per bovine, CVO per UBE).
    ''' </summary>
    Public MustInherit Class CotisationTestBase
        Inherits DatabaseTest

        ''' <summary>The farm of 90_example_data.sql: Earl des Vergers (an exploitation, no holder number needed).</summary>
        Protected Shared ReadOnly TiersEarl As New IdentifiantTiers("67456002", CType(1, Lordaren.Core.Entities.TypeTiersEnum))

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

        ''' <summary>The bovine identification contribution type of 2026 (TypeCotisation 1).</summary>
        Protected Shared ReadOnly Property TypeIpg As TypeCotisation
            Get
                Return TypeCotisation.GetTypeCotisation(1)
            End Get
        End Property

        ''' <summary>
        ''' A new contribution of the type for a tiers, filled as a screen fills it: 12 bovines counted by quantity
        ''' (tags 12 × 10 € HT), and the bovine CVO on 11.7 UBE of cows (11.7 × 3 € HT).
        ''' </summary>
        Protected Shared Function NouvelleCotisation(tiers As IdentifiantTiers) As Cotisation
            Dim cotis As New Cotisation(TypeIpg)
            cotis.NumeroTiers = tiers
            cotis.Organisme = Orga
            cotis.CodeOrganismePrestation = Orga.IdOrganisme
            cotis.TypeFacture = "F"
            cotis.DateValeur = New DateOnly(2026, 3, 2)
            cotis.ModeNombreBovins = "SQ"
            cotis.NombreBovins = 12D
            cotis.AvecNombreBovins = True
            cotis.UbeVache = 11.7D
            cotis.AvecCvoBovins = True
            Return cotis
        End Function

        Protected Shared Function Sql(query As String, ParamArray values As Object()) As Object
            Return TestDatabase.Scalar(query, values)
        End Function

    End Class

End Namespace
