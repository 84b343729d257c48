' Base for all billing mailings built on the Office interop publipostage, holding the reference
' year and a service provider for dependency injection. Subclasses supply years, document type and
' organisation code; capability flags are computed once in the constructor by probing interfaces,
' two of them supplied by the caller for mass editing. The two search methods use the model code
' and year to load unanswered editions or invoices to chase, hand the base either results or
' Nothing, and manage cursor and status around the load.
Option Explicit On
Option Strict On
Option Infer Off

Imports GallaTor.Hosting
Imports GallaTor.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.UI.Core

Namespace Editions.Publipostages
''' <summary>
''' Correspond à la classe de base pour tous les publipostages Facturation.
''' </summary>
''' <typeparam name="TEntity">Type de l'objet d'édition.</typeparam>
Public MustInherit Class FacturationBasePublipostage(Of TEntity As DataEntity)
	Inherits BaseOfficeInteropPublipostage(Of TEntity)
	Implements IFacturationCapaciteEdition

	''' <summary>
	''' Services pour l'injection de dépendances.
	''' </summary>
	Private ReadOnly _Services As IServiceProvider

	''' <summary>
	''' Année de référence.
	''' </summary>
	Private ReadOnly _Annee As Annee

	''' <summary>
	''' Renvoie la collection d'années des éditions.
	''' </summary>
	Public MustOverride ReadOnly Property Annees As AnneeCollection Implements IFacturationCapaciteEdition.Annees

	''' <summary>
	''' Renvoie le code du type d'édition.
	''' </summary>
	Public MustOverride ReadOnly Property TypeDocument As TypeDocEdit Implements IFacturationCapaciteEdition.TypeDocument

	''' <summary>
	''' Renvoie le code de l'organisme d'édition.
	''' </summary>
	Public MustOverride ReadOnly Property CodeOrganisme As String Implements IFacturationCapaciteEdition.CodeOrganisme

	Protected Sub New(services As IServiceProvider,
					  annee As Annee,
					  editMasseInterface1 As Type,
					  editMasseInterface2 As Type)
		' services is stored before any check and may be null; the failure is deferred to the
		' first read of Services, which throws DIMissingInitialisationException.
		_Services = services
		ArgumentNullException.ThrowIfNull(annee)

		_Annee = annee

		' Mass editing is on if IEditionMasse or either caller-supplied interface passes; Or runs
		' all three checks rather than stopping at the first success.
		_CanEditMasse = CheckInterface(GetType(IEditionMasse)) Or CheckInterface(editMasseInterface1) Or CheckInterface(editMasseInterface2)
		' Unlike the mono-group base, no second argument is passed to this check.
		_CanEditPonctuelle = CheckInterface(GetType(IEditionPonctuelle(Of TEntity)))
		_CanEditRelance = CheckInterface(GetType(IEditionRelance))
		_CanSuiviReponse = CheckInterface(GetType(ISuiviReponse))
	End Sub

	''' <summary>
	''' Jeu de services pour l'injection de dépendances.
	''' </summary>
	Protected ReadOnly Property Services As IServiceProvider
		Get
			DIMissingInitialisationException.ThrowIfNull(_Services)
			Return _Services
		End Get
	End Property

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
	''' Only EditHistoViewFact views are saved; other view types return False with no database call.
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
	Public ReadOnly Property EdeEditionId As IdPublipostage Implements IFacturationCapaciteEdition.FacturationEditionId
		Get
			' EdeEditionId is what interface callers see as FacturationEditionId; it reads the
			' model code as the publipostage identifier.
			Return CType(MyBase.CodeModele, IdPublipostage)
		End Get
	End Property

	''' <summary>
	''' Recherche des éditions sans réponse.
	''' </summary>
	Protected Overloads Sub InternalFacturationRechercheNonReponse(dept As Departement)
		' A failed hourglass aborts the search before status text or loading.
		If Not ParentCursorSetHourglass() Then
			Exit Sub
		End If

		ParentStatusSetInfo(FormIcons.Loupe, "Recherche des éditions sans réponse ...")

		' Editions awaiting a response as of the current moment, for this model, year and
		' department.
		Dim editions As EditHistoViewFactCollection = EditHistoViewFactCollection.LoadAttenteReponse(Date.Now, MyBase.CodeModele, _Annee, dept)

		' Null and empty results both reach the base as Nothing.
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

		' Note the argument order: the day count comes first and maxRecords last, the reverse of
		' this method's own parameters.
		Dim factARelancerColl As EditHistoFactCollection = EditHistoFactCollection.LoadFactureARelancer(nbJoursDernierEnvoi, MyBase.CodeModele, _Annee, True, True, True, True, maxRecords)
		If factARelancerColl Is Nothing OrElse factARelancerColl.Count = 0 Then
			MyBase.InternalRechercheRelanceResult(Nothing)
		Else
			MyBase.InternalRechercheRelanceResult(factARelancerColl)
		End If

		' The default cursor and cleared status follow the hand-over of results.
		ParentCursorSetDefaut()
		ParentResetAllStatusInfo()
	End Sub
End Class
End Namespace
