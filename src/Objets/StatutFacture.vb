' Turns an invoice status code and an overdue flag into an invoice state, an unpaid flag, and
' short and long labels, all fixed when the object is built. The constructor hands both values to
' Initialize. Its Select Case sets the state and the flag, and throws InvalidOperationException
' for any code it does not list. The labels are then looked up by code in two specialized
' dictionaries. The read-only properties only return what Initialize stored.
Imports GallaTor.Extensions

Namespace Objets
<Global.System.Serializable()>
Public NotInheritable Class StatutFacture

#Region "Private mmebers"

	Private _EtatFacture As EtatFacture
	Private _EstImpaye As Boolean
	Private _LibStatutCourt As String
	Private _LibStatutLong As String
	Private _CodeStatut As String
#End Region


#Region "Constructor(s)"
	Public Sub New(ByVal statut As String, ByVal estHorsLimite As Boolean)
		Initialize(statut, estHorsLimite)
	End Sub

	Private Sub Initialize(ByVal statut As String, ByVal estHorsLimite As Boolean)
		_CodeStatut = statut
		Select Case statut
			Case "AN", "AC"
				_EstImpaye = False
				_EtatFacture = EtatFacture.Annule
			' For AT, PP, TI and TP the overdue flag decides: with estHorsLimite True the invoice
			' is unpaid and in Contentieux, with False it is in Attente and not unpaid.
			Case "AT"
				_EstImpaye = estHorsLimite
				_EtatFacture = If(estHorsLimite, EtatFacture.Contentieux, EtatFacture.Attente)
			' CJ, CX, PJ, PR, PX, TL and TR are unpaid whatever the flag; every other listed code,
			' apart from the four flag-dependent ones, is never unpaid.
			Case "CJ", "CX"
				_EstImpaye = True
				_EtatFacture = EtatFacture.Impaye
			Case "DP"
				_EstImpaye = False
				_EtatFacture = EtatFacture.Paye
			Case "DT"
				_EstImpaye = False
				_EtatFacture = EtatFacture.TransfertDette
			Case "AF", "AA"
				_EstImpaye = False
				_EtatFacture = EtatFacture.Attente
			Case "XA"
				_EstImpaye = False
				_EtatFacture = EtatFacture.Transmis
			Case "AO"
				_EstImpaye = False
				_EtatFacture = EtatFacture.Attente
			Case "XO"
				_EstImpaye = False
				_EtatFacture = EtatFacture.Transmis
			Case "ND"
				_EstImpaye = False
				_EtatFacture = EtatFacture.NonDefini
			Case "NV"
				_EstImpaye = False
				_EtatFacture = EtatFacture.Attente
			Case "PA"
				_EstImpaye = False
				_EtatFacture = EtatFacture.Paye
			Case "PG"
				_EstImpaye = False
				_EtatFacture = EtatFacture.Gratuit
			Case "PJ"
				_EstImpaye = True
				_EtatFacture = EtatFacture.Impaye
			Case "PP"
				_EstImpaye = estHorsLimite
				_EtatFacture = If(estHorsLimite, EtatFacture.Contentieux, EtatFacture.Attente)
			Case "PR"
				_EstImpaye = True
				_EtatFacture = EtatFacture.Impaye
			Case "PT"
				_EstImpaye = False
				_EtatFacture = EtatFacture.Attente
			Case "PX"
				_EstImpaye = True
				_EtatFacture = EtatFacture.Impaye
			Case "TI"
				_EstImpaye = estHorsLimite
				_EtatFacture = If(estHorsLimite, EtatFacture.Contentieux, EtatFacture.Attente)
			Case "TP"
				_EstImpaye = estHorsLimite
				_EtatFacture = If(estHorsLimite, EtatFacture.Contentieux, EtatFacture.Attente)
			Case "TL", "TR"
				_EstImpaye = True
				_EtatFacture = EtatFacture.Impaye
			Case "VA"
				_EstImpaye = False
				_EtatFacture = EtatFacture.Paye

			Case Else
				' Any code not listed above ends here, an empty string or Nothing included, so no
				' StatutFacture is ever built with an unknown code.
				Throw New InvalidOperationException("Le statut <{0}> n'est pas pris en charge par l'objet <StatutFacture>".ToFormatInvariant(statut))
		End Select

		If Not String.IsNullOrEmpty(Me.CodeStatut) Then
			Dim statutCourtD As DictionarySpecialized.StatutCourtDictionary = DictionarySpecialized.StatutCourtDictionary.NewInstance()
			Dim statutLongD As DictionarySpecialized.StatutLongDictionary = DictionarySpecialized.StatutLongDictionary.NewInstance()

			' The labels are the LibRef of the entry stored under the code in each dictionary;
			' both dictionaries are created again for every StatutFacture built.
			_LibStatutCourt = statutCourtD.Item(Me.CodeStatut).LibRef
			_LibStatutLong = statutLongD.Item(Me.CodeStatut).LibRef
		Else
			_LibStatutCourt = String.Empty
			_LibStatutLong = String.Empty
		End If
	End Sub

#End Region

#Region " Properties "
	Public ReadOnly Property CodeStatut As String
		Get
			Return _CodeStatut
		End Get
	End Property

	Public ReadOnly Property Etat As EtatFacture
		Get
			Return _EtatFacture
		End Get
	End Property

	Public ReadOnly Property EstImpaye As Boolean
		Get
			Return _EstImpaye
		End Get
	End Property

	Public ReadOnly Property LibelleStatutCourt As String
		Get
			Return _LibStatutCourt
		End Get
	End Property

	Public ReadOnly Property LibelleStatutLong As String
		Get
			Return _LibStatutLong
		End Get
	End Property

#End Region
End Class
End Namespace
