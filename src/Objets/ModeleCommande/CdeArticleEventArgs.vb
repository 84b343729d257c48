' Event data that carries an order line (CdeArticle) and keeps its own copy of it.
Option Strict On
Option Explicit On
Option Infer Off

Namespace Objets.ModeleCommande
Public NotInheritable Class CdeArticleEventArgs
    Inherits EventArgs

#Region "Champs"
    Private _Article As CdeArticle
#End Region

#Region "Constructeur(s)"
    Public Sub New(ByVal art As CdeArticle)
        MyBase.New()

        If art Is Nothing Then Throw New ArgumentNullException(NameOf(art))
        ' Stores art.Copy() rather than art, so later changes to the caller's line do not reach
        ' handlers.
        _Article = art.Copy()
    End Sub
#End Region

#Region "Propriétés"
    Public ReadOnly Property Article As CdeArticle
        Get
            Return _Article
        End Get
    End Property
#End Region
End Class
End Namespace
