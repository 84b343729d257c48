' Declares EstReverseAtm, ReverserAtm taking a BordereauAtm, OterReversementAtm, both operations
' returning Boolean, and the read-only Campagne year.
Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets.Commandes

Namespace Objets
    Public Interface IReversementCvo
        ReadOnly Property EstReverseAtm As Boolean
        Function ReverserAtm(ByVal bord As BordereauAtm) As Boolean
        Function OterReversementAtm() As Boolean

        ReadOnly Property Campagne As Annee
    End Interface
End Namespace
