Imports System.Net
Imports System.Net.Configuration
Imports System.Net.Mail
Imports System.Web.Configuration

Namespace Security
''' <summary>
''' The site's sender address: the from attribute of system.net/mailSettings/smtp.
''' </summary>
Public Class SysEmail
    Public Shared ReadOnly Property service() As String
        Get
            Dim smtp As SmtpSection = Settings()
            If smtp Is Nothing Then Return String.Empty
            Return smtp.From
        End Get
    End Property

    ''' <summary>
    ''' The site's mail settings, read through the web configuration.
    ''' </summary>
    Friend Shared Function Settings() As SmtpSection
        Return CType(WebConfigurationManager.GetSection("system.net/mailSettings/smtp"), SmtpSection)
    End Function
End Class

''' <summary>
''' Sends plain text mail the way the site's mail settings say: to a pickup folder or a server.
''' </summary>
Public Class Emailer
    Public Shared Sub sendMail(ByVal toAddress As String, ByVal subject As String, ByVal body As String, ByVal fromAddress As String)
        Dim smtp As SmtpSection = SysEmail.Settings()
        Using message As New MailMessage(fromAddress, toAddress, subject, body), client As New SmtpClient()
            If smtp IsNot Nothing Then
                client.DeliveryMethod = smtp.DeliveryMethod
                client.PickupDirectoryLocation = smtp.SpecifiedPickupDirectory.PickupDirectoryLocation
                If Not String.IsNullOrEmpty(smtp.Network.Host) Then
                    client.Host = smtp.Network.Host
                    client.Port = smtp.Network.Port
                    client.EnableSsl = smtp.Network.EnableSsl
                    If Not String.IsNullOrEmpty(smtp.Network.UserName) Then client.Credentials = New NetworkCredential(smtp.Network.UserName, smtp.Network.Password)
                End If
            End If
            client.Send(message)
        End Using
    End Sub
End Class
End Namespace
