' Extends IBonPublipostage with loading from a Commande and adding a Commande as a further
' element.
Imports Lordaren.Facturation.Objets

Namespace Objets.ModeleCommande
    Public Interface ICommandePublipostage
        Inherits IBonPublipostage
        Sub LoadPublipostageBonFabricant(ByVal cde As Commande)
        Sub AjouterElement(ByVal cde As Commande)
    End Interface
End Namespace
