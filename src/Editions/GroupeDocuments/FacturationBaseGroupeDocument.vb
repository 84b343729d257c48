Option Explicit On
Option Strict On
Option Infer Off

Imports GallaTor.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References

Namespace Editions.GroupeDocuments
''' <summary>
''' Classe générique de groupe de documents pour la facturation.
''' </summary>
''' <typeparam name="TEntity">Type de l'objet d'édition.</typeparam>
Public MustInherit Class FacturationBaseGroupeDocument(Of TEntity As BaseEntity)
	Inherits BaseOfficeGroupeDocument(Of TEntity)
	Implements IFacturationCapaciteGroupeDocument

	''' <summary>
	''' Année de référence.
	''' </summary>
	Private ReadOnly _Annee As Annee

	''' <summary>
	''' Renvoie la collection d'années des éditions.
	''' </summary>
	Public MustOverride ReadOnly Property Annees As AnneeCollection Implements IFacturationCapaciteGroupeDocument.Annees

	''' <summary>
	''' Renvoie le code du type d'édition.
	''' </summary>
	Public MustOverride ReadOnly Property TypeDocument As TypeDocEdit Implements IFacturationCapaciteGroupeDocument.TypeDocument
	''' <summary>
	''' Renvoie le code de l'organisme d'édition.
	''' </summary>
	Public MustOverride ReadOnly Property CodeOrganisme As String Implements IFacturationCapaciteGroupeDocument.CodeOrganisme

	''' <summary>
	''' Constructeur de la classe.
	''' </summary>
	Protected Sub New(annee As Annee, comportementSuivi As SuiviBehaviour)
		' The base constructor runs before the null check, so the base receives the follow-up
		' behaviour even when the year is Nothing, and only then is the null year rejected.
		MyBase.New(comportementSuivi)
		ArgumentNullException.ThrowIfNull(annee)

		_Annee = annee
	End Sub

	Protected Overrides Function CreateEditionRelance(edit As IEditHisto, suiviReponse As Boolean) As IEditHisto
		ArgumentNullException.ThrowIfNull(edit)

		Dim dateReponse As Date = Date.Now

		' On prend le dernier suivi, qui est soit le 1er si initial, soit le suivi de la dernière relance 
		Dim dernierSuivi As IEditHistoSuivi
		With edit
			' The last follow-up is the most recent one: the initial one for a first reminder,
			' otherwise the previous reminder. An edit with no follow-ups gives index -1 and fails
			' here.
			dernierSuivi = CType(CType(.Suivis, IList)(.Suivis.Count - 1), IEditHistoSuivi)
		End With

		' On le met à jour
		With dernierSuivi
			.DateReponse = dateReponse
			' "RE" marks the previous follow-up as answered because of this reminder.
			.CodeReponse = "RE"		   ' Réponse suite à relance
			.SuiviReponse = True
		End With

		' On l'archive
		Dim suivi As EditHistoSuiviFact
		' The new follow-up records the reminder itself, tied to the existing edit through its id.
		suivi = New EditHistoSuiviFact With {
			.CodeEditHisto = edit.Id
		}
		With suivi
			.DateHeureEdition = dateReponse
			' The rank is the count before adding. For example, with ranks 0 and 1 present, the
			' new one gets 2. More than 255 follow-ups would overflow the Byte conversion.
			.Rang = CType(edit.Suivis.Count, Byte)
			.SuiviReponse = suiviReponse
			.CodeReponse = String.Empty
			.DateReponse = Date.MinValue
		End With

		' Adding must come after the rank is read, or the rank would be one too high.
		edit.AddSuivi(suivi)

		Return edit
	End Function

	Public ReadOnly Property Annee As Annee Implements IFacturationCapaciteGroupeDocument.Annee
		Get
			Return _Annee
		End Get
	End Property

	Public ReadOnly Property FacturationEditionId As IdPublipostage Implements IFacturationCapaciteGroupeDocument.FacturationEditionId
		Get
			Return CType(MyBase.CodeModele, IdPublipostage)
		End Get
	End Property
End Class
End Namespace
