' Holds a facture amount split into HT, TVA and TTC, with equality and arithmetic inherited from
' BaseMontant; the + and - operators work on a copy of the left operand, so neither operand
' changes.
Namespace Objets

    ''' <summary>
    ''' Montant d'une collection de facture ou d'une facture.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class Montant
        Inherits BaseMontant(Of Montant)

#Region "Constructeurs"

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Copies HT, TVA and TTC from any IMontant; Nothing throws, so the + and - operators below
        ''' throw when their left operand is Nothing.
        ''' </summary>
        Public Sub New(mt As IMontant)
            MyBase.New()

            If mt Is Nothing Then
                Throw New ArgumentNullException(NameOf(mt))
            End If

            Init(mt.HT, mt.Tva, mt.Ttc)
        End Sub

#End Region

#Region "Méthodes"

        Public Overrides Function Equals(obj As Object) As Boolean
            Return MyBase.Equals(obj)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return MyBase.GetHashCode()
        End Function

        Public Overrides Sub Add(elt As Montant)
            MyBase.Add(elt)
        End Sub

        Public Overrides Sub Subtract(elt As Montant)
            MyBase.Subtract(elt)
        End Sub

        ''' <summary>
        ''' Applique la T.V.A. au montant, vis à vis du montant hors taxes.
        ''' </summary>
        Public Sub AppliqueTva(txTva As Decimal)
            ' The rate is a fraction: an HT of 100 at 0.2 gives a TVA of 20 and a TTC of 120,
            ' replacing any earlier TVA and TTC.
            Me.Tva = Me.HT * txTva
            Me.Ttc = Me.HT + Me.Tva
        End Sub

#End Region

#Region "Opérateurs"

        ''' <summary>
        ''' Object.Equals treats two Nothing operands as equal and a single Nothing as unequal
        ''' before it calls the overridden Equals.
        ''' </summary>
        Public Shared Operator =(mt1 As Montant, mt2 As Montant) As Boolean
            Return Object.Equals(mt1, mt2)
        End Operator
        Public Shared Operator <>(mt1 As Montant, mt2 As Montant) As Boolean
            Return Not Object.Equals(mt1, mt2)
        End Operator
        Public Shared Operator +(mt1 As Montant, mt2 As Montant) As Montant
            Dim resMt As New Montant(mt1)
            resMt.Add(mt2)

            Return resMt
        End Operator
        Public Shared Operator -(mt1 As Montant, mt2 As Montant) As Montant
            Dim resMt As New Montant(mt1)
            resMt.Subtract(mt2)

            Return resMt
        End Operator

#End Region

    End Class

End Namespace
