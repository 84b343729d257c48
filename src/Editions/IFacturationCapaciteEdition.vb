Imports GallaTor.Objets.References

Namespace Editions
    ''' <summary>
    ''' Capacités communes des publipostages du module Facturation : année et organisme d'édition, type de document,
    ''' identifiant du modèle et modes d'édition possibles.
    ''' </summary>
    Public Interface IFacturationCapaciteEdition

        ''' <summary>Année de référence de l'édition.</summary>
        ReadOnly Property Annee As Annee

        ''' <summary>Années proposées pour l'édition.</summary>
        ReadOnly Property Annees As AnneeCollection

        ''' <summary>Code de l'organisme d'édition.</summary>
        ReadOnly Property CodeOrganisme As String

        ''' <summary>Type du document imprimé.</summary>
        ReadOnly Property TypeDocument As TypeDocEdit

        ''' <summary>Identifiant du modèle de publipostage.</summary>
        ReadOnly Property FacturationEditionId As IdPublipostage

        ReadOnly Property CanEditMasse As Boolean

        ReadOnly Property CanEditPonctuelle As Boolean

        ReadOnly Property CanEditRelance As Boolean

        ReadOnly Property CanSuiviReponse As Boolean

    End Interface
End Namespace
