Option Strict On
Option Explicit On
Option Infer Off

Imports GallaTor.Objets.Core

Imports System.Runtime.Serialization

Namespace Objets

    ''' <summary>
    ''' Keyed by counting mode code, so each mode appears at most once. The dictionary listens to
    ''' every line's Changed and relays it as CotisationArticleUpdated with the Update action.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class CotisationArticleDictionary : Inherits Dictionary(Of String, CotisationArticle)

#Region " Evènements "

        Public Event CotisationArticleUpdated As EventHandler(Of CotisationArticleUpdatedEventArgs)
        Private Sub OnCotisationArticleUpdated(ByVal e As CotisationArticleUpdatedEventArgs)
            RaiseEvent CotisationArticleUpdated(Me, e)
        End Sub
        Private Sub HandleOnChanged(ByVal sender As Object, ByVal e As EventArgs)
            ' The sender is a CotisationArticle, since this handler is attached only to values of
            ' this dictionary.
            Me.OnCotisationArticleUpdated(New CotisationArticleUpdatedEventArgs(DirectCast(sender, CotisationArticle), ActionRealiseSurObjet.Update))
        End Sub

#End Region

#Region " Constructeurs "

        ''' <summary>
        ''' Constructeur par défaut, en ajoutant ensuite les articles, il faut créer un couple de valeur String=clé par article 
        ''' ou utiliser la méthode <see cref="Add(String, CotisationArticle)"/>. Ceci afin de garantir l'unicité des codes.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Keys are taken from CodeModeDecompte, so two items with the same mode make Add throw
        ''' ArgumentException.
        ''' </summary>
        Public Sub New(ByVal queryResult As IEnumerable(Of CotisationArticle))
            ArgumentNullException.ThrowIfNull(queryResult)
            For Each item As CotisationArticle In queryResult
                Me.Add(item.CodeModeDecompte, item)
            Next
        End Sub

        ''' <summary>
        ''' This hides only the base Add. A call through a Dictionary-typed reference, the indexer
        ''' setter or other base members bypasses the subscription.
        ''' </summary>
        Public Overloads Sub Add(ByVal codeModeDecompte As String, ByVal cotisArticle As CotisationArticle)
            ArgumentNullException.ThrowIfNull(cotisArticle)
            ' A Nothing or duplicate key makes the base Add throw.
            MyBase.Add((codeModeDecompte), cotisArticle)
            ' On s'abonne à l'event pour lever son dictionnaire lorsque un article notifie un changement dans sa sélection :
            AddHandler cotisArticle.Changed, AddressOf HandleOnChanged
        End Sub

        Public Overloads Sub Remove(ByVal key As String)
            ' On se désabonne à l'event pour alléger la mémoire :
            Dim article As CotisationArticle = Nothing
            If MyBase.TryGetValue(key, article) Then
                RemoveHandler article.Changed, AddressOf HandleOnChanged
            End If
            MyBase.Remove(key)
        End Sub

#End Region

#Region " Sérialisation / Désérialisation "

        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        <System.Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

        ''' <summary>
        ''' Each call adds one more handler per line, so calling it on lines already subscribed
        ''' doubles their notifications.
        ''' </summary>
        Friend Sub ReconnectEvents()
            ' On s'abonne à l'event pour lever son dictionnaire lorsque un article notifie un changement dans sa sélection :
            For Each item As CotisationArticle In Me.Values
                AddHandler item.Changed, AddressOf HandleOnChanged
            Next
        End Sub

#End Region

#Region " Tools : "

        ''' <summary>
        '''  Retourne une liste d'articles sans les sous-articles, l'article parent contient sa liste de sous-articles
        ''' </summary>
        Public ReadOnly Property Articles As CotisationArticleCollection
            Get
                ' A new collection is built on each read. A parent is replaced by its sub-articles
                ' and is not itself included, so a parent with an empty sub-article collection
                ' contributes nothing.
                Dim result As CotisationArticleCollection = CotisationArticleCollection.NewInstance
                For Each item As CotisationArticle In Me.Values
                    If item.HasSousArticles Then
                        For Each stItem As CotisationArticle In item.SousArticles
                            result.Add(stItem)
                        Next
                    Else
                        result.Add(item)
                    End If
                Next
                Return result
            End Get
        End Property

#End Region

#Region " Objet résultat : "

        ''' <summary>
        ''' Retourne les totaux des cotisations sélectionnées.
        ''' </summary>
        Public ReadOnly Property BilanCvo As ITotauxCvo
            Get
                ' Built afresh on each read from the flattened list, so selection is checked on
                ' the sub-articles rather than on their parent.
                Dim result As New TotalCvo
                For Each item As CotisationArticle In Me.Articles
                    If item.Selectionne Then
                        ' On ajoute le total hors taxe pour calculer le montant par animal :
                        result.AddCvo(item, False)
                    End If
                Next
                Return result
            End Get
        End Property

#End Region

#Region " Capacité à mettre à jour si existe les articles de la collection "

        ' Mise à jour de la date de la pièce à laquelle les articles sont rattachés, s'il y en a :
        Friend Sub UpdateDatePiece(ByVal dt As DateOnly)
            ' Only top-level lines are visited, and SetParentElements passes the change on to
            ' sub-articles. The piece type is kept as it is.
            For Each [art] As CotisationArticle In Me.Values
                [art].SetParentElements(dt, [art].TypePiece)
            Next
        End Sub

        Friend Sub UpdateTypePiece(ByVal t As String)
            ' Same as UpdateDatePiece, with the piece date kept as it is.
            For Each [art] As CotisationArticle In Me.Values
                [art].SetParentElements([art].DatePiece, t)
            Next
        End Sub

#End Region

    End Class

#Region " EventArgs "

    <System.Diagnostics.DebuggerStepThrough()>
    Public NotInheritable Class CotisationArticleUpdatedEventArgs : Inherits EventArgs

        Private _CurrentCotisationArticle As CotisationArticle
        Private _Action As ActionRealiseSurObjet

        Public Sub New(ByVal current As CotisationArticle,
                       ByVal action As ActionRealiseSurObjet)

            Me._CurrentCotisationArticle = current
            Me._Action = action

        End Sub

        Public ReadOnly Property CurrentCotisationArticle As CotisationArticle
            Get
                Return Me._CurrentCotisationArticle
            End Get
        End Property

        Public ReadOnly Property Action As ActionRealiseSurObjet
            Get
                Return Me._Action
            End Get
        End Property

    End Class

#End Region

End Namespace
