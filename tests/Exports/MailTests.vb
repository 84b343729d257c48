Imports System.IO
Imports Lordaren.Apps.GestIpg
Imports Lordaren.Authentication.Entities
Imports Lordaren.ComptaMuse.Objets
Imports Lordaren.Facturation.Process.Export
Imports Microsoft.Extensions.DependencyInjection
Imports Xunit

Namespace Exports

    ''' <summary>
    ''' The mail of an export to accounting, sent over SMTP to the sink of the settings (LORDAREN_SMTP_PORT), and
    ''' read back from the sink's maildir (LORDAREN_SMTP_MAILDIR).
    ''' </summary>
    Public Class MailTests
        Inherits ExportTestBase

        Private Shared ReadOnly Property Maildir As String
            Get
                Return If(Environment.GetEnvironmentVariable("LORDAREN_SMTP_MAILDIR"), "/tmp/lordaren-mail")
            End Get
        End Property

        ''' <summary>The raw message the sink received with that subject (it may take a moment to land).</summary>
        Private Shared Function MessageRecu(sujet As String) As String
            For essai = 1 To 50
                Dim dossier = Path.Combine(Maildir, "new")
                If Directory.Exists(dossier) Then
                    For Each f In Directory.GetFiles(dossier)
                        Dim texte = File.ReadAllText(f)
                        If texte.Contains(sujet, StringComparison.Ordinal) Then Return texte
                    Next
                End If
                Threading.Thread.Sleep(100)
            Next
            Return Nothing
        End Function

        Private Shared Function Entete(message As String, nom As String) As String
            Dim ligne = message.Split({vbCrLf, vbLf}, StringSplitOptions.None).FirstOrDefault(Function(l) l.StartsWith(nom & ":", StringComparison.OrdinalIgnoreCase))
            Return If(ligne Is Nothing, Nothing, ligne.Substring(nom.Length + 1).Trim())
        End Function

        ''' <summary>The parts of a multipart message: their Content-Type and their content (base64 decoded).</summary>
        Private Shared Function Parties(message As String) As List(Of (Type As String, Contenu As Byte()))
            Dim texte = message.Replace(vbCrLf, vbLf)
            Dim i = texte.IndexOf("boundary=", StringComparison.Ordinal) + "boundary=".Length
            Dim fin = texte.IndexOf(vbLf, i)
            Dim limite = "--" & texte.Substring(i, fin - i).Trim().Trim(""""c)
            Dim res As New List(Of (Type As String, Contenu As Byte()))
            For Each partie In texte.Split(limite).Skip(1).Select(Function(x) x.TrimStart(ChrW(10)))
                Dim sep = partie.IndexOf(vbLf & vbLf, StringComparison.Ordinal)
                If sep < 0 Then Continue For
                Dim entetes = partie.Substring(0, sep)
                Dim type = entetes.Split(vbLf).FirstOrDefault(Function(l) l.StartsWith("Content-Type:", StringComparison.OrdinalIgnoreCase))
                If type Is Nothing Then Continue For
                type = type.Substring(13).Trim().TrimEnd(";"c)
                res.Add((type, Convert.FromBase64String(partie.Substring(sep).Replace(vbLf, "").Trim())))
            Next
            Return res
        End Function

        ''' <summary>
        ''' The sink (aiosmtpd's Mailbox handler) writes into the maildir's tmp folder and moves the message into new; a
        ''' maildir folder made beforehand without them would make it refuse the message.
        ''' </summary>
        Private Shared Sub DossiersMaildir()
            For Each sousDossier In {"tmp", "new", "cur"}
                Directory.CreateDirectory(Path.Combine(Maildir, sousDossier))
            Next
        End Sub

        <Fact>
        Public Sub ExportMail_GoesToTheDesignerInTestMode_ToAccountingOtherwise_WithTheZipAttached_AndTheUserCopied()
            DossiersMaildir()
            Sql("UPDATE muse.tiers SET remise = 5")
            Dim zip = New ExportMuse(ComptaCA67).ExporterInterfaceTiers(Destination, 0)
            Dim user As New User("Utilisateur Test", "TEST", {"ADMIN"}, "test@localhost")
            Dim alertes = TiersExterneMuseCollection.NewInstance
            Sql("INSERT INTO muse.tiers_externe (coetab, idtiers, natier, cotier, raisoc, commun) VALUES ('067', 4711, 'M', 'OCT009', 'Ferme Externe', 'Colmar')")
            alertes.Add(TiersExterneMuse.Load(ComptaCA67, "M", "OCT009"))

            ' The settings of the tests' services are those of a test site: the designer receives it.
            Dim sujet = "Export MUSE " & Guid.NewGuid().ToString("N")
            Assert.True(ExportMuse.EnvoyerMailFichierExport(Lordaren.Core.ApplicationServices.Services, user, sujet, "Voici l'export.", zip, alertes))
            Dim recu = MessageRecu(sujet)
            Assert.NotNull(recu)
            Assert.Equal("concepteur@localhost", Entete(recu, "To"))
            Assert.Equal("test@localhost", Entete(recu, "Cc"))
            Assert.Contains("robot@facturation.example", Entete(recu, "From"))
            Dim morceaux = Parties(recu)
            Assert.Equal({"text/html; charset=utf-8", "application/zip"}, morceaux.Select(Function(p) p.Type).ToArray())
            Assert.Equal(File.ReadAllBytes(zip.FullName), morceaux(1).Contenu)
            ' The HTML body carries the text and the external tiers to take into Muse first.
            Dim corps = Text.Encoding.UTF8.GetString(morceaux(0).Contenu)
            Assert.Contains("Voici l'export.", corps)
            Assert.Contains("4711", corps)
            Assert.Contains("Ferme Externe", corps)

            ' On the production site, the accounting's addresses of COMPTA_DEST_MAIL receive it.
            Dim production As IServiceProvider = New ServiceCollection().AddSingleton(New GestIpgRuntimeSettings()).BuildServiceProvider()
            Lordaren.Hosting.ApplicationContext.ModeTest = False
            sujet = "Export MUSE " & Guid.NewGuid().ToString("N")
            Assert.True(ExportMuse.EnvoyerMailFichierExport(production, user, sujet, "Voici l'export.", zip, Nothing))
            recu = MessageRecu(sujet)
            Assert.NotNull(recu)
            Assert.Equal("compta@localhost, compta.titres@localhost", Entete(recu, "To"))

            ' No file to attach: no mail.
            Assert.False(ExportMuse.EnvoyerMailFichierExport(production, user, sujet, "Voici l'export.", New FileInfo(zip.FullName & ".absent"), Nothing))
            Assert.True(MessageShown("n'est pas définie ou n'est plus accessible"))
        End Sub

    End Class

End Namespace
