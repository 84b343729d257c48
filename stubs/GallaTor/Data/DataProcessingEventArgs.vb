' Stand-in for the GallaTor framework (GallaTor.Data): only the members Lordaren.Facturation calls.
Namespace GallaTor.Data

    ''' <summary>
    ''' Progress of a data processing (a query run by a data worker, or a collection being filled from its rows).
    ''' </summary>
    Public Class DataProcessingEventArgs
        Inherits EventArgs

        Public Sub New(message As String)
            Me.New(message, -1, -1)
        End Sub

        Public Sub New(message As String, current As Integer, total As Integer)
            Me.Message = message
            Me.Current = current
            Me.Total = total
        End Sub

        ''' <summary>What is being done (e.g. the command text being run).</summary>
        Public ReadOnly Property Message As String

        ''' <summary>Rank of the item being processed (1-based), or -1 when not known.</summary>
        Public ReadOnly Property Current As Integer

        ''' <summary>Number of items to process, or -1 when not known.</summary>
        Public ReadOnly Property Total As Integer

        ''' <summary>Progress in percent (0 to 100), or -1 when the total is not known.</summary>
        Public ReadOnly Property Percent As Integer
            Get
                If Total <= 0 OrElse Current < 0 Then Return -1
                Return CInt(Math.Min(100L, CLng(Current) * 100L \ Total))
            End Get
        End Property

    End Class

    ''' <summary>
    ''' An object that reports the progress of its data processing through the DataProcessing event.
    ''' </summary>
    Public Interface IDataProcesssingEvents
        Event DataProcessing As EventHandler(Of DataProcessingEventArgs)
    End Interface

End Namespace
