' Base for billing mailings driven by a single document group, which it passes to the Office
' interop base and keeps as the source of years, organisation code and document type. Capability
' flags are computed once in the constructor by probing interfaces and then read through sealed
' properties. The year comes from the group and, with the model code, drives the searches for
' unanswered editions and invoices to chase, each of which wraps the load in an hourglass and
' status text.
Option Explicit On
Option Strict On
Option Infer Off

Imports GallaTor.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.UI.Core

Namespace Editions.Publipostages
''' <summary>
''' Classe de base pour les publipostages mono groupe.
''' </summary>
''' <typeparam name="TEntity">Type de l'objet d'édition.</typeparam>
Public MustInherit Class FacturationBaseMonoGroupPublipostage(Of TEntity As DataEntity)
	Inherits BaseOfficeInteropMonoGroupPublipostage(Of TEntity)
	Implements IFacturationCapaciteEdition

	''' <summary>
	''' Groupe de documents unique.
	''' </summary>
	Private ReadOnly _UniqueGroup As GroupeDocuments.FacturationBaseGroupeDocument(Of TEntity)

	''' <summary>
	''' Année de référence.
	''' </summary>
	Private ReadOnly _Annee As Annee

	''' <summary>
	''' Delegates to the group, so the mailing's years always match the group's overriding
	''' implementation.
	''' </summary>
	Public ReadOnly Property Annees As AnneeCollection Implements IFacturationCapaciteEdition.Annees
		Get
			Return _UniqueGroup.Annees
		End Get
	End Property

	Public ReadOnly Property CodeOrganisme As String Implements IFacturationCapaciteEdition.CodeOrganisme
		Get
			Return _UniqueGroup.CodeOrganisme
		End Get
	End Property

	Public ReadOnly Property TypeDocument As TypeDocEdit Implements IFacturationCapaciteEdition.TypeDocument
		Get
			Return _UniqueGroup.TypeDocument
		End Get
	End Property

	Protected Sub New(uniqueGroup As GroupeDocuments.FacturationBaseGroupeDocument(Of TEntity), ByVal editMasseInterface As Type)
		' Visual Basic requires MyBase.New first, so the null check on uniqueGroup can only follow
		' the base constructor call.
		MyBase.New(uniqueGroup)
		ArgumentNullException.ThrowIfNull(uniqueGroup)

		_UniqueGroup = uniqueGroup
		' The year is copied from the group, whose own year field is read-only, so both report the
		' same year; the capability flags below are set here and never change afterwards.
		_Annee = uniqueGroup.Annee
		' Création des capacités
		' -> 2 façons de gérer l'interface d'édition de masse :
		_CanEditMasse = CheckInterface(GetType(IEditionMasse)) Or CheckInterface(editMasseInterface)
		' Unlike the other probes, this one passes True as a second argument; the mass-edit flag
		' just above is true if either IEditionMasse or the caller-supplied interface passes, and
		' Or runs both checks.
		_CanEditPonctuelle = CheckInterface(GetType(IEditionPonctuelle(Of TEntity)), True)
		_CanEditRelance = CheckInterface(GetType(IEditionRelance))
		_CanSuiviReponse = CheckInterface(GetType(ISuiviReponse))
	End Sub

	' Gestions des capacités ICapacityEditable
	Private ReadOnly _CanEditMasse As Boolean
	Private ReadOnly _CanEditPonctuelle As Boolean
	Private ReadOnly _CanEditRelance As Boolean
	Private ReadOnly _CanSuiviReponse As Boolean

	Public NotOverridable Overrides ReadOnly Property CanEditMasse As Boolean Implements IFacturationCapaciteEdition.CanEditMasse
		Get
			Return _CanEditMasse
		End Get
	End Property
	Public NotOverridable Overrides ReadOnly Property CanEditPonctuelle As Boolean Implements IFacturationCapaciteEdition.CanEditPonctuelle
		Get
			Return _CanEditPonctuelle
		End Get
	End Property
	Public NotOverridable Overrides ReadOnly Property CanEditRelance As Boolean Implements IFacturationCapaciteEdition.CanEditRelance
		Get
			Return _CanEditRelance
		End Get
	End Property
	Public NotOverridable Overrides ReadOnly Property CanSuiviReponse As Boolean Implements IFacturationCapaciteEdition.CanSuiviReponse
		Get
			Return _CanSuiviReponse
		End Get
	End Property

	''' <summary>
	''' Only EditHistoViewFact views are saved; any other view type returns False without a database
	''' call, otherwise the result of SaveToDatabase is returned.
	''' </summary>
	Protected Overrides Function UpdateEditToDatabase(ByVal edit As IEditHistoView) As Boolean
		Dim facEdit As EditHistoViewFact = TryCast(edit, EditHistoViewFact)

		If facEdit Is Nothing Then
			Return False
		Else
			Return facEdit.SaveToDatabase
		End If
	End Function
	Public ReadOnly Property Annee As Annee Implements IFacturationCapaciteEdition.Annee
		Get
			Return _Annee
		End Get
	End Property

	''' <summary>
	''' Renvoie de l'identifiant du publipostage.
	''' </summary>
	Public ReadOnly Property FacturationEditionId As IdPublipostage Implements IFacturationCapaciteEdition.FacturationEditionId
		Get
			Return CType(MyBase.CodeModele, IdPublipostage)
		End Get
	End Property

	''' <summary>
	''' Recherche des éditions sans réponse.
	''' </summary>
	Protected Overloads Sub InternalFacturationRechercheNonReponse(dept As Departement)
		' If the hourglass cannot be set, the search is abandoned before any status text or
		' loading.
		If Not ParentCursorSetHourglass() Then
			Exit Sub
		End If

		ParentStatusSetInfo(FormIcons.Loupe, "Recherche des éditions sans réponse ...")

		' Editions still awaiting a response as of now, for this model, year and department.
		Dim editions As EditHistoViewFactCollection = EditHistoViewFactCollection.LoadAttenteReponse(Date.Now, MyBase.CodeModele, _Annee, dept)

		' Null and empty results both reach the base as Nothing, so it has a single no-result
		' case.
		If editions Is Nothing OrElse editions.Count = 0 Then
			MyBase.InternalRechercheNonReponseResult(Nothing)
		Else
			MyBase.InternalRechercheNonReponseResult(editions)
		End If

		ParentCursorSetDefaut()
		ParentResetAllStatusInfo()
	End Sub

	''' <summary>
	''' Recherche des factures à relancer.
	''' </summary>
	Protected Overloads Sub InternalFacturationRechercheRelance(maxRecords As Integer, nbJoursDernierEnvoi As Integer)
		If Not ParentCursorSetHourglass() Then
			Exit Sub
		End If

		ParentStatusSetInfo(FormIcons.Loupe, "Recherche des factures à relancer ...")

		' Parameters arrive as maxRecords then nbJoursDernierEnvoi, but LoadFactureARelancer takes
		' the day count first and the limit last; keep this order when editing.
		Dim factARelancerColl As EditHistoFactCollection = EditHistoFactCollection.LoadFactureARelancer(nbJoursDernierEnvoi, MyBase.CodeModele, _Annee, True, True, True, True, maxRecords)
		If factARelancerColl Is Nothing OrElse factARelancerColl.Count = 0 Then
			MyBase.InternalRechercheRelanceResult(Nothing)
		Else
			MyBase.InternalRechercheRelanceResult(factARelancerColl)
		End If

		ParentCursorSetDefaut()
		ParentResetAllStatusInfo()
	End Sub
End Class
End Namespace
