Imports System.IO
Imports Lordaren.Apps.GestIpg
Imports Lordaren.Facturation.Editions.Etats
Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Process.Export
Imports Lordaren.InterServices.Objets
Imports Microsoft.Extensions.DependencyInjection

Namespace Global.Lordaren.Facturation.Example

    ''' <summary>
    ''' Plays the application's part: reads the settings, builds the service provider with what the module resolves,
    ''' hands it and the signed-in user over, then runs a short billing scenario through the module's own calls.
    ''' Arguments: [printer] [export folder] (defaults: the default printer, the folder "export").
    ''' </summary>
    Public Module Program

        Public Function Main(args As String()) As Integer
            Dim printer = If(args.Length > 0, args(0), New Drawing.Printing.PrinterSettings().PrinterName)
            Dim exportFolder = Path.GetFullPath(If(args.Length > 1, args(1), "export"))
            Directory.CreateDirectory(exportFolder)

            ' What the application does at start: its services, and the user signed in (from the settings).
            Lordaren.Core.ApplicationServices.Initialize(New ServiceCollection().
                AddSingleton(Of ITiersLoader, DatabaseTiersLoader)().
                AddSingleton(New GestIpgRuntimeSettings()).
                BuildServiceProvider())
            Lordaren.Core.UserContext.SignIn(Lordaren.Core.UserContext.FromSettings())
            Console.WriteLine("Utilisateur : {0}", Lordaren.Core.UserContext.CurrentUser.NomCourt)

            ' Reference data.
            Dim orga = Organisme.GetOrganisme("CA67 ")
            Dim prestations = PrestationCollection.Load(orga)
            Dim tarifs = TarifArticleCollection.Load(DateOnly.FromDateTime(Date.Today))
            Console.WriteLine("Organisme {0} : {1} prestation(s), {2} tarif(s) en vigueur", orga.IdOrganisme, prestations.Count, tarifs.Count)

            ' A contribution for a tiers: its invoice follows.
            ' The contribution type of the example's data (database/91_example_cotisation.sql).
            Dim typeCotis = TypeCotisation.GetTypeCotisation(1)
            Dim cotis As New Cotisation(typeCotis) With {
                .Organisme = orga, .CodeOrganismePrestation = orga.IdOrganisme, .TypeFacture = "F",
                .DateValeur = DateOnly.FromDateTime(Date.Today),
                .NumeroTiers = New IdentifiantTiers("67123001", Lordaren.Core.Entities.TypeTiersEnum.Cheptel, "FR67001"),
                .ModeNombreBovins = "SQ", .NombreBovins = 12D, .AvecNombreBovins = True, .UbeVache = 11.7D, .AvecCvoBovins = True}
            If Not cotis.SaveToDatabase() Then Return Fail("la cotisation n'a pas été enregistrée")
            Dim fact = cotis.Facture
            Console.WriteLine("Cotisation {0} enregistrée, facture {1} : {2:0.00} TTC", cotis.IdComplementCotisation, fact.IdFacture, fact.Total.Ttc)

            ' The invoice goes into billing in a billing request, which is then validated.
            Dim demFact As New DemandeFacturation With {.Organisme = orga, .Annee = fact.Annee, .TypeFacture = fact.TypeFacture,
                                                         .LibelleObjet = "Cotisations " & fact.Annee.Notation4Chiffres,
                                                         .ModeRegroupementFactures = "NORG"}
            Dim pCvo = ParamCvo.NewInstance()
            Dim today = DateOnly.FromDateTime(Date.Today)
            If Not fact.MettreFacturation(today, today.AddMonths(1), pCvo) OrElse Not fact.DemanderFacturationCA67(demFact, pCvo) Then
                Return Fail("la facture n'a pas été mise en facturation")
            End If
            demFact.Factures.Add(fact)
            If Not demFact.SaveToDatabase() Then Return Fail("la demande de facturation n'a pas été enregistrée")
            If Not demFact.ValiderDemande() OrElse Not demFact.SaveToDatabase() Then Return Fail("la demande de facturation n'a pas été validée")
            Console.WriteLine("Demande de facturation {0} validée : {1} facture(s)", demFact.IdDemandeFacturation, demFact.Factures.Count)

            ' The billing-request report, to the printer given.
            ' The PDF queue (cups-pdf) writes each job it prints into the PDF folder of the user's home.
            Dim pdfFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
            Dim before = If(Directory.Exists(pdfFolder), Directory.GetFiles(pdfFolder), Array.Empty(Of String)())
            Dim etat As New ListeDemandeFacturation(demFact, printer, 1, False)
            If Not etat.Print() Then Return Fail("la liste de la demande n'a pas été imprimée")
            Console.WriteLine("Liste de la demande imprimée sur '{0}'", printer)
            For i = 1 To 30
                Dim written = If(Directory.Exists(pdfFolder), Directory.GetFiles(pdfFolder).Except(before).ToArray(), Array.Empty(Of String)())
                If written.Length > 0 Then
                    Console.WriteLine("PDF : {0}", written(0))
                    Exit For
                End If
                Threading.Thread.Sleep(500)
            Next

            ' The Muse export of the request.
            Dim result = New ExportMuse(demFact).ExporterInterfaceFacture(exportFolder, 0)
            If result Is Nothing OrElse Not result.Passed Then Return Fail("l'export Muse n'a pas été fait")
            Console.WriteLine("Export Muse : {0} ({1} octets)", result.ZipFile.FullName, result.ZipFile.Length)
            Return 0
        End Function

        Private Function Fail(what As String) As Integer
            Console.Error.WriteLine("Exemple interrompu : " & what & ".")
            Return 1
        End Function

    End Module

End Namespace
