' Stand-in for the GallaTor framework (GallaTor.Hosting): only the members Lordaren.Facturation calls.

Namespace GallaTor.Hosting

    ''' <summary>
    ''' Raised when an object that needs the dependency-injection services (IServiceProvider) is used before they
    ''' were given to it.
    ''' </summary>
    <Serializable()>
    Public Class DIMissingInitialisationException
        Inherits InvalidOperationException

        Public Sub New()
            MyBase.New("Les services (injection de dépendances) n'ont pas été initialisés.")
        End Sub

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

        ''' <summary>Throws when <paramref name="argument"/> is Nothing, naming the missing member.</summary>
        Public Shared Sub ThrowIfNull(argument As Object, Optional paramName As String = "Services")
            If argument Is Nothing Then
                Throw New DIMissingInitialisationException(String.Format(Globalization.CultureInfo.InvariantCulture,
                    "Les services (injection de dépendances) n'ont pas été initialisés : '{0}' est vide.", paramName))
            End If
        End Sub

    End Class

End Namespace
