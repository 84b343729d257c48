Namespace Objets
''' <summary>
''' Modèle de bon (de commande, de cotisation) imprimé par publipostage.
''' </summary>
Public Interface IBonPublipostage

	''' <summary>Le publipostage qui imprime ce bon.</summary>
	ReadOnly Property Publipostage As GallaTor.Objets.Editions.IBasePublipostage

	''' <summary>Identifiant unique du modèle de bon (gardé sur les pièces qui l'utilisent).</summary>
	ReadOnly Property UniqueId As String

	''' <summary>Identifiant unique de l'organisme auquel le bon appartient.</summary>
	ReadOnly Property OrganismeUniqueId As String

End Interface
End Namespace
