Namespace Objets

    ''' <summary>
    ''' Cumul des lignes d'articles imputées sur un même compte budgétaire et une même section
    ''' analytique : montant hors taxes et T.V.A collectée.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class BilanImputationCompta

#Region "Champs"

        Private ReadOnly _NumeroCompteBudgetaire As String
        Private ReadOnly _LibelleCompteBudgetaire As String
        Private ReadOnly _SectionAnalytique As String
        Private _SommeHT As Decimal
        Private _SommeTva As Decimal
        Private _NombreArticles As Integer

#End Region

#Region "Constructeurs"

        ''' <summary>
        ''' Imputation d'un compte budgétaire et d'une section analytique, sans montant.
        ''' </summary>
        Public Sub New(numeroCompteBudgetaire As String, libelleCompteBudgetaire As String, sectionAnalytique As String)
            _NumeroCompteBudgetaire = If(numeroCompteBudgetaire, String.Empty)
            _LibelleCompteBudgetaire = If(libelleCompteBudgetaire, String.Empty)
            _SectionAnalytique = If(sectionAnalytique, String.Empty)
        End Sub

#End Region

#Region "Propriétés"

        ''' <summary>
        ''' Clé de l'imputation : "compte budgétaire|section analytique".
        ''' </summary>
        Public ReadOnly Property Cle As String
            Get
                Return BuildCle(_NumeroCompteBudgetaire, _SectionAnalytique)
            End Get
        End Property

        Public ReadOnly Property NumeroCompteBudgetaire As String
            Get
                Return _NumeroCompteBudgetaire
            End Get
        End Property

        Public ReadOnly Property LibelleCompteBudgetaire As String
            Get
                Return _LibelleCompteBudgetaire
            End Get
        End Property

        ''' <summary>
        ''' Numéro du compte analytique (chaîne vide sans imputation analytique).
        ''' </summary>
        Public ReadOnly Property SectionAnalytique As String
            Get
                Return _SectionAnalytique
            End Get
        End Property

        ''' <summary>
        ''' Libellé imprimé : "compte - libellé / section".
        ''' </summary>
        Public ReadOnly Property LibelleComplet As String
            Get
                Dim sb As New System.Text.StringBuilder()
                sb.Append(If(String.IsNullOrEmpty(_NumeroCompteBudgetaire), "(sans compte)", _NumeroCompteBudgetaire))
                If Not String.IsNullOrEmpty(_LibelleCompteBudgetaire) Then sb.Append(" - ").Append(_LibelleCompteBudgetaire)
                If Not String.IsNullOrEmpty(_SectionAnalytique) Then sb.Append(" / ").Append(_SectionAnalytique)
                Return sb.ToString()
            End Get
        End Property

        Public ReadOnly Property SommeHT As Decimal
            Get
                Return _SommeHT
            End Get
        End Property

        Public ReadOnly Property SommeTva As Decimal
            Get
                Return _SommeTva
            End Get
        End Property

        Public ReadOnly Property SommeTtc As Decimal
            Get
                Return _SommeHT + _SommeTva
            End Get
        End Property

        Public ReadOnly Property NombreArticles As Integer
            Get
                Return _NombreArticles
            End Get
        End Property

#End Region

#Region "Méthodes"

        ''' <summary>
        ''' Ajoute le montant net d'une ligne d'article.
        ''' </summary>
        Public Sub Add(art As BaseArticle)
            ArgumentNullException.ThrowIfNull(art, NameOf(art))
            _SommeHT += art.Net.HT
            _SommeTva += art.Net.Tva
            _NombreArticles += 1
        End Sub

        Friend Shared Function BuildCle(numeroCompteBudgetaire As String, sectionAnalytique As String) As String
            Return If(numeroCompteBudgetaire, String.Empty) & "|" & If(sectionAnalytique, String.Empty)
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Imputations comptables d'un ensemble de lignes d'articles, une entrée par compte budgétaire
    ''' et section analytique des tarifs des lignes.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class BilanImputationComptaDictionary
        Inherits Dictionary(Of String, BilanImputationCompta)

#Region "Constructeurs"

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Imputations des lignes données.
        ''' </summary>
        Public Sub New(queryResult As IEnumerable(Of Article))
            MyBase.New()
            ArgumentNullException.ThrowIfNull(queryResult, NameOf(queryResult))
            For Each art As Article In queryResult
                AddArticle(art)
            Next
        End Sub

        ''' <summary>
        ''' Imputations des lignes actives des factures données.
        ''' </summary>
        Public Sub New(queryResult As IEnumerable(Of Facture))
            MyBase.New()
            ArgumentNullException.ThrowIfNull(queryResult, NameOf(queryResult))
            For Each fact As Facture In queryResult
                If fact Is Nothing OrElse fact.Articles Is Nothing Then Continue For
                For Each art As Article In fact.Articles.ActiveItems
                    AddArticle(art)
                Next
            Next
        End Sub

        Private Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

#End Region

#Region "Méthodes"

        ''' <summary>
        ''' Ajoute une ligne à l'imputation de son tarif (créée au besoin). Une ligne sans tarif est
        ''' imputée sans compte.
        ''' </summary>
        Public Sub AddArticle(art As BaseArticle)
            ArgumentNullException.ThrowIfNull(art, NameOf(art))
            Dim tarif As TarifArticle = art.TarifArticle
            Dim numCompte As String = If(tarif Is Nothing, String.Empty, tarif.NumeroCompteBudgetaire)
            Dim libCompte As String = If(tarif Is Nothing, String.Empty, tarif.LibelleCompteBudgetaire)
            Dim section As String = If(tarif Is Nothing, String.Empty, tarif.NumeroCompteAnalytique)
            Dim cle As String = BilanImputationCompta.BuildCle(numCompte, section)

            Dim imp As BilanImputationCompta = Nothing
            If Not TryGetValue(cle, imp) Then
                imp = New BilanImputationCompta(numCompte, libCompte, section)
                Add(cle, imp)
            End If
            imp.Add(art)
        End Sub

#End Region

    End Class

End Namespace
