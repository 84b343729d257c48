' Stand-in for the GallaTor framework (GallaTor.Data): only the members Lordaren.Facturation calls.
Namespace GallaTor.Data

    ''' <summary>
    ''' Result of a command run by a data worker: whether it ran, and the exception when it did not.
    ''' </summary>
    Public Class DbResult

        Public Sub New(success As Boolean)
            _Success = success
        End Sub

        Public Sub New(exception As Exception)
            _Success = False
            _Exception = exception
        End Sub

        Private ReadOnly _Success As Boolean
        Private ReadOnly _Exception As Exception

        ''' <summary>True when the command ran without error.</summary>
        Public Overridable ReadOnly Property Success As Boolean
            Get
                Return _Success AndAlso _Exception Is Nothing
            End Get
        End Property

        ''' <summary>The error raised by the command, or Nothing.</summary>
        Public ReadOnly Property Exception As Exception
            Get
                Return _Exception
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Result of an action command (insert, update, delete): the number of rows affected (-1 for a failure) and, for
    ''' an insert, the new identifier given by the database.
    ''' </summary>
    Public Class QueryResult
        Inherits DbResult

        ''' <summary>A result of <paramref name="rowsAffected"/> rows; a negative count means the command failed.</summary>
        Public Sub New(rowsAffected As Integer)
            Me.New(rowsAffected, Nothing)
        End Sub

        Public Sub New(rowsAffected As Integer, newId As Object)
            MyBase.New(rowsAffected >= 0)
            _RowsAffected = rowsAffected
            _NewId = If(TypeOf newId Is DBNull, Nothing, newId)
        End Sub

        Public Sub New(exception As Exception)
            MyBase.New(exception)
            _RowsAffected = -1
        End Sub

        Private ReadOnly _RowsAffected As Integer
        Private ReadOnly _NewId As Object

        ''' <summary>Number of rows the command affected (-1 when it failed).</summary>
        Public ReadOnly Property RowsAffected As Integer
            Get
                Return _RowsAffected
            End Get
        End Property

        ''' <summary>Identifier of the inserted row, or Nothing.</summary>
        Public ReadOnly Property NewId As Object
            Get
                Return _NewId
            End Get
        End Property

        ''' <summary>True when a new identifier was returned.</summary>
        Public ReadOnly Property HasNewId As Boolean
            Get
                Return _NewId IsNot Nothing
            End Get
        End Property

        Public Overrides Function ToString() As String
            If Exception IsNot Nothing Then Return "QueryResult: failed (" & Exception.Message & ")"
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "QueryResult: {0} row(s), new id {1}",
                                 _RowsAffected, If(_NewId, "none"))
        End Function

    End Class

End Namespace
