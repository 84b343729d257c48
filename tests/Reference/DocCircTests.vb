Imports Lordaren.Facturation.Objets
Imports Lordaren.InterServices.Objets
Imports Xunit

Namespace Reference

    ''' <summary>Circulation-document movements, and the inventory and remaining stock.</summary>
    Public Class DocCircTests
        Inherits ReferenceTestBase

        ''' <summary>
        ''' This third party is shared by every test. Its number 67123001 is checked on reload and
        ''' is also used on the order inserted in the inventory test.
        ''' </summary>
        Private Shared ReadOnly TiersGaec As New IdentifiantTiers("67123001", CType(2, Lordaren.Core.Entities.TypeTiersEnum), "FR67001")

        Private Shared Function Mouvement(code As String, sens As SensMvtDocCirc, nombre As Decimal, jour As Date, tiers As IdentifiantTiers) As MvtDocCirc
            ' Builds an unsaved movement from the fields the save checks, so each test case can
            ' break one of them.
            Return New MvtDocCirc With {.CodeTypeOperation = code, .Sens = sens, .NombreDocuments = nombre, .DateOperation = jour, .NumeroTiers = tiers}
        End Function

        <Fact>
        Public Sub Movements_AreRecordedChangedAndDeleted_AndLoadBack()
            Dim livraison = Mouvement("L", SensMvtDocCirc.Ajouter, 500D, New Date(2026, 2, 1), Nothing)
            livraison.Commentaire = "Livraison de janvier"
            Assert.True(livraison.SaveToDatabase())
            ' The save assigns UniqueId.
            Assert.True(livraison.UniqueId > 0)
            Dim distribution = Mouvement("D", SensMvtDocCirc.Retirer, 40D, New Date(2026, 2, 10), TiersGaec)
            Assert.True(distribution.SaveToDatabase())

            Dim lu = MvtDocCirc.Load(distribution.UniqueId)
            Assert.Equal(40D, lu.NombreDocuments)
            ' NombreDocuments stays positive, while NombreDocumentsStock carries the sign of Sens.
            ' A withdrawal of 40 therefore gives -40, and ModeRetrait is true.
            Assert.Equal(-40D, lu.NombreDocumentsStock)
            Assert.True(lu.ModeRetrait)
            Assert.Equal("Distribution éleveur", lu.TypeOperation.LibRef)
            Assert.Equal("67123001", lu.NumeroTiers.Numero)
            Assert.Equal(New Date(2026, 2, 10), lu.DateOperation)
            ' The Load without arguments returns both movements, the delivery first.
            Assert.Equal({500D, 40D}, MvtDocCircCollection.Load().Select(Function(m) m.NombreDocuments).ToArray())

            lu.NombreDocuments = 45D
            Assert.True(lu.SaveToDatabase())
            Assert.Equal(45D, MvtDocCirc.Load(distribution.UniqueId).NombreDocuments)
            Assert.True(MvtDocCirc.Load(livraison.UniqueId).Delete())
            ' Loading the id of a deleted movement returns Nothing.
            Assert.Null(MvtDocCirc.Load(livraison.UniqueId))
            Assert.Single(MvtDocCircCollection.Load())
        End Sub

        <Fact>
        Public Sub Movement_OfTheWrongDirectionOrTiers_IsRefused()
            ' Distribution and help to another EDE only take out; delivery and return only add.
            Assert.False(Mouvement("D", SensMvtDocCirc.Ajouter, 10D, New Date(2026, 2, 1), TiersGaec).SaveToDatabase())
            ' Each refused save is followed by a check on its message fragment, so the test shows
            ' which rule fired and not just that one did.
            Assert.True(MessageShown("Il n'est pas possible d'ajouter"))
            Assert.False(Mouvement("E", SensMvtDocCirc.Ajouter, 10D, New Date(2026, 2, 1), Nothing).SaveToDatabase())
            Assert.True(MessageShown("Il n'est pas possible d'ajouter"))
            Assert.False(Mouvement("L", SensMvtDocCirc.Retirer, 10D, New Date(2026, 2, 1), Nothing).SaveToDatabase())
            Assert.True(MessageShown("Il n'est pas possible de retirer"))
            Assert.False(Mouvement("R", SensMvtDocCirc.Retirer, 10D, New Date(2026, 2, 1), TiersGaec).SaveToDatabase())
            Assert.True(MessageShown("Il n'est pas possible de retirer"))

            ' A distribution and a return name the breeder; an adjustment, a help and a delivery do not.
            Assert.False(Mouvement("D", SensMvtDocCirc.Retirer, 10D, New Date(2026, 2, 1), Nothing).SaveToDatabase())
            Assert.True(MessageShown("Un tiers doit"))
            Assert.False(Mouvement("R", SensMvtDocCirc.Ajouter, 10D, New Date(2026, 2, 1), Nothing).SaveToDatabase())
            Assert.True(MessageShown("Un tiers doit"))
            Assert.False(Mouvement("A", SensMvtDocCirc.Ajouter, 10D, New Date(2026, 2, 1), TiersGaec).SaveToDatabase())
            Assert.True(MessageShown("Aucun tiers"))
            Assert.False(Mouvement("L", SensMvtDocCirc.Ajouter, 10D, New Date(2026, 2, 1), TiersGaec).SaveToDatabase())
            Assert.True(MessageShown("Aucun tiers"))

            ' No count, no type, no date, an unknown type.
            Assert.False(Mouvement("L", SensMvtDocCirc.Ajouter, 0D, New Date(2026, 2, 1), Nothing).SaveToDatabase())
            ' A count of zero is refused, then an empty type, then Date.MinValue as the date. An
            ' unknown code "Z" is refused with the code quoted in the message.
            Assert.True(MessageShown("doit sup"))
            Assert.False(Mouvement("", SensMvtDocCirc.Ajouter, 10D, New Date(2026, 2, 1), Nothing).SaveToDatabase())
            Assert.True(MessageShown("doit être défini"))
            Assert.False(Mouvement("L", SensMvtDocCirc.Ajouter, 10D, Date.MinValue, Nothing).SaveToDatabase())
            Assert.True(MessageShown("La date de l'op"))
            Assert.False(Mouvement("Z", SensMvtDocCirc.Ajouter, 10D, New Date(2026, 2, 1), Nothing).SaveToDatabase())
            Assert.True(MessageShown("'Z'"))

            ' Those that follow the rules are saved.
            Assert.True(Mouvement("R", SensMvtDocCirc.Ajouter, 10D, New Date(2026, 2, 1), TiersGaec).SaveToDatabase())
            Assert.True(Mouvement("A", SensMvtDocCirc.Retirer, 3D, New Date(2026, 2, 1), Nothing).SaveToDatabase())
            Assert.True(Mouvement("E", SensMvtDocCirc.Retirer, 2D, New Date(2026, 2, 1), Nothing).SaveToDatabase())
            ' The count of 3 proves that only these three movements were written. None of the
            ' refused ones reached the table.
            Assert.Equal(3L, Sql("SELECT count(*) FROM dbo.mvt_doc_circ"))
        End Sub

        <Fact>
        Public Sub Inventory_GathersMovementsAndOrders_AndGivesTheStockLeft()
            ' With no movements and no orders, the remaining stock is 0.
            Assert.Equal(0D, InventaireDocCircCollection.GiveStockRestant())
            Assert.True(Mouvement("L", SensMvtDocCirc.Ajouter, 500D, New Date(2026, 2, 1), Nothing).SaveToDatabase())
            Assert.True(Mouvement("D", SensMvtDocCirc.Retirer, 40D, New Date(2026, 2, 10), TiersGaec).SaveToDatabase())
            ' 500 added minus 40 taken out leaves 460.
            Assert.Equal(460D, InventaireDocCircCollection.GiveStockRestant())

            ' An order of 25 circulation documents (a reference of special type DOOC) takes them out of the stock.
            Sql("INSERT INTO dbo.fac_reference_articles (idreference, cdorganisme, cdcategorie, libreference, typespecial) " &
                "VALUES ('DOCOC', 'CA67', 'IDEN', 'Documents de circulation', 'DOOC')")
            ' The tariff on the DOOC reference is what makes order lines count as documents. The
            ' order gets 25 units at that tariff and 3 at tariff 1.
            Dim idTarif = CInt(Sql("INSERT INTO dbo.fac_tarif_article (cdorganisme, libelle, montantunitht, dtdebvalidite, cdcategorie, " &
                                   "cdreference, cdsecteurtva, rythmefacturation) VALUES ('CA67', 'Document', 0.5, '2000-01-01', 'IDEN', 'DOCOC', 1, 'A') " &
                                   "RETURNING idtarifarticle"))
            Dim idCde = CInt(Sql("INSERT INTO dbo.fac_cde_commande (numcommande, cdannee, cdprestation, typetiers, numerotiers, dtcreation, " &
                                 "typefacture, cdorganisme) VALUES (7, '26', 1, '2', '67123001', '2026-03-01', 'F', 'CA67') RETURNING idcommande"))
            Sql("INSERT INTO dbo.fac_cde_article (cdcommande, cdtarifarticle, nbelement) VALUES ($1, $2, 25), ($1, 1, 3)", idCde, idTarif)
            ' Only the 25 DOOC units leave the stock, so 460 - 25 = 435. The 3 units at tariff 1
            ' are not documents.
            Assert.Equal(435D, InventaireDocCircCollection.GiveStockRestant())

            Dim inventaire = InventaireDocCircCollection.Load()
            ' The inventory holds the two movements and the one DOOC order line. Their signed
            ' stock sums to 435.
            Assert.Equal(3, inventaire.Count)
            Assert.Equal(435D, inventaire.Sum(Function(i) i.NombreDocumentsStock))
            ' Load(source, id) finds the order's row. It shows 25 taken out, type D, and the third
            ' party taken from the order's numerotiers.
            Dim parCommande = InventaireDocCirc.Load(SourceMvtDocCirc.Commande, idCde)
            Assert.Equal(25D, parCommande.NombreDocuments)
            Assert.True(parCommande.ModeRetrait)
            Assert.Equal("D", parCommande.TypeOperation.ValRef)
            Assert.Equal("67123001", parCommande.NumeroTiers.Numero)
            Assert.StartsWith("Commande ", parCommande.LibelleSourceMvtDocCirc)
            Dim saisi = inventaire.First(Function(i) i.SourceMvtDocCirc = SourceMvtDocCirc.TableMvtDocCirc)
            Assert.Equal("Saisie directe", saisi.LibelleSourceMvtDocCirc)
            ' An order id with no row gives Nothing.
            Assert.Null(InventaireDocCirc.Load(SourceMvtDocCirc.Commande, idCde + 1))

            ' The inventory is read-only.
            saisi.NombreDocuments = 1D
            ' Saving an inventory row throws NotSupportedException instead of writing anything.
            Assert.Throws(Of NotSupportedException)(Function() saisi.SaveToDatabase())
        End Sub

    End Class

End Namespace
