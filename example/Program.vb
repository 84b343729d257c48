Namespace Global.Lordaren.Facturation.Example

    ''' <summary>
    ''' Plays the application's part: reads the settings, hands them to the module and runs a short scenario.
    ''' </summary>
    Public Module Program

        Public Function Main(args As String()) As Integer
            Console.WriteLine("Lordaren.Facturation example")
            Return 0
        End Function

    End Module

End Namespace
