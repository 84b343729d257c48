Namespace Editions
    ''' <summary>
    ''' Présentation d'un bordereau ATM à l'impression.
    ''' </summary>
    Public Enum ModeleBordereauAtm
        NonDefini = 0
        ''' <summary>Détail par bordereau de titres.</summary>
        BordereauxTitres = 1
        ''' <summary>Détail par cheptel.</summary>
        Cheptels = 2
    End Enum
End Namespace
