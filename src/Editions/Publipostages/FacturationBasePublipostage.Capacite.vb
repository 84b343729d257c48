Option Explicit On
Option Strict On
Option Infer Off

Imports GallaTor.Objets.Core

Namespace Editions.Publipostages
Partial Public MustInherit Class FacturationBasePublipostage(Of TEntity As DataEntity)

	''' <summary>
	''' Identifiant du publipostage exposé par <see cref="IFacturationCapaciteEdition"/> : c'est
	''' <see cref="EdeEditionId"/>, comme pour les autres publipostages Facturation.
	''' </summary>
	Private ReadOnly Property FacturationEditionId As IdPublipostage Implements IFacturationCapaciteEdition.FacturationEditionId
		Get
			Return EdeEditionId
		End Get
	End Property

End Class
End Namespace
