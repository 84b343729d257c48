' Stand-in for the product's links to the Muse accounting software and to Octagri: only what Lordaren.Facturation calls.
' Muse and Octagri are other systems; their data are tables in their own schemas (muse, octagri) of the same PostgreSQL
' database, read here with parameterised SQL through the product's data worker (connection of the settings).
Imports Microsoft.Data.SqlClient

Namespace Lordaren.ComptaMuse

    ''' <summary>Runs the parameterised queries on the Muse and Octagri tables and reads their values.</summary>
    Friend Module SourceDb

        ''' <summary>Rows of a query (an empty table when there are none).</summary>
        Friend Function Query(sql As String, ParamArray parameters As SqlParameter()) As DataTable
            Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Lordaren.Data.NewInterServicesDataWorker.NewInstance()
            Dim table As DataTable = worker.GetDataTable(Nothing, CommandType.Text, sql, parameters)
            Return If(table, New DataTable())
        End Function

        ''' <summary>First row of a query, Nothing when there is none.</summary>
        Friend Function QueryRow(sql As String, ParamArray parameters As SqlParameter()) As DataRow
            Dim table As DataTable = Query(sql, parameters)
            Return If(table.Rows.Count = 0, Nothing, table.Rows(0))
        End Function

        Friend Function Param(name As String, value As Object) As SqlParameter
            If TypeOf value Is DateOnly Then value = DirectCast(value, DateOnly).ToDateTime(TimeOnly.MinValue)
            Return New SqlParameter(name, If(value, DBNull.Value))
        End Function

        Friend Function Text(row As DataRow, column As String) As String
            If row Is Nothing OrElse Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return String.Empty
            Return row(column).ToString().Trim()
        End Function

        Friend Function Int(row As DataRow, column As String) As Integer
            If row Is Nothing OrElse Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return 0
            Return Convert.ToInt32(row(column), Globalization.CultureInfo.InvariantCulture)
        End Function

        Friend Function Dec(row As DataRow, column As String) As Decimal
            If row Is Nothing OrElse Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return 0D
            Return Convert.ToDecimal(row(column), Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A 0/1, boolean or O/N column.</summary>
        Friend Function Flag(row As DataRow, column As String) As Boolean
            If row Is Nothing OrElse Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return False
            Dim v As Object = row(column)
            If TypeOf v Is Boolean Then Return CBool(v)
            Dim s As String = v.ToString().Trim()
            Return s = "1" OrElse s.Equals("true", StringComparison.OrdinalIgnoreCase) OrElse s.Equals("O", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>A date column (Nothing when null).</summary>
        Friend Function DateValue(row As DataRow, column As String) As Date
            If row Is Nothing OrElse Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return Nothing
            Dim v As Object = row(column)
            If TypeOf v Is Date Then Return CDate(v).Date
            If TypeOf v Is DateOnly Then Return DirectCast(v, DateOnly).ToDateTime(TimeOnly.MinValue)
            Dim d As Date
            If Date.TryParse(v.ToString(), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d.Date
            Return Nothing
        End Function

        ''' <summary>The Muse establishment and accounting codes of a Lordaren accounting (table muse.comptabilite); Nothing when it has none.</summary>
        Friend Function MuseCodes(cdComptabilite As String) As (Etablissement As String, Comptabilite As String)?
            If String.IsNullOrWhiteSpace(cdComptabilite) Then Return Nothing
            Dim row As DataRow = QueryRow("SELECT coetab, cocomp FROM muse.comptabilite WHERE cdcomptabilite = @cdcomptabilite",
                                          Param("@cdcomptabilite", cdComptabilite.Trim()))
            If row Is Nothing Then Return Nothing
            Return (Text(row, "coetab"), Text(row, "cocomp"))
        End Function

        ''' <summary>The Lordaren accounting whose Muse codes these are (table muse.comptabilite); Nothing when none.</summary>
        Friend Function ComptabiliteOf(coetab As String, cocomp As String) As Lordaren.InterServices.Objets.Comptabilite
            Dim row As DataRow = QueryRow("SELECT cdcomptabilite FROM muse.comptabilite WHERE coetab = @coetab AND cocomp = @cocomp ORDER BY cdcomptabilite LIMIT 1",
                                          Param("@coetab", coetab), Param("@cocomp", cocomp))
            If row Is Nothing Then Return Nothing
            Return Lordaren.InterServices.Objets.Comptabilite.GetComptabilite(Text(row, "cdcomptabilite"))
        End Function

    End Module

End Namespace
