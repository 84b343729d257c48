' Line kinds for an Octagri export; Article is 0, the default.
Namespace Process.Export
    Public Enum TypeLigneExportOctagri
        Article
        Entete
        Pied
    End Enum

End Namespace
