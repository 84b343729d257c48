Namespace Objets

    Partial Public NotInheritable Class FactureMajTitre

#Region " Champs du titre importé "

        ''' <summary>Date du titre saisie pour la facture (défaut : pas de titre).</summary>
        Private _DtTitre As DateOnly

        ''' <summary>Numéro du titre saisi pour la facture (0 : pas de titre).</summary>
        Private _NumTitre As Integer

        ''' <summary>Exercice du titre saisi, déduit de sa date (Nothing : pas de titre).</summary>
        Private _AnneeTitre As GallaTor.Objets.References.Annee

#End Region

    End Class

End Namespace
