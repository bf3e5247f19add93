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
            Dim smtp As SmtpSection = CType(WebConfigurationManager.GetSection("system.net/mailSettings/smtp"), SmtpSection)
            If smtp Is Nothing Then Return String.Empty
            Return smtp.From
        End Get
    End Property
End Class

''' <summary>
''' Sends plain text mail the way the site's mailSettings say (server or pickup folder).
''' </summary>
Public Class Emailer
    Public Shared Sub sendMail(ByVal toAddress As String, ByVal subject As String, ByVal body As String, ByVal fromAddress As String)
        Using message As New MailMessage(fromAddress, toAddress, subject, body)
            Dim client As New SmtpClient()
            client.Send(message)
        End Using
    End Sub
End Class
End Namespace
