' Stand-in for the product's Lordaren.Hosting module: only the members Lordaren.Facturation calls.
Namespace Lordaren.Hosting

    ''' <summary>State of the running application, set by the application at start-up.</summary>
    Public NotInheritable Class ApplicationContext

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Whether the application runs in test mode (mails then go to the designer only). False unless the application
        ''' (or a test) sets it.
        ''' </summary>
        Public Shared Property ModeTest As Boolean

    End Class

End Namespace
