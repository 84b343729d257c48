' Declares a publipostage worker. LoadPublipostageAdhesionPrelAuto takes a Tiers, Annee and
' Organisme, while LoadPublipostageAvenantPrelAuto takes an AdhesionPrelAuto in place of the
' Tiers. AjouterElement accepts either a Tiers or an AdhesionPrelAuto, and ResetPublipostage and
' Print sit alongside. The two Has checks each take an Organisme.
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.InterServices.Objets
Imports Lordaren.Facturation.Objets

Namespace UIWorkers
    Public Interface IAdhesionPrelevementAutomatiqueUIWorker

#Region " Publipostage "
        ReadOnly Property Publipostage As IBasePublipostage
        Sub LoadPublipostageAdhesionPrelAuto(ByVal ti As Tiers, ByVal an As Annee, ByVal orga As Organisme)
        Sub LoadPublipostageAvenantPrelAuto(ByVal adhPrel As AdhesionPrelAuto, ByVal an As Annee, ByVal orga As Organisme)
        Sub ResetPublipostage()
        Sub AjouterElement(ByVal ti As Tiers)
        Sub AjouterElement(ByVal adhPrel As AdhesionPrelAuto)
        Sub Print()

        Function HasAdhesionPrelAuto(ByVal orga As Organisme) As Boolean
        Function HasAvenantPrelAuto(ByVal orga As Organisme) As Boolean
#End Region

    End Interface
End Namespace
