Imports GallaTor.Objets.Core

Namespace Objets

    ''' <summary>
    ''' Bilan de C.V.O d'une ligne de détail (une campagne) d'un bordereau de reversement A.T.M : la
    ''' somme des bilans des factures et des bordereaux reversés de cette campagne.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class BilanCvoBordereauAtmDetail
        Inherits BaseBilanCvo
        Implements ICopyable(Of BilanCvoBordereauAtmDetail)

#Region "Constructeurs"

        ''' <summary>
        ''' Bilan d'une ligne de détail, relevé sur les éléments de son bordereau A.T.M.
        ''' </summary>
        Public Sub New(detail As BordereauAtmDetail)
            MyBase.New(TypeBilanCvo.BordereauAtmDetail, CodeDe(detail), detail.LibelleTypePiece, detail.DatePiece,
                       detail.LibellePiece, detail.Annee, TotauxDe(detail))
        End Sub

        Private Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        Private Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

        Private Shared Function CodeDe(detail As BordereauAtmDetail) As Integer
            ArgumentNullException.ThrowIfNull(detail, NameOf(detail))
            Return detail.IdBordereauAtmDetail
        End Function

        ''' <summary>
        ''' Somme des bilans des factures et des bordereaux du bordereau A.T.M de la ligne dont la
        ''' campagne est celle de la ligne (tous quand la ligne n'a pas de campagne).
        ''' </summary>
        Private Shared Function TotauxDe(detail As BordereauAtmDetail) As ITotauxCvo
            ArgumentNullException.ThrowIfNull(detail, NameOf(detail))
            Dim total As New TotalCvo()
            Dim bordAtm As BordereauAtm = detail.BordereauAtm
            If bordAtm Is Nothing Then Return total

            If bordAtm.Factures IsNot Nothing Then
                For Each f As BilanCvoFacture In bordAtm.Factures
                    If detail.Annee Is Nothing OrElse Object.Equals(f.Campagne, detail.Annee) Then total.AddCvo(f, True)
                Next
            End If
            If bordAtm.Bordereaux IsNot Nothing Then
                For Each b As BilanCvoBordereau In bordAtm.Bordereaux
                    If detail.Annee Is Nothing OrElse Object.Equals(b.Campagne, detail.Annee) Then total.AddCvo(b, True)
                Next
            End If
            Return total
        End Function

        Public Shadows Function Copy() As BilanCvoBordereauAtmDetail Implements ICopyable(Of BilanCvoBordereauAtmDetail).Copy
            Return CType(MyBase.CopyCore(), BilanCvoBordereauAtmDetail)
        End Function

#End Region

#Region "Propriétés"

        Public ReadOnly Property CodeBordereauAtmDetail As Integer
            Get
                Return CodeExterne
            End Get
        End Property

#End Region

#Region "Méthodes"

        ''' <summary>
        ''' Intègre les modifications de la ligne de détail (campagne et éléments du bordereau A.T.M).
        ''' </summary>
        Public Sub IntegrerModificationDetail(detail As BordereauAtmDetail)
            ArgumentNullException.ThrowIfNull(detail, NameOf(detail))
            AppliquerPiece(TypeBilanCvo.BordereauAtmDetail, CodeDe(detail), detail.LibelleTypePiece, detail.DatePiece,
                           detail.LibellePiece, detail.Annee, TotauxDe(detail))
        End Sub

        ''' <summary>
        ''' Bilan enregistré d'une ligne de détail, Nothing s'il n'y en a pas.
        ''' </summary>
        Public Shared Function Load(idBordereauAtmDetail As Integer) As BilanCvoBordereauAtmDetail
            If idBordereauAtmDetail <= 0 Then Return Nothing
            Dim dRow As DataRow = ReadBilanRow(TypeBilanCvo.BordereauAtmDetail, idBordereauAtmDetail)
            If dRow Is Nothing Then Return Nothing
            Return New BilanCvoBordereauAtmDetail(dRow, 1)
        End Function

#End Region

    End Class

End Namespace
