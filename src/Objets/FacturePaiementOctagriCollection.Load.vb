Imports Lordaren.InterServices.Objets
Imports Lordaren.Data
Imports Lordaren.Core.Data
Imports GallaTor.Data
Imports GallaTor.Objets.References

Namespace Objets

    ''' <summary>
    ''' Chargement des factures transmises à Octagri pour la saisie de leurs paiements, comme
    ''' <see cref="FacturePaiementMuseCollection"/> charge les factures ayant un titre MUSE.
    ''' </summary>
    Partial Public NotInheritable Class FacturePaiementOctagriCollection

#Region "Load"

        ''' <summary>
        ''' Factures des demandes de facturation Octagri transmises de l'année <paramref name="an"/> pour
        ''' l'organisme <paramref name="orga"/>, payées ou non selon <paramref name="paye"/>, de la prestation
        ''' <paramref name="prest"/> ou de toutes (Nothing). Nothing quand la requête échoue.
        ''' </summary>
        Public Overloads Shared Function Load(ByVal an As Annee, ByVal orga As Organisme, ByVal paye As TriState, ByVal prest As Prestation) As FacturePaiementOctagriCollection
            Return Load(an, orga, paye, prest, Nothing)
        End Function

        Public Overloads Shared Function Load(ByVal an As Annee, ByVal orga As Organisme, ByVal paye As TriState, ByVal prest As Prestation, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As FacturePaiementOctagriCollection
            Dim udw As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance
            Dim facts As FacturePaiementOctagriCollection = NewInstance()
            ConnectDataProcessingEvents(facts, udw, handler)
            Dim dt As DataTable = FactureCollection.LoadFactOctagriQueryDataTable(an, orga, paye, prest, udw, handler)
            If dt Is Nothing Then
                facts = Nothing
            Else
                facts.Fill(True, False, dt)
            End If
            DisconnectDataProcessingEvents(facts, udw, handler)
            Return facts
        End Function

        ''' <summary>
        ''' Factures des demandes de facturation Octagri transmises des organismes de la comptabilité
        ''' <paramref name="compta"/>, payées ou non selon <paramref name="paye"/>. Nothing quand la requête échoue.
        ''' </summary>
        Public Overloads Shared Function Load(ByVal compta As Comptabilite, ByVal paye As TriState) As FacturePaiementOctagriCollection
            Return Load(compta, paye, Nothing)
        End Function

        Public Overloads Shared Function Load(ByVal compta As Comptabilite, ByVal paye As TriState, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As FacturePaiementOctagriCollection
            Dim udw As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance
            Dim facts As FacturePaiementOctagriCollection = NewInstance()
            ConnectDataProcessingEvents(facts, udw, handler)
            Dim dt As DataTable = FactureCollection.LoadFactOctagriQueryDataTable(compta, paye, udw, handler)
            If dt Is Nothing Then
                facts = Nothing
            Else
                facts.Fill(True, False, dt)
            End If
            DisconnectDataProcessingEvents(facts, udw, handler)
            Return facts
        End Function

#End Region

    End Class

End Namespace
