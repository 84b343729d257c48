' Stand-in for the product's Lordaren.Core module (Lordaren.Core.Objets): only the members Lordaren.Facturation calls.
Namespace Lordaren.Core.Objets

    ''' <summary>
    ''' Authorisation rule of an entity for one operation (creation, modification, consultation,
    ''' deletion). A rule is either open (everyone), a role the current user must hold, or a
    ''' restriction only an administrator passes. See <see cref="AutorisationHelper"/>.
    ''' </summary>
    <Flags>
    Public Enum RegleAutorisationEntite As Integer
        ' Open rules
        Aucun = 0
        Allow = 1
        Autorisee = Allow
        Tous = Allow
        CreationAutorisee = Allow
        ModificationAutorisee = Allow
        ConsultationAutorisee = Allow
        SuppressionAutorisee = Allow
        Lecture = Allow
        Consultation = Allow
        Inherit = 2
        Grantee = 4
        CreateBy = 8
        ReadBy = 16
        ModifierSansRestrictionMaisCreerNouveauSiPresenceFichiersLies = 32
        SupprimableSiOrgaEnCours = 64
        SupprimerSeulementSansChildren = 128
        ' Restrictions (administrator only)
        Refusee = 256
        LectureSeule = 512
        NonModifiable = 1024
        Protegee = 2048
        ProtegeeInit = 4096
        ' Roles
        Administrateur = 8192
        Gestionnaire = 16384
        Tresorerie = 32768
        Caisse = 65536
        SectionFacturation = 131072
        RestreinteSection = 262144
        Editer = 524288
        NeedEditor = Editer
    End Enum

End Namespace
