Imports GallaTor.Objets.References

Namespace Objets

    ''' <summary>
    ''' Bilan de C.V.O d'une pièce pouvant être reversée dans un bordereau de reversement A.T.M
    ''' (une facture) : le bilan est relevé sur les lignes d'articles de la pièce.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class BaseBilanCvoElementAtm
        Inherits BaseBilanCvo

#Region "Champs"

        <NonSerialized()>
        Private _Element As IElementBordereauAtm

#End Region

#Region "Constructeurs"

        ''' <summary>
        ''' Bilan d'une facture, relevé sur ses lignes d'articles actives.
        ''' </summary>
        Protected Sub New(fact As Facture)
            MyBase.New(TypeBilanCvo.Facture, CodeDe(fact), fact.LibelleTypePiece, fact.DatePiece, fact.LibellePiece,
                       fact.Campagne, TotauxDe(fact))
            _Element = fact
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

        Private Shared Function CodeDe(fact As Facture) As Integer
            ArgumentNullException.ThrowIfNull(fact, NameOf(fact))
            Return fact.IdFacture
        End Function

        ''' <summary>
        ''' Totaux de C.V.O des lignes actives de la facture (Nothing sans lignes).
        ''' </summary>
        Private Shared Function TotauxDe(fact As Facture) As ITotauxCvo
            ArgumentNullException.ThrowIfNull(fact, NameOf(fact))
            Return If(fact.Articles Is Nothing, Nothing, fact.Articles.BilanCvo)
        End Function

#End Region

#Region "Propriétés"

        ''' <summary>
        ''' La pièce du bilan ; pour un bilan lu en base, la facture est chargée à la première lecture.
        ''' </summary>
        Protected ReadOnly Property Element As IElementBordereauAtm
            Get
                If _Element Is Nothing AndAlso CodeExterne > 0 AndAlso TypePiece = TypeBilanCvo.Facture Then
                    _Element = Facture.Load(CodeExterne)
                End If
                Return _Element
            End Get
        End Property

#End Region

#Region "Méthodes"

        ''' <summary>
        ''' Intègre les modifications de la facture (description et lignes d'articles).
        ''' </summary>
        Protected Overloads Sub IntegrerModificationParent(fact As Facture)
            ArgumentNullException.ThrowIfNull(fact, NameOf(fact))
            _Element = fact
            AppliquerPiece(TypeBilanCvo.Facture, fact.IdFacture, fact.LibelleTypePiece, fact.DatePiece, fact.LibellePiece,
                           fact.Campagne, TotauxDe(fact))
        End Sub

#End Region

    End Class

End Namespace
