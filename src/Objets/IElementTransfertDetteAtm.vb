Namespace Objets

    ''' <summary>
    ''' Pièce dont la dette CVO peut être transférée dans un bordereau de transfert de dette ATM
    ''' (une cotisation) : sa description pour le bilan CVO, le bordereau qui la contient et les
    ''' deux actions de transfert.
    ''' </summary>
    Public Interface IElementTransfertDetteAtm

        ReadOnly Property TypePiece As TypeBilanCvo
        ReadOnly Property LibelleTypePiece As String
        ReadOnly Property DatePiece As DateOnly
        ReadOnly Property LibellePiece As String

        ''' <summary>
        ''' Code du bordereau de transfert de dette ATM ; 0 quand la dette n'est pas transférée.
        ''' </summary>
        Property CodeBordereauAtm As Integer

        ''' <summary>
        ''' Le bordereau de transfert de dette ATM de la pièce, Nothing quand il n'y en a pas.
        ''' </summary>
        ReadOnly Property BordereauAtm As BordereauTransDetteAtm

        ''' <summary>
        ''' Transfère la dette CVO de la pièce dans le bordereau donné (sans enregistrer).
        ''' </summary>
        Function TransfererDetteCvoAtm(ByVal bord As BordereauTransDetteAtm) As Boolean

        ''' <summary>
        ''' Ote le transfert de dette CVO de la pièce (sans enregistrer).
        ''' </summary>
        Function OterTransfertDetteCvoAtm() As Boolean

    End Interface

End Namespace
