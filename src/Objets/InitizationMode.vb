Namespace Objets
    ''' <summary>
    ''' Mode d'initialisation d'une entité lue depuis un enregistrement de base de données.
    ''' </summary>
    ''' <remarks>
    ''' La valeur est passée comme position de ligne au constructeur de l'entité : GlobalFields (1) est le
    ''' chargement d'un enregistrement isolé, tous ses champs lus, comme les autres chargements unitaires.
    ''' </remarks>
    Public Enum InitizationMode
        ''' <summary>Chargement d'un enregistrement seul, tous champs lus.</summary>
        GlobalFields = 1
    End Enum
End Namespace
