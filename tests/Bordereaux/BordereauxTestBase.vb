Imports GallaTor.Objets.References
Imports GallaTor.UI.Core
Imports Lordaren.Core.Entities
Imports Lordaren.Facturation.Objets
Imports Lordaren.InterServices.Objets
Imports Xunit

Namespace Bordereaux

    ''' <summary>
    ''' Base of the tests of the batches, debt transfers, direct debits and Muse titles: the database laid anew
    ''' (90_example_data.sql: the organisations CA67 (accounting 067) and ATMRU (accounting ATM), the tiers 67123001 (a herd)
    ''' and 67456002 (a farm), the prestation IPG of the category IDEN, the tariffs 1 (tag, 10 € HT, VAT 20 %) and 2 (CVO,
    ''' 3 € HT, VAT 5.5 %)), and the messages the module shows, kept to check that a refusal gives its reason.
    ''' </summary>
    Public MustInherit Class BordereauxTestBase
        Inherits DatabaseTest

        ''' <summary>The farm of 90_example_data.sql (an exploitation: no holder number needed).</summary>
        Protected Shared ReadOnly TiersEarl As New IdentifiantTiers("67456002", TypeTiersEnum.Exploitation)

        Protected Shared ReadOnly Property Orga As Organisme
            Get
                Return Organisme.GetOrganisme("CA67 ")
            End Get
        End Property

        Protected Shared ReadOnly Property ComptaCab As Comptabilite
            Get
                Return Comptabilite.GetComptabilite("CAB")
            End Get
        End Property

        ''' <summary>Checks that a message shown since the last call contains <paramref name="part"/>; forgets them.</summary>
        Protected Sub AssertMessage(part As String)
            Dim shown = String.Join(" | ", Messages)
            Messages.Clear()
            Assert.True(shown.Contains(part, StringComparison.Ordinal), "Message expected: " & part & "; shown: " & shown)
        End Sub

        ''' <summary>Checks that a save went through, telling the messages the module showed when it did not.</summary>
        Protected Sub AssertSaved(saved As Boolean)
            Dim shown = String.Join(" | ", Messages)
            Messages.Clear()
            Assert.True(saved, "Not saved; messages: " & shown)
        End Sub

        Protected Shared Function Sql(query As String, ParamArray values As Object()) As Object
            Return TestDatabase.Scalar(query, values)
        End Function

        ''' <summary>
        ''' A new invoice of the prestation IPG for the farm, saved, with <paramref name="nbBoucles"/> tags (10 € HT at 20 %)
        ''' and <paramref name="nbCvo"/> CVO units (3 € HT at 5.5 %).
        ''' </summary>
        Protected Shared Function FactureEnregistree(nbBoucles As Decimal, nbCvo As Decimal, Optional typeFacture As String = "F") As Facture
            Dim fact As New Facture()
            fact.NumeroTiers = TiersEarl
            fact.Prestation = Lordaren.Facturation.Objets.Prestation.GetPrestation(1)
            fact.Annee = New Annee(2026)
            fact.Organisme = Orga
            fact.OrigineCreation = "C"
            fact.SetDateValeur(New DateOnly(2026, 3, 2))
            fact.TypeFacture = typeFacture
            For Each ligne In {(1, nbBoucles), (2, nbCvo)}
                If ligne.Item2 <> 0 Then
                    fact.Articles.Add(New Article With {.CodeFacture = -1, .NombreElement = ligne.Item2, .TarifArticle = TarifArticle.GetTarifArticle(ligne.Item1)})
                End If
            Next
            fact.RecalculTotaux()
            If Not fact.SaveToDatabase() Then Throw New InvalidOperationException("The test invoice could not be saved.")
            Return fact
        End Function

        ''' <summary>
        ''' A contribution of the contribution type 1 (91_example_cotisation.sql: bovine identification 2026 of CA67) for the
        ''' farm, filled as a screen fills it and saved, which bills it: <paramref name="nbBovins"/> tags (10 € HT at 20 %)
        ''' and, when <paramref name="ubeVache"/> is not 0, the bovine CVO on that many cows (1.17 UBE each, 3 € HT at 5.5 %).
        ''' </summary>
        Protected Shared Function CotisationEnregistree(nbBovins As Decimal, ubeVache As Decimal) As Cotisation
            Dim cotis As New Cotisation(TypeCotisation.GetTypeCotisation(1))
            cotis.NumeroTiers = TiersEarl
            cotis.Organisme = Orga
            cotis.CodeOrganismePrestation = Orga.IdOrganisme
            cotis.TypeFacture = "F"
            cotis.DateValeur = New DateOnly(2026, 3, 2)
            cotis.ModeNombreBovins = "SQ"
            cotis.NombreBovins = nbBovins
            cotis.AvecNombreBovins = True
            If ubeVache <> 0 Then
                cotis.UbeVache = ubeVache
                cotis.AvecCvoBovins = True
            End If
            If Not cotis.SaveToDatabase() Then Throw New InvalidOperationException("The test contribution could not be saved.")
            Return cotis
        End Function

        ''' <summary>
        ''' Puts a saved invoice into a validated billing request of 2026 and under a Muse title of 2026 (number
        ''' <paramref name="numTitre"/>), as a billing run and the title import leave it; gives the title's id.
        ''' </summary>
        Protected Shared Function MettreSousTitre(fact As Facture, numTitre As Integer) As Integer
            Dim idDem = CInt(Sql("INSERT INTO dbo.fac_demande_facturation (cdorganisme, annee, numdemande, dtcreation, dtvalidation, typefacture, " &
                                 "dtecheance, moderegroupementfact) VALUES ('CA67 ', '26', $1, '2026-03-05', '2026-03-05', 'F', '2026-04-30', 'NORG') " &
                                 "RETURNING iddemfact", CShort(numTitre)))
            Dim idTitre = CInt(Sql("INSERT INTO dbo.fac_muse_titre (cdcomptabilite, typefacture, exercice, numtitre, dttitre, totalht, totalttc, " &
                                   "resteapayer) VALUES ('CAB', 'F', '2026', $1, '2026-03-10', $2, $3, $3) RETURNING idmusetitre",
                                   numTitre, fact.Total.HT, fact.Total.Ttc))
            Sql("UPDATE dbo.fac_facture SET cddemandefact = $1, cdmusetitre = $2, dtmiseenfact = '2026-03-05', dtlimitepaiement = '2026-04-30' WHERE idfacture = $3", idDem, idTitre, fact.IdFacture)
            Return idTitre
        End Function

        ''' <summary>A payment of the invoice, validated (cheque) on <paramref name="dtValidation"/>, saved.</summary>
        Protected Shared Function PaiementValide(fact As Facture, montant As Decimal, dtValidation As Date) As Paiement
            Dim p As New Paiement()
            p.CodeFacture = fact.IdFacture
            p.DatePaiement = DateOnly.FromDateTime(dtValidation)
            p.MontantPaye = montant
            p.CodeTypePaiement = "C"
            p.CodeTypeValidation = "C"
            p.DateValidation = dtValidation
            p.Origine = "SERV"
            If Not p.SaveToDatabase() Then Throw New InvalidOperationException("The test payment could not be saved.")
            Return p
        End Function

    End Class

End Namespace
