Imports Lordaren.Facturation.Process.Export
Imports Xunit

Namespace Process

    ''' <summary>
    ''' The comment packing that the Muse and Octagri exports use for their comment lines.
    ''' </summary>
    Public Class BaseExportFactureTests
        Inherits BaseExportFacture

        <Fact>
        Public Sub SplitComment_PacksWordsIntoLinesAndStopsAtMaxSplit()
            Assert.Equal({"aa bbb", "cccc dd"}, SplitComment("  aa bbb cccc dd ", 10, 5, " "c).ToArray())
            Assert.Equal({"aa bbb"}, SplitComment("aa bbb cccc dd", 10, 1, " "c).ToArray())
            Assert.Empty(SplitComment(Nothing, 10, 5, " "c))
            ' A word longer than a line is cut to the line's length.
            Assert.Equal({"abcdefghij", "kl mn"}, SplitComment("abcdefghijkl mn", 10, 3, " "c).ToArray())
        End Sub

    End Class

End Namespace
