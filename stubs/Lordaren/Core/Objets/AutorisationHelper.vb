' Stand-in for the product's Lordaren.Core module (Lordaren.Core.Objets): how the authorisation rules of the entities are checked.


Namespace Lordaren.Core.Objets

    ''' <summary>Operation an authorisation rule applies to.</summary>
    Public Enum OperationEntite
        Creation
        Modification
        Consultation
        Suppression
    End Enum

    ''' <summary>
    ''' Checks a <see cref="RegleAutorisationEntite"/> against the roles of a user:
    ''' a role rule (Administrateur, Gestionnaire, Tresorerie, Caisse, SectionFacturation,
    ''' RestreinteSection, Editer/NeedEditor) needs one of the matching roles (ADMIN, GESTIONNAIRE,
    ''' TRESORERIE, CAISSE, FACTURATION, EDITEUR); a restriction (Refusee, LectureSeule,
    ''' NonModifiable, Protegee, ProtegeeInit) lets only an administrator through; the other rules
    ''' are open. The ADMIN role passes every rule.
    ''' </summary>
    Public NotInheritable Class AutorisationHelper

        Private Sub New()
        End Sub

        Private Shared ReadOnly RoleRules As (Regle As RegleAutorisationEntite, Role As String)() = {
            (RegleAutorisationEntite.Administrateur, UserContext.RoleAdministrateur),
            (RegleAutorisationEntite.Gestionnaire, "GESTIONNAIRE"),
            (RegleAutorisationEntite.Tresorerie, "TRESORERIE"),
            (RegleAutorisationEntite.Caisse, "CAISSE"),
            (RegleAutorisationEntite.SectionFacturation, "FACTURATION"),
            (RegleAutorisationEntite.RestreinteSection, "FACTURATION"),
            (RegleAutorisationEntite.Editer, "EDITEUR")}

        Private Const Restrictions As RegleAutorisationEntite = RegleAutorisationEntite.Refusee Or RegleAutorisationEntite.LectureSeule Or
            RegleAutorisationEntite.NonModifiable Or RegleAutorisationEntite.Protegee Or RegleAutorisationEntite.ProtegeeInit

        ''' <summary>The roles any of which satisfies the rule (empty for an open rule or a restriction).</summary>
        Public Shared Function RolesRequis(regle As RegleAutorisationEntite) As IEnumerable(Of String)
            Return RoleRules.Where(Function(r) (regle And r.Regle) <> 0).Select(Function(r) r.Role).Distinct().ToList()
        End Function

        Public Shared Function IsAllowed(regle As RegleAutorisationEntite, user As LordarenUser) As Boolean
            If user Is Nothing Then Return False
            If user.EstAdministrateur Then Return True
            If (regle And Restrictions) <> 0 Then Return False
            Dim roles = RolesRequis(regle)
            Return Not roles.Any() OrElse roles.Any(Function(r) user.IsInRole(r))
        End Function

        ''' <summary>The message given when <paramref name="user"/> is refused the operation.</summary>
        Public Shared Function MessageRefus(operation As OperationEntite, regle As RegleAutorisationEntite, user As LordarenUser, entite As String) As String
            Dim roles = RolesRequis(regle).ToList()
            Dim quoi = If(roles.Count > 0, "le rôle " & String.Join(" ou ", roles), "les droits d'administrateur")
            Return String.Format(Globalization.CultureInfo.CurrentCulture,
                                 "{0} : l'utilisateur {1} n'est pas autorisé ({2} : {3} requis).",
                                 entite, If(user Is Nothing, "(aucun)", user.NomCourt), operation, quoi)
        End Function

    End Class

    ''' <summary>Raised when the current user is refused an operation on an entity.</summary>
    <Serializable>
    Public Class AutorisationRefuseeException
        Inherits UnauthorizedAccessException

        Public Sub New(message As String, operation As OperationEntite)
            MyBase.New(message)
            Me.Operation = operation
        End Sub

        Public ReadOnly Property Operation As OperationEntite
    End Class

End Namespace
