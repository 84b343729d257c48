Imports System.Runtime.CompilerServices

Namespace Objets

    ''' <summary>
    ''' Lot de factures exportable vers la comptabilité (Muse) ou vers Octagri : ses factures, sa
    ''' comptabilité, son année, ses libellés et son échantillon de contrôle.
    ''' </summary>
    Public Interface IExportableFacturation

        ReadOnly Property TypeBaseLot As TypeLotExportFacturation
        ReadOnly Property ComptabiliteLot As Lordaren.InterServices.Objets.Comptabilite
        ReadOnly Property AnneeComptable As GallaTor.Objets.References.Annee
        ReadOnly Property TypeFactureLot As String
        ReadOnly Property LibelleTypeLot As String
        ReadOnly Property Titre As String
        ReadOnly Property FacturesLot As FactureCollection
        ReadOnly Property DateLotMuse As DateOnly
        ReadOnly Property LibelleCompletLot As String
        ReadOnly Property OrganismeLot As Lordaren.InterServices.Objets.Organisme

        ''' <summary>
        ''' Préfixe Octagri commun aux factures du lot, chaîne vide s'il n'y en a pas un seul.
        ''' </summary>
        Function GivePrefixeOctagriLot() As String

        ''' <summary>Lot réduit à l'échantillon construit par <see cref="BuildEchantillon"/>.</summary>
        ReadOnly Property Echantillon As IExportableFacturation
        ''' <summary>Le reste du lot, hors échantillon.</summary>
        ReadOnly Property ResteEchantillon As IExportableFacturation
        ReadOnly Property NombreEchantillon As Integer
        ReadOnly Property HasEchantillon As Boolean
        Sub BuildEchantillon(nbEchantillon As Integer)

    End Interface

    ''' <summary>
    ''' Extensions des lots exportables.
    ''' </summary>
    Public Module IExportableFacturationExtensions

        ''' <summary>
        ''' Vrai quand le lot porte de la C.V.O : par ses propres totaux s'il en a (<see cref="ITotauxCvo"/>),
        ''' sinon dès qu'une de ses factures en porte.
        ''' </summary>
        <Extension()>
        Public Function HasCvo(value As IExportableFacturation) As Boolean
            ArgumentNullException.ThrowIfNull(value, NameOf(value))

            Dim totaux As ITotauxCvo = TryCast(value, ITotauxCvo)
            If totaux IsNot Nothing Then Return totaux.HasCvo

            Dim facts As FactureCollection = value.FacturesLot
            If facts Is Nothing Then Return False
            For Each fact As Facture In facts
                If fact IsNot Nothing AndAlso fact.HasCvo Then Return True
            Next
            Return False
        End Function

    End Module

End Namespace
