' Shows the selected member's user name and email in one label, or a placeholder when none is
' selected, and restyles itself on every bind from the parent's CurrentUserPanelStyle.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace UI.WebControls

<ToolboxItem(False)> _
Public Class CurrentUserPanel
    'inherited to overcome dreaded "FILE ALREADY COMPILED as ASCX" error
    Inherits Panel

    Private _membershipManager As MembershipManager
    Private _currentUserLabel As Label

    Friend Sub New(ByVal parentControl As MembershipManager)
        _membershipManager = parentControl
        Me.Style.Add(HtmlTextWriterStyle.Padding, MembershipManager.constants.BarPanelPadding)
        _currentUserLabel = New Label
        Me.Controls.Add(_currentUserLabel)
    End Sub

    Private Sub CurrentUserLabel_DataBinding(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    ''' <summary>
    ''' The text is set before the base DataBind and the style is applied after it. Both values are
    ''' HTML-encoded because the label renders its text as markup.
    ''' </summary>
    Public Overrides Sub DataBind()
        If _membershipManager.CurrentUser Is Nothing Then
            _currentUserLabel.Text = "No User selected"
        Else
            _currentUserLabel.Text = String.Format("{0} / {1}", System.Web.HttpUtility.HtmlEncode(_membershipManager.CurrentUser.UserName), System.Web.HttpUtility.HtmlEncode(_membershipManager.CurrentUser.Email))
        End If
        MyBase.DataBind()
        Me.ApplyStyle(_membershipManager.CurrentUserPanelStyle)
    End Sub

End Class
End Namespace
