Imports GallaTor.Objets.References

Namespace Editions
    ''' <summary>
    ''' Capacités communes des groupes de documents du module Facturation.
    ''' </summary>
    Public Interface IFacturationCapaciteGroupeDocument

        ''' <summary>Année de référence des documents.</summary>
        ReadOnly Property Annee As Annee

        ''' <summary>Années proposées.</summary>
        ReadOnly Property Annees As AnneeCollection

        ''' <summary>Code de l'organisme d'édition.</summary>
        ReadOnly Property CodeOrganisme As String

        ''' <summary>Type du document imprimé.</summary>
        ReadOnly Property TypeDocument As TypeDocEdit

        ''' <summary>Identifiant du modèle.</summary>
        ReadOnly Property FacturationEditionId As IdPublipostage

    End Interface
End Namespace
