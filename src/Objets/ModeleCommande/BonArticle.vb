' Holds one article line of an order-form group, built from XML attribute strings and left
' unchanged afterwards. Both ranks are parsed with the invariant culture, so a missing or
' non-numeric rank throws at construction. RangControleSuffix turns the group and article ranks
' into a text suffix, and BuildControleSuffixe gives the same result to other code in the
' assembly.
Imports GallaTor.Extensions

Namespace Objets.ModeleCommande
Public NotInheritable Class BonArticle
    ''' <summary>
    ''' Used by BonArticleDictionary in its duplicate-rank message.
    ''' </summary>
    Private _BonUniqueId As String
    Private _RangGroupe As Integer
    Private _Rang As Integer
    Private _ReadOnly As Boolean
    Private _CodeCategorieArticle As String
    Private _CodeReferenceArticle As String
    Private _AvecDetail As Boolean

    ''' <summary>
    ''' Every argument is a raw attribute string; rangGroupe and rang must be integers written in
    ''' invariant format.
    ''' </summary>
    Public Sub New(ByVal bonUniqueId As String, ByVal rangGroupe As String, ByVal rang As String, ByVal codeCategorieArticle As String, ByVal codeReferenceArticle As String, ByVal [readOnly] As String, ByVal avecDetail As String)
        _BonUniqueId = bonUniqueId
        _RangGroupe = Integer.Parse(rangGroupe, Globalization.CultureInfo.InvariantCulture)
        _Rang = Integer.Parse(rang, Globalization.CultureInfo.InvariantCulture)
        _CodeCategorieArticle = codeCategorieArticle
        _CodeReferenceArticle = codeReferenceArticle
        _ReadOnly = CBool([readOnly])
        _AvecDetail = CBool(avecDetail)
    End Sub

    Public ReadOnly Property BonUniqueId() As String
        Get
            Return (_BonUniqueId)
        End Get
    End Property

    Public ReadOnly Property RangGroupe() As Integer
        Get
            Return (_RangGroupe)
        End Get
    End Property

    Public ReadOnly Property Rang() As Integer
        Get
            Return (_Rang)
        End Get
    End Property

    Public ReadOnly Property [ReadOnly]() As Boolean
        Get
            Return (_ReadOnly)
        End Get
    End Property

    Public ReadOnly Property CodeCategorieArticle() As String
        Get
            Return (_CodeCategorieArticle)
        End Get
    End Property

    Public ReadOnly Property CodeReferenceArticle() As String
        Get
            Return (_CodeReferenceArticle)
        End Get
    End Property

    Public ReadOnly Property AvecDetail() As Boolean
        Get
            Return (_AvecDetail)
        End Get
    End Property

    ''' <summary>
    ''' Group rank 2 and article rank 5 give "_2x5". The suffix is unique within a bon because the
    ''' two dictionaries reject duplicate ranks.
    ''' </summary>
    Public ReadOnly Property RangControleSuffix() As String
        Get
            Return (BuildControleSuffixe(RangGroupe, [Rang]))
        End Get
    End Property

    ''' <summary>
    ''' Being Friend and Shared, it lets code in the assembly build the same suffix from ranks
    ''' alone, without a BonArticle.
    ''' </summary>
    Friend Shared Function BuildControleSuffixe(ByVal rangGroupe As Integer, ByVal rangArticle As Integer) As String
        Return ("_{0}x{1}".ToFormatInvariant(rangGroupe, rangArticle))
    End Function
End Class
End Namespace
