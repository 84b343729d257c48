Namespace Objets
''' <summary>
''' Noms des propriétés de la cotisation annoncés dans les notifications de changement (OnPropertyChanging /
''' OnPropertyChanged), réunis ici pour que les groupes de propriétés liées soient écrits une seule fois.
''' </summary>
''' <remarks>Chaque constante vaut exactement le nom de la propriété publique de <see cref="Cotisation"/>.</remarks>
Friend NotInheritable Class FieldNames

	''' <summary>
	''' The private constructor keeps the class from being instantiated, so it only serves as a
	''' holder for its constants.
	''' </summary>
	Private Sub New()
	End Sub

	''' <summary>
	''' Each value is a plain string that the compiler does not check against the property it names,
	''' unlike NameOf. If a Cotisation property is renamed and its constant is not updated,
	''' notifications will carry a name that no binding listens to.
	''' </summary>
	Public Const CotisationValidee As String = "CotisationValidee"
	Public Const BordereauTransDetteAtm As String = "BordereauTransDetteAtm"
	Public Const CodeBordereauTransDetteAtm As String = "CodeBordereauTransDetteAtm"
	''' <summary>
	''' The totals come in three parallel groups, each with a count, HT, TVA and TTC: all articles,
	''' articles without the optional ones ("SansFacultatif"), and the optional ones alone
	''' ("FacultatifSeul").
	''' </summary>
	Public Const TotalHT As String = "TotalHT"
	Public Const TotalTva As String = "TotalTva"
	Public Const TotalTtc As String = "TotalTtc"
	Public Const NombreArticles As String = "NombreArticles"
	Public Const NombreArticlesSansFacultatif As String = "NombreArticlesSansFacultatif"
	Public Const TotalHTSansFacultatif As String = "TotalHTSansFacultatif"
	Public Const TotalTvaSansFacultatif As String = "TotalTvaSansFacultatif"
	Public Const TotalTtcSansFacultatif As String = "TotalTtcSansFacultatif"
	Public Const NombreArticlesFacultatifSeul As String = "NombreArticlesFacultatifSeul"
	Public Const TotalHTFacultatifSeul As String = "TotalHTFacultatifSeul"
	Public Const TotalTvaFacultatifSeul As String = "TotalTvaFacultatifSeul"
	Public Const TotalTtcFacultatifSeul As String = "TotalTtcFacultatifSeul"
	''' <summary>
	''' The constants from Facture through FactureLibelleStatutLong cover the linked invoice, its
	''' code and the values read from it: recipients, address lines and formatted addresses,
	''' cancellation, order number, amount left to pay and status labels.
	''' </summary>
	Public Const Facture As String = "Facture"
	Public Const CodeFacture As String = "CodeFacture"
	Public Const FactureDestinataire1 As String = "FactureDestinataire1"
	Public Const FactureDestinataire2 As String = "FactureDestinataire2"
	Public Const FactureComplementAdresse As String = "FactureComplementAdresse"
	Public Const FactureAdresseVoie As String = "FactureAdresseVoie"
	Public Const FactureDistributionSpeciale As String = "FactureDistributionSpeciale"
	Public Const FactureCodePostal As String = "FactureCodePostal"
	Public Const FactureCommune As String = "FactureCommune"
	Public Const FacturePays As String = "FacturePays"
	Public Const FactureAdresseCompleteFormatted As String = "FactureAdresseCompleteFormatted"
	Public Const FactureAdresseCompleteAvecPaysFormatted As String = "FactureAdresseCompleteAvecPaysFormatted"
	Public Const FactureUserAnnulation As String = "FactureUserAnnulation"
	Public Const FactureAnnule As String = "FactureAnnule"
	Public Const FactureDateAnnulation As String = "FactureDateAnnulation"
	Public Const FactureMotifAnnulation As String = "FactureMotifAnnulation"
	Public Const FactureNumeroOrdre As String = "FactureNumeroOrdre"
	Public Const FactureLibelleNumeroOrdre As String = "FactureLibelleNumeroOrdre"
	Public Const FactureRestePayer As String = "FactureRestePayer"
	Public Const FactureLibelleStatutCourt As String = "FactureLibelleStatutCourt"
	Public Const FactureLibelleStatutLong As String = "FactureLibelleStatutLong"
	''' <summary>
	''' Editions and HasEditionAvisPrelevement close the list and name the editions side of the
	''' contribution.
	''' </summary>
	Public Const Editions As String = "Editions"
	Public Const HasEditionAvisPrelevement As String = "HasEditionAvisPrelevement"

End Class
End Namespace
