' Stand-in for the product's Lordaren.InterServices module (Lordaren.InterServices.Objets): the tiers loader the application registers.
Imports Lordaren.Core.Entities

Namespace Lordaren.InterServices.Objets

    ''' <summary>
    ''' <see cref="ITiersLoader"/> reading the tiers from interservices.tiers (and their other
    ''' addresses from interservices.tiers_adresse).
    ''' </summary>
    Public Class DatabaseTiersLoader
        Implements ITiersLoader

        Private Const SelectTiers As String = "SELECT * FROM interservices.tiers WHERE typetiers = @typetiers AND numerotiers = @numerotiers"

        ''' <summary>
        ''' With a holder number: that holder's row. Without: the row active today, else the one
        ''' that started last.
        ''' </summary>
        Public Function LoadTiers(numeroTiers As IdentifiantTiers) As Tiers Implements ITiersLoader.LoadTiers
            If numeroTiers Is Nothing OrElse Not numeroTiers.IsValid Then Return Nothing
            Dim rows = LoadRows(numeroTiers)
            Dim row As DataRow
            If Not String.IsNullOrEmpty(numeroTiers.NumeroDetenteur) Then
                row = rows.FirstOrDefault(Function(r) String.Equals(InterServicesDb.Text(r, "numdetenteur"), numeroTiers.NumeroDetenteur, StringComparison.OrdinalIgnoreCase))
            Else
                Dim today = DateOnly.FromDateTime(Date.Today)
                row = If(rows.FirstOrDefault(Function(r) IsActive(r, today)), rows.FirstOrDefault())
            End If
            Return Build(row)
        End Function

        ''' <summary>The row of that type and number active on the date (whatever its holder number).</summary>
        Public Function LoadTiers(numeroTiers As IdentifiantTiers, dtValeur As DateOnly) As Tiers Implements ITiersLoader.LoadTiers
            If numeroTiers Is Nothing OrElse Not numeroTiers.IsValid Then Return Nothing
            Return Build(LoadRows(numeroTiers).FirstOrDefault(Function(r) IsActive(r, dtValeur)))
        End Function

        Public Function LoadTiers(numeroTiers As IdentifiantTiers, dtValeur As Date) As Tiers
            Return LoadTiers(numeroTiers, DateOnly.FromDateTime(dtValeur))
        End Function

        ' Rows of the type and number, latest start first.
        Private Shared Function LoadRows(numeroTiers As IdentifiantTiers) As List(Of DataRow)
            Dim table = InterServicesDb.Query(SelectTiers & " ORDER BY dtdebutactivite DESC NULLS LAST",
                                              InterServicesDb.Param("@typetiers", CInt(numeroTiers.TypeTiers)),
                                              InterServicesDb.Param("@numerotiers", numeroTiers.Numero))
            Return table.Rows.Cast(Of DataRow)().ToList()
        End Function

        Private Shared Function IsActive(row As DataRow, dt As DateOnly) As Boolean
            Dim deb = InterServicesDb.DateValue(row, "dtdebutactivite")
            Dim fin = InterServicesDb.DateValue(row, "dtfinactivite")
            Return (Not deb.HasValue OrElse deb.Value <= dt) AndAlso (Not fin.HasValue OrElse fin.Value >= dt)
        End Function

        Private Shared Function Build(row As DataRow) As Tiers
            If row Is Nothing Then Return Nothing
            Dim ti As New Tiers(row)
            Dim principale = ToAdresse(ti)
            ti.AdresseCourrier = principale
            ti.AdresseFacturation = principale
            Dim table = InterServicesDb.Query(
                "SELECT * FROM interservices.tiers_adresse WHERE typetiers = @typetiers AND numerotiers = @numerotiers AND typeadresse IN ('C', 'F')",
                InterServicesDb.Param("@typetiers", CInt(ti.NumeroTiers.TypeTiers)),
                InterServicesDb.Param("@numerotiers", ti.NumeroTiers.Numero))
            Dim courrier = table.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) InterServicesDb.Text(r, "typeadresse") = "C")
            Dim facturation = table.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) InterServicesDb.Text(r, "typeadresse") = "F")
            If courrier IsNot Nothing Then ti.AdresseCourrier = ToAdresse(courrier, ti)
            ti.AdresseFacturation = If(facturation IsNot Nothing, ToAdresse(facturation, ti), ti.AdresseCourrier)
            Return ti
        End Function

        Private Shared Function ToAdresse(ti As Tiers) As GallaTor.Objets.Core.Adresse
            Dim adr As New GallaTor.Objets.Core.Adresse()
            adr.SetCompleteAdresse(ti)
            Return adr
        End Function

        ' An address row; an empty recipient takes the tiers' denomination.
        Private Shared Function ToAdresse(row As DataRow, ti As Tiers) As GallaTor.Objets.Core.Adresse
            Dim adr As New GallaTor.Objets.Core.Adresse()
            Dim dest1 = InterServicesDb.Text(row, "destinataire1")
            adr.SetDestinataire1(If(dest1.Length = 0, ti.Denomination, dest1))
            adr.SetDestinataire2(InterServicesDb.Text(row, "destinataire2"))
            adr.SetComplementAdresse(InterServicesDb.Text(row, "complementadresse"))
            adr.SetAdresseVoie(InterServicesDb.Text(row, "adressevoie"))
            adr.SetDistributionSpeciale(InterServicesDb.Text(row, "distributionspeciale"))
            adr.SetCodePostal(InterServicesDb.Text(row, "codepostal"))
            adr.SetCommune(InterServicesDb.Text(row, "commune"))
            adr.SetPays(InterServicesDb.Text(row, "pays"))
            adr.SetTelephone1(ti.Telephone1)
            adr.SetTelephone2(ti.Telephone2)
            adr.SetFax(ti.Fax)
            adr.SetMail(ti.Mail)
            Return adr
        End Function

    End Class

End Namespace
