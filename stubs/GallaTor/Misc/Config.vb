' Stand-in for the GallaTor framework (GallaTor.Config): only the members Lordaren.Facturation calls.

Namespace GallaTor.Config

    ''' <summary>Where a program runs: production site, test site or development machine.</summary>
    Public Enum SiteExecProg
        Production = 0
        Test = 1
        Developpement = 2
    End Enum

End Namespace
