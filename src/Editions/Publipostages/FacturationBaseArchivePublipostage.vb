Option Explicit On
Option Strict On
Option Infer Off

Imports GallaTor.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References

Namespace Editions.Publipostages
''' <summary>
''' Classe de base abstraite pour les publipostages gérant les formulaires de vues de factures archivées.
''' </summary>
''' <typeparam name="TEntity">Type de l'objet d'édition.</typeparam>
Public MustInherit Class FacturationBaseArchivePublipostage(Of TEntity As DataEntity)
	Inherits BaseArchivePublipostage(Of TEntity)
	Implements IFacturationCapaciteEdition

	''' <summary>
	''' Année de référence.
	''' </summary>
	Private ReadOnly _Annee As Annee

	''' <summary>
	''' Renvoie la collection d'années des éditions.
	''' </summary>
	Public MustOverride ReadOnly Property Annees As AnneeCollection Implements IFacturationCapaciteEdition.Annees

	''' <summary>
	''' Renvoie le code de l'organisme d'édition.
	''' </summary>
	Public MustOverride ReadOnly Property CodeOrganisme As String Implements IFacturationCapaciteEdition.CodeOrganisme

	''' <summary>
	''' Renvoie le code du type d'édition.
	''' </summary>
	Public MustOverride ReadOnly Property TypeDocument As TypeDocEdit Implements IFacturationCapaciteEdition.TypeDocument

	Protected Sub New(annee As Annee)
		' A null year throws before any field is set. No follow-up behaviour is given to the base
		' here.
		ArgumentNullException.ThrowIfNull(annee)

		_Annee = annee
	End Sub

	''' <summary>
	''' Archive views allow no mass, one-off or reminder editions and no reply tracking; all four
	''' capabilities are fixed to False.
	''' </summary>
	Public ReadOnly Property CanEditMasse As Boolean Implements IFacturationCapaciteEdition.CanEditMasse
		Get
			Return False
		End Get
	End Property
	Public ReadOnly Property CanEditPonctuelle As Boolean Implements IFacturationCapaciteEdition.CanEditPonctuelle
		Get
			Return False
		End Get
	End Property
	Public ReadOnly Property CanEditRelance As Boolean Implements IFacturationCapaciteEdition.CanEditRelance
		Get
			Return False
		End Get
	End Property
	Public ReadOnly Property CanSuiviReponse As Boolean Implements IFacturationCapaciteEdition.CanSuiviReponse
		Get
			Return False
		End Get
	End Property

	Protected Overrides Function UpdateEditToDatabase(edit As IEditHistoView) As Boolean
		' Only EditHistoViewFact can be saved. Any other view type returns False without touching
		' the database.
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
	''' Renvoie l'identifiant du publipostage.
	''' </summary>
	Public ReadOnly Property FacturationEditionId As IdPublipostage Implements IFacturationCapaciteEdition.FacturationEditionId
		Get
			' The template code inherited from the base is read as the mailing identifier.
			Return CType(MyBase.CodeModele, IdPublipostage)
		End Get
	End Property


End Class
End Namespace
