' Stand-in for the GallaTor framework (GallaTor.Domain.Entities): only the members Lordaren.Facturation calls.

Namespace GallaTor.Domain.Entities

    ''' <summary>A postal address with its contact details (read-only view).</summary>
    Public Interface IAdresse
        ReadOnly Property Destinataire1 As String
        ReadOnly Property Destinataire2 As String
        ReadOnly Property ComplementAdresse As String
        ReadOnly Property AdresseVoie As String
        ReadOnly Property DistributionSpeciale As String
        ReadOnly Property CodePostal As String
        ReadOnly Property Commune As String
        ReadOnly Property Pays As String
        ReadOnly Property Telephone1 As String
        ReadOnly Property Telephone2 As String
        ReadOnly Property Fax As String
        ReadOnly Property Mail As String
        ReadOnly Property NomContact As String
        ''' <summary>The telephone numbers on one line.</summary>
        ReadOnly Property TelephonesFormatted As String
        ''' <summary>The telephone and fax numbers on one line.</summary>
        ReadOnly Property TelephonesFaxFormatted As String
        ''' <summary>The whole address, country, telephones and fax, one item a line.</summary>
        ReadOnly Property AdresseCompleteAvecPaysTelFaxFormatted As String
        ''' <summary>Whether the other address has the same postal lines.</summary>
        Function CompareAdresse(otherAdresse As IAdresse) As Boolean
    End Interface

End Namespace
