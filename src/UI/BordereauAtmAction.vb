' Action values for a BordereauAtm; NonDefini is 0, the default.
Namespace UI
    Public Enum BordereauAtmAction
        NonDefini
        ShowDetailBordereau
        ShowDetailTitres
        ShowBilan
    End Enum

End Namespace
