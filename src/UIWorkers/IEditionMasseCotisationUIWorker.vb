' Extends IEditionMasseUIWorker with RechercherMasse, which takes a maximum element count, a
' TypeCotisation, a Departement, a ModeRechercheMasse and four Boolean flags.
Imports Lordaren.Facturation.Objets
Imports GallaTor.Objets.References

Namespace UIWorkers
    Public Interface IEditionMasseCotisationUIWorker
        Inherits Lordaren.Core.UI.IEditionMasseUIWorker

#Region " Recherche des cotisations pour l'édition de masse "
        Sub RechercherMasse(ByVal iMaxElements As Integer, ByVal typCotis As TypeCotisation, ByVal departement As Departement, ByVal mode As ModeRechercheMasse, ByVal bElevHcp As Boolean, ByVal bElevCpl As Boolean, ByVal bElevCpv As Boolean, ByVal bElevCplv As Boolean)
#End Region

    End Interface
End Namespace
