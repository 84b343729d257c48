' Stand-in for the product's Lordaren.Authentication module (sign-in is not rebuilt): only the members Lordaren.Facturation calls.
Namespace Lordaren.Authentication.Entities

    ''' <summary>
    ''' A user of the product. The signed-in user (<see cref="Current"/>) is the product's current user
    ''' (Lordaren.Core.UserContext), which comes from the settings LORDAREN_USER_NAME, LORDAREN_USER_SHORT_NAME,
    ''' LORDAREN_USER_ROLES and LORDAREN_USER_MAIL.
    ''' </summary>
    <Serializable>
    Public Class User

        Public Sub New(nom As String, nomCourt As String, roles As IEnumerable(Of String), courriel As String)
            Me.Nom = If(nom, String.Empty).Trim()
            Me.NomCourt = If(nomCourt, String.Empty).Trim()
            Me.Roles = If(roles, Enumerable.Empty(Of String)()).Select(Function(r) r.Trim()).Where(Function(r) r.Length > 0).
                Distinct(StringComparer.OrdinalIgnoreCase).ToList().AsReadOnly()
            Me.Courriel = If(courriel, String.Empty).Trim()
        End Sub

        ''' <summary>Full name.</summary>
        Public ReadOnly Property Nom As String
        ''' <summary>Short name (login), written on the records the user creates.</summary>
        Public ReadOnly Property NomCourt As String
        Public ReadOnly Property Roles As IReadOnlyList(Of String)
        ''' <summary>Mail address.</summary>
        Public ReadOnly Property Courriel As String

        Public Function HasRole(role As String) As Boolean
            Return Roles.Contains(role, StringComparer.OrdinalIgnoreCase)
        End Function

        ''' <summary>The signed-in user: the product's current user.</summary>
        Public Shared ReadOnly Property Current As User
            Get
                Return FromLordarenUser(Lordaren.Core.UserContext.CurrentUser)
            End Get
        End Property

        ''' <summary>The same user as a product user (Nothing gives Nothing).</summary>
        Public Shared Function FromLordarenUser(user As Lordaren.Core.LordarenUser) As User
            If user Is Nothing Then Return Nothing
            Return New User(user.Nom, user.NomCourt, user.Roles, user.Courriel)
        End Function

        Public Overrides Function ToString() As String
            Return NomCourt & " (" & Nom & ")"
        End Function

    End Class

End Namespace
