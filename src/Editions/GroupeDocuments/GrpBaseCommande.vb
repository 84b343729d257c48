' Base for document groups on orders: standard tracking, history always allowed, and an initial
' history record linked to the order through its IdCommande, with a single unanswered follow-up.
Option Explicit On
Option Strict On
Option Infer Off

Imports Lordaren.Facturation.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References

Namespace Editions.GroupeDocuments
''' <summary>
''' Classe de base pour les groupes de documents sur les commandes.
''' </summary>
Public MustInherit Class GrpBaseCommande
	Inherits FacturationBaseGroupeDocument(Of Commande)

	''' <summary>
	''' Constructeur de la classe.
	''' </summary>
	Protected Sub New(annee As Annee)
		MyBase.New(annee, SuiviBehaviour.Standard)
	End Sub

	Protected Overrides ReadOnly Property CanHistoriseEdition As Boolean
		Get
			Return True
		End Get
	End Property

	Protected NotOverridable Overrides Function CreateEditionInitiale(entity As Commande, modeEdition As ModeEdition, suiviReponse As Boolean) As IEditHisto
		ArgumentNullException.ThrowIfNull(entity)

		Dim suivi As New EditHistoSuiviFact
		Dim edit As New EditHistoFact

		With suivi
			' Rang 0 with CodeEditHisto -1 is the first follow-up before storage; each relance
			' then adds one whose Rang equals the current count of follow-ups.
			.CodeEditHisto = -1
			.CodeReponse = String.Empty
			.DateHeureEdition = Date.Now
			' Date.MinValue and an empty CodeReponse stand for no response yet;
			' CreateEditionRelance in the base class later overwrites them on the last follow-up
			' with the relance date and RE.
			.DateReponse = Date.MinValue
			.Rang = 0
			.SuiviReponse = suiviReponse
		End With

		Dim lienCommande As New EditLinkedObjectFact(entity.IdCommande, LinkedObject.Commande)

		With edit
			.CodeModele = CodeModele
			.Annee = Annee
			.Tiers = entity.Tiers
			.TypeEdition = modeEdition
			.ExternalLink = lienCommande
			.CodeOrganisme = CodeOrganisme
		End With

		edit.AddSuivi(suivi)

		Return edit
	End Function
End Class
End Namespace
