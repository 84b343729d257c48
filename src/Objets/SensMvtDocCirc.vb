Namespace Objets
    ''' <summary>
    ''' Sens du mouvement pour un document en circulation.
    ''' </summary>
    Public Enum SensMvtDocCirc
        ''' <summary>Ajout du document.</summary>
        Ajouter = 1
        ''' <summary>Suppression du document.</summary>
        Retirer = 2
    End Enum
End Namespace
