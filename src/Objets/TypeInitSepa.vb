Namespace Objets
    ''' <summary>
    ''' NonDefini is first, so it is the default zero value.
    ''' </summary>
    Public Enum TypeInitSepa
        NonDefini
        ReprisePrelNational
        MandatSepa
        ''' <summary>
        ''' Mandate of a new membership (RUM beginning with "++"): a new SEPA mandate, same value as MandatSepa.
        ''' </summary>
        NouvelleAdhesion = MandatSepa
        ''' <summary>
        ''' Existing mandate (any other RUM): taken over from the national direct debit, same value as
        ''' ReprisePrelNational.
        ''' </summary>
        Existante = ReprisePrelNational
    End Enum
End Namespace
