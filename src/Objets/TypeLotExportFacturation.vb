' Lot kinds with fixed codes; NonDefini, 0, is the default.
Namespace Objets
    Public Enum TypeLotExportFacturation
        NonDefini = 0
        DemandeFacturation = 1
        Bordereau = 2
    End Enum
End Namespace
