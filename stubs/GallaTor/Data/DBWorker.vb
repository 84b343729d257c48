' Stand-in for the GallaTor framework (GallaTor.Data): only the members Lordaren.Facturation calls.
' PostgreSQL (through Npgsql) stands in for SQL Server: see ToPostgreSqlCommand for how a command is translated.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Npgsql
Imports NpgsqlTypes

Namespace GallaTor.Data

    ''' <summary>
    ''' Runs the commands of the business objects against the database and hands back their results (rows, tables,
    ''' scalars, action results). The database is PostgreSQL: a stored procedure <c>dbo.sp_x</c> runs as
    ''' <c>SELECT * FROM dbo.sp_x(p =&gt; @p, ...)</c>, each parameter named as its @name without the @.
    ''' A failing command is reported through UserMessage.MessageException (standard error) and gives Nothing (or a
    ''' failed <see cref="QueryResult"/>),
    ''' unless <see cref="ThrowOnError"/> is set.
    ''' </summary>
    Public MustInherit Class DBWorker
        Implements IDataProcesssingEvents

#Region "Settings"

        ''' <summary>Environment variable holding the connection string.</summary>
        Public Const ConnectionStringVariable As String = "LORDAREN_CONNECTION_STRING"

        ''' <summary>Connection string used when the environment variable is not set.</summary>
        Public Const DefaultConnectionString As String = "Host=localhost;Port=5432;Database=lordaren;Username=lordaren;Password=lordaren"

        ''' <summary>The connection string of the settings (environment variable, else the default).</summary>
        Public Shared Function SettingsConnectionString() As String
            Dim cs As String = Environment.GetEnvironmentVariable(ConnectionStringVariable)
            If String.IsNullOrWhiteSpace(cs) Then cs = DefaultConnectionString
            Return cs
        End Function

        ''' <summary>When True, a failing command throws its exception instead of giving Nothing / a failed result.</summary>
        Public Shared Property ThrowOnError As Boolean

#End Region

#Region "Construction"

        Private ReadOnly _ConnectionString As String
        Private _LastException As Exception

        ''' <summary>A worker on the connection of the settings.</summary>
        Protected Sub New()
            Me.New(SettingsConnectionString())
        End Sub

        ''' <summary>A worker on the given connection string.</summary>
        Protected Sub New(connectionString As String)
            If String.IsNullOrWhiteSpace(connectionString) Then connectionString = SettingsConnectionString()
            _ConnectionString = connectionString
        End Sub

        ''' <summary>The connection string this worker uses.</summary>
        Public Overridable ReadOnly Property ConnectionString As String
            Get
                Return _ConnectionString
            End Get
        End Property

        ''' <summary>The error of the last command that failed on this worker, or Nothing.</summary>
        Public ReadOnly Property LastException As Exception
            Get
                Return _LastException
            End Get
        End Property

#End Region

#Region "Events"

        ''' <summary>Raised before and after each command.</summary>
        Public Event DataProcessing As EventHandler(Of DataProcessingEventArgs) Implements IDataProcesssingEvents.DataProcessing

        ''' <summary>
        ''' Raises <see cref="DataProcessing"/>, and calls <paramref name="handler"/> too when it is not already
        ''' connected to the event (so a handler both connected and passed to the call hears each step once).
        ''' </summary>
        Protected Overridable Sub OnDataProcessing(e As DataProcessingEventArgs, handler As EventHandler(Of DataProcessingEventArgs))
            Dim subscribers As EventHandler(Of DataProcessingEventArgs) = DataProcessingEvent
            If subscribers IsNot Nothing Then subscribers.Invoke(Me, e)
            If handler IsNot Nothing Then
                Dim connected As Boolean = subscribers IsNot Nothing AndAlso
                    subscribers.GetInvocationList().Any(Function(d) d.Equals(handler))
                If Not connected Then handler.Invoke(Me, e)
            End If
        End Sub

#End Region

#Region "Transactions"

        ''' <summary>
        ''' An open transaction shared by every worker of the thread on the same connection string, so that the work
        ''' the business objects do with their own workers between Begin and Commit/Rollback belongs to it.
        ''' </summary>
        Private NotInheritable Class AmbientTransaction
            Public Connection As NpgsqlConnection
            Public Transaction As NpgsqlTransaction
            Public ReadOnly Ids As New List(Of Guid)
        End Class

        <ThreadStatic> Private Shared _Ambient As Dictionary(Of String, AmbientTransaction)

        Private Function CurrentAmbient() As AmbientTransaction
            If _Ambient Is Nothing Then Return Nothing
            Dim amb As AmbientTransaction = Nothing
            If _Ambient.TryGetValue(ConnectionString, amb) Then Return amb
            Return Nothing
        End Function

        ''' <summary>True while a transaction is open on this thread for this worker's connection string.</summary>
        Public ReadOnly Property InTransaction As Boolean
            Get
                Return CurrentAmbient() IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Opens a transaction (or joins the one already open on this thread) and gives its identifier, to hand back
        ''' to <see cref="CommitTransaction"/> or <see cref="RollbackTransaction"/>. Only the outermost commit ends the
        ''' transaction; a rollback at any level rolls the whole transaction back.
        ''' </summary>
        Public Function BeginTransaction() As Guid
            Dim amb As AmbientTransaction = CurrentAmbient()
            If amb Is Nothing Then
                Dim conn As New NpgsqlConnection(ConnectionString)
                Try
                    conn.Open()
                    amb = New AmbientTransaction With {.Connection = conn, .Transaction = conn.BeginTransaction()}
                Catch ex As Exception
                    conn.Dispose()
                    ReportError("BEGIN TRANSACTION", ex)
                    Return Guid.Empty
                End Try
                If _Ambient Is Nothing Then _Ambient = New Dictionary(Of String, AmbientTransaction)
                _Ambient(ConnectionString) = amb
            End If
            Dim id As Guid = Guid.NewGuid()
            amb.Ids.Add(id)
            Return id
        End Function

        ''' <summary>Commits the transaction when <paramref name="transId"/> is the outermost one; else only closes that level.</summary>
        Public Sub CommitTransaction(transId As Guid)
            Dim amb As AmbientTransaction = CurrentAmbient()
            If amb Is Nothing OrElse Not amb.Ids.Contains(transId) Then Return
            If amb.Ids(0) = transId Then
                Try
                    amb.Transaction.Commit()
                Catch ex As Exception
                    ReportError("COMMIT", ex)
                Finally
                    EndAmbient(amb)
                End Try
            Else
                amb.Ids.Remove(transId)
            End If
        End Sub

        ''' <summary>Rolls the whole open transaction back.</summary>
        Public Sub RollbackTransaction(transId As Guid)
            Dim amb As AmbientTransaction = CurrentAmbient()
            If amb Is Nothing OrElse Not amb.Ids.Contains(transId) Then Return
            Try
                amb.Transaction.Rollback()
            Catch ex As Exception
                ReportError("ROLLBACK", ex)
            Finally
                EndAmbient(amb)
            End Try
        End Sub

        Private Sub EndAmbient(amb As AmbientTransaction)
            _Ambient.Remove(ConnectionString)
            amb.Ids.Clear()
            amb.Transaction.Dispose()
            amb.Connection.Dispose()
        End Sub

#End Region

#Region "Commands"

        ''' <summary>Runs an action command and gives its result (rows affected, new id for an insert).</summary>
        Public Function ExecuteNonQuery(commandType As CommandType, commandText As String, ParamArray parameters As DbParameter()) As QueryResult
            Return ExecuteNonQuery(Nothing, commandType, commandText, parameters)
        End Function

        ''' <summary>Runs an action command, reporting its progress to <paramref name="handler"/>.</summary>
        Public Function ExecuteNonQuery(handler As EventHandler(Of DataProcessingEventArgs), commandType As CommandType, commandText As String,
                                        ParamArray parameters As DbParameter()) As QueryResult
            Dim res As QueryResult = Nothing
            Dim ok As Boolean = Run(handler, commandType, commandText, parameters,
                                    Sub(cmd, isProcedure)
                                        If isProcedure Then
                                            Using reader As DbDataReader = cmd.ExecuteReader()
                                                res = ReadActionResult(reader)
                                            End Using
                                        Else
                                            res = New QueryResult(Math.Max(0, cmd.ExecuteNonQuery()))
                                        End If
                                    End Sub)
            If Not ok Then Return New QueryResult(If(_LastException, New InvalidOperationException("Échec de la commande.")))
            Return res
        End Function

        ''' <summary>Runs a command and gives the first column of its first row (Nothing when there is no row).</summary>
        Public Function ExecuteScalar(commandType As CommandType, commandText As String, ParamArray parameters As DbParameter()) As Object
            Return ExecuteScalar(Nothing, commandType, commandText, parameters)
        End Function

        Public Function ExecuteScalar(handler As EventHandler(Of DataProcessingEventArgs), commandType As CommandType, commandText As String,
                                      ParamArray parameters As DbParameter()) As Object
            Dim res As Object = Nothing
            Run(handler, commandType, commandText, parameters,
                Sub(cmd, isProcedure)
                    Using reader As DbDataReader = cmd.ExecuteReader()
                        If reader.FieldCount > 0 AndAlso reader.Read() Then res = ReadValue(reader, 0)
                    End Using
                End Sub)
            Return res
        End Function

        ''' <summary>Runs a query and gives its first row, or Nothing when it gives no row (or fails).</summary>
        Public Function GetDataRow(commandType As CommandType, commandText As String, ParamArray parameters As DbParameter()) As DataRow
            Return GetDataRow(Nothing, commandType, commandText, parameters)
        End Function

        Public Function GetDataRow(handler As EventHandler(Of DataProcessingEventArgs), commandType As CommandType, commandText As String,
                                   ParamArray parameters As DbParameter()) As DataRow
            Dim table As DataTable = GetDataTable(handler, commandType, commandText, parameters)
            If table Is Nothing OrElse table.Rows.Count = 0 Then Return Nothing
            Return table.Rows(0)
        End Function

        ''' <summary>Runs a query and gives its rows (an empty table when there is none, Nothing when it fails).</summary>
        Public Function GetDataTable(commandType As CommandType, commandText As String, ParamArray parameters As DbParameter()) As DataTable
            Return GetDataTable(Nothing, commandType, commandText, parameters)
        End Function

        Public Function GetDataTable(handler As EventHandler(Of DataProcessingEventArgs), commandType As CommandType, commandText As String,
                                     ParamArray parameters As DbParameter()) As DataTable
            Dim res As DataTable = Nothing
            Dim ok As Boolean = Run(handler, commandType, commandText, parameters,
                                    Sub(cmd, isProcedure)
                                        Using reader As DbDataReader = cmd.ExecuteReader()
                                            res = ReadTable(reader)
                                        End Using
                                    End Sub)
            If Not ok Then Return Nothing
            Return res
        End Function

#End Region

#Region "Running"

        ''' <summary>
        ''' Builds the PostgreSQL command, runs <paramref name="body"/> on it (in the thread's open transaction if any,
        ''' under a savepoint so that a failing command does not spoil the transaction, as on SQL Server) and reports
        ''' errors. Gives False when the command failed.
        ''' </summary>
        Private Function Run(handler As EventHandler(Of DataProcessingEventArgs), commandType As CommandType, commandText As String,
                             parameters As DbParameter(), body As Action(Of NpgsqlCommand, Boolean)) As Boolean
            Dim amb As AmbientTransaction = CurrentAmbient()
            Dim conn As NpgsqlConnection = Nothing
            Dim savepoint As String = Nothing
            Try
                OnDataProcessing(New DataProcessingEventArgs(commandText, 0, 1), handler)
                If amb IsNot Nothing Then
                    conn = amb.Connection
                Else
                    conn = New NpgsqlConnection(ConnectionString)
                    conn.Open()
                End If
                Dim isProcedure As Boolean
                Using cmd As NpgsqlCommand = ToPostgreSqlCommand(commandType, commandText, parameters, isProcedure)
                    cmd.Connection = conn
                    If amb IsNot Nothing Then
                        cmd.Transaction = amb.Transaction
                        savepoint = "gt_" & Guid.NewGuid().ToString("N")
                        amb.Transaction.Save(savepoint)
                    End If
                    body(cmd, isProcedure)
                    If savepoint IsNot Nothing Then amb.Transaction.Release(savepoint)
                End Using
                OnDataProcessing(New DataProcessingEventArgs(commandText, 1, 1), handler)
                _LastException = Nothing
                Return True
            Catch ex As Exception
                If savepoint IsNot Nothing Then
                    Try
                        amb.Transaction.Rollback(savepoint)
                    Catch
                        ' The transaction itself is gone: its owner's rollback will tell.
                    End Try
                End If
                _LastException = ex
                ReportError(commandText, ex)
                Return False
            Finally
                If amb Is Nothing AndAlso conn IsNot Nothing Then conn.Dispose()
            End Try
        End Function

        Private Sub ReportError(commandText As String, ex As Exception)
            _LastException = ex
            ' Told like every message of the module (standard error, UserMessage.MessageShown).
            GallaTor.UI.Core.UserMessage.MessageException("GallaTor.Data : échec de « " & commandText & " »", ex)
            If ThrowOnError Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex).Throw()
        End Sub

        Private Shared ReadOnly _ProcedureNameOnly As New Regex("^\s*(\[?[A-Za-z_][A-Za-z0-9_]*\]?\s*\.\s*)?\[?[A-Za-z_][A-Za-z0-9_]*\]?\s*;?\s*$", RegexOptions.Compiled)

        ''' <summary>
        ''' Translates a SQL Server command into a PostgreSQL one. A stored procedure (or a text that is only a
        ''' procedure name, which SQL Server runs as that procedure) becomes <c>SELECT * FROM name("p" =&gt; @p0, ...)</c>
        ''' where p is each parameter's name without @, lower-cased as PostgreSQL folds unquoted names; a parameter
        ''' whose value is Nothing is left out (the function's default applies, as SQL Server does). Any other text
        ''' runs as given, its @names bound to the parameters.
        ''' </summary>
        Public Shared Function ToPostgreSqlCommand(commandType As CommandType, commandText As String, parameters As IEnumerable(Of DbParameter),
                                                   ByRef isProcedure As Boolean) As NpgsqlCommand
            If String.IsNullOrWhiteSpace(commandText) Then Throw New ArgumentException("Le texte de la commande est vide.", NameOf(commandText))
            Dim cmd As New NpgsqlCommand()
            isProcedure = commandType = CommandType.StoredProcedure OrElse
                          (commandType = CommandType.Text AndAlso _ProcedureNameOnly.IsMatch(commandText))
            If commandType = CommandType.TableDirect Then
                cmd.CommandText = "SELECT * FROM " & commandText.Trim()
                Return cmd
            End If
            If isProcedure Then
                Dim name As String = commandText.Trim().TrimEnd(";"c).Replace("[", "").Replace("]", "")
                name = Regex.Replace(name, "\s*\.\s*", ".")
                Dim args As New List(Of String)
                Dim i As Integer = 0
                If parameters IsNot Nothing Then
                    For Each p As DbParameter In parameters
                        If p Is Nothing OrElse p.Value Is Nothing Then Continue For
                        Dim pname As String = "p" & i.ToString(Globalization.CultureInfo.InvariantCulture)
                        args.Add(String.Format("""{0}"" => @{1}", ParameterBaseName(p).ToLowerInvariant(), pname))
                        cmd.Parameters.Add(ToNpgsqlParameter(p, pname))
                        i += 1
                    Next
                End If
                cmd.CommandText = "SELECT * FROM " & name & "(" & String.Join(", ", args) & ")"
            Else
                cmd.CommandText = commandText
                If parameters IsNot Nothing Then
                    For Each p As DbParameter In parameters
                        If p Is Nothing Then Continue For
                        cmd.Parameters.Add(ToNpgsqlParameter(p, ParameterBaseName(p)))
                    Next
                End If
            End If
            Return cmd
        End Function

        ''' <summary>The parameter's name without its leading @ (or : / ?).</summary>
        Public Shared Function ParameterBaseName(p As DbParameter) As String
            Dim n As String = If(p.ParameterName, String.Empty).Trim()
            Return n.TrimStart("@"c, ":"c, "?"c)
        End Function

        ''' <summary>
        ''' Hands a SQL Server parameter on as an Npgsql one: the value (DBNull for Nothing, enums as their number,
        ''' SqlTypes as their value) is first converted to the parameter's SqlDbType (strings cut to its Size as
        ''' SqlClient does, a Date type keeps the day only...), then sent as a literal of unknown type that PostgreSQL
        ''' converts to the type of the argument or column it meets; a null goes untyped, bytes as bytea.
        ''' </summary>
        Public Shared Function ToNpgsqlParameter(p As DbParameter, name As String) As NpgsqlParameter
            Dim np As New NpgsqlParameter() With {.ParameterName = name}
            Dim v As Object = p.Value
            If v Is Nothing Then v = DBNull.Value
            If TypeOf v Is Global.System.Data.SqlTypes.INullable Then
                If DirectCast(v, Global.System.Data.SqlTypes.INullable).IsNull Then
                    v = DBNull.Value
                Else
                    Dim prop = v.GetType().GetProperty("Value")
                    If prop IsNot Nothing Then v = prop.GetValue(v)
                End If
            End If
            If TypeOf v Is [Enum] Then v = Convert.ChangeType(v, [Enum].GetUnderlyingType(v.GetType()), Globalization.CultureInfo.InvariantCulture)
            If TypeOf v Is Char Then v = v.ToString()
            If TypeOf v Is Byte Then v = CShort(DirectCast(v, Byte))
            If TypeOf v Is SByte Then v = CShort(DirectCast(v, SByte))
            If TypeOf v Is UShort Then v = CInt(DirectCast(v, UShort))
            If TypeOf v Is UInteger Then v = CLng(DirectCast(v, UInteger))

            Dim sqlType As SqlDbType? = Nothing
            Dim sp As Microsoft.Data.SqlClient.SqlParameter = TryCast(p, Microsoft.Data.SqlClient.SqlParameter)
            If sp IsNot Nothing Then
                Try
                    sqlType = sp.SqlDbType
                Catch ex As Exception
                    sqlType = Nothing
                End Try
            End If

            If TypeOf v Is DBNull Then
                ' An untyped null: PostgreSQL gives it the type of the argument or column it meets.
                np.Value = DBNull.Value
                Return np
            End If

            If sqlType.HasValue Then
                Try
                    v = ConvertToSqlType(v, sqlType.Value, If(sp Is Nothing, 0, sp.Size))
                Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                    ' Kept as given: PostgreSQL will say what it thinks of it.
                End Try
            End If
            If TypeOf v Is Byte() Then
                np.NpgsqlDbType = NpgsqlDbType.Bytea
                np.Value = v
                Return np
            End If
            ' The value goes as a literal of unknown type, which PostgreSQL converts to the type of the function
            ' argument or column it meets, as SQL Server converts a parameter to the declared type (an integer to a
            ' text argument, a date and time to a date, a bit to a smallint or a boolean...).
            np.NpgsqlDbType = NpgsqlDbType.Unknown
            np.Value = ToLiteral(v)
            Return np
        End Function

        ''' <summary>The PostgreSQL text of a value (invariant culture, ISO dates, booleans as 1/0).</summary>
        Public Shared Function ToLiteral(v As Object) As String
            Dim inv = Globalization.CultureInfo.InvariantCulture
            Select Case True
                Case TypeOf v Is String : Return DirectCast(v, String)
                Case TypeOf v Is Boolean : Return If(DirectCast(v, Boolean), "1", "0")
                Case TypeOf v Is DateOnly : Return DirectCast(v, DateOnly).ToString("yyyy-MM-dd", inv)
                Case TypeOf v Is DateTime : Return DirectCast(v, DateTime).ToString("yyyy-MM-dd HH:mm:ss.ffffff", inv)
                Case TypeOf v Is DateTimeOffset : Return DirectCast(v, DateTimeOffset).ToString("yyyy-MM-dd HH:mm:ss.ffffffzzz", inv)
                Case TypeOf v Is TimeOnly : Return DirectCast(v, TimeOnly).ToString("HH:mm:ss.ffffff", inv)
                Case TypeOf v Is TimeSpan : Return DirectCast(v, TimeSpan).ToString("c", inv)
                Case TypeOf v Is Double : Return DirectCast(v, Double).ToString("R", inv)
                Case TypeOf v Is Single : Return DirectCast(v, Single).ToString("R", inv)
                Case TypeOf v Is IFormattable : Return DirectCast(v, IFormattable).ToString(Nothing, inv)
                Case Else : Return v.ToString()
            End Select
        End Function

        Private Shared Function ConvertToSqlType(v As Object, t As SqlDbType, size As Integer) As Object
            Dim inv = Globalization.CultureInfo.InvariantCulture
            Select Case t
                Case SqlDbType.Int
                    If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
                    Return Convert.ToInt32(v, inv)
                Case SqlDbType.SmallInt, SqlDbType.TinyInt
                    If TypeOf v Is Boolean Then Return If(CBool(v), 1S, 0S)
                    Return Convert.ToInt16(v, inv)
                Case SqlDbType.BigInt
                    Return Convert.ToInt64(v, inv)
                Case SqlDbType.Bit
                    If TypeOf v Is String Then Return DirectCast(v, String).Trim() = "1" OrElse String.Equals(DirectCast(v, String).Trim(), "true", StringComparison.OrdinalIgnoreCase)
                    Return Convert.ToBoolean(v, inv)
                Case SqlDbType.Decimal, SqlDbType.Money, SqlDbType.SmallMoney
                    Return Convert.ToDecimal(v, inv)
                Case SqlDbType.Float
                    Return Convert.ToDouble(v, inv)
                Case SqlDbType.Real
                    Return Convert.ToSingle(v, inv)
                Case SqlDbType.Date
                    If TypeOf v Is DateOnly Then Return v
                    If TypeOf v Is DateTime Then Return DateOnly.FromDateTime(DirectCast(v, DateTime))
                    If TypeOf v Is DateTimeOffset Then Return DateOnly.FromDateTime(DirectCast(v, DateTimeOffset).DateTime)
                    Return v
                Case SqlDbType.DateTime, SqlDbType.DateTime2, SqlDbType.SmallDateTime
                    If TypeOf v Is DateOnly Then Return DirectCast(v, DateOnly).ToDateTime(TimeOnly.MinValue)
                    If TypeOf v Is DateTimeOffset Then Return DirectCast(v, DateTimeOffset).DateTime
                    Return v
                Case SqlDbType.Char, SqlDbType.VarChar, SqlDbType.NChar, SqlDbType.NVarChar, SqlDbType.Text, SqlDbType.NText
                    If TypeOf v Is String Then
                        Dim s As String = DirectCast(v, String)
                        If size > 0 AndAlso s.Length > size Then s = s.Substring(0, size)
                        Return s
                    End If
                    ' Other values (numbers, dates...) keep their type: SQL Server would have converted them itself.
                    Return v
                Case SqlDbType.UniqueIdentifier
                    If TypeOf v Is String Then Return Guid.Parse(DirectCast(v, String))
                    Return v
                Case Else
                    Return v
            End Select
        End Function


#End Region

#Region "Reading results"

        ''' <summary>
        ''' A value of the result as SQL Server would give it: DBNull for null, a PostgreSQL date as a Date (DateTime at
        ''' midnight) and a time as a TimeSpan.
        ''' </summary>
        Private Shared Function ReadValue(reader As DbDataReader, ordinal As Integer) As Object
            If reader.IsDBNull(ordinal) Then Return DBNull.Value
            Return ToSqlServerValue(reader.GetValue(ordinal))
        End Function

        Private Shared Function ToSqlServerValue(v As Object) As Object
            If TypeOf v Is DateOnly Then Return DirectCast(v, DateOnly).ToDateTime(TimeOnly.MinValue)
            If TypeOf v Is TimeOnly Then Return DirectCast(v, TimeOnly).ToTimeSpan()
            Return v
        End Function

        Private Shared Function ToSqlServerType(t As Type) As Type
            If t Is GetType(DateOnly) Then Return GetType(DateTime)
            If t Is GetType(TimeOnly) Then Return GetType(TimeSpan)
            Return t
        End Function

        ''' <summary>Copies the rows of a reader into a plain, writable DataTable (duplicate column names get a suffix).</summary>
        Private Shared Function ReadTable(reader As DbDataReader) As DataTable
            Dim table As New DataTable() With {.Locale = Globalization.CultureInfo.InvariantCulture}
            If reader.FieldCount = 0 Then Return table
            For i As Integer = 0 To reader.FieldCount - 1
                Dim name As String = reader.GetName(i)
                If String.IsNullOrEmpty(name) Then name = "Column" & (i + 1).ToString(Globalization.CultureInfo.InvariantCulture)
                Dim unique As String = name
                Dim n As Integer = 1
                While table.Columns.Contains(unique)
                    unique = name & n.ToString(Globalization.CultureInfo.InvariantCulture)
                    n += 1
                End While
                Dim t As Type
                Try
                    t = reader.GetFieldType(i)
                Catch ex As Exception
                    t = GetType(Object)
                End Try
                If t Is Nothing Then t = GetType(Object)
                table.Columns.Add(unique, ToSqlServerType(t))
            Next
            table.BeginLoadData()
            Dim values(reader.FieldCount - 1) As Object
            While reader.Read()
                For i As Integer = 0 To reader.FieldCount - 1
                    values(i) = ReadValue(reader, i)
                Next
                table.Rows.Add(values)
            End While
            table.EndLoadData()
            table.AcceptChanges()
            Return table
        End Function

        Private Shared ReadOnly _RowsNames As String() = {"rowsaffected", "rows_affected", "rowcount", "row_count", "nbrows", "nb_rows", "nblignes"}
        Private Shared ReadOnly _IdNames As String() = {"newid", "new_id", "identity", "scope_identity", "lastid", "last_id", "id"}

        ''' <summary>
        ''' Reads the result of an action procedure: a row with the rows affected and, for an insert, the new id. The
        ''' columns are found by name (rowsaffected / newid and their variants), else the first column is the rows
        ''' affected and the second the new id. No row (or a void function) counts as 0 rows.
        ''' </summary>
        Private Shared Function ReadActionResult(reader As DbDataReader) As QueryResult
            If reader.FieldCount = 0 OrElse Not reader.Read() Then Return New QueryResult(0)
            Dim rowsIdx As Integer = -1, idIdx As Integer = -1
            For i As Integer = 0 To reader.FieldCount - 1
                Dim n As String = reader.GetName(i).ToLowerInvariant()
                If rowsIdx < 0 AndAlso _RowsNames.Contains(n) Then rowsIdx = i
                If idIdx < 0 AndAlso _IdNames.Contains(n) Then idIdx = i
            Next
            If rowsIdx < 0 AndAlso idIdx < 0 Then
                rowsIdx = 0
                If reader.FieldCount > 1 Then idIdx = 1
            End If
            Dim newId As Object = Nothing
            If idIdx >= 0 AndAlso Not reader.IsDBNull(idIdx) Then newId = ToSqlServerValue(reader.GetValue(idIdx))
            Dim rows As Integer
            If rowsIdx >= 0 Then
                If reader.IsDBNull(rowsIdx) Then
                    rows = 0
                Else
                    Dim v As Object = reader.GetValue(rowsIdx)
                    Try
                        rows = Convert.ToInt32(v, Globalization.CultureInfo.InvariantCulture)
                    Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is FormatException
                        rows = 1
                    End Try
                End If
            Else
                rows = If(newId Is Nothing, 0, 1)
            End If
            ' Drain the other rows so the command completes.
            While reader.Read()
            End While
            Return New QueryResult(rows, newId)
        End Function

#End Region

    End Class

End Namespace
