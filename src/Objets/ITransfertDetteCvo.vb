' Declares two read-only groups and a pair of operations. The first group covers HasCvoRetiree
' with its date and labels; the second covers the ATM transfer flag, label, bordereau code and
' BordereauTransDetteAtm object. TransfererDetteCvoAtm takes a BordereauTransDetteAtm,
' OterTransfertDetteCvoAtm takes nothing, and both return Boolean.
Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets.Commandes

Namespace Objets
    Public Interface ITransfertDetteCvo
        ReadOnly Property HasCvoRetiree As Boolean
        ReadOnly Property DateCvoRetiree As DateOnly
        ReadOnly Property LibelleInfoCvoRetiree As String

        ReadOnly Property LibelleInfoMontantCvoRetiree As String

        ReadOnly Property HasDetteCvoTransfereAtm As Boolean
        ReadOnly Property LibelleInfoTransfertDetteAtm As String
        ReadOnly Property CodeBordereauTransDetteAtm As Integer
        ReadOnly Property BordereauTransDetteAtm As BordereauTransDetteAtm

        Function TransfererDetteCvoAtm(ByVal bord As BordereauTransDetteAtm) As Boolean
        Function OterTransfertDetteCvoAtm() As Boolean

        ReadOnly Property Campagne As Annee
    End Interface
End Namespace
