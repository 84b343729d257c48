Namespace Editions
    ''' <summary>
    ''' Identifiant d'un modèle de publipostage du module Facturation.
    ''' </summary>
    ''' <remarks>
    ''' Le code modèle (chaîne) des bases d'édition GallaTor est la valeur numérique de cette énumération :
    ''' CType(CodeModele, IdPublipostage). Les modèles enregistrés sont décrits par <see cref="FacturationModeleEdition"/>.
    ''' </remarks>
    Public Enum IdPublipostage
        NonDefini = 0
    End Enum
End Namespace
