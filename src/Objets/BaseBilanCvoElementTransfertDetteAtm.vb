Namespace Objets

    ''' <summary>
    ''' Bilan de C.V.O d'une pièce dont la dette de C.V.O peut être transférée dans un bordereau de
    ''' transfert de dette A.T.M (une cotisation) : le bilan est relevé sur les articles
    ''' sélectionnés de la pièce, et le transfert se fait au travers de la pièce.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class BaseBilanCvoElementTransfertDetteAtm
        Inherits BaseBilanCvo

#Region "Champs"

        <NonSerialized()>
        Private _Element As IElementTransfertDetteAtm

#End Region

#Region "Constructeurs"

        ''' <summary>
        ''' Bilan d'une cotisation, relevé sur ses articles sélectionnés.
        ''' </summary>
        Protected Sub New(cot As Cotisation)
            MyBase.New(TypeBilanCvo.Cotisation, CodeDe(cot), cot.LibelleTypePiece, cot.DatePiece, cot.LibellePiece,
                       cot.Campagne, TotauxDe(cot))
            _Element = cot
        End Sub

        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

        Private Shared Function CodeDe(cot As Cotisation) As Integer
            ArgumentNullException.ThrowIfNull(cot, NameOf(cot))
            Return cot.IdComplementCotisation
        End Function

        ''' <summary>
        ''' Totaux de C.V.O des articles sélectionnés de la cotisation (Nothing sans articles).
        ''' </summary>
        Private Shared Function TotauxDe(cot As Cotisation) As ITotauxCvo
            ArgumentNullException.ThrowIfNull(cot, NameOf(cot))
            Return If(cot.ArticlesTous Is Nothing, Nothing, cot.ArticlesTous.BilanCvo)
        End Function

#End Region

#Region "Propriétés"

        ''' <summary>
        ''' La pièce du bilan ; pour un bilan lu en base, la cotisation est chargée à la première lecture.
        ''' </summary>
        Public ReadOnly Property ElementTransDette As IElementTransfertDetteAtm
            Get
                If _Element Is Nothing AndAlso CodeExterne > 0 AndAlso TypePiece = TypeBilanCvo.Cotisation Then
                    _Element = Cotisation.Load(CodeExterne)
                End If
                Return _Element
            End Get
        End Property

        ''' <summary>
        ''' Vrai quand la dette de C.V.O de la pièce est dans un bordereau de transfert de dette A.T.M.
        ''' </summary>
        Public ReadOnly Property HasDetteCvoTransfereAtm As Boolean
            Get
                Return ElementTransDette IsNot Nothing AndAlso ElementTransDette.CodeBordereauAtm > 0
            End Get
        End Property

#End Region

#Region "Méthodes"

        ''' <summary>
        ''' Transfère la dette de C.V.O de la pièce dans le bordereau : le bilan est alors modifié, et son
        ''' enregistrement enregistre la pièce.
        ''' </summary>
        Public Function TransfererDetteCvoAtm(bord As BordereauTransDetteAtm) As Boolean
            ArgumentNullException.ThrowIfNull(bord, NameOf(bord))
            If ElementTransDette Is Nothing OrElse Not ElementTransDette.TransfererDetteCvoAtm(bord) Then Return False
            OnPropertyChanged(NameOf(HasDetteCvoTransfereAtm))
            Return True
        End Function

        ''' <summary>
        ''' Ote le transfert de dette de C.V.O de la pièce : le bilan est alors modifié, et son enregistrement
        ''' enregistre la pièce.
        ''' </summary>
        Public Function OterTransfertDetteCvoAtm() As Boolean
            If ElementTransDette Is Nothing OrElse Not ElementTransDette.OterTransfertDetteCvoAtm() Then Return False
            OnPropertyChanged(NameOf(HasDetteCvoTransfereAtm))
            Return True
        End Function

        ''' <summary>
        ''' Enregistre d'abord la pièce quand son transfert a changé.
        ''' </summary>
        Protected Overrides Function DependanceUpdateBeforeModifying() As Boolean
            Dim cot = TryCast(_Element, Cotisation)
            If cot IsNot Nothing AndAlso cot.IsDirty AndAlso Not cot.SaveToDatabase() Then Return False
            Return MyBase.DependanceUpdateBeforeModifying()
        End Function

        ''' <summary>
        ''' Intègre les modifications de la cotisation (description et articles).
        ''' </summary>
        Protected Overloads Sub IntegrerModificationParent(cot As Cotisation)
            ArgumentNullException.ThrowIfNull(cot, NameOf(cot))
            _Element = cot
            AppliquerPiece(TypeBilanCvo.Cotisation, cot.IdComplementCotisation, cot.LibelleTypePiece, cot.DatePiece, cot.LibellePiece,
                           cot.Campagne, TotauxDe(cot))
        End Sub

#End Region

    End Class

End Namespace
