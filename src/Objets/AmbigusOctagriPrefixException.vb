Namespace Objets

    ''' <summary>
    ''' Levée quand les factures d'une demande de facturation relèvent de catégories de prestations dont les préfixes
    ''' Octagri diffèrent : le préfixe de la demande ne peut alors pas être déterminé.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class AmbigusOctagriPrefixException
        Inherits InvalidOperationException

        Public Sub New(demFact As DemandeFacturation)
            MyBase.New(String.Format(Globalization.CultureInfo.CurrentCulture,
                                     "Les factures de la demande de facturation n°{0} relèvent de plusieurs préfixes Octagri.",
                                     demFact?.IdDemandeFacturation))
            Me.DemandeFacturation = demFact
        End Sub

        ''' <summary>La demande de facturation dont le préfixe est ambigu.</summary>
        Public ReadOnly Property DemandeFacturation As DemandeFacturation

    End Class

End Namespace
