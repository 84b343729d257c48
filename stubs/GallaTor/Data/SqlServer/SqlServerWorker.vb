' Stand-in for the GallaTor framework (GallaTor.Data.SqlServer): only the members Lordaren.Facturation calls.
' The "SQL Server" worker runs on PostgreSQL through Npgsql (see GallaTor.Data.DBWorker).
Namespace GallaTor.Data.SqlServer

    ''' <summary>
    ''' The data worker of the SQL Server databases of the product. Its commands (SqlParameter arrays of
    ''' Microsoft.Data.SqlClient, stored procedure names) are run on the PostgreSQL database that stands in for SQL
    ''' Server, as <see cref="DBWorker"/> describes.
    ''' </summary>
    Public Class SqlServerWorker
        Inherits DBWorker

        ''' <summary>A worker on the connection of the settings (LORDAREN_CONNECTION_STRING).</summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>A worker on the given connection string.</summary>
        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' The value to give a parameter: DBNull for Nothing and for an unset date (MinValue of Date or DateOnly),
        ''' else the value itself.
        ''' </summary>
        Public Shared Function FillParameter(value As Object) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return DBNull.Value
            If TypeOf value Is DateOnly AndAlso DirectCast(value, DateOnly) = DateOnly.MinValue Then Return DBNull.Value
            If TypeOf value Is DateTime AndAlso DirectCast(value, DateTime) = DateTime.MinValue Then Return DBNull.Value
            Return value
        End Function

    End Class

End Namespace
