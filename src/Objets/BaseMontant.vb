Namespace Objets

    ''' <summary>
    ''' Base des montants (hors taxes, T.V.A et toutes taxes comprises) : <see cref="Montant"/> et
    ''' <see cref="MontantCvo"/>. Les trois valeurs se définissent séparément ; l'addition et la
    ''' soustraction opèrent valeur par valeur.
    ''' </summary>
    ''' <typeparam name="T">Le type concret du montant, pour typer Add et Subtract.</typeparam>
    <Serializable()>
    Public MustInherit Class BaseMontant(Of T As BaseMontant(Of T))
        Implements IMontant

#Region "Attributs"

        Private _HT As Decimal
        Private _Tva As Decimal
        Private _Ttc As Decimal

#End Region

#Region "Constructeurs"

        ''' <summary>
        ''' Montant nul : HT, Tva et Ttc valent zéro.
        ''' </summary>
        Protected Sub New()
            _HT = Decimal.Zero
            _Tva = Decimal.Zero
            _Ttc = Decimal.Zero
        End Sub

        ''' <summary>
        ''' Initialise les trois valeurs telles quelles (aucun calcul de T.V.A).
        ''' </summary>
        Protected Sub Init(ht As Decimal, tva As Decimal, ttc As Decimal)
            _HT = ht
            _Tva = tva
            _Ttc = ttc
        End Sub

#End Region

#Region "Propriétés"

        ''' <summary>
        ''' Montant hors taxes.
        ''' </summary>
        Public Property HT As Decimal Implements IMontant.HT
            Get
                Return _HT
            End Get
            Set(value As Decimal)
                _HT = value
            End Set
        End Property

        ''' <summary>
        ''' Montant de la T.V.A.
        ''' </summary>
        Public Property Tva As Decimal Implements IMontant.Tva
            Get
                Return _Tva
            End Get
            Set(value As Decimal)
                _Tva = value
            End Set
        End Property

        ''' <summary>
        ''' Montant toutes taxes comprises.
        ''' </summary>
        Public Property Ttc As Decimal Implements IMontant.Ttc
            Get
                Return _Ttc
            End Get
            Set(value As Decimal)
                _Ttc = value
            End Set
        End Property

#End Region

#Region "Méthodes"

        ''' <summary>
        ''' Ajoute les trois valeurs d'un autre montant à celui-ci. Un montant Nothing n'ajoute rien.
        ''' </summary>
        Public Overridable Sub Add(elt As T)
            If elt Is Nothing Then Return
            _HT += elt.HT
            _Tva += elt.Tva
            _Ttc += elt.Ttc
        End Sub

        ''' <summary>
        ''' Retranche les trois valeurs d'un autre montant de celui-ci. Un montant Nothing ne retranche rien.
        ''' </summary>
        Public Overridable Sub Subtract(elt As T)
            If elt Is Nothing Then Return
            _HT -= elt.HT
            _Tva -= elt.Tva
            _Ttc -= elt.Ttc
        End Sub

        ''' <summary>
        ''' Deux montants du même type sont égaux quand leurs trois valeurs le sont.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing OrElse obj.GetType() IsNot Me.GetType() Then Return False
            Dim other As BaseMontant(Of T) = DirectCast(obj, BaseMontant(Of T))
            Return _HT = other._HT AndAlso _Tva = other._Tva AndAlso _Ttc = other._Ttc
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _HT.GetHashCode() Xor (_Tva.GetHashCode() << 1) Xor (_Ttc.GetHashCode() << 2)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.CurrentCulture, "HT {0:N2} / TVA {1:N2} / TTC {2:N2}", _HT, _Tva, _Ttc)
        End Function

#End Region

    End Class

End Namespace
