Namespace Objets

    ''' <summary>
    ''' Action à enregistrer sur une facture lors de l'import des numéros de titres Muse
    ''' (FactureMajTitre.SaveAction). RienFaire = 0 est la valeur par défaut.
    ''' </summary>
    Public Enum ActionFactureTitreMuse
        ''' <summary>La facture garde son titre (ou reste sans titre).</summary>
        RienFaire = 0
        ''' <summary>La facture sans titre est rattachée au titre importé.</summary>
        RattacherTitreMuse = 1
        ''' <summary>La facture est détachée de son titre (aucun titre importé).</summary>
        DetacherTitreMuse = 2
        ''' <summary>Le titre de la facture est conservé mais ses données sont modifiées.</summary>
        ModifierTitreMuse = 3
        ''' <summary>La facture est détachée de son titre puis rattachée à un autre titre.</summary>
        RemplacerTitreMuse = 4
    End Enum

End Namespace
