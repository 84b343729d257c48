' Base for order forms that can produce mail-merge documents, holding at most one current
' mail-merge (IBasePublipostage) at a time. Each LoadPublipostage method checks that the invoice
' is of the right kind, clears the current mail-merge, and asks an overridable hook for the model
' type. InternalLoadPublipostage then creates that type with the form's Annee. Elements are added
' afterwards through AjouterElement, and Print or Reedition act on the loaded mail-merge. Events
' raised by the mail-merge preset its selection or inform the user when a search found nothing.
Option Strict On
Option Explicit On
Option Infer Off

Imports GallaTor.Extensions
Imports GallaTor.Objets.Editions
Imports GallaTor.UI.Core

Namespace Objets.ModeleCommande
Public MustInherit Class PublipostageBonCommande
    Inherits BonCommande
    Implements ICommandePublipostage

#Region "Champs"
    ''' <summary>
    ''' WithEvents makes each assignment move the Handles subscriptions to the new object, and
    ''' setting it to Nothing detaches them.
    ''' </summary>
    Private WithEvents _Publipostage As IBasePublipostage
#End Region

#Region "Constructeurs"
    Protected Sub New(ByVal bon As BonCommande)
        MyBase.New(bon)
    End Sub
#End Region

#Region "ICommandePublipostage -> Implémentation"
    Public ReadOnly Property Publipostage As IBasePublipostage Implements ICommandePublipostage.Publipostage
        Get
            Return _Publipostage
        End Get
    End Property
#End Region

#Region "BonCommande -> Propriétés masquées"
    ''' <summary>
    ''' Shadows re-expose the base values so that they can satisfy the ICommandePublipostage
    ''' members.
    ''' </summary>
    Public Shadows ReadOnly Property UniqueId() As String Implements ICommandePublipostage.UniqueId
        Get
            Return MyBase.UniqueId
        End Get
    End Property

    Public Shadows ReadOnly Property OrganismeUniqueId() As String Implements ICommandePublipostage.OrganismeUniqueId
        Get
            Return MyBase.OrganismeUniqueId
        End Get
    End Property
#End Region

#Region "Méthodes d'instance"
    Public Sub LoadPublipostageBonFabricant(ByVal cde As Commande) Implements ICommandePublipostage.LoadPublipostageBonFabricant
        If cde Is Nothing Then Throw New ArgumentNullException(NameOf(cde))
        ' Cleared before asking for a model, so a form without one leaves nothing loaded and later
        ' AjouterElement or Print calls do nothing.
        ResetPublipostage()
        Dim tPubli As Type = LoadBonCommandeFabricant(cde)
        If tPubli Is Nothing Then
            'Le bon de commande ne propose pas le publipostage.
            UserMessage.MessageCritical("Aucun modèle de publipostage n'est défini !", "Pour ce modèle de bon de commande, aucun modèle de publipostage de type <Bon de commande fabricant> n'est défini !")
        Else
            InternalLoadPublipostage(tPubli)
        End If
    End Sub

    Public Sub LoadPublipostageRecu(ByVal fact As Facture)
        If fact Is Nothing Then Throw New ArgumentNullException(NameOf(fact))
        ' This check exits before ResetPublipostage, so an earlier mail-merge stays loaded when
        ' the invoice is not a receipt.
        If Not fact.EstRecu Then
            UserMessage.MessageCritical("Edition non cohérente avec le type de facture", "Un publipostage de type <Reçu> ne peut être chargé que pour une commande de type <Reçu> !")
            Exit Sub
        End If

        ResetPublipostage()
        Dim tPubli As Type = LoadRecu(fact)
        If tPubli Is Nothing Then
            'Le bon de commande ne propose pas le publipostage.
            UserMessage.MessageCritical("Aucun modèle de publipostage n'est défini !", "Pour ce modèle de bon de commande, aucun modèle de publipostage de type <Reçu> n'est défini !")
        Else
            InternalLoadPublipostage(tPubli)
        End If
    End Sub

    Public Sub LoadPublipostageAvisPrelevement(ByVal fact As Facture)
        If fact Is Nothing Then Throw New ArgumentNullException(NameOf(fact))
        ' Same rule as for receipts: a non-direct-debit invoice leaves any earlier mail-merge
        ' loaded.
        If Not fact.EstPrelevement Then
            UserMessage.MessageCritical("Edition non cohérente avec le type de facture", "Un publipostage de type <Avis de prélèvement> ne peut être chargé que pour une commande de type <Prélèvement> !")
            Exit Sub
        End If

        ResetPublipostage()
        Dim tPubli As Type = LoadAvisPrelevement(fact)
        If tPubli Is Nothing Then
            'Le bon de commande ne propose pas le publipostage.
            UserMessage.MessageCritical("Aucun modèle de publipostage n'est défini !", "Pour ce modèle de bon de commande, aucun modèle de publipostage de type <Avis de prélèvement> n'est défini !")
        Else
            InternalLoadPublipostage(tPubli)
        End If
    End Sub

    ''' <summary>
    ''' The only loader with no check on the invoice kind.
    ''' </summary>
    Public Sub LoadPublipostageRenvoiCheque(ByVal fact As Facture)
        If fact Is Nothing Then Throw New ArgumentNullException(NameOf(fact))

        ResetPublipostage()
        Dim tPubli As Type = LoadRenvoiCheque(fact)
        If tPubli Is Nothing Then
            'Le bon de commande ne propose pas le publipostage.
            UserMessage.MessageCritical("Aucun modèle de publipostage n'est défini !", "Pour ce modèle de bon de commande, aucun modèle de publipostage de type <Lettre de renvoi de chèque> n'est défini !")
        Else
            InternalLoadPublipostage(tPubli)
        End If
    End Sub

    Public Sub LoadPublipostageDetailTitre(ByVal fact As Facture)
        If fact Is Nothing Then Throw New ArgumentNullException(NameOf(fact))
        ' Runs only when fact.HasTitre is True; otherwise the user is warned and the current
        ' mail-merge is kept.
        If Not fact.HasTitre Then
            UserMessage.MessageCritical("Edition non cohérente avec le type de facture", "Un publipostage de type <Titre détaillé> ne peut être chargé que pour une commande n'ayant pas de référence de titre !")
            Exit Sub
        End If

        ResetPublipostage()
        Dim tPubli As Type = LoadDetailTitre(fact)
        If tPubli Is Nothing Then
            'Le bon de commande ne propose pas le publipostage.
            UserMessage.MessageCritical("Aucun modèle de publipostage n'est défini !", "Pour ce modèle de bon de commande, aucun modèle de publipostage de type <Titre détaillé> n'est défini !")
        Else
            InternalLoadPublipostage(tPubli)
        End If
    End Sub

    Public Sub LoadPublipostageLettreAbandonCvo(fact As Facture)
        If fact Is Nothing Then Throw New ArgumentNullException(NameOf(fact))
        ' Requires fact.HasCvo; otherwise the user is warned and the current mail-merge is kept.
        If Not fact.HasCvo Then
            UserMessage.MessageCritical("Edition non cohérente avec le type de facture", "Un publipostage de type <Lettre d'abandon C.V.O> ne peut être chargé que pour une commande ayant encore de la C.V.O !")
            Exit Sub
        End If

        ResetPublipostage()
        Dim tPubli As Type = LoadLettreAbandonCvo(fact)
        If tPubli Is Nothing Then
            'Le bon de commande ne propose pas le publipostage.
            UserMessage.MessageCritical("Aucun modèle de publipostage n'est défini !", "Pour ce modèle de bon de commande, aucun modèle de publipostage de type <Lettre d'abandon C.V.O> n'est défini !")
        Else
            InternalLoadPublipostage(tPubli)
        End If
    End Sub

    Public Sub ResetPublipostage()
        _Publipostage = Nothing
    End Sub

    Public Sub AjouterElement(ByVal cde As Commande) Implements ICommandePublipostage.AjouterElement
        If cde Is Nothing OrElse _Publipostage Is Nothing Then Return
        ' The loaded model must implement IEditionPonctuelle(Of Commande), or DirectCast throws
        ' InvalidCastException.
        DirectCast(_Publipostage, IEditionPonctuelle(Of Commande)).AjouterElement(cde)
    End Sub

    Public Sub AjouterElement(ByVal fact As Facture)
        If fact Is Nothing OrElse _Publipostage Is Nothing Then Return
        ' Here the model must implement IEditionPonctuelle(Of Facture) instead.
        DirectCast(_Publipostage, IEditionPonctuelle(Of Facture)).AjouterElement(fact)
    End Sub

    Public Sub Print()
        Print(Nothing)
    End Sub

    Public Sub Print(ByVal ePrinter As GallaTor.UI.Core.ChoosePrinterEventArgs)
        ' Does nothing when no mail-merge is loaded.
        If _Publipostage Is Nothing Then Return

        _Publipostage.Print(True, True, ePrinter)
    End Sub

    Public Sub Reedition(ByVal edit As BaseEditHistoView)
        ' The loaded check comes first, so a Nothing edit with no mail-merge returns quietly
        ' instead of throwing.
        If _Publipostage Is Nothing Then Return

        If edit Is Nothing Then Throw New ArgumentNullException(NameOf(edit))
        _Publipostage.Reedition(edit)
    End Sub
#End Region

#Region "Méthodes protégées"
    ''' <summary>
    ''' These three properties give Nothing when no mail-merge is loaded, through the
    ''' null-conditional operator.
    ''' </summary>
    Protected ReadOnly Property InternalUntypedItems As GallaTor.Objets.Core.IEntityCollection
        Get
            Return _Publipostage?.UntypedItems
        End Get
    End Property

    Protected ReadOnly Property InternalAttenteReponseItems As GallaTor.Objets.Core.IEntityCollection
        Get
            Return _Publipostage?.UntypedAttenteReponseItems
        End Get
    End Property

    Protected ReadOnly Property InternalRelanceItems As GallaTor.Objets.Core.IEntityCollection
        Get
            Return _Publipostage?.UntypdedRelanceItems
        End Get
    End Property

    ''' <summary>
    ''' Default hooks return Nothing, which makes the matching loader report that no model exists.
    ''' Subclasses override them to return a type that InternalLoadPublipostage can build.
    ''' </summary>
    Protected Overridable Function LoadBonCommandeFabricant(ByVal cde As Commande) As Type
        If cde Is Nothing Then Throw New ArgumentNullException(NameOf(cde))
        Return Nothing
    End Function

    Protected Overridable Function LoadRecu(ByVal fact As Facture) As Type
        If fact Is Nothing Then Throw New ArgumentNullException(NameOf(fact))
        Return Nothing
    End Function

    Protected Overridable Function LoadAvisPrelevement(ByVal fact As Facture) As Type
        If fact Is Nothing Then Throw New ArgumentNullException(NameOf(fact))
        Return Nothing
    End Function

    Protected Overridable Function LoadRenvoiCheque(ByVal fact As Facture) As Type
        If fact Is Nothing Then Throw New ArgumentNullException(NameOf(fact))
        Return Nothing
    End Function

    Protected Overridable Function LoadDetailTitre(ByVal fact As Facture) As Type
        If fact Is Nothing Then Throw New ArgumentNullException(NameOf(fact))
        Return Nothing
    End Function

    Protected Overridable Function LoadLettreAbandonCvo(ByVal fact As Facture) As Type
        If fact Is Nothing Then Throw New ArgumentNullException(NameOf(fact))
        Return Nothing
    End Function

    Private Sub InternalLoadPublipostage(ByVal modeleType As Type)
        If modeleType Is Nothing Then Throw New ArgumentNullException(NameOf(modeleType))
        ' The form's Annee is passed as the construction argument. A type that is not an
        ' IBasePublipostage makes DirectCast throw, while a Nothing result leads to the message
        ' below.
        _Publipostage = DirectCast(modeleType.CreateInstance(Annee), IBasePublipostage)
        If _Publipostage Is Nothing Then
            'Le bon de commande ne propose pas le publipostage.
            UserMessage.MessageCritical("Erreur d'initialisation du publipostage !", "Le publipostage n'a pas pû être correctement initialisé, l'édition est par conséquent annulée.")
        End If
    End Sub

    ''' <summary>
    ''' Mass-edit data starts fully selected, whereas reminder and response data start with nothing
    ''' selected.
    ''' </summary>
    Private Sub _Publipostage_EditMasseLoaded(ByVal sender As Object, ByVal e As EventArgs) Handles _Publipostage.EditMasseLoaded
        _Publipostage.SelectAll()
    End Sub

    Private Sub Publipostage_NoMasseData(ByVal sender As Object, ByVal e As EventArgs) Handles _Publipostage.NoMasseData
        UserMessage.MessageInformation("Aucune édition de masse à faire", "Pour ce publipostage, la recherche n'a pas permis de trouver d'autres éléments à éditer en masse.")
    End Sub

    Private Sub Publipostage_RelanceDataLoaded(ByVal sender As Object, ByVal e As EventArgs) Handles _Publipostage.RelanceDataLoaded
        _Publipostage.SelectNone()
    End Sub

    Private Sub Publipostage_NoRelanceData(ByVal sender As Object, ByVal e As EventArgs) Handles _Publipostage.NoRelanceData
        UserMessage.MessageInformation("Aucune édition de relance à faire", "Pour ce publipostage, la recherche n'a pas permis de trouver d'autres édition à relancer.")
    End Sub

    Private Sub Publipostage_ReponseDataLoaded(ByVal sender As Object, ByVal e As EventArgs) Handles _Publipostage.ReponseDataLoaded
        _Publipostage.SelectNone()
    End Sub

    Private Sub Publipostage_NoReponseData(ByVal sender As Object, ByVal e As EventArgs) Handles _Publipostage.NoReponseData
        UserMessage.MessageInformation("Aucune validation à faire", "Pour ce publipostage, la recherche n'a pas permis de trouver d'autres éléments en attente pour lesquels la validation de la réponse est à effectuer.")
    End Sub
#End Region
End Class
End Namespace
