' Stand-in for the product's Lordaren.Progs module (Lordaren.Progs.Objets.Security): only the members Lordaren.Facturation calls.
' The registered users of the product's programs are rows of dbo.prg_utilisateur.
Imports Microsoft.Data.SqlClient

Namespace Lordaren.Progs.Objets.Security

    ''' <summary>A user registered in the product's programs, with the identifier Octagri knows him by.</summary>
    <Serializable>
    Public Class RegisteredUser

        Private Sub New(row As DataRow)
            IdUser = Convert.ToInt32(row("iduser"), Globalization.CultureInfo.InvariantCulture)
            Login = Text(row, "login")
            Nom = Text(row, "nom")
            Courriel = Text(row, "courriel")
            IdentifiantOctagri = Text(row, "identifiantoctagri")
        End Sub

        Public ReadOnly Property IdUser As Integer
        ''' <summary>Windows login, "DOMAINE\nom".</summary>
        Public ReadOnly Property Login As String
        Public ReadOnly Property Nom As String
        Public ReadOnly Property Courriel As String
        ''' <summary>Identifier of the user in Octagri (empty when he has none).</summary>
        Public ReadOnly Property IdentifiantOctagri As String

        ''' <summary>
        ''' The active registered user of that login ("DOMAINE\nom", case ignored; a login without domain matches the name
        ''' part); Nothing when there is none.
        ''' </summary>
        Public Shared Function GetUser(login As String) As RegisteredUser
            If String.IsNullOrWhiteSpace(login) Then Return Nothing
            Dim l As String = login.Trim()
            Dim sql As String = If(l.Contains("\"c),
                "SELECT * FROM dbo.prg_utilisateur WHERE UPPER(login) = UPPER(@login) AND actif <> 0 ORDER BY iduser LIMIT 1",
                "SELECT * FROM dbo.prg_utilisateur WHERE UPPER(SPLIT_PART(login, '\', 2)) = UPPER(@login) AND actif <> 0 ORDER BY iduser LIMIT 1")
            Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Lordaren.Data.NewInterServicesDataWorker.NewInstance()
            Dim table As DataTable = worker.GetDataTable(Nothing, CommandType.Text, sql, New SqlParameter("@login", l))
            If table Is Nothing OrElse table.Rows.Count = 0 Then Return Nothing
            Return New RegisteredUser(table.Rows(0))
        End Function

        Private Shared Function Text(row As DataRow, column As String) As String
            If Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return String.Empty
            Return row(column).ToString().Trim()
        End Function

        Public Overrides Function ToString() As String
            Return Login & " (" & Nom & ")"
        End Function

    End Class

End Namespace
