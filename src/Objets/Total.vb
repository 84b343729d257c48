Namespace Objets
''' <summary>
''' Totaux (HT, TVA, TTC et nombre d'articles) d'un ensemble d'articles de cotisation.
''' </summary>
<Serializable()>
Public NotInheritable Class Total

	''' <summary>Total hors taxes.</summary>
	Public Property HT As Decimal

	''' <summary>Total de la TVA.</summary>
	Public Property Tva As Decimal

	''' <summary>Total toutes taxes comprises.</summary>
	Public Property Ttc As Decimal

	''' <summary>Nombre d'articles.</summary>
	Public Property NombreArticles As Integer

End Class
End Namespace
