Imports GallaTor.Objets.Core

Namespace Objets

    ''' <summary>
    ''' Total d'un article (mode de décompte et tarif) sur un ensemble de cotisations : quantité,
    ''' montants et nombre de cotisations qui le facturent.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class TotalArticleCotisation

        ''' <summary>
        ''' The mode code and tariff are fixed at construction and identify the total. The amounts
        ''' below only grow through Add.
        ''' </summary>
        Private ReadOnly _CodeModeDecompte As String
        Private ReadOnly _TarifArticle As TarifArticle
        Private _NombreElement As Decimal
        Private _HT As Decimal
        Private _Tva As Decimal
        Private _Ttc As Decimal
        Private _NombreArticles As Integer

        Public Sub New(codeModeDecompte As String, tarif As TarifArticle)
            ' A Nothing code is stored as an empty string, so CodeModeDecompte and Libelle never
            ' return Nothing.
            _CodeModeDecompte = If(codeModeDecompte, String.Empty)
            _TarifArticle = tarif
        End Sub

        Public ReadOnly Property CodeModeDecompte As String
            Get
                Return _CodeModeDecompte
            End Get
        End Property

        Public ReadOnly Property TarifArticle As TarifArticle
            Get
                Return _TarifArticle
            End Get
        End Property

        Public ReadOnly Property Libelle As String
            Get
                ' Without a tariff, the label falls back to the mode code. With a tariff, the
                ' tariff's own label is used.
                Return If(_TarifArticle Is Nothing, _CodeModeDecompte, _TarifArticle.Libelle)
            End Get
        End Property

        Public ReadOnly Property NombreElement As Decimal
            Get
                Return _NombreElement
            End Get
        End Property

        Public ReadOnly Property HT As Decimal
            Get
                Return _HT
            End Get
        End Property

        Public ReadOnly Property Tva As Decimal
            Get
                Return _Tva
            End Get
        End Property

        Public ReadOnly Property Ttc As Decimal
            Get
                Return _Ttc
            End Get
        End Property

        ''' <summary>
        ''' Nombre de lignes sélectionnées additionnées (une par cotisation et sous-article).
        ''' </summary>
        Public ReadOnly Property NombreArticles As Integer
            Get
                Return _NombreArticles
            End Get
        End Property

        ''' <summary>
        ''' Ajoute les montants réels (sélection comprise) d'un article de cotisation.
        ''' </summary>
        Public Sub Add(art As CotisationArticle)
            ' A Nothing article throws before any field is touched, so a failed call leaves the
            ' running totals unchanged.
            ArgumentNullException.ThrowIfNull(art, NameOf(art))
            ' The totals sum the article's Reel amounts. For example, two articles with ReelHT
            ' 10.50 and 4.50 give HT 15.00, and NombreArticles becomes 2.
            _NombreElement += art.ReelNombreElement
            _HT += art.ReelHT
            _Tva += art.ReelTva
            _Ttc += art.ReelTtc
            ' Each call counts one line whatever its quantity. The quantity itself is summed in
            ' NombreElement.
            _NombreArticles += 1
        End Sub

    End Class

    ''' <summary>
    ''' Totaux par article des articles sélectionnés d'un ensemble de cotisations, dans l'ordre de
    ''' première rencontre.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class TotalArticleCotisationCollection
        Inherits BaseGenericCollection(Of TotalArticleCotisation)

        ''' <summary>
        ''' The constructor is private, so instances come only from NewInstance or deserialization.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        Private Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

        ''' <summary>
        ''' Totaux des articles sélectionnés des cotisations actives de la collection.
        ''' </summary>
        Public Shared Function NewInstance(cotisations As CotisationCollection) As TotalArticleCotisationCollection
            ' The argument is checked before ActiveItems is read, and the work is then handed to
            ' the enumerable overload.
            ArgumentNullException.ThrowIfNull(cotisations, NameOf(cotisations))
            Return NewInstance(cotisations.ActiveItems)
        End Function

        ''' <summary>
        ''' Totaux des articles sélectionnés des cotisations données (sous-articles compris).
        ''' </summary>
        Public Shared Function NewInstance(cotisations As IEnumerable(Of Cotisation)) As TotalArticleCotisationCollection
            ArgumentNullException.ThrowIfNull(cotisations, NameOf(cotisations))
            Dim result As New TotalArticleCotisationCollection()
            ' The dictionary gives fast lookup by key, while result keeps the order of first
            ' encounter. Ordinal comparison keeps keys that differ only by case as separate
            ' totals.
            Dim index As New Dictionary(Of String, TotalArticleCotisation)(StringComparer.Ordinal)

            For Each cot As Cotisation In cotisations
                ' Nothing cotisations, and cotisations without ArticlesTous, are skipped silently.
                If cot Is Nothing OrElse cot.ArticlesTous Is Nothing Then Continue For
                For Each art As CotisationArticle In cot.ArticlesTous.Articles
                    ' Unselected articles are left out entirely and do not count toward
                    ' NombreArticles.
                    If Not art.Selectionne Then Continue For
                    ' The key joins the mode code and the tariff code with "|", using invariant
                    ' formatting, so mode "M" with tariff 12 gives "M|12". The same tariff under
                    ' two modes yields two totals. A Nothing mode concatenates as empty.
                    Dim key As String = art.CodeModeDecompte & "|" & art.CodeTarifArticle.ToString(Globalization.CultureInfo.InvariantCulture)
                    Dim total As TotalArticleCotisation = Nothing
                    If Not index.TryGetValue(key, total) Then
                        ' The first article for a key supplies the TarifArticle kept by the total.
                        ' Later articles with the same key reuse it.
                        total = New TotalArticleCotisation(art.CodeModeDecompte, art.TarifArticle)
                        index.Add(key, total)
                        ' A total is appended to result only when its key is first met, which
                        ' fixes the output order.
                        result.Add(total)
                    End If
                    total.Add(art)
                Next
            Next
            Return result
        End Function

    End Class

End Namespace
