' Stand-in for the GallaTor framework (GallaTor.TimeDateHelpers): only the members Lordaren.Facturation calls.
Imports System.Globalization

Namespace GallaTor.TimeDateHelpers

    ''' <summary>DateOnly helpers. The empty date is DateOnly.MinValue (a NULL column reads as it).</summary>
    Public NotInheritable Class DateOnlyHelper

        Private Sub New()
        End Sub

        ''' <summary>Today.</summary>
        Public Shared Function Now() As DateOnly
            Return DateOnly.FromDateTime(Date.Now)
        End Function

        ''' <summary>The empty date (DateOnly.MinValue).</summary>
        Public Shared ReadOnly Property Empty As DateOnly
            Get
                Return DateOnly.MinValue
            End Get
        End Property

        ''' <summary>Whether the date is the empty date.</summary>
        Public Shared Function IsEmpty(value As DateOnly) As Boolean
            Return value = DateOnly.MinValue
        End Function

        ''' <summary>
        ''' The date held by a column of a data row: NULL (or a missing column) gives DateOnly.MinValue; a DateTime,
        ''' DateTimeOffset or DateOnly gives its date; a text is parsed as the database gives it (ISO or month first, as SQL Server does), then as a French date.
        ''' </summary>
        Public Shared Function FromDB(dRow As DataRow, columnName As String) As DateOnly
            ArgumentNullException.ThrowIfNull(dRow)
            If dRow.Table IsNot Nothing AndAlso Not dRow.Table.Columns.Contains(columnName) Then Return DateOnly.MinValue
            Return FromDB(dRow(columnName))
        End Function

        ''' <summary>The date held by a value read from the database (see FromDB(DataRow, String)).</summary>
        Public Shared Function FromDB(value As Object) As DateOnly
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return DateOnly.MinValue
            If TypeOf value Is DateOnly Then Return DirectCast(value, DateOnly)
            If TypeOf value Is Date Then Return DateOnly.FromDateTime(DirectCast(value, Date))
            If TypeOf value Is DateTimeOffset Then Return DateOnly.FromDateTime(DirectCast(value, DateTimeOffset).DateTime)
            Dim s As String = Convert.ToString(value, CultureInfo.InvariantCulture).Trim()
            If s.Length = 0 Then Return DateOnly.MinValue
            Dim d As Date
            For Each culture As CultureInfo In ParseCultures()
                If Date.TryParse(s, culture, DateTimeStyles.AllowWhiteSpaces, d) Then Return DateOnly.FromDateTime(d)
            Next
            Throw New FormatException(String.Format(CultureInfo.InvariantCulture, "'{0}' n'est pas une date valide.", s))
        End Function

        Private Shared Function ParseCultures() As CultureInfo()
            Try
                Return New CultureInfo() {CultureInfo.InvariantCulture, CultureInfo.GetCultureInfo("fr-FR")}
            Catch ex As CultureNotFoundException
                ' Invariant globalization mode: only the invariant culture exists.
                Return New CultureInfo() {CultureInfo.InvariantCulture}
            End Try
        End Function

        ''' <summary>The value to send to the database: DBNull for the empty date, else the date.</summary>
        Public Shared Function ToDB(value As DateOnly) As Object
            If value = DateOnly.MinValue Then Return DBNull.Value
            Return value
        End Function

    End Class

End Namespace
