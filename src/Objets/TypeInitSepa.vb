Namespace Objets
    ''' <summary>
    ''' NonDefini is first, so it is the default zero value.
    ''' </summary>
    Public Enum TypeInitSepa
        NonDefini
        ReprisePrelNational
        MandatSepa
    End Enum
End Namespace
