' Three states with explicit codes 0, 1 and 2; NonSynchronise, the zero value, is the default of
' an unset field.
Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Objets.Import
Imports Lordaren.InterServices.Objets

Namespace Objets
    Public Enum IndicateurSynchroTitreMuse
        NonSynchronise = 0
        SynchroOk = 1
        TotalNonIdentique = 2
    End Enum

End Namespace
