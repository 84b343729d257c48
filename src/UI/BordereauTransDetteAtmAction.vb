' Action values for a BordereauTransDetteAtm; NonDefini is 0, the default.
Namespace UI
    Public Enum BordereauTransDetteAtmAction
        NonDefini
        ShowDetailCotisations
        ShowPrintLettreAbandonCvo
    End Enum

End Namespace
