' Manages membership roles through the Roles API. It lists every role and lets the user create a
' role, delete the selected one after a warning, or list the selected role's users. The
' constructor builds four sub-panels in the shared content cell and then shows the list. The
' toolbar links and the OK and Cancel buttons switch which sub-panel is visible, and the toolbar
' is hidden while a sub-panel is open. Successful changes return to the list and call DataBind,
' whose DataBinding handler reloads the roles from the provider. Errors from any step appear in
' the inherited error strip instead of being thrown.
Imports System.ComponentModel
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace UI.WebControls

<ToolboxItem(False)> _
Public Class RolesPanel
    Inherits PanelBase


    Private _mainPanel As Panel
    Private _deletePanel As Panel
    Private _createPanel As Panel
    Private _showUsersPanel As Panel

    Private _listBox As ListBox
    Private _createRoleTextBox As TextBox
    Private _warningLabel As LiteralControl
    Private _usersLabel As LiteralControl
    Private _usersListBox As ListBox

    ''' <summary>
    ''' The role list and the create, delete and show-users sub-panels; only the list shows at first.
    ''' </summary>
    Friend Sub New(ByVal parentControl As MembershipManager)
        MyBase.New(parentControl)
        TitleText = "Membership Roles"
        BuildToolbar()

        _mainPanel = TemplateBase.GetPanel("RolesMainPanel")
        _listBox = TemplateBase.GetListBox("RolesListBox", 200, 250, False)
        _mainPanel.Controls.Add(_listBox)
        _mainPanel.Controls.Add(TemplateBase.getDiv)
        _mainPanel.Controls.Add(GetBackLinkButton("RolesBackLinkButton"))
        _mainPanel.Controls.Add(TemplateBase.endDiv)
        ContentContainer.Controls.Add(_mainPanel)

        _createPanel = TemplateBase.GetPanel("CreateRolePanel")
        _createPanel.Controls.Add(TemplateBase.GetLabel("CreateRolePromptLabel", m_membershipManager.ChangeRoleNamePrompt, "CreateRoleTextBox"))
        _createPanel.Controls.Add(TemplateBase.getSpacer(1))
        _createRoleTextBox = TemplateBase.GetTextBox("CreateRoleTextBox", String.Empty)
        _createPanel.Controls.Add(_createRoleTextBox)
        AddButtons(_createPanel, "CreateRole", AddressOf CreateRole)
        ContentContainer.Controls.Add(_createPanel)

        _deletePanel = TemplateBase.GetPanel("DeleteRolePanel")
        _warningLabel = New LiteralControl
        _deletePanel.Controls.Add(_warningLabel)
        AddButtons(_deletePanel, "DeleteRole", AddressOf DeleteSelectedRole)
        ContentContainer.Controls.Add(_deletePanel)

        _showUsersPanel = TemplateBase.GetPanel("RoleUsersPanel")
        _usersLabel = New LiteralControl
        _showUsersPanel.Controls.Add(_usersLabel)
        _usersListBox = TemplateBase.GetListBox("RoleUsersListBox", 200, 250, False)
        _showUsersPanel.Controls.Add(_usersListBox)
        _showUsersPanel.Controls.Add(TemplateBase.getDiv)
        Dim backLink As LinkButton = TemplateBase.GetLinkButton("RoleUsersBackLinkButton", "Back to Roles", False)
        ' This back link stays within the panel and returns to the role list, while the list's own
        ' back link leaves for the member views.
        AddHandler backLink.Click, AddressOf setDefaultView
        _showUsersPanel.Controls.Add(backLink)
        _showUsersPanel.Controls.Add(TemplateBase.endDiv)
        ContentContainer.Controls.Add(_showUsersPanel)

        ' The handler is attached after all the sub-panel controls exist, so the list box is
        ' already set whenever it runs.
        AddHandler Me.DataBinding, AddressOf RolesPanel_DataBinding
        ' Starts with only the list and toolbar visible; the list stays empty until the first
        ' DataBind.
        setDefaultView(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' OK runs the sub-panel's action; Cancel returns to the role list.
    ''' </summary>
    Private Sub AddButtons(ByVal pnl As Panel, ByVal idPrefix As String, ByVal okHandler As EventHandler)
        ' The IDs are built from the prefix, e.g. "DeleteRole" gives DeleteRoleOKButton and
        ' DeleteRoleCancelButton, so each sub-panel's buttons stay distinct.
        Dim okButton As Button = CType(TemplateBase.GetButton(idPrefix & "OKButton", m_membershipManager.OKButtonText, False), Button)
        Dim cancelButton As Button = CType(TemplateBase.GetButton(idPrefix & "CancelButton", m_membershipManager.CancelButtonText, False), Button)
        AddHandler okButton.Click, okHandler
        AddHandler cancelButton.Click, AddressOf setDefaultView
        pnl.Controls.Add(TemplateBase.getDiv("style=""text-align:right;"""))
        pnl.Controls.Add(okButton)
        pnl.Controls.Add(cancelButton)
        pnl.Controls.Add(TemplateBase.endDiv)
    End Sub

    Private Sub BuildToolbar()

        Dim addLink As LinkButton = TemplateBase.GetLinkButton("AddRoleLinkButton", "New Role", False)
        Dim deleteLink As LinkButton = TemplateBase.GetLinkButton("DeleteRolesLinkButton", "Delete Role", False)
        Dim showUsersLink As LinkButton = TemplateBase.GetLinkButton("ShowRoleUsersLinkButton", "Show Users", False)

        ToolbarPanel.Controls.Add(TemplateBase.getDiv("style=""text-align:right;margin-right:5px;"""))
        ToolbarPanel.Controls.Add(addLink)
        ToolbarPanel.Controls.Add(New LiteralControl("&nbsp;|&nbsp;"))
        ToolbarPanel.Controls.Add(deleteLink)
        ToolbarPanel.Controls.Add(New LiteralControl("&nbsp;|&nbsp;"))
        ToolbarPanel.Controls.Add(showUsersLink)
        ToolbarPanel.Controls.Add(TemplateBase.endDiv())

        ' The base class creates the toolbar hidden; this panel shows it.
        ToolbarPanel.Visible = True

        AddHandler addLink.Click, AddressOf ShowCreatePanel
        AddHandler deleteLink.Click, AddressOf ConfirmDelete
        AddHandler showUsersLink.Click, AddressOf ShowUsersPanel

    End Sub

    ''' <summary>
    ''' The signature matches EventHandler so this can serve as the Cancel and back handler, and
    ''' internal calls pass Nothing. It resets every sub-panel, so a single call undoes any of the
    ''' three views and clears old errors.
    ''' </summary>
    Private Sub setDefaultView(ByVal sender As Object, ByVal e As EventArgs)
        _mainPanel.Visible = True
        _deletePanel.Visible = False
        _createPanel.Visible = False
        _showUsersPanel.Visible = False
        ToolbarPanel.Visible = True
        SetErrorMessage(String.Empty)
    End Sub

    Private Sub DeleteSelectedRole(ByVal sender As Object, ByVal e As EventArgs)

        Try
            ' The selection is read again on this postback. Any failure, including no selection,
            ' ends in the catch, and the delete panel stays open.
            Dim role As String = _listBox.SelectedItem.Text
            ' With False, the provider deletes the role even if it still has members, which is why
            ' ConfirmDelete shows the member count first.
            Roles.DeleteRole(role, False)
            setDefaultView(Nothing, Nothing)
            ' DataBind raises DataBinding, whose handler reloads the role list so the deleted role
            ' disappears.
            DataBind()
        Catch ex As Exception
            SetErrorMessage(ex.Message)
        End Try

    End Sub

    Private Sub ConfirmDelete(ByVal sender As Object, ByVal e As EventArgs)

        ' Both a missing selection and an item with empty text are refused before the warning is
        ' built.
        If Not IsNothing(_listBox.SelectedItem) AndAlso Not String.IsNullOrEmpty(_listBox.SelectedItem.Text) Then

            Dim role As String = _listBox.SelectedItem.Text
            Dim usersCount As Long = Roles.GetUsersInRole(role).Length
            ' The role name is HTML-encoded because the literal renders raw markup. For example, a
            ' role with 3 users reads "This role has 3 members."
            _warningLabel.Text = String.Format("<strong>Warning</strong><br/>You are about to delete the {0} membership role.<br/>This role has {1} members.", System.Web.HttpUtility.HtmlEncode(role), usersCount.ToString)
            _mainPanel.Visible = False
            ToolbarPanel.Visible = False
            _deletePanel.Visible = True
            SetErrorMessage(String.Empty)

        Else
            SetErrorMessage("Please select a role to delete")
        End If

    End Sub

    Private Sub ShowCreatePanel(ByVal sender As Object, ByVal e As EventArgs)
        _mainPanel.Visible = False
        ToolbarPanel.Visible = False
        _createPanel.Visible = True
        SetErrorMessage(String.Empty)
    End Sub

    Private Sub CreateRole(ByVal sender As Object, ByVal e As EventArgs)
        Dim roleName As String
        Try

            roleName = _createRoleTextBox.Text

            ' Throwing here sends an empty name down the same catch path as provider errors, so
            ' the create panel stays open and shows the message.
            If String.IsNullOrEmpty(roleName) Then
                Throw New Exception("Please enter a role name")
            End If

            Roles.CreateRole(roleName)

            setDefaultView(Nothing, Nothing)
            DataBind()

        Catch ex As Exception
            SetErrorMessage(ex.Message)
        End Try

    End Sub

    Private Sub ShowUsersPanel(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If Not IsNothing(_listBox.SelectedItem) AndAlso Not String.IsNullOrEmpty(_listBox.SelectedItem.Text) Then

                Dim role As String = _listBox.SelectedItem.Text

                Dim userArr As String() = Roles.GetUsersInRole(role)

                _usersLabel.Text = String.Format("<strong>{0} Membership Role</strong> ({1} users)<br/><br/>", System.Web.HttpUtility.HtmlEncode(role), userArr.Length.ToString)
                ' Cleared first so the list holds only the newly chosen role's users.
                _usersListBox.Items.Clear()

                If userArr.Length = 0 Then
                    ' A placeholder item shows for an empty role, while the label above still
                    ' reports 0 users.
                    _usersListBox.Items.Add("No Users in this Role")
                Else
                    For i As Integer = 0 To userArr.Length - 1
                        _usersListBox.Items.Add(userArr(i))
                    Next
                End If

                _mainPanel.Visible = False
                ToolbarPanel.Visible = False
                _showUsersPanel.Visible = True
                SetErrorMessage(String.Empty)

            Else
                SetErrorMessage("Please select a role")
            End If

        Catch ex As Exception
            SetErrorMessage(ex.Message)
        End Try

    End Sub

    Private Sub RolesPanel_DataBinding(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If IsNothing(_listBox) Then Exit Sub
            _listBox.Items.Clear()
            ' The list is rebuilt from the provider on every bind. If this fails, the list stays
            ' cleared and the error strip shows why.
            Dim roleName() As String = Roles.Provider.GetAllRoles
            ' For an empty array GetUpperBound(0) is -1, so the loop adds nothing and the list
            ' stays empty without an error.
            For i As Integer = 0 To roleName.GetUpperBound(0)
                _listBox.Items.Add(roleName(i))
            Next
            ' A successful reload clears any message left from an earlier failure.
            SetErrorMessage(String.Empty)
        Catch e2 As Exception
            SetErrorMessage(e2.Message)
        End Try
    End Sub

End Class
End Namespace
