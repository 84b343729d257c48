Imports Lordaren.Core.Objets

Namespace Objets
    ''' <summary>
    ''' Éléments d'une cotisation qui composent son code barre : la version du code barre (paramétrée dans le type
    ''' de cotisation), la campagne, l'identifiant de la cotisation et les montants TTC à payer.
    ''' </summary>
    ''' <remarks>Les valeurs sont lues à la construction ; l'objet ne suit pas les changements de la cotisation.</remarks>
    Public NotInheritable Class CodeBarreCotisationElements

        Private ReadOnly _Version As CodeBarreCotisationVersion
        Private ReadOnly _IdComplementCotisation As Integer
        Private ReadOnly _CodeAnnee As String
        Private ReadOnly _TotalTtcSansFacultatif As Decimal
        Private ReadOnly _TotalTtcFacultatifSeul As Decimal

        Public Sub New(ByVal cotisation As Cotisation)
            ArgumentNullException.ThrowIfNull(cotisation)
            _Version = cotisation.CodeBarreVersion
            _IdComplementCotisation = cotisation.IdComplementCotisation
            _CodeAnnee = If(cotisation.Annee Is Nothing, "00", cotisation.Annee.Notation2Chiffres)
            ' Only the amounts are read for the versions that print them, so a cotisation without a
            ' bar code does not compute its articles for nothing.
            If _Version = CodeBarreCotisationVersion.SansArticleFacultatif OrElse _Version = CodeBarreCotisationVersion.AvecArticleFacultatif Then
                _TotalTtcSansFacultatif = cotisation.TotalTtcSansFacultatif
            End If
            If _Version = CodeBarreCotisationVersion.AvecArticleFacultatif Then
                _TotalTtcFacultatifSeul = cotisation.TotalTtcFacultatifSeul
            End If
        End Sub

        ''' <summary>Version du code barre.</summary>
        Public ReadOnly Property Version As CodeBarreCotisationVersion
            Get
                Return _Version
            End Get
        End Property

        ''' <summary>Identifiant de la cotisation (IdComplCotisation).</summary>
        Public ReadOnly Property IdComplementCotisation As Integer
            Get
                Return _IdComplementCotisation
            End Get
        End Property

        ''' <summary>Campagne de la cotisation, sur deux chiffres.</summary>
        Public ReadOnly Property CodeAnnee As String
            Get
                Return _CodeAnnee
            End Get
        End Property

        ''' <summary>Montant TTC des articles obligatoires sélectionnés.</summary>
        Public ReadOnly Property TotalTtcSansFacultatif As Decimal
            Get
                Return _TotalTtcSansFacultatif
            End Get
        End Property

        ''' <summary>Montant TTC des articles facultatifs.</summary>
        Public ReadOnly Property TotalTtcFacultatifSeul As Decimal
            Get
                Return _TotalTtcFacultatifSeul
            End Get
        End Property

    End Class
End Namespace
