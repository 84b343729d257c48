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
        Implements IDisposable

        ''' <summary>The farm of 90_example_data.sql (an exploitation: no holder number needed).</summary>
        Protected Shared ReadOnly TiersEarl As New IdentifiantTiers("67456002", TypeTiersEnum.Exploitation)

        Private ReadOnly _Messages As New List(Of String)
        Private ReadOnly _Handler As EventHandler(Of UserMessageEventArgs)

        Protected Sub New()
            _Handler = Sub(sender, e) _Messages.Add(e.Text)
            AddHandler UserMessage.MessageShown, _Handler
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            RemoveHandler UserMessage.MessageShown, _Handler
        End Sub

        Protected Shared ReadOnly Property Orga As Organisme
            Get
                Return Organisme.GetOrganisme("CA67 ")
            End Get
        End Property

        Protected Shared ReadOnly Property Compta067 As Comptabilite
            Get
                Return Comptabilite.GetComptabilite("067")
            End Get
        End Property

        ''' <summary>Checks that a message shown since the last call contains <paramref name="part"/>; forgets them.</summary>
        Protected Sub AssertMessage(part As String)
            Dim shown = String.Join(" | ", _Messages)
            _Messages.Clear()
            Assert.True(shown.Contains(part, StringComparison.Ordinal), "Message expected: " & part & "; shown: " & shown)
        End Sub

        Protected Shared Function Sql(query As String, ParamArray values As Object()) As Object
            Return TestDatabase.Scalar(query, values)
        End Function

        ''' <summary>
        ''' A new invoice of the prestation IPG for the farm, saved, with <paramref name="nbBoucles"/> tags (10 € HT at 20 %)
        ''' and <paramref name="nbCvo"/> CVO units (3 € HT at 5.5 %).
        ''' </summary>
        Protected Shared Function FactureEnregistree(nbBoucles As Decimal, nbCvo As Decimal) As Facture
            Dim fact As New Facture()
            fact.NumeroTiers = TiersEarl
            fact.Prestation = Lordaren.Facturation.Objets.Prestation.GetPrestation(1)
            fact.Annee = New Annee(2026)
            fact.Organisme = Orga
            fact.OrigineCreation = "C"
            fact.SetDateValeur(New DateOnly(2026, 3, 2))
            fact.TypeFacture = "F"
            For Each ligne In {(1, nbBoucles), (2, nbCvo)}
                If ligne.Item2 <> 0 Then
                    fact.Articles.Add(New Article With {.CodeFacture = -1, .NombreElement = ligne.Item2, .TarifArticle = TarifArticle.GetTarifArticle(ligne.Item1)})
                End If
            Next
            fact.RecalculTotaux()
            If Not fact.SaveToDatabase() Then Throw New InvalidOperationException("The test invoice could not be saved.")
            Return fact
        End Function

    End Class

End Namespace
