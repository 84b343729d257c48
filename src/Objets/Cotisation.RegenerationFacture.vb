' Keeps a Cotisation and its Facture in step. The Facture is loaded lazily and its address and
' cancellation values are cached on the Cotisation. It can then be rebuilt from the Cotisation,
' saved, and reloaded. MajTransfertDetteATM checks the Facture before attaching or detaching a
' BordereauTransDetteAtm, then regenerates the Facture again and recalculates the articles.
' Recalculating the articles refreshes them and then recomputes three sets of totals: all
' articles, selected non-optional articles, and optional articles alone.
Option Strict Off
Option Explicit On


Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Editions
Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core
Imports GallaTor.Windows.Printing
Imports GallaTor.Windows.Printing.SqlServer
Imports GallaTor.Legacy.SqlServer

Namespace Objets
Partial Public Class Cotisation
	Inherits Lordaren.Core.Objets.BaseLordarenUpdatableDataEntity
	Implements ITiersInformation
	Implements Lordaren.Facturation.Objets.IFactureEntity
	Implements GallaTor.Objets.Core.ICopyable(Of Lordaren.Facturation.Objets.Cotisation)
	Implements Lordaren.Facturation.Objets.IElementTransfertDetteAtm
	Implements Lordaren.Facturation.Objets.IScinderCvo

#Region " MEMBRES PRIVES "

#End Region

#Region " PRIVATE "

	''' <summary>
	''' Runs at most once until _Loaded_Facture is cleared, as InternalRegenererFacture does to
	''' force a reload after saving.
	''' </summary>
	Private Sub LoadRelatedFacture()
		If _Loaded_Facture Then Return
		' The token taken here is handed back to UnlockDataStateValue at the end, so the lock is
		' released by the same call that took it.
		Dim myGuid As Guid = LockDateStateValue()

		' Every field that depends on the Facture is announced before the reload and again
		' afterwards, so bound views refresh all of them together.
		OnPropertyChanging( _
			FieldNames.Facture, FieldNames.CodeFacture, _
			FieldNames.FactureDestinataire1, FieldNames.FactureDestinataire2, _
			FieldNames.FactureComplementAdresse, FieldNames.FactureAdresseVoie, FieldNames.FactureDistributionSpeciale, _
			FieldNames.FactureCodePostal, FieldNames.FactureCommune, FieldNames.FacturePays, _
			FieldNames.FactureAdresseCompleteFormatted, FieldNames.FactureAdresseCompleteAvecPaysFormatted, _
			FieldNames.FactureAnnule, FieldNames.FactureDateAnnulation, FieldNames.FactureMotifAnnulation, FieldNames.FactureUserAnnulation, _
			FieldNames.FactureNumeroOrdre, FieldNames.FactureLibelleNumeroOrdre, FieldNames.FactureRestePayer, _
			FieldNames.FactureLibelleStatutCourt, FieldNames.FactureLibelleStatutLong, _
			FieldNames.Editions, FieldNames.HasEditionAvisPrelevement _
			)

		' A Cotisation with IdComplementCotisation 0 has nothing stored yet, so no load is
		' attempted and the defaults below apply.
		_Facture = If(IdComplementCotisation = 0, Nothing, Facture.Load(Me))
		' Without a Facture, the cached values are reset to neutral ones (code 0, empty address,
		' not cancelled), so they never keep values from an earlier Facture.
		If _Facture Is Nothing Then
			_CdFacture = 0
			_FactureAdresse = New GallaTor.Objets.Core.Adresse
			_Annule = False
			_DtAnnulation = Nothing
			_MotifAnnulation = String.Empty
			_UserAnnulation = String.Empty
		Else
			_CdFacture = _Facture.IdFacture
			_FactureAdresse = New GallaTor.Objets.Core.Adresse(_Facture)
			_Annule = _Facture.Annule
			_DtAnnulation = _Facture.DateAnnulation
			_MotifAnnulation = _Facture.MotifAnnulation
			_UserAnnulation = _Facture.UserAnnulation
		End If

		_Loaded_Facture = True

		OnPropertyChangedWithKeepDatastate( _
			FieldNames.Facture, FieldNames.CodeFacture, _
			FieldNames.FactureDestinataire1, FieldNames.FactureDestinataire2, _
			FieldNames.FactureComplementAdresse, FieldNames.FactureAdresseVoie, FieldNames.FactureDistributionSpeciale, _
			FieldNames.FactureCodePostal, FieldNames.FactureCommune, FieldNames.FacturePays, _
			FieldNames.FactureAdresseCompleteFormatted, FieldNames.FactureAdresseCompleteAvecPaysFormatted, _
			FieldNames.FactureAnnule, FieldNames.FactureDateAnnulation, FieldNames.FactureMotifAnnulation, FieldNames.FactureUserAnnulation, _
			FieldNames.FactureNumeroOrdre, FieldNames.FactureLibelleNumeroOrdre, FieldNames.FactureRestePayer, _
			FieldNames.FactureLibelleStatutCourt, FieldNames.FactureLibelleStatutLong, _
			FieldNames.Editions, FieldNames.HasEditionAvisPrelevement _
			)

		UnlockDataStateValue(myGuid)
	End Sub

	' Attention : il faut que la facture soit chargée juste avant
	Private Sub EvaluateCotisationValidee()
		' Guards against re-entry while Facture, HasPaiements and HasTitre are being read.
		If _EvaluationCotisationValidee_EnCours Then Return
		Dim myVal As Boolean

		' While the Cotisation is being created, myVal stays False. The re-entry flag is only
		' raised outside creation.
		If Not DataState = DataState.Creating Then
			_EvaluationCotisationValidee_EnCours = True

			If Facture IsNot Nothing Then
				If Facture.HasPaiements Then
					myVal = True
				ElseIf Facture.HasTitre Then
					myVal = True
				End If
			End If
		End If

		' The change notifications fire only when the computed value differs from the cached one.
		If Not Object.Equals(_CotisationValidee, myVal) Then
			OnPropertyChanging(FieldNames.CotisationValidee)
			_CotisationValidee = myVal
			OnPropertyChangedWithKeepDatastate(FieldNames.CotisationValidee)
		End If

		_EvaluationCotisationValidee_EnCours = False
	End Sub

	''' <summary>
	''' A Nothing bord means the transfer is cancelled, while a non-Nothing bord means the CVO debt
	''' is attached to that slip. Any failed check shows a critical message and returns False before
	''' anything is changed.
	''' </summary>
	Private Function MajTransfertDetteATM(ByVal bord As BordereauTransDetteAtm) As Boolean
		Dim myTitre As String = "Complément Cotisation - Donnée incohérente [ID: {0}]".ToFormatInvariant(IdComplementCotisation)

		' The Facture is regenerated first, so the checks below read its current state.
		If Not RegenererFacture() Then
			Return False

		Else
			Dim myFact As Facture = Me.Facture
			If myFact Is Nothing Then
				Return False
			End If

			If bord Is Nothing Then
				' A cancellation requires the Cotisation to already be attached to a slip.
				If CodeBordereauTransDetteAtm = 0 Then
					UserMessage.MessageCritical( _
						myTitre, _
						"Le transfert de la dette CVO de cette cotisation ne peut être annulé car cette cotisation n'est rattachée à aucun bordereau de transfert de dette à l'ATM." _
						)
					Return False
				End If
			Else
				If Not myFact.HasCvo Then
					UserMessage.MessageCritical( _
						myTitre, _
						"La dette CVO de cette cotisation ne peut être transférée car il n'y a pas de C.V.O." _
						)
					Return False
				End If

				' The transfer is refused only when there is no payment incident, a titre or a
				' demande de facturation exists, and AnneeTitre is not 2009. For example, with a
				' titre, no incident and AnneeTitre 2010 it is refused; with AnneeTitre 2009 it
				' passes.
				If Not myFact.HasIncidentPaiement _
						AndAlso ( _
						myFact.HasTitre _
						Or myFact.HasDemandeFacturation _
					 ) _
					 AndAlso (myFact.AnneeTitre <> 2009) Then
					UserMessage.MessageCritical( _
						myTitre, _
						"La dette CVO de cette cotisation ne peut être transférée car il existe un titre ou une demande de facturation." _
						)
					Return False
				End If

				' A Cotisation already attached to any slip cannot be moved directly to another
				' one; the transfer has to be cancelled first.
				If Not Me.CodeBordereauTransDetteAtm = 0 Then
					UserMessage.MessageCritical( _
						myTitre, _
						"La dette CVO de cette cotisation ne peut être transférée car elle appartient déjà à un autre bordereau de transfert de dette à l'ATM." _
						)
					Return False
				End If
			End If

			If bord Is Nothing Then
				If Not Object.Equals(_CdTransfertDetteAtm, 0) Then
					OnPropertyChanging(FieldNames.BordereauTransDetteAtm, FieldNames.CodeBordereauTransDetteAtm)
					_CdTransfertDetteAtm = 0
					_BordereauTransDetteATM = Nothing
					' The loaded flag is set together with the reference, so the value assigned
					' here counts as current.
					_Loaded_BordereauTransDetteATM = True
					OnPropertyChanged(FieldNames.BordereauTransDetteAtm, FieldNames.CodeBordereauTransDetteAtm)
				End If
			Else
				If Not Object.Equals(_CdTransfertDetteAtm, bord.IdBordereauTransDetteAtm) Then
					OnPropertyChanging(FieldNames.BordereauTransDetteAtm, FieldNames.CodeBordereauTransDetteAtm)
					_CdTransfertDetteAtm = bord.IdBordereauTransDetteAtm
					_BordereauTransDetteATM = bord
					_Loaded_BordereauTransDetteATM = True
					OnPropertyChanged(FieldNames.BordereauTransDetteAtm, FieldNames.CodeBordereauTransDetteAtm)
				End If
			End If


			' The Facture is regenerated a second time so that it reflects the new slip code, and
			' then the article totals are recomputed.
			If Not RegenererFacture Then
				Return False
			End If

			RecalculerArticles()

		End If

		Return True
	End Function

#End Region

#Region " REGENERATION FACTURE "

	''' <summary>
	''' While this flag is set, InternalRegenererFacture returns False without touching the Facture,
	''' until UnlockRegenererFacture is called.
	''' </summary>
	Public Sub LockRegenererFacture()
		_LockRegenererFacture = True
	End Sub

	Public Sub UnlockRegenererFacture()
		_LockRegenererFacture = False
	End Sub

	Public Function RegenererFacture() As Boolean
		Return InternalRegenererFacture(False, False)
	End Function

	' Version avec paramètre
	Private Function InternalRegenererFacture(ByVal bSkipTest As Boolean, ByVal bModeSpecial As Boolean) As Boolean

		' LOCK ???
		If _LockRegenererFacture Then
			Return False
		End If

		' Both conditions are evaluated because Or does not short-circuit. An unsaved Cotisation,
		' or one that is still being created, never produces a Facture.
		If IdComplementCotisation = 0 _
		 Or DataState = DataState.Creating Then
			Return False
		End If

		LoadRelatedFacture()

		If _Facture IsNot Nothing Then
			' On ne régénère pas la facture si elle a un mode de paiement
			If Not (bSkipTest Or bModeSpecial) Then
				' Et on n'a pas incident de paiement

				For Each myPaiement As Lordaren.Facturation.Objets.Paiement In _Facture.Paiements
					If Not (myPaiement.HasIncidentPaiement Or myPaiement.CodeTypePaiement = "Z") Then
						Return False
					End If
				Next
			End If
		Else
			' A Cotisation without a Facture gets a new one, which is then filled in and saved
			' like an existing one.
			_Facture = New Facture
		End If

		If Not _Facture.LoadFactureFromCotisation(Me, bModeSpecial) Then
			Return False
		End If

		If Not _Facture.SaveToDatabase Then
			Return False
		End If

		' POUR RECHARGEMENT
		_Loaded_Facture = False
		LoadRelatedFacture()

		Return (_Facture IsNot Nothing)
	End Function

	''' <summary>
	''' After the articles, the CVO summary is marked stale and reloaded, so it matches the new
	''' totals.
	''' </summary>
	Public Sub RecalculTotaux() Implements Lordaren.Facturation.Objets.IFactureEntity.RecalculTotaux
		RecalculerArticles()
		_Loaded_BilanCvo = False
		LoadRelatedBilanCvo(True)
	End Sub

#End Region

#Region " ARTICLES "

	''' <summary>
	''' Reads _DicArticlesTous without a null check, so it must be set before this runs. Here that
	''' happens through RecalculerArticles, after MajArticleFromCotisation.
	''' </summary>
	Private Sub Calculer()
		OnPropertyChanging( _
			FieldNames.TotalHT, FieldNames.TotalTva, FieldNames.TotalTtc, FieldNames.NombreArticles, _
			FieldNames.TotalHTSansFacultatif, FieldNames.TotalTvaSansFacultatif, FieldNames.TotalTtcSansFacultatif, FieldNames.NombreArticlesSansFacultatif, _
			FieldNames.TotalHTFacultatifSeul, FieldNames.TotalTvaFacultatifSeul, FieldNames.TotalTtcFacultatifSeul, FieldNames.NombreArticlesFacultatifSeul _
		)
		_TotalComplet = New Total
		_TotalSansFacultatif = New Total
		_TotalFacultatifSeul = New Total

		' The full amounts sum every article, selected or not, while the full NombreArticles
		' counts only selected ones. For example, with A selected and mandatory at HT 100, B
		' unselected at HT 50, and C selected and optional at HT 20, the full HT is 170, the full
		' count is A+C, and the HT without optional articles is 100.
		_TotalComplet.HT = _DicArticlesTous.Articles.Sum(Function(art As CotisationArticle) art.ReelHT)
		_TotalComplet.Tva = _DicArticlesTous.Articles.Sum(Function(art As CotisationArticle) art.ReelTva)
		_TotalComplet.Ttc = _DicArticlesTous.Articles.Sum(Function(art As CotisationArticle) art.ReelTtc)
		_TotalComplet.NombreArticles = _DicArticlesTous.Articles.Where(Function(art As CotisationArticle) art.Selectionne).Sum(Function(art2 As CotisationArticle) art2.NombreArticles)

		_TotalSansFacultatif.HT = _DicArticlesTous.Articles.Where(Function(art As CotisationArticle) art.Selectionne And Not art.Facultatif).Sum(Function(art2 As CotisationArticle) art2.ReelHT)
		_TotalSansFacultatif.Tva = _DicArticlesTous.Articles.Where(Function(art As CotisationArticle) art.Selectionne And Not art.Facultatif).Sum(Function(art2 As CotisationArticle) art2.ReelTva)
		_TotalSansFacultatif.Ttc = _DicArticlesTous.Articles.Where(Function(art As CotisationArticle) art.Selectionne And Not art.Facultatif).Sum(Function(art2 As CotisationArticle) art2.ReelTtc)
		_TotalSansFacultatif.NombreArticles = _DicArticlesTous.Articles.Where(Function(art As CotisationArticle) art.Selectionne And Not art.Facultatif).Sum(Function(art2 As CotisationArticle) art2.NombreArticles)

		' The optional dictionary is created empty if missing, so its totals come out as zero
		' instead of failing.
		If _DicArticlesFacultatifs Is Nothing Then
			_DicArticlesFacultatifs = New CotisationArticleDictionary
		End If

		' These totals come from the separate optional dictionary and include all of its articles,
		' regardless of Selectionne.
		_TotalFacultatifSeul.HT = _DicArticlesFacultatifs.Articles.Sum(Function(art2 As CotisationArticle) art2.ReelHT)
		_TotalFacultatifSeul.Tva = _DicArticlesFacultatifs.Articles.Sum(Function(art2 As CotisationArticle) art2.ReelTva)
		_TotalFacultatifSeul.Ttc = _DicArticlesFacultatifs.Articles.Sum(Function(art2 As CotisationArticle) art2.ReelTtc)
		_TotalFacultatifSeul.NombreArticles = _DicArticlesFacultatifs.Articles.Sum(Function(art2 As CotisationArticle) art2.NombreArticles)

		OnPropertyChanged( _
			FieldNames.TotalHT, FieldNames.TotalTva, FieldNames.TotalTtc, FieldNames.NombreArticles, _
			FieldNames.TotalHTSansFacultatif, FieldNames.TotalTvaSansFacultatif, FieldNames.TotalTtcSansFacultatif, FieldNames.NombreArticlesSansFacultatif, _
			FieldNames.TotalHTFacultatifSeul, FieldNames.TotalTvaFacultatifSeul, FieldNames.TotalTtcFacultatifSeul, FieldNames.NombreArticlesFacultatifSeul _
		)
	End Sub

	Public Sub LockMajArticle()
		_Lock_MajArticles = True
	End Sub

	Public Sub UnlockMajArticle()
		_Lock_MajArticles = False
	End Sub

	Public Sub RegenererArticles()
		' The handler is detached before the dictionary is dropped, so the discarded dictionary
		' can no longer raise CotisationArticleUpdated into this object.
		If _DicArticlesTous IsNot Nothing Then
			RemoveHandler _DicArticlesTous.CotisationArticleUpdated, AddressOf HandleCotisationArticleUpdated
			_DicArticlesTous = Nothing
		End If

		RecalculerArticles()
	End Sub

	''' <summary>
	''' Order matters here: the articles are refreshed first, because Calculer only sums what the
	''' dictionaries already hold.
	''' </summary>
	Private Sub RecalculerArticles()
		MajArticleFromCotisation()
		Calculer()
	End Sub

#End Region

End Class
End Namespace
