' Base for document groups on AdhesionPrelAuto entities: it fixes standard tracking, always allows
' history, and builds the initial history record with one unanswered follow-up and no linked
' object.
Option Explicit On
Option Strict On
Option Infer Off

Imports Lordaren.Facturation.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References

Namespace Editions.GroupeDocuments
''' <summary>
''' Classe de base pour les groupes de documents d'adhésion pré autrisée
''' </summary>
Public MustInherit Class GrpBaseAdhesionPrelAuto
	Inherits FacturationBaseGroupeDocument(Of AdhesionPrelAuto)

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

	Protected NotOverridable Overrides Function CreateEditionInitiale(entity As AdhesionPrelAuto, modeEdition As ModeEdition, suiviReponse As Boolean) As IEditHisto
		ArgumentNullException.ThrowIfNull(entity)

		Dim suivi As New EditHistoSuiviFact
		Dim edit As New EditHistoFact

		With suivi
			' CodeEditHisto -1 and Rang 0 mark a follow-up not yet tied to a stored history; the
			' base CreateEditionRelance later answers this last follow-up with RE and appends Rang
			' 1, then 2, and so on.
			.CodeEditHisto = -1
			.CodeReponse = String.Empty
			.DateHeureEdition = Date.Now
			.DateReponse = Date.MinValue
			.Rang = 0
			.SuiviReponse = suiviReponse
		End With

		With edit
			.CodeModele = CodeModele
			.Annee = Annee
			.Tiers = entity.Tiers
			.TypeEdition = modeEdition
			.ExternalLink = New EditLinkedObjectFact(0, LinkedObject.NoLink)
			.CodeOrganisme = CodeOrganisme
		End With

		edit.AddSuivi(suivi)

		Return edit
	End Function
End Class
End Namespace
