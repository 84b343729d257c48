Namespace Objets

    ''' <summary>
    ''' Pièce portant un bilan de C.V.O : ses totaux et sa description (type, date, libellé).
    ''' </summary>
    Public Interface IEntityCvo
        Inherits ITotauxCvo

        ReadOnly Property TypePiece As TypeBilanCvo
        ReadOnly Property LibelleTypePiece As String
        ReadOnly Property DatePiece As DateOnly
        ReadOnly Property LibellePiece As String

    End Interface

End Namespace
