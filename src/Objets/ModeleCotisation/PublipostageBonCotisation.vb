' Lets bon de cotisation models produce mailings (publipostages) for a facture, holding one
' mailing at a time. Each public Load method checks that the facture suits the mailing kind, drops
' the current mailing, asks an overridable hook for the mailing's type and, if one is given,
' instantiates it for the facture's year through InternalLoadPublipostage. The base hooks all
' return Nothing, so a derived bon must override the ones it supports; otherwise the user gets a
' critical message and nothing is loaded. Adding elements, printing and re-editing then act on
' that held mailing, and its events drive how mass, relance and réponse data are selected.
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.Core
Imports Lordaren.InterServices.Objets

Namespace Objets.ModeleCotisation

    Public MustInherit Class PublipostageBonCotisation
        Inherits BonCotisation
        Implements ICotisationPublipostage

#Region "Attributs"

        ''' <summary>
        ''' Declared WithEvents: each assignment rewires the Handles methods below to the new
        ''' mailing, and setting it to Nothing detaches them, so only the current mailing's events
        ''' reach this bon.
        ''' </summary>
        Private WithEvents _Publipostage As IBasePublipostage

#End Region

#Region "Constructeurs"

        Protected Sub New(ByVal orga As Organisme, ByVal minAnnee As GallaTor.Objets.References.Annee, ByVal maxAnnee As GallaTor.Objets.References.Annee, ByVal espece As String, sousTypeCotis As String, ByVal uniqueId As String)
            MyBase.New(orga, minAnnee, maxAnnee, espece, sousTypeCotis, uniqueId)
        End Sub

        Protected Sub New(ByVal bon As BonCotisation)
            MyBase.New(bon)
        End Sub

#End Region

#Region "Propriétés"

        Public ReadOnly Property Publipostage As IBasePublipostage
            Get
                Return _Publipostage
            End Get
        End Property

#End Region

#Region "Méthodes"

        ''' <summary>
        ''' A facture of the wrong kind returns before ResetPublipostage, so the previous mailing
        ''' stays loaded; a missing type or a failed creation returns after it, leaving no mailing
        ''' at all.
        ''' </summary>
        Public Sub LoadPublipostageAvisPrelevement(fact As Facture)
            If fact Is Nothing Then Throw New ArgumentNullException(NameOf(fact))

            If Not fact.EstPrelevement Then
                GallaTor.UI.Core.UserMessage.MessageCritical("Edition non cohérente avec le type de facture",
                                                "Un publipostage de type <Avis de prélèvement> ne peut être chargé que pour une cotisation de type <Prélèvement> !")
                Return
            End If

            ResetPublipostage()
            Dim pType As Type = LoadAvisPrelevement(fact)
            If pType Is Nothing Then
                GallaTor.UI.Core.UserMessage.MessageCritical("Aucun modèle de publipostage n'est défini !",
                                             "Pour ce modèle de bon de cotisation, aucun modèle de publipostage de type <Avis de prélèvement> n'est défini !")
                Return
            End If

            InternalLoadPublipostage(pType, fact.Annee)
        End Sub

        Public Sub LoadPublipostageRecu(fact As Facture)
            If fact Is Nothing Then Throw New ArgumentNullException(NameOf(fact))

            If Not fact.EstRecu Then
                GallaTor.UI.Core.UserMessage.MessageCritical("Edition non cohérente avec le type de facture",
                                                "Un publipostage de type <Reçu> ne peut être chargé que pour une cotisation de type <Reçu> !")
                Return
            End If

            ResetPublipostage()
            Dim pType As Type = LoadRecu(fact)
            If pType Is Nothing Then
                GallaTor.UI.Core.UserMessage.MessageCritical("Aucun modèle de publipostage n'est défini !",
                                             "Pour ce modèle de bon de cotisation, aucun modèle de publipostage de type <Reçu> n'est défini !")
                Return
            End If

            InternalLoadPublipostage(pType, fact.Annee)
        End Sub

        ''' <summary>
        ''' The only loader with no check on the facture's kind; any non-Nothing facture goes on to
        ''' the hook.
        ''' </summary>
        Public Sub LoadPublipostageRenvoiCheque(fact As Facture)
            If fact Is Nothing Then Throw New ArgumentNullException(NameOf(fact))

            ResetPublipostage()
            Dim pType As Type = LoadRenvoiCheque(fact)
            If pType Is Nothing Then
                GallaTor.UI.Core.UserMessage.MessageCritical("Aucun modèle de publipostage n'est défini !",
                                             "Pour ce modèle de bon de cotisation, aucun modèle de publipostage de type <Lettre de renvoi de chèque> n'est défini !")
                Return
            End If

            InternalLoadPublipostage(pType, fact.Annee)
        End Sub

        Public Sub LoadPublipostageDetailTitre(fact As Facture)
            If fact Is Nothing Then Throw New ArgumentNullException(NameOf(fact))

            ' Requires a facture for which HasTitre is True; otherwise the message is shown and
            ' the current mailing is kept.
            If Not fact.HasTitre Then
                GallaTor.UI.Core.UserMessage.MessageCritical("Edition non cohérente avec le type de facture",
                                                "Un publipostage de type <Titre détaillé> ne peut être chargé que pour une cotisation n'ayant pas de référence de titre !")
                Return
            End If

            ResetPublipostage()
            Dim pType As Type = LoadDetailTitre(fact)
            If pType Is Nothing Then
                GallaTor.UI.Core.UserMessage.MessageCritical("Aucun modèle de publipostage n'est défini !",
                                             "Pour ce modèle de bon de cotisation, aucun modèle de publipostage de type <Titre détaillé> n'est défini !")
                Return
            End If

            InternalLoadPublipostage(pType, fact.Annee)
        End Sub

        Public Sub LoadPublipostageLettreAbandonCvo(fact As Facture)
            If fact Is Nothing Then Throw New ArgumentNullException(NameOf(fact))

            ' Refused only when all three hold: campaign 2010 or earlier, no C.V.O left, and no
            ' title dated 2009. Example: campaign 2010 without C.V.O and a 2009 title passes. Any
            ' campaign after 2010 always passes.
            If fact.Campagne <= 2010 AndAlso Not fact.HasCvo AndAlso Not (fact.HasTitre And fact.AnneeTitre = 2009) Then
                GallaTor.UI.Core.UserMessage.MessageCritical("Edition non cohérente avec le type de facture",
                                                    "Un publipostage de type <Lettre d'abandon C.V.O> ne peut être chargé que pour une cotisation ayant encore de la C.V.O !")
                Return
            End If

            ResetPublipostage()
            Dim pType As Type = LoadLettreAbandonCvo(fact)
            If pType Is Nothing Then
                GallaTor.UI.Core.UserMessage.MessageCritical("Aucun modèle de publipostage n'est défini !",
                                             "Pour ce modèle de bon de cotisation, aucun modèle de publipostage de type <Lettre d'abandon C.V.O>n'est défini !")
                Return
            End If

            InternalLoadPublipostage(pType, fact.Annee)
        End Sub

        ''' <summary>
        ''' After a reset, AjouterElement, Print and Reedition do nothing, and the Internal item
        ''' properties return Nothing.
        ''' </summary>
        Public Sub ResetPublipostage()
            _Publipostage = Nothing
        End Sub

        ''' <summary>
        ''' A Nothing cotisation or the absence of a mailing is ignored silently; a loaded mailing
        ''' that does not implement IEditionPonctuelle(Of Cotisation) makes DirectCast throw
        ''' InvalidCastException.
        ''' </summary>
        Public Sub AjouterElement(cotis As Cotisation) Implements ICotisationPublipostage.AjouterElement
            If cotis IsNot Nothing AndAlso _Publipostage IsNot Nothing Then
                DirectCast(_Publipostage, IEditionPonctuelle(Of Cotisation)).AjouterElement(cotis)
            End If
        End Sub

        ''' <summary>
        ''' Same contract as the Cotisation overload, with the mailing cast to IEditionPonctuelle(Of
        ''' Facture) instead.
        ''' </summary>
        Public Sub AjouterElement(fact As Facture)
            If fact IsNot Nothing AndAlso _Publipostage IsNot Nothing Then
                DirectCast(_Publipostage, IEditionPonctuelle(Of Facture)).AjouterElement(fact)
            End If
        End Sub

        Public Sub Print()
            Print(Nothing)
        End Sub

        ''' <summary>
        ''' The null-conditional call makes this a no-op when no mailing is loaded.
        ''' </summary>
        Public Sub Print(ePrinter As GallaTor.UI.Core.ChoosePrinterEventArgs)
            _Publipostage?.Print(True, True, ePrinter)
        End Sub

        ''' <summary>
        ''' The argument is checked only when a mailing is loaded, so Nothing passes silently when
        ''' none is.
        ''' </summary>
        Public Sub Reedition(edit As BaseEditHistoView)
            If _Publipostage IsNot Nothing Then
                If edit Is Nothing Then Throw New ArgumentNullException("edit")
                _Publipostage.Reedition(edit)
            End If
        End Sub

        ''' <summary>
        ''' These three properties expose the mailing's untyped collections to derived bons and
        ''' return Nothing when no mailing is loaded.
        ''' </summary>
        Protected ReadOnly Property InternalUntypedItems As IEntityCollection
            Get
                Return _Publipostage?.UntypedItems
            End Get
        End Property

        Protected ReadOnly Property InternalAttenteReponseItems As IEntityCollection
            Get
                Return _Publipostage?.UntypedAttenteReponseItems
            End Get
        End Property

        Protected ReadOnly Property InternalRelanceItems As IEntityCollection
            Get
                Return _Publipostage?.UntypdedRelanceItems
            End Get
        End Property

        ''' <summary>
        ''' The base hooks validate the facture and return Nothing, meaning this bon has no mailing
        ''' model of that kind; an override returns the mailing type, which InternalLoadPublipostage
        ''' builds with the facture's year.
        ''' </summary>
        Protected Overridable Function LoadRecu(fact As Facture) As Type
            If fact Is Nothing Then Throw New ArgumentNullException(NameOf(fact))
            Return Nothing
        End Function

        Protected Overridable Function LoadAvisPrelevement(fact As Facture) As Type
            If fact Is Nothing Then Throw New ArgumentNullException(NameOf(fact))
            Return Nothing
        End Function

        Protected Overridable Function LoadRenvoiCheque(fact As Facture) As Type
            If fact Is Nothing Then Throw New ArgumentNullException(NameOf(fact))
            Return Nothing
        End Function

        Protected Overridable Function LoadDetailTitre(fact As Facture) As Type
            If fact Is Nothing Then Throw New ArgumentNullException(NameOf(fact))
            Return Nothing
        End Function

        Protected Overridable Function LoadLettreAbandonCvo(fact As Facture) As Type
            If fact Is Nothing Then Throw New ArgumentNullException(NameOf(fact))
            Return Nothing
        End Function

        ''' <summary>
        ''' Builds the type through the CreateInstance extension, passing the year; a result that is
        ''' not an IBasePublipostage makes DirectCast throw, while Nothing shows a message and
        ''' leaves no mailing.
        ''' </summary>
        Private Sub InternalLoadPublipostage(modeleType As Type, ByVal an As GallaTor.Objets.References.Annee)
            If modeleType Is Nothing Then Throw New ArgumentNullException("modeleType")

            _Publipostage = DirectCast(modeleType.CreateInstance(an), IBasePublipostage)

            If _Publipostage Is Nothing Then
                GallaTor.UI.Core.UserMessage.MessageCritical("Erreur d'initialisation du publipostage !",
                                             "Le publipostage n'a pas pû être correctement initialisé, l'édition est par conséquent annulée.")
            End If
        End Sub

        ''' <summary>
        ''' Mass-edit data arrives fully selected, whereas relance and réponse data, handled below,
        ''' arrive with nothing selected.
        ''' </summary>
        Private Sub _Publipostage_EditMasseLoaded(sender As Object, e As EventArgs) Handles _Publipostage.EditMasseLoaded
            _Publipostage.SelectAll()
        End Sub

        ''' <summary>
        ''' The No*Data handlers only inform the user; they leave the mailing and its selection
        ''' unchanged.
        ''' </summary>
        Private Sub Publipostage_NoMasseData(sender As Object, e As EventArgs) Handles _Publipostage.NoMasseData
            GallaTor.UI.Core.UserMessage.MessageInformation("Aucune édition de masse à faire",
                                    "Pour ce publipostage, la recherche n'a pas permis de trouver d'autres éléments à éditer en masse.")
        End Sub

        Private Sub Publipostage_RelanceDataLoaded(sender As Object, e As EventArgs) Handles _Publipostage.RelanceDataLoaded
            _Publipostage.SelectNone()
        End Sub

        Private Sub Publipostage_NoRelanceData(sender As Object, e As EventArgs) Handles _Publipostage.NoRelanceData
            GallaTor.UI.Core.UserMessage.MessageInformation("Aucune édition de relance à faire",
                    "Pour ce publipostage, la recherche n'a pas permis de trouver d'autres édition à relancer.")
        End Sub

        Private Sub Publipostage_ReponseDataLoaded(sender As Object, e As EventArgs) Handles _Publipostage.ReponseDataLoaded
            _Publipostage.SelectNone()
        End Sub

        Private Sub Publipostage_NoReponseData(sender As Object, e As EventArgs) Handles _Publipostage.NoReponseData
            GallaTor.UI.Core.UserMessage.MessageInformation("Aucune validation à faire",
                    "Pour ce publipostage, la recherche n'a pas permis de trouver d'autres éléments en attente pour lesquels la validation de la réponse est à effectuer.")
        End Sub

#End Region

    End Class

End Namespace
