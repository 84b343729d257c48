' Stand-in for the GallaTor framework (GallaTor.Objets.Editions): only the members Lordaren.Facturation calls.

Namespace GallaTor.Objets.Editions

    ''' <summary>How a letter was produced (kept in the edit history).</summary>
    Public Enum ModeEdition As Integer
        NonDefini = 0
        ''' <summary>One-off letter for elements added by hand.</summary>
        Ponctuelle = 1
        ''' <summary>Mass mailing of the elements found by a search.</summary>
        Masse = 2
        ''' <summary>Reminder of an earlier letter.</summary>
        Relance = 3
        ''' <summary>Reprint of an earlier letter.</summary>
        Reedition = 4
    End Enum

    ''' <summary>Follow-up behaviour of a document group.</summary>
    Public Enum SuiviBehaviour As Integer
        ''' <summary>The letters are historised with a follow-up (answer, reminders).</summary>
        Standard = 0
        ''' <summary>The letters are historised without any answer follow-up.</summary>
        SansSuivi = 1
    End Enum

    ''' <summary>One follow-up step (rank) of a historised edition.</summary>
    Public Interface IEditHistoSuivi
        Property CodeEditHisto As Integer
        Property Rang As Byte
        Property DateHeureEdition As Date
        Property SuiviReponse As Boolean
        Property CodeReponse As String
        Property DateReponse As Date
    End Interface

    ''' <summary>A historised edition (letter) with its follow-up steps.</summary>
    Public Interface IEditHisto
        ReadOnly Property Id As Integer
        ''' <summary>The follow-up steps (IEditHistoSuivi), rank order.</summary>
        ReadOnly Property Suivis As IList
        Sub AddSuivi(suivi As IEditHistoSuivi)
    End Interface

    ''' <summary>A view of one rank of a historised edition.</summary>
    Public Interface IEditHistoView
        ReadOnly Property Id As Integer
        ReadOnly Property Rang As Byte
        ReadOnly Property DateHeureEdition As Date
        ReadOnly Property EditHistoObject As IEditHisto
    End Interface

    ''' <summary>Capability marker: the mail merge searches its elements for a mass mailing.</summary>
    Public Interface IEditionMasse
    End Interface

    ''' <summary>Capability: elements of type TEntity can be added one by one to the mail merge.</summary>
    Public Interface IEditionPonctuelle(Of TEntity)
        Sub AjouterElement(element As TEntity)
    End Interface

    ''' <summary>Capability marker: the mail merge prints reminders of earlier letters.</summary>
    Public Interface IEditionRelance
    End Interface

    ''' <summary>Capability marker: the letters of the mail merge wait for an answer.</summary>
    Public Interface ISuiviReponse
    End Interface

    ''' <summary>
    ''' A loaded mail merge, as the module's order and contribution forms drive it.
    ''' </summary>
    Public Interface IBasePublipostage
        Event EditMasseLoaded As EventHandler
        Event NoMasseData As EventHandler
        Event RelanceDataLoaded As EventHandler
        Event NoRelanceData As EventHandler
        Event ReponseDataLoaded As EventHandler
        Event NoReponseData As EventHandler

        ReadOnly Property CodeModele As Integer
        ''' <summary>The elements of the mail merge (one-off or mass).</summary>
        ReadOnly Property UntypedItems As GallaTor.Objets.Core.IEntityCollection
        ''' <summary>The historised letters awaiting an answer found by the last search.</summary>
        ReadOnly Property UntypedAttenteReponseItems As GallaTor.Objets.Core.IEntityCollection
        ''' <summary>The historised letters to remind found by the last search.</summary>
        ReadOnly Property UntypdedRelanceItems As GallaTor.Objets.Core.IEntityCollection

        Sub SelectAll()
        Sub SelectNone()
        ''' <summary>Prints the selected elements; returns the number of letters printed.</summary>
        Function Print(historiser As Boolean, suiviReponse As Boolean, ePrinter As GallaTor.UI.Core.ChoosePrinterEventArgs) As Integer
        ''' <summary>Prints again the letter of a historised edition.</summary>
        Sub Reedition(edit As BaseEditHistoView)
        Sub Reset()
    End Interface

End Namespace
