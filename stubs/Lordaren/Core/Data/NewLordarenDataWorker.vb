' Stand-in for the product's Lordaren.Core module (Lordaren.Core.Data): only the members Lordaren.Facturation calls.
Namespace Lordaren.Core.Data

    ''' <summary>
    ''' Data worker of the product's modules, on the GallaTor SQL worker (connection of the settings).
    ''' </summary>
    Public Class NewLordarenDataWorker
        Inherits GallaTor.Data.SqlServer.SqlServerWorker

        Public Sub New()
            MyBase.New()
        End Sub

    End Class

End Namespace
