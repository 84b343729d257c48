Imports Lordaren.Facturation.Objets
Imports Xunit

Namespace Cotisations

    Public Class ScinderCvoTests
        Inherits CotisationTestBase

        ''' <summary>
        ''' Splitting the CVO of an unpaid contribution creates the ATM transfer type of its type,
        ''' an ATM twin contribution under organisation ATMRU that bills the CVO, and leaves the contribution without CVO.
        ''' </summary>
        <Fact>
        Public Sub ScinderCvo_CreeLaCotisationJumelleAtm()
            Dim cotis = NouvelleCotisation(TiersEarl)
            Assert.True(cotis.SaveToDatabase())
            Dim id = cotis.IdComplementCotisation
            Assert.True(cotis.CanScinderCvo, cotis.MotifRefusScinderCvo)

            Assert.True(cotis.ScinderCvo())

            ' The ATM transfer type: organisation ATMRU, the type's organisation as prestation organisation,
            ' only the CVO article copied.
            TypeCotisation.ResetDictionary()
            Dim typeAtm = TypeCotisation.GetTypeCotisation(TypeIpg.CodeTypeCotisationTransfertAtm)
            Assert.NotNull(typeAtm)
            Assert.Equal("ATMRU", typeAtm.CodeOrganisme)
            Assert.Equal("CA67", typeAtm.CodeOrganismePrestation.Trim())
            Assert.StartsWith("Transfert C.V.O Bovins", typeAtm.Libelle)
            Assert.Equal({"CVOB"}, typeAtm.Articles.Select(Function(a) a.ModeDecompte))

            ' The twin contribution bills the CVO; the contribution keeps its tags only.
            Dim idAtm = CInt(Sql("SELECT cdcomplcotistrfatm FROM dbo.fac_compl_cotisation WHERE idcomplcotisation = $1", id))
            Dim atm = Cotisation.Load(idAtm)
            Assert.Equal("ATMRU", atm.CodeOrganisme)
            Assert.Equal(typeAtm.IdTypeCotisation, atm.CodeTypeCotisation)
            Assert.True(atm.AvecCvoBovins)
            Assert.Equal(35.1D, atm.Facture.Articles.Sum(Function(a) a.Net.HT))
            Assert.Equal(0, CInt(Sql("SELECT aveccvobovins FROM dbo.fac_compl_cotisation WHERE idcomplcotisation = $1", id)))
            Dim lue = Cotisation.Load(id)
            Assert.False(lue.HasCvo)
            Assert.True(lue.HasCvoRetiree)
            Assert.Equal(120D, lue.Facture.Articles.Sum(Function(a) a.Net.HT))
            ' Split once only.
            Assert.False(lue.CanScinderCvo)
            Assert.False(lue.ScinderCvo())
        End Sub

        ''' <summary>
        ''' An existing contribution is attached as the ATM twin of another: it is moved under ATMRU and the ATM type,
        ''' its invoice takes the next ATM order number of the year, and the contribution loses its CVO.
        ''' </summary>
        <Fact>
        Public Sub UpdateCotisationPourTransfertAtm_RattacheUneCotisationExistante()
            Dim cotis = NouvelleCotisation(TiersEarl)
            Assert.True(cotis.SaveToDatabase())
            Dim jumelle = NouvelleCotisation(TiersEarl)
            jumelle.AvecNombreBovins = False
            Assert.True(jumelle.SaveToDatabase())
            Assert.Throws(Of ArgumentNullException)(Function() cotis.UpdateCotisationPourTransfertAtm(Nothing))
            ' Without an ATM transfer type nothing is attached.
            Assert.False(cotis.UpdateCotisationPourTransfertAtm(jumelle))
            Assert.Equal("CA67", CStr(Sql("SELECT trim(cdorganisme) FROM dbo.fac_compl_cotisation WHERE idcomplcotisation = $1", jumelle.IdComplementCotisation)))

            Assert.True(TypeIpg.CreateTypeCotisationPourTransfertAtm())
            Assert.True(cotis.UpdateCotisationPourTransfertAtm(jumelle))

            Dim idJumelle = jumelle.IdComplementCotisation
            Assert.Equal("ATMRU", CStr(Sql("SELECT cdorganisme FROM dbo.fac_compl_cotisation WHERE idcomplcotisation = $1", idJumelle)))
            Assert.Equal(TypeIpg.CodeTypeCotisationTransfertAtm, CInt(Sql("SELECT cdtypecotisation FROM dbo.fac_compl_cotisation WHERE idcomplcotisation = $1", idJumelle)))
            Assert.Equal("CA67", CStr(Sql("SELECT trim(cdorganismeprest) FROM dbo.fac_compl_cotisation WHERE idcomplcotisation = $1", idJumelle)))
            Assert.Equal("ATMRU", CStr(Sql("SELECT cdorganisme FROM dbo.fac_facture WHERE cdcomplcotisation = $1", idJumelle)))
            Assert.Equal(1, CInt(Sql("SELECT numordre FROM dbo.fac_facture WHERE cdcomplcotisation = $1", idJumelle)))
            Assert.Equal(idJumelle, CInt(Sql("SELECT cdcomplcotistrfatm FROM dbo.fac_compl_cotisation WHERE idcomplcotisation = $1", cotis.IdComplementCotisation)))
            Assert.Equal(0, CInt(Sql("SELECT aveccvobovins FROM dbo.fac_compl_cotisation WHERE idcomplcotisation = $1", cotis.IdComplementCotisation)))
        End Sub

        ''' <summary>
        ''' The split runs in one transaction: when the ATM twin cannot be written, the ATM type created before it is
        ''' rolled back and the contribution keeps its CVO.
        ''' </summary>
        <Fact>
        Public Sub ScinderCvo_EchecDeLaJumelle_AnnuleToutLeTravail()
            Dim cotis = NouvelleCotisation(TiersEarl)
            Assert.True(cotis.SaveToDatabase())
            ' The database refuses any contribution of the ATM.
            Sql("ALTER TABLE dbo.fac_compl_cotisation ADD CONSTRAINT pas_d_atm CHECK (trim(cdorganisme) <> 'ATMRU')")

            Assert.False(cotis.ScinderCvo())

            Assert.Equal(1L, CLng(Sql("SELECT count(*) FROM dbo.fac_type_cotisation")))
            Assert.True(Sql("SELECT cdtypecotistrfatm FROM dbo.fac_type_cotisation WHERE idtypecotisation = 1") Is DBNull.Value)
            Assert.Equal(1L, CLng(Sql("SELECT count(*) FROM dbo.fac_compl_cotisation")))
            Assert.Equal(1, CInt(Sql("SELECT aveccvobovins FROM dbo.fac_compl_cotisation WHERE idcomplcotisation = $1", cotis.IdComplementCotisation)))
            Assert.Equal(1L, CLng(Sql("SELECT count(*) FROM dbo.fac_facture")))
        End Sub

        ''' <summary>The reasons a split is refused, checked before any database work.</summary>
        <Fact>
        Public Sub ScinderCvo_Refus()
            ' No CVO on the contribution.
            Dim sansCvo = NouvelleCotisation(TiersEarl)
            sansCvo.AvecCvoBovins = False
            Assert.True(sansCvo.SaveToDatabase())
            Assert.Equal("Cette cotisation n'a pas de CIE.", sansCvo.MotifRefusScinderCvo)
            Assert.False(sansCvo.ScinderCvo())
            Assert.Equal(1L, CLng(Sql("SELECT count(*) FROM dbo.fac_type_cotisation")))
            Assert.Equal(1L, CLng(Sql("SELECT count(*) FROM dbo.fac_compl_cotisation")))

            ' A contribution of the ATM itself.
            Dim atm = NouvelleCotisation(TiersEarl)
            atm.Organisme = Lordaren.InterServices.Objets.Organisme.GetOrganisme("ATMRU")
            Assert.Equal("Cette cotisation à rattachée à 'ATM Rumninants'.", atm.MotifRefusScinderCvo)
        End Sub

    End Class

End Namespace
