' Builds the header above the member views. It has a title bar, a toolbar with search, page-size
' and refresh controls on the left and purchase, new, tools and help links on the right, and an
' error strip. The constructor creates the controls and then nests them into panels and a one-row
' table. The databinding handlers read the parent's settings each time to set text, styles and
' visibility. Every handler shares the parent, and SetErrorMessage lets the parent show or hide
' the error strip at any time.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls


Namespace UI.WebControls
<ToolboxItem(False)> _
Partial Public Class HeaderPanel
    'inherited to overcome dreaded "FILE ALREADY COMPILED as ASCX" error
    Inherits Panel

    Private _membershipManager As MembershipManager

    Private _titleBarPanel As Panel
    Private _titleLabel As Label

    Private _toolBarPanel As Panel
    Private _findModeDropDownList As DropDownList

    Private _searchKeyTextBox As TextBox

    Private _pageSizeDropDownList As DropDownList

    Private _refreshButton As Button

    Private _helpSeparatorLiteral As LiteralControl
    Private _helpHyperlink As HyperLink

    Private _purchaseHyperlink As HyperLink

    Private _newLinkButton As LinkButton
    Private _toolsLinkButton As LinkButton

    Private _toolsSeparatorLiteral As LiteralControl

    Private _errorMessagePanel As Panel
    Private _errorMessageLabel As Label


#Region " DataBinding and Formatting Code "


    ''' <summary>
    ''' initializeControls must run first, because layoutControls adds the fields it creates into
    ''' the panels.
    ''' </summary>
    Friend Sub New(ByVal parentControl As MembershipManager)
        _membershipManager = parentControl
        initializeControls()
        layoutControls()

    End Sub

    Private Sub layoutControls()
        _titleBarPanel.Controls.Add(_titleLabel)
        Me.Controls.Add(_titleBarPanel)

        Dim toolbarTable As New Table
        toolbarTable.CellPadding = 0
        toolbarTable.CellSpacing = 0
        toolbarTable.Width = New Unit(100, UnitType.Percentage)

        Dim cell As TableCell

        Dim row As New TableRow

        cell = New TableCell
        cell.Controls.Add(_findModeDropDownList)
        cell.Controls.Add(_searchKeyTextBox)
        cell.Controls.Add(_pageSizeDropDownList)
        cell.Controls.Add(_refreshButton)
        row.Cells.Add(cell)
        ' When the control is bound to one user ID, the whole search cell is hidden, leaving only
        ' the links.
        cell.Visible = Not _membershipManager.BindToUserID

        cell = New TableCell
        cell.HorizontalAlign = HorizontalAlign.Right
        cell.Controls.Add(_purchaseHyperlink)
        ' Fixed spaces separate the purchase link from the option links; the separators between
        ' the options are toggled in the databinding handlers.
        cell.Controls.Add(New LiteralControl("&nbsp;&nbsp;&nbsp;"))
        cell.Controls.Add(_newLinkButton)
        cell.Controls.Add(_toolsSeparatorLiteral)
        cell.Controls.Add(_toolsLinkButton)
        cell.Controls.Add(_helpSeparatorLiteral)
        cell.Controls.Add(_helpHyperlink)
        row.Cells.Add(cell)

        toolbarTable.Rows.Add(row)

        _toolBarPanel.Controls.Add(toolbarTable)
        Me.Controls.Add(_toolBarPanel)

        _errorMessagePanel.Controls.Add(_errorMessageLabel)
        Me.Controls.Add(_errorMessagePanel)
    End Sub

    Private Sub titleBar_databinding(ByVal sender As Object, ByVal e As EventArgs)
        ' Padding is added before ApplyStyle, which copies the parent's title bar style settings
        ' on top.
        CType(sender, Panel).Style.Add(HtmlTextWriterStyle.Padding, MembershipManager.constants.BarPanelPadding)
        CType(sender, Panel).ApplyStyle(_membershipManager.TitleBarStyle)
    End Sub

    Private Sub ToolsLinkButton_databinding(ByVal sender As Object, ByVal e As EventArgs)
        ' The help separator shows only when help and at least one of the other two options are
        ' visible. For example, with help on, new on and tools off, True And (True Or False) shows
        ' it, while the tools separator, False And True, is hidden. The same formulas run in the
        ' new-link and help handlers, so the result does not depend on which one binds first.
        _helpSeparatorLiteral.Visible = (_membershipManager.HelpOptionVisible And (_membershipManager.NewMemberOptionVisible Or _membershipManager.ToolsOptionVisible))
        _toolsSeparatorLiteral.Visible = _membershipManager.ToolsOptionVisible And _membershipManager.NewMemberOptionVisible
        CType(sender, LinkButton).Visible = _membershipManager.ToolsOptionVisible
    End Sub

    Private Sub NewLinkButton_databinding(ByVal sender As Object, ByVal e As EventArgs)
        _helpSeparatorLiteral.Visible = (_membershipManager.HelpOptionVisible And (_membershipManager.NewMemberOptionVisible Or _membershipManager.ToolsOptionVisible))
        _toolsSeparatorLiteral.Visible = _membershipManager.ToolsOptionVisible And _membershipManager.NewMemberOptionVisible
        CType(sender, LinkButton).Visible = _membershipManager.NewMemberOptionVisible
    End Sub

    Private Sub titleLabel_databinding(ByVal sender As Object, ByVal e As EventArgs)
        Dim caption As String = _membershipManager.Title
        ' A missing license and an expiring one both mark the title; the purchase link uses the
        ' same test.
        If _membershipManager.license Is Nothing OrElse TypeOf _membershipManager.license Is ExpiringLicense Then
            caption += " (Unlicensed)"
        End If
        CType(sender, Label).Text = caption
    End Sub

    Private Sub toolbarPanel_databinding(ByVal sender As Object, ByVal e As EventArgs)
        CType(sender, Panel).Style.Add(HtmlTextWriterStyle.Padding, MembershipManager.constants.BarPanelPadding)
        CType(sender, Panel).ApplyStyle(_membershipManager.ToolBarStyle)
        ' Hides the whole toolbar, including the search controls and the links, when the parent
        ' turns it off.
        CType(sender, Panel).Visible = _membershipManager.ToolbarVisible
    End Sub

    Private Sub refreshButton_databinding(ByVal sender As Object, ByVal e As EventArgs)
        CType(sender, Button).Text = "Go"
    End Sub

    Private Sub refreshButton_click(ByVal sender As Object, ByVal e As EventArgs)
        ' Rebinds the entire parent, so every header handler runs again along with the rest of the
        ' control.
        _membershipManager.DataBind()
    End Sub

    Private Sub newLinkButton_click(ByVal sender As Object, ByVal e As EventArgs)
        _membershipManager.setView(MembershipManager.TemplateViews.newMember)
    End Sub

    Private Sub helpHyperlink_databinding(ByVal sender As Object, ByVal e As EventArgs)
        CType(sender, HyperLink).ForeColor = _membershipManager.ToolBarStyle.ForeColor
        ' The help link carries the current view name as a query value, so its target changes with
        ' each view.
        CType(sender, HyperLink).NavigateUrl = qdWeb.HelpUrlBase & "&view=" & _membershipManager.CurrentView.ToString
        _helpSeparatorLiteral.Visible = (_membershipManager.HelpOptionVisible And (_membershipManager.NewMemberOptionVisible Or _membershipManager.ToolsOptionVisible))
        CType(sender, HyperLink).Visible = _membershipManager.HelpOptionVisible
    End Sub

    Private Sub purchaseHyperlink_databinding(ByVal sender As Object, ByVal e As EventArgs)
        CType(sender, HyperLink).ForeColor = _membershipManager.ToolBarStyle.ForeColor
        CType(sender, HyperLink).NavigateUrl = qdWeb.PurchaseURL
        CType(sender, HyperLink).Visible = IsNothing(_membershipManager.license) OrElse TypeOf _membershipManager.license Is ExpiringLicense
    End Sub

    Private Sub errorMessagePanel_databinding(ByVal sender As Object, ByVal e As EventArgs)
        CType(sender, Panel).Style.Add(HtmlTextWriterStyle.Padding, MembershipManager.constants.BarPanelPadding)
        CType(sender, Panel).ApplyStyle(_membershipManager.ErrorPanelStyle)

    End Sub

    Friend Sub SetErrorMessage(ByVal message As String)
        _errorMessageLabel.Text = message
        ' Nothing or an empty string clears the text and hides the strip.
        _errorMessagePanel.Visible = Not String.IsNullOrEmpty(message)
    End Sub

#End Region
End Class

End Namespace
