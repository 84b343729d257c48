' Stand-in for the GallaTor framework (GallaTor.Objets.Core): only the members Lordaren.Facturation calls.
Namespace GallaTor.Objets.Core

    ''' <summary>An object that makes a deep copy of itself.</summary>
    Public Interface ICopyable(Of T)
        Function Copy() As T
    End Interface

    ''' <summary>An entity (or collection of entities) that saves itself to the database.</summary>
    Public Interface IEntitySaveSupport
        Function SaveToDatabase() As Boolean
    End Interface

    ''' <summary>A collection of business entities.</summary>
    Public Interface IEntityCollection
        Inherits IList
        ''' <summary>True when an item has something to save.</summary>
        ReadOnly Property IsDirty As Boolean
    End Interface

    ''' <summary>An address whose parts can be changed.</summary>
    Public Interface IUpdatableAdresse
        Inherits GallaTor.Domain.Entities.IAdresse

        Shadows Property Destinataire1 As String
        Shadows Property Destinataire2 As String
        Shadows Property ComplementAdresse As String
        Shadows Property AdresseVoie As String
        Shadows Property DistributionSpeciale As String
        Shadows Property CodePostal As String
        Shadows Property Commune As String
        Shadows Property Pays As String
        Shadows Property Telephone1 As String
        Shadows Property Telephone2 As String
        Shadows Property Fax As String
        Shadows Property Mail As String
        Shadows Property NomContact As String

        ReadOnly Property CodePostalCommune As String
        ReadOnly Property Telephone1Formatted As String
        ReadOnly Property Telephone2Formatted As String
        ReadOnly Property FaxFormatted As String
        ReadOnly Property AdresseSeuleFormatted As String
        ReadOnly Property AdresseCompleteFormatted As String
        ReadOnly Property AdresseCompleteAvecPaysFormatted As String
        ReadOnly Property AdresseCompleteTelFaxFormatted As String

        ''' <summary>Takes every part of the given address.</summary>
        Sub SetCompleteAdresse(adr As GallaTor.Domain.Entities.IAdresse)
    End Interface

End Namespace
