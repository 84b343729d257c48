' Declares a publipostage worker for Facture editions. Two load methods each take a Facture and an
' Annee, and AjouterElement adds a Facture; ResetPublipostage, Print and the Publipostage property
' complete it.
Namespace UIWorkers
    Public Interface IEditionFactureUIWorker

#Region " Publipostage "
        ReadOnly Property Publipostage As GallaTor.Objets.Editions.IBasePublipostage
        Sub LoadPublipostageLettreAnomalie(ByVal fact As Lordaren.Facturation.Objets.Facture, ByVal an As GallaTor.Objets.References.Annee)
        Sub LoadPublipostageDetailTitre(ByVal fact As Lordaren.Facturation.Objets.Facture, ByVal an As GallaTor.Objets.References.Annee)
        Sub ResetPublipostage()
        Sub AjouterElement(ByVal fact As Lordaren.Facturation.Objets.Facture)
        Sub Print()
#End Region

    End Interface
End Namespace
