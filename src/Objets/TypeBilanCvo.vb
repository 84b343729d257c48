' Seven kinds with explicit codes 0 to 6; NonDefini (0) is the unset default.
Namespace Objets
    Public Enum TypeBilanCvo
        NonDefini = 0
        Facture = 1
        Bordereau = 2
        BordereauAtm = 3
        BordereauAtmDetail = 4
        BordereauTransfertDetteAtm = 5
        Cotisation = 6
    End Enum
End Namespace
