' Stand-in for the product's Lordaren.Core module (Lordaren.Core.UI): only the members Lordaren.Facturation calls.
Namespace Lordaren.Core.UI

    ''' <summary>Screen side of a mass edition (implemented by the application's screens).</summary>
    Public Interface IEditionMasseUIWorker
    End Interface

End Namespace
