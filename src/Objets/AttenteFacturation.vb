Imports GallaTor.Extensions
Imports GallaTor.Objets.References

Namespace Objets

    ''' <summary>
    ''' Factures en attente de facturation (pas encore mises en facturation) pour une prestation,
    ''' une année et un type de facture. Critère de FactureCollection.LoadAttenteFacturation ; les
    ''' factures sont lues au premier accès. Non persisté.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class AttenteFacturation

#Region "Attributs"

        Private ReadOnly _Prestation As Prestation
        Private ReadOnly _Annee As Annee
        Private ReadOnly _TypeFacture As String

        <NonSerialized()> Private _Factures As FactureCollection

#End Region

#Region "Constructeurs"

        ''' <summary>
        ''' La prestation et l'année sont obligatoires ; le type de facture (F, P, R ...) est passé
        ''' tel quel à la procédure.
        ''' </summary>
        Public Sub New(prest As Prestation, an As Annee, typeFacture As String)
            ArgumentNullException.ThrowIfNull(prest, NameOf(prest))
            ArgumentNullException.ThrowIfNull(an, NameOf(an))
            _Prestation = prest
            _Annee = an
            _TypeFacture = typeFacture
        End Sub

#End Region

#Region "Propriétés"

        Public ReadOnly Property Prestation As Prestation
            Get
                Return _Prestation
            End Get
        End Property

        Public ReadOnly Property Annee As Annee
            Get
                Return _Annee
            End Get
        End Property

        Public ReadOnly Property TypeFacture As String
            Get
                Return _TypeFacture
            End Get
        End Property

        ''' <summary>
        ''' Les factures en attente, lues au premier accès (jamais Nothing).
        ''' </summary>
        Public ReadOnly Property Factures As FactureCollection
            Get
                If _Factures Is Nothing Then
                    _Factures = FactureCollection.LoadAttenteFacturation(Me)
                    If _Factures Is Nothing Then _Factures = FactureCollection.NewInstance()
                End If
                Return _Factures
            End Get
        End Property

        Public ReadOnly Property NombreFactures As Integer
            Get
                Return Me.Factures.Count
            End Get
        End Property

        Public ReadOnly Property HasFactures As Boolean
            Get
                Return Me.NombreFactures > 0
            End Get
        End Property

        ''' <summary>Somme des montants T.T.C des factures en attente.</summary>
        Public ReadOnly Property TotalTtc As Decimal
            Get
                Return Me.Factures.Sum(Function(f As Facture) f.Total.Ttc)
            End Get
        End Property

        ''' <summary>
        ''' Oublie les factures lues : le prochain accès les relit.
        ''' </summary>
        Public Sub Refresh()
            _Factures = Nothing
        End Sub

        Public Overrides Function ToString() As String
            Return "{0} - {1} ({2})".ToFormatInvariant(_Prestation, _Annee, _TypeFacture)
        End Function

#End Region

    End Class

End Namespace
