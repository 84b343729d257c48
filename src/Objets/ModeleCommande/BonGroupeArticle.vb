' Holds one titled group of an order form, identified by its rank within the bon, with flags for
' price and article totals and a dictionary of its articles. Its values come from XML attribute
' strings. The rank is parsed with the invariant culture, so a missing or non-numeric rang throws.
Imports GallaTor.Extensions

Namespace Objets.ModeleCommande
Public NotInheritable Class BonGroupeArticle
    Private _BonUniqueId As String
    Private _Rang As Integer
    Private _Titre As String
    Private _AvecTotalPrix As Boolean
    Private _AvecTotalArticles As Boolean
    ''' <summary>
    ''' Articles are added after construction by BaseGroupeBons and kept ordered by article rank.
    ''' </summary>
    Private _Articles As New BonArticleDictionary

    Public Sub New(ByVal bonUniqueId As String, ByVal rang As String, ByVal titre As String, ByVal avecTotalPrix As String, ByVal avecTotalArticles As String)
        _BonUniqueId = bonUniqueId
        _Rang = Integer.Parse(rang, Globalization.CultureInfo.InvariantCulture)
        _Titre = titre
        _AvecTotalPrix = CBool(avecTotalPrix)
        _AvecTotalArticles = CBool(avecTotalArticles)
    End Sub

    Public ReadOnly Property BonUniqueId() As String
        Get
            Return (_BonUniqueId)
        End Get
    End Property

    Public ReadOnly Property Rang() As Integer
        Get
            Return (_Rang)
        End Get
    End Property

    Public ReadOnly Property Titre() As String
        Get
            Return (_Titre)
        End Get
    End Property

    Public ReadOnly Property AvecTotalPrix() As Boolean
        Get
            Return (_AvecTotalPrix)
        End Get
    End Property

    Public ReadOnly Property AvecTotalArticles() As Boolean
        Get
            Return (_AvecTotalArticles)
        End Get
    End Property

    Public ReadOnly Property Articles() As BonArticleDictionary
        Get
            Return (_Articles)
        End Get
    End Property

    ''' <summary>
    ''' Counts the articles whose AvecDetail is True, in rank order. For example, three articles of
    ''' which two have detail give 2, and an empty group gives 0.
    ''' </summary>
    Public ReadOnly Property NombreArticlesAvecDetail() As Integer
        Get
            If Articles Is Nothing Then
                Return (0)
            End If
            Dim nbreArticles As Integer
            For Each article In Articles.Values
                If article.AvecDetail Then
                    nbreArticles += 1
                End If
            Next
            Return (nbreArticles)
        End Get
    End Property
End Class
End Namespace
