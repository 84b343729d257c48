Imports GallaTor.TimeDateHelpers
Imports Lordaren.Facturation.Objets
Imports Xunit

Namespace Bordereaux

    ''' <summary>Direct-debit memberships, their Muse RIB line and the due-date calendar.</summary>
    Public Class PrelevementAutoTests
        Inherits BordereauxTestBase

        ''' <summary>A RIB whose key is right: 97 - (89 × 12345 + 15 × 1 + 3 × 1) mod 97 = 93.</summary>
        Private Shared Function NouvelleAdhesion(dtDebut As DateOnly, dtFin As DateOnly) As AdhesionPrelAuto
            ' Each call builds an unsaved membership for the same tiers (TiersEarl) and the IDEN
            ' category, so the tests below differ only in the authorisation period or a field they
            ' change afterwards.
            Dim cat = CategoriePrestation.GetCategoriePrestation(Orga, "IDEN")
            Dim adh As New AdhesionPrelAuto(Orga, cat, TiersEarl)
            adh.CodeBanque = "12345"
            adh.CodeGuichet = "00001"
            adh.NumCompte = "00000000001"
            ' The key 93 matches the bank, branch and account digits above; changing any of them,
            ' or the key, makes SaveToDatabase refuse the RIB, as the rules test shows with 94.
            adh.CleRib = "93"
            adh.NomBanque = "Banque de l'Ill"
            adh.Bic = "BILLFRPPXXX"
            ' Callers pass DateOnly.MinValue as the end for an authorisation with no end; such a
            ' membership is active once saved.
            adh.DateDebutAutorisation = dtDebut
            adh.DateFinAutorisation = dtFin
            Return adh
        End Function

        <Fact>
        Public Sub Membership_IsSaved_FoundAndCounted_ItsOverlapRefused_AndItsMuseRibLineHas190Characters()
            ' The period 2020-01-01 to 2024-12-31 is wholly past, so the reloaded membership is
            ' not active, yet lookups dated inside the period still find it.
            Dim adh = NouvelleAdhesion(New DateOnly(2020, 1, 1), New DateOnly(2024, 12, 31))
            ' The IBAN is computed from the RIB as it is typed.
            Assert.StartsWith("FR", adh.Iban)
            ' The IBAN ends with the four RIB parts joined in order: 12345, 00001, 00000000001 and
            ' 93 give 12345000010000000000193, 23 digits.
            Assert.EndsWith("12345000010000000000193", adh.Iban)
            Assert.True(adh.SaveToDatabase())
            Assert.True(adh.IdAdhesion > 0)

            ' Reloading checks that the fields round-trip; RibComplet rebuilds the four parts
            ' separated by single spaces.
            Dim relue = AdhesionPrelAuto.Load(adh.IdAdhesion)
            Assert.Equal("12345 00001 00000000001 93", relue.RibComplet)
            Assert.Equal(adh.Iban, relue.Iban)
            Assert.Equal(New DateOnly(2024, 12, 31), relue.DateFinAutorisation)
            Assert.False(relue.EstActif)
            Dim cat = CategoriePrestation.GetCategoriePrestation(Orga, "IDEN")
            ' The lookup by tiers, category and date finds the membership on 2022-06-01, inside
            ' its period, and returns Nothing on 2025-06-01, after its end.
            Assert.Equal(adh.IdAdhesion, AdhesionPrelAuto.Load(TiersEarl, cat, New DateOnly(2022, 6, 1)).IdAdhesion)
            Assert.Null(AdhesionPrelAuto.Load(TiersEarl, cat, New DateOnly(2025, 6, 1)))
            ' GetCount counts 1 on a date inside the period and 0 on 2019-06-01, before its start.
            Assert.Equal(1, AdhesionPrelAuto.GetCount(TiersEarl, cat, New DateOnly(2022, 6, 1), False))
            Assert.Equal(0, AdhesionPrelAuto.GetCount(TiersEarl, cat, New DateOnly(2019, 6, 1), False))

            ' A second membership meeting the first one's period is refused; one starting after its end is saved.
            Dim chevauche = NouvelleAdhesion(New DateOnly(2024, 6, 1), DateOnly.MinValue)
            ' A start of 2024-06-01 falls before the first membership's end of 2024-12-31, so the
            ' periods meet; the save then fails with the overlap message.
            Assert.True(AdhesionPrelAuto.EstChevauchement(chevauche))
            Assert.False(chevauche.SaveToDatabase())
            AssertMessage("incompatible avec les autres p")
            ' A start of 2025-01-01, the day after the first one ends, meets nothing, and with no
            ' end date the membership is active.
            Dim suivante = NouvelleAdhesion(New DateOnly(2025, 1, 1), DateOnly.MinValue)
            Assert.True(suivante.SaveToDatabase())
            Assert.True(suivante.EstActif)
            ' Only the first and third memberships reached the table, so the tiers has exactly two
            ' rows.
            Assert.Equal(2L, CLng(Sql("SELECT count(*) FROM dbo.fac_adh_prel_auto WHERE numerotiers = '67456002'")))
            ' Changing a saved membership does not make it overlap itself.
            suivante.Observations = "Mandat signé"
            ' Saving an already saved membership again passes the overlap check against its own
            ' row, and the changed observation reads back.
            Assert.True(suivante.SaveToDatabase())
            Assert.Equal("Mandat signé", AdhesionPrelAuto.Load(suivante.IdAdhesion).Observations)

            ' The Muse RIB line: fixed widths, 190 characters, the tiers' Octagri code and short name.
            Dim ligne = relue.GetLigneRibMuse(2)
            ' The asserted fields sit at offsets 0, 6, 21, 34, 44, 74 and 87 with widths 6, 15,
            ' 13, 10, 30, 13 and 30, ending at 117; the other 73 characters up to 190 are not
            ' checked.
            Assert.Equal(190, ligne.Length)
            Assert.Equal("00001M", ligne.Substring(0, 6))
            Assert.Equal("OCT002", ligne.Substring(6, 15).Trim())
            Assert.Equal("0002ARPR00000", ligne.Substring(21, 13))
            Assert.Equal("1234500001", ligne.Substring(34, 10))
            Assert.Equal("Banque de l'Ill", ligne.Substring(44, 30).Trim())
            ' This 13-character field holds the account number followed by the key: 00000000001
            ' then 93 give 0000000000193.
            Assert.Equal("0000000000193", ligne.Substring(74, 13))
            Assert.Equal("Earl Vergers", ligne.Substring(87, 30).Trim())

            ' Its SEPA RIB in Muse: the farm's direct-debit RIB of the same IBAN.
            Assert.Null(relue.RibSepaMuse)
            ' Until a Muse RIB row exists for this tiers with the membership's IBAN, RibSepaMuse
            ' is Nothing; once the row is inserted, the property returns it with its mandate
            ' reference.
            Sql("INSERT INTO muse.rib (coetab, natier, cotier, nurib, tyrib, iban, bic, libban, rum) VALUES ('067', 'M', 'OCT002', 4, 'PR', $1, 'BILLFRPPXXX', 'Banque de l''Ill', 'RUM-OCT002-4')", relue.Iban)
            Assert.Equal("RUM-OCT002-4", relue.RibSepaMuse.NumeroMandatSepa)
        End Sub

        <Fact>
        Public Sub Membership_Rules_RefuseAWrongRib_AFutureStart_AndAnEndBeforeTheStart()
            ' Only the key changes, so the refusal comes from the RIB check alone.
            Dim adh = NouvelleAdhesion(New DateOnly(2020, 1, 1), DateOnly.MinValue)
            adh.CleRib = "94"
            Assert.False(adh.SaveToDatabase())
            AssertMessage("n'est pas valide")
            ' A wrong key gives no IBAN.
            Assert.Equal(String.Empty, adh.Iban)

            ' A start ten days after today is refused with the message naming today's date.
            adh = NouvelleAdhesion(DateOnlyHelper.Now.AddDays(10), DateOnly.MinValue)
            Assert.False(adh.SaveToDatabase())
            AssertMessage("la date du jour")

            ' An end in 2019 before a start in 2020 is refused.
            adh = NouvelleAdhesion(New DateOnly(2020, 1, 1), New DateOnly(2019, 1, 1))
            Assert.False(adh.SaveToDatabase())
            AssertMessage("La date de fin de validit")

            ' Before the farm's start of activity (2010-01-01).
            adh = NouvelleAdhesion(New DateOnly(2009, 1, 1), DateOnly.MinValue)
            Assert.False(adh.SaveToDatabase())
            AssertMessage("activit")
            ' None of the four refused memberships was written, so the whole table is empty.
            Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM dbo.fac_adh_prel_auto")))
        End Sub

        <Fact>
        Public Sub DueDateCalendar_IsSaved_ReadByDateAndPeriod_AndGivesTheNextDueDate()
            ' Three exchange dates, each with a settlement a few days later, form the calendar
            ' read below by date, by next due date and by period.
            For Each d In {(New DateOnly(2026, 1, 15), New DateOnly(2026, 1, 20)),
                           (New DateOnly(2026, 2, 16), New DateOnly(2026, 2, 20)),
                           (New DateOnly(2026, 3, 16), New DateOnly(2026, 3, 20))}
                Dim ech As New EcheancePrelAuto()
                ech.DateEchange = d.Item1
                ech.DateReglement = d.Item2
                Assert.True(ech.SaveToDatabase())
            Next
            ' IdExists looks up the exchange date itself; 2026-02-17 lies between two exchange
            ' dates and is not found.
            Assert.True(EcheancePrelAuto.IdExists(New DateOnly(2026, 2, 16)))
            Assert.False(EcheancePrelAuto.IdExists(New DateOnly(2026, 2, 17)))

            Dim fev = EcheancePrelAuto.Load(New DateOnly(2026, 2, 16))
            Assert.Equal(New DateOnly(2026, 2, 20), fev.DateReglement)
            ' The exchange date stays the key while the settlement date is updated, and the new
            ' value reads back.
            fev.DateReglement = New DateOnly(2026, 2, 23)
            Assert.True(fev.SaveToDatabase())
            Assert.Equal(New DateOnly(2026, 2, 23), EcheancePrelAuto.Load(New DateOnly(2026, 2, 16)).DateReglement)

            ' LoadNext returns the first exchange date on or after the given day: 2026-01-16 gives
            ' 2026-02-16, 2026-03-16 gives itself, and 2026-03-17, after the last, gives Nothing.
            Assert.Equal(New DateOnly(2026, 2, 16), EcheancePrelAuto.LoadNext(New Date(2026, 1, 16)).DateEchange)
            Assert.Equal(New DateOnly(2026, 3, 16), EcheancePrelAuto.LoadNext(New Date(2026, 3, 16)).DateEchange)
            Assert.Null(EcheancePrelAuto.LoadNext(New Date(2026, 3, 17)))

            ' The same exchange date twice, or a settlement not after the exchange, is refused.
            Dim doublon As New EcheancePrelAuto()
            doublon.DateEchange = New DateOnly(2026, 3, 16)
            doublon.DateReglement = New DateOnly(2026, 3, 25)
            Assert.False(doublon.SaveToDatabase())
            AssertMessage("existe d")
            Dim inversee As New EcheancePrelAuto()
            inversee.DateEchange = New DateOnly(2026, 4, 20)
            inversee.DateReglement = New DateOnly(2026, 4, 20)
            ' Both dates are 20 April, so a settlement equal to the exchange date is refused as
            ' well as an earlier one.
            Assert.False(inversee.SaveToDatabase())
            AssertMessage("date de r")

            ' The two refused rows were not saved, so three remain; the period 2026-02-01 to
            ' 2026-03-31 drops January and returns February then March in order.
            Assert.Equal(3, EcheancePrelAutoCollection.Load().Count)
            Dim periode = EcheancePrelAutoCollection.Load(New DateOnly(2026, 2, 1), New DateOnly(2026, 3, 31))
            Assert.Equal({New DateOnly(2026, 2, 16), New DateOnly(2026, 3, 16)}, periode.Select(Function(e) e.DateEchange).ToArray())
        End Sub

    End Class

End Namespace
