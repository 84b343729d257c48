Namespace Objets

    Partial Public Class Facture

#Region "Consolidation"

        ''' <summary>
        ''' Les factures (cotes) regroupées dans cette facture quand elle en consolide plusieurs ;
        ''' leurs diminutions et paiements tiennent lieu de ceux de la facture consolidée. Une
        ''' facture ordinaire n'en a aucune (liste vide). Une facture de regroupement alimente la
        ''' liste par AjouterCote.
        ''' </summary>
        Public ReadOnly Property Cotes As IReadOnlyList(Of Facture)
            Get
                If _Cotes Is Nothing Then Return Array.Empty(Of Facture)()
                Return _Cotes.AsReadOnly()
            End Get
        End Property

        ''' <summary>
        ''' Vrai quand la facture consolide d'autres factures (au moins une cote).
        ''' </summary>
        Public ReadOnly Property IsConsolidee As Boolean
            Get
                Return _Cotes IsNot Nothing AndAlso _Cotes.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' Ajoute une facture regroupée dans celle-ci (une seule fois ; pas elle-même).
        ''' </summary>
        Protected Friend Sub AjouterCote(cote As Facture)
            ArgumentNullException.ThrowIfNull(cote, NameOf(cote))
            If cote Is Me Then Return
            If _Cotes Is Nothing Then _Cotes = New List(Of Facture)
            If Not _Cotes.Contains(cote) Then _Cotes.Add(cote)
        End Sub

        ''' <summary>Non sérialisé : une copie désérialisée n'est plus consolidée.</summary>
        <NonSerialized()> Private _Cotes As List(Of Facture)

#End Region

    End Class

End Namespace
