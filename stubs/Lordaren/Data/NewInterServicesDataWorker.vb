' Stand-in for the product's Lordaren.Data module: only the members Lordaren.Facturation calls.
Namespace Lordaren.Data

    ''' <summary>Gives the data worker of the shared (inter-services) database.</summary>
    Public NotInheritable Class NewInterServicesDataWorker

        Private Sub New()
        End Sub

        ''' <summary>A new worker on the connection of the settings (LORDAREN_CONNECTION_STRING).</summary>
        Public Shared Function NewInstance() As Lordaren.Core.Data.NewLordarenDataWorker
            Return New Lordaren.Core.Data.NewLordarenDataWorker()
        End Function

    End Class

End Namespace
