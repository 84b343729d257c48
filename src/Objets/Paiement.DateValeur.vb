Namespace Objets

    Partial Public NotInheritable Class Paiement

        ''' <summary>
        ''' Date de valeur bancaire du paiement : sa date de validation (encaissement) quand il est
        ''' validé, sinon sa date de paiement ; Date.MinValue sans l'une ni l'autre.
        ''' </summary>
        Public ReadOnly Property DateValeurBancaire As Date
            Get
                If Me.HasValidation AndAlso Me.DateValidation <> Date.MinValue Then Return Me.DateValidation.Date
                If Me.DatePaiement = DateOnly.MinValue Then Return Date.MinValue
                Return Me.DatePaiement.ToDateTime(TimeOnly.MinValue)
            End Get
        End Property

    End Class

End Namespace
