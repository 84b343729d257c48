' Stand-in for the product's Lordaren.Apps.GestIpg application settings: only the members Lordaren.Facturation calls.
Imports System.Net.Mail

Namespace Lordaren.Apps.GestIpg

    ''' <summary>
    ''' Run-time settings of the application, registered in its service provider: the site it runs on (a test site sends
    ''' mails to the designer only), the designer's mail address and the SMTP server, from the settings LORDAREN_SMTP_HOST
    ''' (default "localhost") and LORDAREN_SMTP_PORT (default 2525).
    ''' </summary>
    Public Class GestIpgRuntimeSettings

        Public Const DefaultSmtpHost As String = "localhost"
        Public Const DefaultSmtpPort As Integer = 2525
        Public Const DefaultMailConcepteur As String = "concepteur@localhost"

        ''' <summary>Settings read from the environment, on the production site.</summary>
        Public Sub New()
            Me.New(GallaTor.Config.SiteExecProg.Production, DefaultMailConcepteur)
        End Sub

        Public Sub New(siteExecution As GallaTor.Config.SiteExecProg, mailConcepteur As String)
            Me.SiteExecution = siteExecution
            Me.MailConcepteur = If(String.IsNullOrWhiteSpace(mailConcepteur), DefaultMailConcepteur, mailConcepteur.Trim())
            Dim host As String = Environment.GetEnvironmentVariable("LORDAREN_SMTP_HOST")
            SmtpHost = If(String.IsNullOrWhiteSpace(host), DefaultSmtpHost, host.Trim())
            Dim portText As String = Environment.GetEnvironmentVariable("LORDAREN_SMTP_PORT")
            Dim port As Integer
            If String.IsNullOrWhiteSpace(portText) Then
                port = DefaultSmtpPort
            ElseIf Not Integer.TryParse(portText.Trim(), Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, port) OrElse port < 1 OrElse port > 65535 Then
                Throw New InvalidOperationException("Le paramètre LORDAREN_SMTP_PORT '" & portText & "' n'est pas un port valide.")
            End If
            SmtpPort = port
        End Sub

        ''' <summary>Site the application runs on.</summary>
        Public Property SiteExecution As GallaTor.Config.SiteExecProg

        ''' <summary>Mail address of the application's designer (receives the mails sent in test mode).</summary>
        Public Property MailConcepteur As String

        Public ReadOnly Property SmtpHost As String
        Public ReadOnly Property SmtpPort As Integer

        ''' <summary>A new SMTP client on the server of the settings (the caller disposes it).</summary>
        Public ReadOnly Property ClientSmtp As SmtpClient
            Get
                Return New SmtpClient(SmtpHost, SmtpPort) With {
                    .DeliveryMethod = SmtpDeliveryMethod.Network,
                    .EnableSsl = False,
                    .UseDefaultCredentials = False
                }
            End Get
        End Property

    End Class

End Namespace
