Imports GallaTor.Objets.Core
Imports Lordaren.Data
Imports Microsoft.Data.SqlClient

Namespace Objets

    ''' <summary>
    ''' Bilan de C.V.O d'un bordereau (de paiements) pouvant être reversé dans un bordereau de
    ''' reversement A.T.M : la somme des C.V.O des factures du bordereau.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class BilanCvoBordereau
        Inherits BaseBilanCvo
        Implements ICopyable(Of BilanCvoBordereau)

#Region "Champs"

        <NonSerialized()>
        Private _Bordereau As Bordereau

#End Region

#Region "Constructeurs"

        ''' <summary>
        ''' Bilan d'un bordereau, relevé sur ses factures.
        ''' </summary>
        Public Sub New(bord As Bordereau)
            MyBase.New(TypeBilanCvo.Bordereau, CodeDe(bord), "Bordereau", bord.DateEmission, bord.LibelleNumeroBordereauComplet,
                       bord.AnneeCampagne, bord.BilanCvo)
            _Bordereau = bord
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

        Private Shared Function CodeDe(bord As Bordereau) As Integer
            ArgumentNullException.ThrowIfNull(bord, NameOf(bord))
            Return bord.IdBordereau
        End Function

        Public Shadows Function Copy() As BilanCvoBordereau Implements ICopyable(Of BilanCvoBordereau).Copy
            Return CType(MyBase.CopyCore(), BilanCvoBordereau)
        End Function

#End Region

#Region "Propriétés"

        Public ReadOnly Property CodeBordereau As Integer
            Get
                Return CodeExterne
            End Get
        End Property

        ''' <summary>
        ''' Le bordereau du bilan, chargé à la première lecture pour un bilan lu en base.
        ''' </summary>
        Public ReadOnly Property Bordereau As Bordereau
            Get
                If _Bordereau Is Nothing AndAlso CodeExterne > 0 Then
                    _Bordereau = Objets.Bordereau.Load(CodeExterne)
                End If
                Return _Bordereau
            End Get
        End Property

#End Region

#Region "Méthodes"

        ''' <summary>
        ''' Intègre les modifications du bordereau (description et factures).
        ''' </summary>
        Friend Sub IntegrerModificationBordereau(bord As Bordereau)
            ArgumentNullException.ThrowIfNull(bord, NameOf(bord))
            _Bordereau = bord
            AppliquerPiece(TypeBilanCvo.Bordereau, bord.IdBordereau, "Bordereau", bord.DateEmission, bord.LibelleNumeroBordereauComplet,
                           bord.AnneeCampagne, bord.BilanCvo)
        End Sub

        ''' <summary>
        ''' Bilan enregistré d'un bordereau, Nothing s'il n'y en a pas.
        ''' </summary>
        Public Shared Function Load(cdBordereau As Integer) As BilanCvoBordereau
            If cdBordereau <= 0 Then Return Nothing
            Dim dRow As DataRow = ReadBilanRow(TypeBilanCvo.Bordereau, cdBordereau)
            If dRow Is Nothing Then Return Nothing
            Return New BilanCvoBordereau(dRow, 1)
        End Function

#End Region

    End Class

End Namespace
