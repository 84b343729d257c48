' Stand-in for the GallaTor framework (GallaTor.Data.Common): only the members Lordaren.Facturation calls.
Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace GallaTor.Data.Common

    ''' <summary>
    ''' Reads a delimited text file (first line: the column names) into a DataSet of one table of text columns.
    ''' </summary>
    Public NotInheritable Class TextToDataSet

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Reads <paramref name="fileName"/> into a new DataSet holding one table named <paramref name="tableName"/>.
        ''' The first line gives the column names, made into identifiers (accents dropped, every character other than a
        ''' letter, a digit or _ becomes _, so "Date d'écriture" gives "Date_d_ecriture"); each later non-blank line is
        ''' a row of text values split on <paramref name="delimiter"/> (a field between double quotes may hold the
        ''' delimiter; "" inside it is one quote). Missing fields are empty, extra fields are dropped.
        ''' </summary>
        Public Shared Function Convert(fileName As String, tableName As String, delimiter As String) As DataSet
            ArgumentNullException.ThrowIfNull(fileName, NameOf(fileName))
            If String.IsNullOrEmpty(delimiter) Then delimiter = ";"
            If String.IsNullOrEmpty(tableName) Then tableName = "Table1"

            Dim ds As New DataSet() With {.Locale = CultureInfo.InvariantCulture}
            Dim table As DataTable = ds.Tables.Add(tableName)

            Using reader As New StreamReader(fileName, Encoding.UTF8, detectEncodingFromByteOrderMarks:=True)
                Dim header As String = reader.ReadLine()
                If header Is Nothing Then Return ds
                For Each rawName As String In SplitLine(header, delimiter)
                    Dim name As String = ColumnName(rawName, table.Columns.Count + 1)
                    Dim unique As String = name
                    Dim n As Integer = 1
                    While table.Columns.Contains(unique)
                        unique = name & n.ToString(CultureInfo.InvariantCulture)
                        n += 1
                    End While
                    table.Columns.Add(unique, GetType(String))
                Next

                Dim line As String = reader.ReadLine()
                While line IsNot Nothing
                    If line.Trim().Length > 0 Then
                        Dim fields As List(Of String) = SplitLine(line, delimiter)
                        Dim values(table.Columns.Count - 1) As Object
                        For i As Integer = 0 To values.Length - 1
                            values(i) = If(i < fields.Count, fields(i), String.Empty)
                        Next
                        table.Rows.Add(values)
                    End If
                    line = reader.ReadLine()
                End While
            End Using
            table.AcceptChanges()
            Return ds
        End Function

        Private Shared Function ColumnName(raw As String, position As Integer) As String
            Dim s As String = If(raw, String.Empty).Trim().Normalize(NormalizationForm.FormD)
            Dim sb As New StringBuilder()
            For Each c As Char In s
                Select Case CharUnicodeInfo.GetUnicodeCategory(c)
                    Case UnicodeCategory.NonSpacingMark
                        ' Accent dropped.
                    Case Else
                        If (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "0"c AndAlso c <= "9"c) OrElse c = "_"c Then
                            sb.Append(c)
                        Else
                            sb.Append("_"c)
                        End If
                End Select
            Next
            If sb.Length = 0 Then Return "Column" & position.ToString(CultureInfo.InvariantCulture)
            Return sb.ToString()
        End Function

        Private Shared Function SplitLine(line As String, delimiter As String) As List(Of String)
            Dim result As New List(Of String)
            Dim sb As New StringBuilder()
            Dim inQuotes As Boolean = False
            Dim i As Integer = 0
            Dim atFieldStart As Boolean = True
            While i < line.Length
                Dim c As Char = line(i)
                If inQuotes Then
                    If c = """"c Then
                        If i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                            sb.Append(""""c)
                            i += 1
                        Else
                            inQuotes = False
                        End If
                    Else
                        sb.Append(c)
                    End If
                    i += 1
                ElseIf c = """"c AndAlso atFieldStart Then
                    inQuotes = True
                    atFieldStart = False
                    i += 1
                ElseIf String.CompareOrdinal(line, i, delimiter, 0, delimiter.Length) = 0 Then
                    result.Add(sb.ToString())
                    sb.Clear()
                    atFieldStart = True
                    i += delimiter.Length
                Else
                    sb.Append(c)
                    atFieldStart = False
                    i += 1
                End If
            End While
            result.Add(sb.ToString())
            Return result
        End Function

    End Class

End Namespace
