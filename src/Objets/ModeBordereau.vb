' Declares Friend enums visible only inside this assembly: three modes in Objets and TarifError in
' Process.Export. None sets explicit values, so each starts at 0 with its first member.
Namespace Objets
    Friend Enum ModeBordereau
        NonDefini
        Complet
        Partiel
    End Enum

    Friend Enum ModeArrondiArticle
        Exact
        Arrondi
    End Enum

    Friend Enum ModeDemandeFacturation
        NonDefini
        Complete
        Partielle
    End Enum

End Namespace

Namespace Process.Export
    Friend Enum TarifError
        NonDefini
        OctagriNotFound
        OctagriDiff
        MuseNotFound
        MuseDiff
        NoCodeExterne
    End Enum

End Namespace
