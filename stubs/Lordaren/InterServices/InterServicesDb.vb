' Stand-in for the product's Lordaren.InterServices module: data access shared by its classes (parameterised SQL on the worker of the settings).
Imports Microsoft.Data.SqlClient

Namespace Lordaren.InterServices

    ''' <summary>Runs the parameterised queries of the inter-services classes.</summary>
    Friend Module InterServicesDb

        ''' <summary>Rows of a query; an empty table when the worker gives none.</summary>
        Friend Function Query(sql As String, ParamArray parameters As SqlParameter()) As DataTable
            Dim worker = Lordaren.Data.NewInterServicesDataWorker.NewInstance()
            Dim table As DataTable = worker.GetDataTable(Nothing, CommandType.Text, sql, parameters)
            Return If(table, New DataTable())
        End Function

        Friend Function Param(name As String, value As Object) As SqlParameter
            Return New SqlParameter(name, If(value, DBNull.Value))
        End Function

        Friend Function Text(row As DataRow, column As String) As String
            If row Is Nothing OrElse Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return String.Empty
            Return row(column).ToString().Trim()
        End Function

        Friend Function TextOrNothing(row As DataRow, column As String) As String
            Dim s = Text(row, column)
            Return If(s.Length = 0, Nothing, s)
        End Function

        Friend Function Flag(row As DataRow, column As String) As Boolean
            If row Is Nothing OrElse Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return False
            Dim v = row(column)
            If TypeOf v Is Boolean Then Return CBool(v)
            Dim s = v.ToString().Trim()
            Return s = "1" OrElse s.Equals("true", StringComparison.OrdinalIgnoreCase) OrElse s.Equals("O", StringComparison.OrdinalIgnoreCase)
        End Function

        Friend Function DateValue(row As DataRow, column As String) As DateOnly?
            If row Is Nothing OrElse Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return Nothing
            Dim v = row(column)
            If TypeOf v Is DateOnly Then Return CType(v, DateOnly)
            If TypeOf v Is Date Then Return DateOnly.FromDateTime(CDate(v))
            Dim d As Date
            If Date.TryParse(v.ToString(), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return DateOnly.FromDateTime(d)
            Return Nothing
        End Function

        Friend Function DecimalValue(row As DataRow, column As String) As Decimal?
            If row Is Nothing OrElse Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return Nothing
            Return Convert.ToDecimal(row(column), Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A telephone number as pairs of digits ("03 88 12 34 56").</summary>
        Friend Function FormatTelephone(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then Return String.Empty
            Dim digits = New String(value.Where(Function(c) Char.IsDigit(c)).ToArray())
            If digits.Length <> 10 Then Return value.Trim()
            Return String.Join(" ", Enumerable.Range(0, 5).Select(Function(i) digits.Substring(i * 2, 2)))
        End Function

    End Module

End Namespace
