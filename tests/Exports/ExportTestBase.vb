Imports System.IO
Imports System.IO.Compression
Imports GallaTor.Objets.References
Imports GallaTor.UI.Core
Imports Lordaren.Core.Entities
Imports Lordaren.Facturation.Objets
Imports Lordaren.InterServices.Objets

Namespace Exports

    ''' <summary>
    ''' Base of the export tests: the database laid anew (90_example_data.sql: organisation CA67 (accounting CAB, Muse
    ''' establishment 067), the herd 67123001 (Octagri OCT001) and the farm 67456002 (OCT002), the prestation IPG, the
    ''' tariffs 1 (tag, 10 € HT, VAT 20 %) and 2 (CVO, 3 € HT, VAT 5.5 %); 60_exports.sql: their Octagri companies and
    ''' Muse tiers and the export parameters), a folder of the test for the files the exports write, and the messages
    ''' the module shows, kept to check that a refusal gives its reason.
    ''' The exports build their paths the Windows way (destination &amp; "\name"): on this system "\" is a character of a
    ''' file name, so "dest\name" is a file beside dest named "dest\name". The tests build the same names.
    ''' </summary>
    Public MustInherit Class ExportTestBase
        Inherits DatabaseTest

        Protected Shared ReadOnly TiersGaec As New IdentifiantTiers("67123001", TypeTiersEnum.Cheptel, "FR67001")
        Protected Shared ReadOnly TiersEarl As New IdentifiantTiers("67456002", TypeTiersEnum.Exploitation)

        Private ReadOnly _Folder As String

        Protected Sub New()
            _Folder = Path.Combine(Path.GetTempPath(), "lordaren-exports-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(_Folder)
            UserMessage.InputReader = New StringReader(String.Empty)
        End Sub

        Public Overrides Sub Dispose()
            MyBase.Dispose()
            UserMessage.InputReader = Nothing
            If Directory.Exists(_Folder) Then Directory.Delete(_Folder, True)
        End Sub

        ''' <summary>The destination folder given to the exports (its files land beside it, see the class).</summary>
        Protected ReadOnly Property Destination As String
            Get
                Return Path.Combine(_Folder, "out")
            End Get
        End Property

        ''' <summary>The names of the files and folders the test's exports left (temporary ones are removed by the exports).</summary>
        Protected ReadOnly Property FichiersEcrits As String()
            Get
                Return Directory.GetFileSystemEntries(_Folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray()
            End Get
        End Property

        Protected Shared ReadOnly Property Orga As Organisme
            Get
                Return Organisme.GetOrganisme("CA67 ")
            End Get
        End Property

        ''' <summary>The accounting of CA67 (CAB).</summary>
        Protected Shared ReadOnly Property ComptaCA67 As Comptabilite
            Get
                Return Orga.Comptabilite
            End Get
        End Property

        Protected Shared Function Sql(query As String, ParamArray values As Object()) As Object
            Return TestDatabase.Scalar(query, values)
        End Function

        ''' <summary>
        ''' A new invoice of the prestation IPG for a tiers at its billing address, of 2026, value date 2 March 2026, saved, with
        ''' <paramref name="nbBoucles"/> tags and <paramref name="nbCvo"/> CVO units.
        ''' </summary>
        Protected Shared Function FactureEnregistree(tiers As IdentifiantTiers, typeFacture As String, nbBoucles As Decimal, nbCvo As Decimal, Optional tauxRemise As Decimal = 0D) As Facture
            Dim fact As New Facture()
            fact.NumeroTiers = tiers
            ' Billed at the tiers' billing address.
            fact.SetCompleteAdresse(fact.Tiers.AdresseFacturation)
            fact.Prestation = Lordaren.Facturation.Objets.Prestation.GetPrestation(1)
            fact.Annee = New Annee(2026)
            fact.Organisme = Orga
            fact.OrigineCreation = "C"
            fact.SetDateValeur(New DateOnly(2026, 3, 2))
            fact.TypeFacture = typeFacture
            For Each ligne In {(1, nbBoucles), (2, nbCvo)}
                If ligne.Item2 <> 0 Then
                    fact.Articles.Add(New Article With {.CodeFacture = -1, .NombreElement = ligne.Item2, .TauxRemise = tauxRemise, .TarifArticle = TarifArticle.GetTarifArticle(ligne.Item1)})
                End If
            Next
            fact.RecalculTotaux()
            If Not fact.SaveToDatabase() Then Throw New InvalidOperationException("The test invoice could not be saved.")
            Return fact
        End Function

        ''' <summary>
        ''' A billing request of CA67 for 2026 (grouped by company), made as the application makes one: the invoices put into
        ''' it (DemanderFacturationCA67) and the request saved with them.
        ''' </summary>
        Protected Shared Function DemandeEnregistree(typeFacture As String, objet As String, ParamArray factures As Facture()) As DemandeFacturation
            Dim dem As New DemandeFacturation()
            dem.Organisme = Orga
            dem.Annee = New Annee(2026)
            dem.TypeFacture = typeFacture
            dem.LibelleObjet = objet
            dem.ModeRegroupementFactures = "COMP"
            If typeFacture = "P" Then
                ' A direct-debit request falls due before its settlement.
                dem.DateEcheance = GallaTor.TimeDateHelpers.DateOnlyHelper.Now.AddDays(20)
                dem.DateReglement = GallaTor.TimeDateHelpers.DateOnlyHelper.Now.AddDays(30)
            End If
            For Each fact In factures
                ' An invoice with CVO is billed with the CVO settings.
                If Not fact.DemanderFacturationCA67(dem, If(fact.HasCvo, ParamCvo.NewInstance(), Nothing)) Then Throw New InvalidOperationException("The invoice could not be put into the request.")
                dem.Factures.Add(fact)
            Next
            If Not dem.SaveToDatabase() Then Throw New InvalidOperationException("The test billing request could not be saved.")
            Return dem
        End Function

        ''' <summary>
        ''' The entries of a zip, by name, with their content. An entry is named after its file's name (see the class: a
        ''' temporary file "out\temp_zip\FACTU.TXT" gives that entry name); the key is the part after the last "\".
        ''' </summary>
        Protected Shared Function LireZip(zipFile As String) As Dictionary(Of String, Byte())
            Dim res As New Dictionary(Of String, Byte())
            Using archive = System.IO.Compression.ZipFile.OpenRead(zipFile)
                For Each entry In archive.Entries
                    Using s = entry.Open(), ms As New MemoryStream()
                        s.CopyTo(ms)
                        res.Add(entry.FullName.Substring(entry.FullName.LastIndexOf("\"c) + 1), ms.ToArray())
                    End Using
                Next
            End Using
            Return res
        End Function

        Protected Shared Function Lignes(content As Byte()) As String()
            Return Text.Encoding.UTF8.GetString(content).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        End Function

    End Class

End Namespace
