Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace UI.WebControls
Partial Public Class HeaderPanel

    ''' <summary>
    ''' Creates the header's controls and wires their handlers; layoutControls places them. The
    ''' find mode, search key and page size controls keep the IDs that the grid's data source and
    ''' the manager look them up by.
    ''' </summary>
    Private Sub initializeControls()
        _titleBarPanel = New Panel
        AddHandler _titleBarPanel.DataBinding, AddressOf titleBar_databinding
        _titleLabel = New Label
        AddHandler _titleLabel.DataBinding, AddressOf titleLabel_databinding

        _toolBarPanel = New Panel
        AddHandler _toolBarPanel.DataBinding, AddressOf toolbarPanel_databinding

        ' Items in the order of SqlMembershipProvider.findMode, which gets the selected index.
        _findModeDropDownList = New DropDownList
        _findModeDropDownList.ID = "FindMode"
        _findModeDropDownList.Items.Add("Email")
        _findModeDropDownList.Items.Add("User Name")
        _findModeDropDownList.Items.Add("Unapproved")

        _searchKeyTextBox = New TextBox
        _searchKeyTextBox.ID = "SearchKey"

        ' The first size is the grid's own page size.
        _pageSizeDropDownList = New DropDownList
        _pageSizeDropDownList.ID = "PageSize"
        _pageSizeDropDownList.Items.Add("20")
        _pageSizeDropDownList.Items.Add("50")
        _pageSizeDropDownList.Items.Add("100")

        _refreshButton = New Button
        _refreshButton.ID = "RefreshButton"
        _refreshButton.CausesValidation = False
        AddHandler _refreshButton.DataBinding, AddressOf refreshButton_databinding
        AddHandler _refreshButton.Click, AddressOf refreshButton_click

        _purchaseHyperlink = New HyperLink
        _purchaseHyperlink.Text = "Purchase"
        _purchaseHyperlink.Target = "_blank"
        AddHandler _purchaseHyperlink.DataBinding, AddressOf purchaseHyperlink_databinding

        _newLinkButton = TemplateBase.GetLinkButton("NewMemberLinkButton", "New Member", False)
        AddHandler _newLinkButton.Click, AddressOf newLinkButton_click
        AddHandler _newLinkButton.DataBinding, AddressOf NewLinkButton_databinding

        _toolsSeparatorLiteral = New LiteralControl("&nbsp;|&nbsp;")

        _toolsLinkButton = TemplateBase.GetLinkButton("ToolsLinkButton", "Tools", False)
        AddHandler _toolsLinkButton.Click, AddressOf _membershipManager.setViewTools
        AddHandler _toolsLinkButton.DataBinding, AddressOf ToolsLinkButton_databinding

        _helpSeparatorLiteral = New LiteralControl("&nbsp;|&nbsp;")

        _helpHyperlink = New HyperLink
        _helpHyperlink.Text = "Help"
        _helpHyperlink.Target = "_blank"
        AddHandler _helpHyperlink.DataBinding, AddressOf helpHyperlink_databinding

        _errorMessagePanel = New Panel
        _errorMessagePanel.Visible = False
        AddHandler _errorMessagePanel.DataBinding, AddressOf errorMessagePanel_databinding
        _errorMessageLabel = New Label
        _errorMessageLabel.ID = "ErrorMessageLabel"
    End Sub

End Class
End Namespace
