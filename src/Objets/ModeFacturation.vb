Namespace Objets
    ''' <summary>
    ''' Indique le mode de facturation de la prestation.
    ''' </summary>
    Public Enum ModeFacturation
        ''' <summary>Prestation non facturée.</summary>
        NonDefini
        ''' <summary>Prestation facturée au prorata.</summary>
        ProrataBovins
        ''' <summary>Prestation (cotisation) facturée sur forfait.</summary>
        Forfait
    End Enum

End Namespace
