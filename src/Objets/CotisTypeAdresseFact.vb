Namespace Objets
    ''' <summary>
    ''' Adresse à utiliser pour la facturation d'une cotisation.
    ''' </summary>
    Public Enum CotisTypeAdresseFact
        ''' <summary>Adresse de courrier du tiers.</summary>
        Courrier = 0
        ''' <summary>Adresse du détenteur.</summary>
        Detenteur = 1
        ''' <summary>Adresse de l'organisme gestionnaire (GDS).</summary>
        OrganismeGestionnaire = 2
    End Enum
End Namespace
