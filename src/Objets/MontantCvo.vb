Namespace Objets

    ''' <summary>
    ''' Défini le montant de C.V.O d'une facture, d'une TVA ou d'un total.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class MontantCvo
        Inherits BaseMontant(Of MontantCvo)

#Region "Attributs"

        ''' <summary>
        ''' -1 means the count is derived from HasValue. Zero or more is an explicit count.
        ''' </summary>
        Private _NbPieces As Integer
        Private _TotalUbe As Decimal

#End Region

#Region "Constructeurs"

        Public Sub New()
            MyBase.New()

            _TotalUbe = 0
            'Définit arbitrairement à -1 afin de spécifier que,
            'tant que la valeur n'est pas intialisée par le montant basé
            'sur le montant HT et le montant minimal.
            ' = -1 ==> Indique que le nombre de pièces est calculé automatiquement sur base
            ' = 0 ==> Indique que le nombre de pièces est initialisé à 0
            _NbPieces = -1
        End Sub

        Public Sub New(mt As MontantCvo)
            MyBase.New()

            If mt Is Nothing Then
                Throw New ArgumentNullException(NameOf(mt))
            End If

            Init(mt.HT, mt.Tva, mt.Ttc)
            _TotalUbe = mt.TotalUbe
            ' The copy never keeps the -1 marker. A zero HT gives 0 pieces, and a nonzero HT with
            ' a count of 0 gives 1. Example: HT 50 with an explicit 0 copies as 1 piece.
            _NbPieces = If(mt.HasValue,
                        If(mt.NombrePieces = 0, 1, mt.NombrePieces),
                            0)
        End Sub

#End Region

#Region "Méthodes"

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim other As MontantCvo = TryCast(obj, MontantCvo)
            If other Is Nothing Then Return False
            Return Me.HT = other.HT AndAlso
                    Me.Tva = other.Tva AndAlso
                    Me.Ttc = other.Ttc AndAlso
                    _TotalUbe = other._TotalUbe AndAlso
                    _NbPieces = other._NbPieces
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Uses the stored field, so the -1 marker hashes differently from an explicit count.
            Return MyBase.GetHashCode Xor
                    _TotalUbe.GetHashCode Xor
                    _NbPieces.GetHashCode
        End Function

        ''' <summary>
        ''' Retourne ou définit le total U.B.E du montant de C.V.O.
        ''' </summary>
        Public Property TotalUbe As Decimal
            Get
                Return _TotalUbe
            End Get
            Set(ByVal value As Decimal)
                _TotalUbe = value
            End Set
        End Property

        ''' <summary>
        ''' Retourne le nombre de pièces associées au montant de C.V.O.
        ''' </summary>
        Public ReadOnly Property NombrePieces As Integer
            Get
                If _NbPieces < 0 Then
                    ' Automatic rule: 1 piece when HT is nonzero, otherwise 0.
                    Return If(Me.HasValue, 1, 0)
                End If

                Return _NbPieces
            End Get
        End Property

        Public ReadOnly Property HasValue As Boolean
            Get
                ' Only HT is tested. An amount with Tva but zero HT counts as having no value.
                Return Me.HT <> 0
            End Get
        End Property

        Public ReadOnly Property Montant As Montant
            Get
                ' Returns a plain copy without the U.B.E. total or the piece count.
                Return New Montant(Me)
            End Get
        End Property

        Friend Sub SetNombrePieces(nbPieces As Integer)
            ' A negative value brings back the automatic count.
            _NbPieces = nbPieces
        End Sub

        Public Overrides Sub Add(elt As MontantCvo)
            If elt Is Nothing Then Throw New ArgumentNullException(NameOf(elt))

            ' NombrePieces resolves the -1 marker before the HT is added, so an empty total counts
            ' no piece and two automatic amounts with value give an explicit 2. An element with
            ' zero HT adds neither pieces nor U.B.E., even if it carries them.
            Dim nbPieces = Me.NombrePieces
            MyBase.Add(elt)

            If elt.HasValue Then
                _NbPieces = nbPieces + elt.NombrePieces
                Me.TotalUbe += elt.TotalUbe
            End If
        End Sub

        Public Overrides Sub Subtract(elt As MontantCvo)
            If elt Is Nothing Then Throw New ArgumentNullException(NameOf(elt))

            Dim nbPieces = Me.NombrePieces
            MyBase.Subtract(elt)

            If elt.HasValue Then
                ' A result below zero is then read back through the automatic rule.
                _NbPieces = nbPieces - elt.NombrePieces
                Me.TotalUbe -= elt.TotalUbe
            End If
        End Sub

        ''' <summary>
        ''' Applique la T.V.A. au montant, vis à vis du montant hors taxes.
        ''' </summary>
        Public Sub AppliqueTva(txTva As Decimal)
            Me.Tva = Me.HT * txTva
            Me.Ttc = Me.HT + Me.Tva
        End Sub

#End Region

#Region "Opérateurs"

        Public Shared Operator =(mt1 As MontantCvo, mt2 As MontantCvo) As Boolean
            Return Object.Equals(mt1, mt2)
        End Operator
        Public Shared Operator <>(mt1 As MontantCvo, mt2 As MontantCvo) As Boolean
            Return Not Object.Equals(mt1, mt2)
        End Operator
        Public Shared Operator +(mt1 As MontantCvo, mt2 As MontantCvo) As MontantCvo
            Dim resMt As New MontantCvo(mt1)
            resMt.Add(mt2)

            Return resMt
        End Operator
        Public Shared Operator -(mt1 As MontantCvo, mt2 As MontantCvo) As MontantCvo
            Dim resMt As New MontantCvo(mt1)
            resMt.Subtract(mt2)

            Return resMt
        End Operator

#End Region

    End Class

End Namespace
