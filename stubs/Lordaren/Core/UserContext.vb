' Stand-in for the product's Lordaren.Core module: the signed-in user. Sign-in is not rebuilt: the user comes from the settings.
Namespace Lordaren.Core

    ''' <summary>A user of the product: name, short name (stamped on the rows it writes), roles and mail.</summary>
    <Serializable>
    Public Class LordarenUser

        Public Sub New(nom As String, nomCourt As String, roles As IEnumerable(Of String), courriel As String)
            Me.Nom = If(nom, String.Empty)
            Me.NomCourt = If(nomCourt, String.Empty)
            Me.Roles = If(roles, Enumerable.Empty(Of String)()).Select(Function(r) r.Trim()).Where(Function(r) r.Length > 0) _
                .Distinct(StringComparer.OrdinalIgnoreCase).ToList().AsReadOnly()
            Me.Courriel = If(courriel, String.Empty)
        End Sub

        Public ReadOnly Property Nom As String
        Public ReadOnly Property NomCourt As String
        Public ReadOnly Property Roles As IReadOnlyList(Of String)
        Public ReadOnly Property Courriel As String

        ''' <summary>The user holds that role (case ignored).</summary>
        Public Function IsInRole(role As String) As Boolean
            Return Roles.Contains(role, StringComparer.OrdinalIgnoreCase)
        End Function

        ''' <summary>The user holds the administrator role (ADMIN), which passes every rule.</summary>
        Public ReadOnly Property EstAdministrateur As Boolean
            Get
                Return IsInRole(UserContext.RoleAdministrateur)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return String.Concat(Nom, " (", NomCourt, ")")
        End Function

    End Class

    ''' <summary>
    ''' The current user. Read from the settings LORDAREN_USER_NAME, LORDAREN_USER_SHORT_NAME,
    ''' LORDAREN_USER_ROLES (comma separated) and LORDAREN_USER_MAIL on first use; the application
    ''' may sign another user in with <see cref="SignIn"/>.
    ''' </summary>
    Public NotInheritable Class UserContext

        Public Const RoleAdministrateur As String = "ADMIN"

        Private Shared _Current As LordarenUser
        Private Shared ReadOnly _Lock As New Object()

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property CurrentUser As LordarenUser
            Get
                SyncLock _Lock
                    If _Current Is Nothing Then _Current = FromSettings()
                    Return _Current
                End SyncLock
            End Get
        End Property

        ''' <summary>Makes <paramref name="user"/> the current user (Nothing: back to the user of the settings, read again).</summary>
        Public Shared Sub SignIn(user As LordarenUser)
            SyncLock _Lock
                _Current = user
            End SyncLock
        End Sub

        ''' <summary>The user described by the settings (defaults: "Utilisateur Test", "TEST", ADMIN, test@localhost).</summary>
        Public Shared Function FromSettings() As LordarenUser
            Return New LordarenUser(Setting("LORDAREN_USER_NAME", "Utilisateur Test"),
                                    Setting("LORDAREN_USER_SHORT_NAME", "TEST"),
                                    Setting("LORDAREN_USER_ROLES", RoleAdministrateur).Split(","c),
                                    Setting("LORDAREN_USER_MAIL", "test@localhost"))
        End Function

        Private Shared Function Setting(name As String, defaultValue As String) As String
            Dim v = Environment.GetEnvironmentVariable(name)
            Return If(String.IsNullOrWhiteSpace(v), defaultValue, v.Trim())
        End Function

    End Class

End Namespace
