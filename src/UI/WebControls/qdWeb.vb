Imports System.Web.Configuration
Namespace UI.WebControls
Public Class qdWeb
    Private Const _HelpURLBase = "http://www.vendor.example?app=membershipmanager"
    ''' <summary>
    ''' Reads the MembershipManagerHelpURL app setting on every access. A missing or empty setting
    ''' falls back to the built-in constant.
    ''' </summary>
    Friend Shared ReadOnly Property HelpUrlBase() As String
        Get
            Dim url As String = WebConfigurationManager.AppSettings("MembershipManagerHelpURL")
            If String.IsNullOrEmpty(url) Then
                url = _HelpURLBase
            End If
            Return url
        End Get
    End Property
    Friend Shared ReadOnly Property PurchaseURL() As String
        Get
            ' Both links append an "&view=" parameter to the base, so the base must already carry
            ' a query string.
            Return HelpUrlBase & "&view=purchase"
        End Get
    End Property
    Friend Shared ReadOnly Property AboutURL() As String
        Get
            Return HelpUrlBase & "&view=about"
        End Get
    End Property
End Class
End Namespace
