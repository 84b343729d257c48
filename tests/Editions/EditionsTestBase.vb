Imports System.IO
Imports GallaTor.Objets.References
Imports Lordaren.Core.Entities
Imports Lordaren.Facturation.Objets
Imports Lordaren.InterServices.Objets
Imports Xunit

Namespace Editions

    ''' <summary>
    ''' Base of the edition tests: the database laid anew, invoices made as the module makes them, the letter model
    ''' the test mail merges use registered in FAC_EDI_MODELE, and the PDF files the CUPS queue <c>PDF</c> (cups-pdf)
    ''' writes for the jobs printed.
    ''' </summary>
    Public MustInherit Class EditionsTestBase
        Inherits DatabaseTest

        Public Const Imprimante As String = "PDF"

        ''' <summary>The tiers of 90_example_data.sql: GAEC du Tilleul and Earl des Vergers.</summary>
        Protected Shared ReadOnly TiersGaec As New IdentifiantTiers("67123001", TypeTiersEnum.Cheptel, "FR67001")
        Protected Shared ReadOnly TiersEarl As New IdentifiantTiers("67456002", TypeTiersEnum.Exploitation)

        Protected Sub New()
            ' The letter models of the test mail merges (101: a cheque return letter, 102: a manufacturer order letter, 103: a call for contribution, 104: a letter to a tiers).
            TestDatabase.Scalar("INSERT INTO dbo.fac_edi_modele (idmodele, typedocument, libmodele) VALUES ($1, $2, $3)",
                                ModelesTest.CodeLettreFacture, CInt(Lordaren.Facturation.Editions.TypeDocEdit.RenvoiCheque), "Lettre de renvoi de chèque (test)")
            TestDatabase.Scalar("INSERT INTO dbo.fac_edi_modele (idmodele, typedocument, libmodele) VALUES ($1, $2, $3)",
                                ModelesTest.CodeBonFabricant, CInt(Lordaren.Facturation.Editions.TypeDocEdit.BonCommandeFabricant), "Bon de commande fabricant (test)")
            TestDatabase.Scalar("INSERT INTO dbo.fac_edi_modele (idmodele, typedocument, libmodele) VALUES ($1, $2, $3)",
                                ModelesTest.CodeAppelCotisation, CInt(Lordaren.Facturation.Editions.TypeDocEdit.AppelCotisationBovin), "Appel de cotisation bovine (test)")
            TestDatabase.Scalar("INSERT INTO dbo.fac_edi_modele (idmodele, typedocument, libmodele) VALUES ($1, $2, $3)",
                                ModelesTest.CodeCourrierTiers, CInt(Lordaren.Facturation.Editions.TypeDocEdit.NonDefini), "Courrier au tiers (test)")
        End Sub

        Protected Shared ReadOnly Property Orga As Organisme
            Get
                Return Organisme.GetOrganisme("CA67 ")
            End Get
        End Property

        ''' <summary>A new invoice of the prestation IPG for a tiers: tags at 10 € HT (VAT 20 %) and CVO at 3 € HT (VAT 5.5 %).</summary>
        Protected Shared Function NouvelleFacture(tiers As IdentifiantTiers, nbBoucles As Decimal, nbCvo As Decimal) As Facture
            Dim fact As New Facture()
            fact.NumeroTiers = tiers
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
            Return fact
        End Function

        Protected Shared Function NouvelleFactureEnregistree(tiers As IdentifiantTiers, nbBoucles As Decimal, nbCvo As Decimal) As Facture
            Dim fact = NouvelleFacture(tiers, nbBoucles, nbCvo)
            Assert.True(fact.SaveToDatabase())
            Return fact
        End Function

        ''' <summary>A contribution of the type 1 (91_example_cotisation.sql: bovine identification 2026 of CA67), billed on save.</summary>
        Protected Shared Function CotisationEnregistree(tiers As Lordaren.InterServices.Objets.IdentifiantTiers, nbBovins As Decimal) As Cotisation
            Dim cotis As New Cotisation(TypeCotisation.GetTypeCotisation(1))
            cotis.NumeroTiers = tiers
            cotis.Organisme = Orga
            cotis.CodeOrganismePrestation = Orga.IdOrganisme
            cotis.TypeFacture = "F"
            cotis.DateValeur = New DateOnly(2026, 3, 2)
            cotis.ModeNombreBovins = "SQ"
            cotis.NombreBovins = nbBovins
            cotis.AvecNombreBovins = True
            Assert.True(cotis.SaveToDatabase())
            Return cotis
        End Function

        Protected Shared Function Sql(query As String, ParamArray values As Object()) As Object
            Return TestDatabase.Scalar(query, values)
        End Function

#Region "PDF queue"

        ''' <summary>The folder cups-pdf writes into (Out ${HOME}/PDF of /etc/cups/cups-pdf.conf, for the user printing).</summary>
        Protected Shared ReadOnly Property DossierPdf As String
            Get
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
            End Get
        End Property

        ''' <summary>The PDF files there now (taken before a print, to find the file of the job afterwards).</summary>
        Protected Shared Function FichiersPdf() As HashSet(Of String)
            If Not Directory.Exists(DossierPdf) Then Return New HashSet(Of String)
            Return New HashSet(Of String)(Directory.GetFiles(DossierPdf, "*.pdf"))
        End Function

        ''' <summary>
        ''' Waits for the PDF of a job printed after <paramref name="avant"/> was taken: a new file whose text holds
        ''' <paramref name="marqueur"/> (other jobs may print to the queue at the same time). Fails after 60 s.
        ''' </summary>
        Protected Shared Function AttendrePdf(avant As HashSet(Of String), marqueur As String) As String
            Dim limite = Date.UtcNow.AddSeconds(60)
            Dim vus As New Dictionary(Of String, Long)
            While Date.UtcNow < limite
                For Each f In FichiersPdf().Where(Function(x) Not avant.Contains(x))
                    Dim taille = New FileInfo(f).Length
                    ' cups-pdf writes the file in several steps: wait until its size holds still.
                    Dim precedente As Long
                    If vus.TryGetValue(f, precedente) AndAlso precedente = taille AndAlso taille > 0 Then
                        Dim texte = TextePdf(f)
                        If texte.Contains(marqueur) Then Return f
                    End If
                    vus(f) = taille
                Next
                Threading.Thread.Sleep(500)
            End While
            Assert.Fail($"Aucun PDF contenant « {marqueur} » n'est arrivé dans {DossierPdf}.")
            Return Nothing
        End Function

        ''' <summary>The page count pdfinfo gives.</summary>
        Protected Shared Function PagesPdf(fichier As String) As Integer
            Dim info = Executer("pdfinfo", fichier)
            Dim ligne = info.Split(ChrW(10)).First(Function(l) l.StartsWith("Pages:", StringComparison.Ordinal))
            Return Integer.Parse(ligne.Substring(6).Trim(), Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The text pdftotext reads (layout kept), pages separated by form feeds.</summary>
        Protected Shared Function TextePdf(fichier As String) As String
            ' The ligatures the fonts draw (ﬁ, ﬂ) are read back as the letters they stand for.
            Return Executer("pdftotext", "-layout", fichier, "-").Replace("ﬁ", "fi").Replace("ﬂ", "fl")
        End Function

        Private Shared Function Executer(programme As String, ParamArray args As String()) As String
            Dim psi As New ProcessStartInfo(programme) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
            For Each a In args
                psi.ArgumentList.Add(a)
            Next
            Using p = System.Diagnostics.Process.Start(psi)
                Dim errTask = p.StandardError.ReadToEndAsync()
                Dim sortie = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                Return sortie
            End Using
        End Function

#End Region

    End Class

End Namespace
