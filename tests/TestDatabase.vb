Imports System.IO
Imports Lordaren.Apps.GestIpg
Imports Lordaren.InterServices.Objets
Imports Microsoft.Extensions.DependencyInjection
Imports Npgsql
Imports Xunit

''' <summary>
''' Lays the database of the settings anew from the scripts of database/ before each test, so that every test
''' starts from the same data. The tests touch one database, so they run one at a time.
''' </summary>
Public NotInheritable Class TestDatabase

    Private Shared ReadOnly _scripts As String() = LoadScripts()

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The database of the tests (setting LORDAREN_TEST_CONNECTION_STRING, else the module's own), which the module
    ''' is pointed at too: the tests leave the database of the application as it is.
    ''' </summary>
    Public Shared ReadOnly Property ConnectionString As String = PointModuleAtTestDatabase()

    Private Shared Function PointModuleAtTestDatabase() As String
        Dim cs = If(Environment.GetEnvironmentVariable("LORDAREN_TEST_CONNECTION_STRING"),
                    If(Environment.GetEnvironmentVariable("LORDAREN_CONNECTION_STRING"),
                       "Host=localhost;Port=5432;Database=lordaren;Username=lordaren;Password=lordaren"))
        Environment.SetEnvironmentVariable("LORDAREN_CONNECTION_STRING", cs)
        Return cs
    End Function

    ''' <summary>The root folder of the repository (the one that holds database/).</summary>
    Public Shared Function RepositoryFolder() As String
        Dim dir = New DirectoryInfo(AppContext.BaseDirectory)
        While dir IsNot Nothing AndAlso Not Directory.Exists(Path.Combine(dir.FullName, "database"))
            dir = dir.Parent
        End While
        Return dir.FullName
    End Function

    Private Shared Function LoadScripts() As String()
        Return Directory.GetFiles(Path.Combine(RepositoryFolder(), "database"), "*.sql").
            OrderBy(Function(f) Path.GetFileName(f), StringComparer.Ordinal).
            Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    ''' <summary>Drops the schemas of the scripts and loads the scripts again.</summary>
    Public Shared Sub Reset()
        Using cn As New NpgsqlConnection(ConnectionString)
            cn.Open()
            Dim schemas As New List(Of String)
            Using cmd As New NpgsqlCommand("SELECT nspname FROM pg_namespace WHERE nspowner = (SELECT oid FROM pg_roles WHERE rolname = current_user) AND nspname <> 'public'", cn)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        schemas.Add(rd.GetString(0))
                    End While
                End Using
            End Using
            For Each schemaName In schemas
                Using cmd As New NpgsqlCommand("DROP SCHEMA """ & schemaName & """ CASCADE", cn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
            For Each script In _scripts
                Using cmd As New NpgsqlCommand(script, cn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>Runs a query of a test and gives its first value.</summary>
    Public Shared Function Scalar(sql As String, ParamArray values As Object()) As Object
        Using cn As New NpgsqlConnection(ConnectionString)
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                For Each v In values
                    cmd.Parameters.Add(New NpgsqlParameter With {.Value = If(v, DBNull.Value)})
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

End Class

''' <summary>
''' Base of the tests that use the database: each test starts on a database laid anew, and the messages the module
''' shows are kept so that a test checks a refusal gives its reason.
''' </summary>
<Collection("database")>
Public MustInherit Class DatabaseTest
    Implements IDisposable

    Private ReadOnly _Messages As New List(Of String)
    Private ReadOnly _Handler As EventHandler(Of GallaTor.UI.Core.UserMessageEventArgs) = Sub(sender, e) _Messages.Add(e.Title & " : " & e.Text)

    Protected Sub New()
        AddHandler GallaTor.UI.Core.UserMessage.MessageShown, _Handler
        TestDatabase.Reset()
        ' The services the module resolves, registered as the application registers them.
        Lordaren.Core.ApplicationServices.Initialize(New ServiceCollection().
            AddSingleton(Of ITiersLoader, DatabaseTiersLoader)().
            AddSingleton(New GestIpgRuntimeSettings(GallaTor.Config.SiteExecProg.Test, "concepteur@localhost")).
            BuildServiceProvider())
        ' The module keeps the reference data it read in shared caches: a database laid anew empties them too.
        Lordaren.Facturation.Objets.Prestation.ResetDictionary()
        Lordaren.Facturation.Objets.CategoriePrestation.ResetDictionary()
        Lordaren.Facturation.Objets.CategorieArticle.ResetDictionary()
        Lordaren.Facturation.Objets.ReferenceArticle.ResetDictionary()
        Lordaren.Facturation.Objets.TarifArticle.ResetDictionary()
        Lordaren.Facturation.Objets.SecteurTva.ResetDictionary()
        Lordaren.Facturation.Objets.CompteAnalytique.ResetDictionary()
        Lordaren.Facturation.Objets.CompteBudgetaire.ResetDictionary()
        Lordaren.Facturation.Objets.OffreService.ResetDictionary()
        Lordaren.Facturation.Objets.TypeCotisation.ResetDictionary()
        Lordaren.Facturation.Editions.FacturationModeleEdition.ResetDictionary()
        Lordaren.InterServices.Objets.Organisme.ClearCache()
        Lordaren.InterServices.Objets.Comptabilite.ClearCache()
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler GallaTor.UI.Core.UserMessage.MessageShown, _Handler
        Lordaren.Core.UserContext.SignIn(Nothing)
    End Sub

    ''' <summary>The messages the module showed (title : text) since the test began or was last told.</summary>
    Protected ReadOnly Property Messages As List(Of String)
        Get
            Return _Messages
        End Get
    End Property

    ''' <summary>True when a message shown since the last call contains <paramref name="part"/>; forgets them.</summary>
    Protected Function MessageShown(part As String) As Boolean
        Dim found = _Messages.Any(Function(m) m IsNot Nothing AndAlso m.Contains(part, StringComparison.Ordinal))
        _Messages.Clear()
        Return found
    End Function

End Class
