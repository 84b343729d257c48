' Stand-in for the product's Lordaren.Core module: the service provider the application hands over at start.
Namespace Lordaren.Core

    ''' <summary>
    ''' Holds the application's service provider (dependency injection). The application calls
    ''' <see cref="Initialize"/> once it has built its provider; the entities read it through their
    ''' Services property.
    ''' </summary>
    Public NotInheritable Class ApplicationServices

        Private Shared _Services As IServiceProvider

        Private Sub New()
        End Sub

        ''' <summary>Gives the provider the entities resolve their services from (Nothing forgets it).</summary>
        Public Shared Sub Initialize(services As IServiceProvider)
            _Services = services
        End Sub

        Public Shared ReadOnly Property IsInitialized As Boolean
            Get
                Return _Services IsNot Nothing
            End Get
        End Property

        ''' <summary>The provider; raises DIMissingInitialisationException when the application gave none.</summary>
        Public Shared ReadOnly Property Services As IServiceProvider
            Get
                Dim s = _Services
                GallaTor.Hosting.DIMissingInitialisationException.ThrowIfNull(s, "Lordaren.Core.ApplicationServices.Services")
                Return s
            End Get
        End Property

    End Class

End Namespace
