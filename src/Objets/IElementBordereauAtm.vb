Namespace Objets

    ''' <summary>
    ''' Pièce pouvant être reversée dans un bordereau de reversement ATM (une facture) : sa
    ''' description pour le bilan CVO et le code du bordereau ATM qui la contient (0 si aucun).
    ''' </summary>
    Public Interface IElementBordereauAtm

        ReadOnly Property TypePiece As TypeBilanCvo
        ReadOnly Property LibelleTypePiece As String
        ReadOnly Property DatePiece As DateOnly
        ReadOnly Property LibellePiece As String
        ReadOnly Property HasCvo As Boolean

        ''' <summary>
        ''' Code du bordereau de reversement ATM de la pièce ; 0 quand elle n'est pas reversée.
        ''' </summary>
        Property CodeBordereauAtm As Integer

    End Interface

End Namespace
