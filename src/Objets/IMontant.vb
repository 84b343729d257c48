' Declares three settable Decimal amounts: HT, Tva and Ttc.
Imports GallaTor.Objets.Core

Namespace Objets
    Public Interface IMontant
        Property HT As Decimal
        Property Tva As Decimal
        Property Ttc As Decimal
    End Interface
End Namespace
