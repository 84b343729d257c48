' Splits a comment at a separator and packs the trimmed pieces greedily into lines of at most
' maxLength characters, rejoined with the separator, returning at most maxSplit lines in order.
Namespace Process.Export
Public MustInherit Class BaseExportFacture
    Protected Shared Function SplitComment(tComment As String, maxLength As Integer, maxSplit As Integer, splitChar As Char) As Queue(Of String)
        Dim result As Queue(Of String) = New Queue(Of String)
        If Not String.IsNullOrEmpty(tComment) Then
            tComment = tComment.Trim
            Dim parts() As String = tComment.Split(splitChar, StringSplitOptions.None)
            Dim s As String = String.Empty
            For Each part In parts
                ' Empty or blank pieces, such as those between doubled separators, are skipped.
                If Not String.IsNullOrEmpty(part) Then
                    part = part.Trim
                    If part.Length > 0 Then
                        ' The +1 counts the separator; e.g. "abc def ghij" split on spaces with
                        ' maxLength 7 gives "abc def" then "ghij".
                        If s.Length > 0 AndAlso s.Length + 1 + part.Length > maxLength Then
                            result.Enqueue(s)
                            s = String.Empty
                            If result.Count = maxSplit Then
                                Exit For
                            End If
                        End If
                        ' This only runs while s is empty: with maxLength 4, "abcdefghij" yields
                        ' "abcd" and "efgh" and keeps "ij" in s. Exit For here also leaves the
                        ' outer loop.
                        Do While maxLength > 0 AndAlso part.Length > maxLength
                            result.Enqueue(part.Substring(0, maxLength))
                            part = part.Substring(maxLength)
                            If result.Count = maxSplit Then
                                Exit For
                            End If
                        Loop
                        s = If(s.Length = 0, part, s & splitChar & part)
                    End If
                End If
            Next
            If s.Length > 0 Then
                ' The last partial line is dropped once the cap has already been reached.
                If result.Count < maxSplit Then
                    result.Enqueue(s)
                End If
            End If
        End If
        Return result
    End Function
End Class
End Namespace
