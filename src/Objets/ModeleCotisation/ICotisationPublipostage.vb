' Extends IBonPublipostage with one method that adds a Cotisation as an element.
Imports Lordaren.Facturation.Objets

Namespace Objets.ModeleCotisation
    Public Interface ICotisationPublipostage
        Inherits IBonPublipostage
        Sub AjouterElement(ByVal cotis As Cotisation)
    End Interface
End Namespace
