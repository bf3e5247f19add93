' Builds the panels of a membership manager control: a tools panel made as a two-column table, a
' set of templates that each fill one view panel, and a container that drives the user grid. Each
' template adds its controls to a panel in one flat run. Paired helper calls such as
' getDiv/endDiv, getTable/endTable, getRow/endRow and getCell/endCell bracket content, so the
' order of the Add calls sets the nesting, and every opener needs its closer in the same order.
' Labels and validators name their text box by the same ID string used when that box is created.
' GridContainer finds its GridView by ID, wires grid events to the parent control in Initialize,
' keeps a row selected after each data bind and then raises GridDataBound.
Imports System
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Configuration.Provider
Imports System.Drawing
Imports System.Web


Namespace UI.WebControls

#Region " TemplatePanels "

    <ToolboxItem(False)> Partial Public Class ToolsPanel : Inherits PanelBase
        ''' <summary>
        ''' The content table is built only after the base constructor has received the parent
        ''' control, because getContentTable binds click handlers to m_membershipManager.
        ''' </summary>
        Friend Sub New(ByVal parentControl As MembershipManager)
            MyBase.New(parentControl)
            Me.TitleText = "Membership Manager Tools"

            Dim tbl As Table = getContentTable()
            Me.ContentContainer.Controls.Add(tbl)
        End Sub

        ''' <summary>
        ''' Links to the roles and about panels, then the configured membership providers.
        ''' </summary>
        Private Function getContentTable() As Table
            Dim tbl As New Table

            ' Rows appear in the order the Add calls run: roles link and its description, about
            ' link and its description, the provider list, then the back link. Each link's Click
            ' goes straight to a handler on the parent manager.
            Dim rolesLink As LinkButton = TemplateBase.GetLinkButton("RolesLinkButton", "Roles", False)
            AddHandler rolesLink.Click, AddressOf m_membershipManager.setViewRoles
            AddHeading(rolesLink, tbl)
            AddDescription("Create and delete the membership roles of this web site and list their members.", tbl)

            Dim aboutLink As LinkButton = TemplateBase.GetLinkButton("AboutLinkButton", "About", False)
            AddHandler aboutLink.Click, AddressOf m_membershipManager.setViewAbout
            AddHeading(aboutLink, tbl)
            AddDescription("The version of this control and the settings of the membership provider.", tbl)

            AddHeading("Membership Providers", tbl)
            ' Adds one row per configured provider. If the collection is empty, the heading is
            ' left with no rows under it. Name and description are HTML-encoded here because a
            ' LiteralControl writes its text unchanged.
            For Each provider As System.Web.Security.MembershipProvider In System.Web.Security.Membership.Providers
                AddColumnData(HttpUtility.HtmlEncode(provider.Name), HttpUtility.HtmlEncode(provider.Description), tbl)
            Next

            ' The back link gets the heading layout, so it sits bold at the foot of the table with
            ' the heading's 40-unit spacing above it.
            AddHeading(GetBackLinkButton("ToolsBackLinkButton"), tbl)
            Return tbl
        End Function

        ''' <summary>
        ''' Puts the text in one cell spanning both table columns, indented 10px so it reads as
        ''' belonging to the heading above it.
        ''' </summary>
        Private Sub AddDescription(ByVal text As String, ByVal tbl As Table)
            Dim row As New TableRow
            Dim cel As New TableCell
            cel.ColumnSpan = 2
            cel.Style.Add(HtmlTextWriterStyle.PaddingLeft, "10px")
            cel.Controls.Add(New LiteralControl(text))
            row.Controls.Add(cel)
            tbl.Controls.Add(row)
        End Sub
        ''' <summary>
        ''' Gives the table its two-column shape, name on the left and text on the right. This is
        ''' why headings and descriptions span two columns. Both strings are inserted as literals
        ''' without encoding, so callers pass text that is already safe to render.
        ''' </summary>
        Private Sub AddColumnData(ByVal prompt As String, ByVal text As String, ByVal tbl As Table)
            Dim row As New TableRow

            Dim cel As New TableCell
            cel.Controls.Add(New LiteralControl(prompt))
            row.Controls.Add(cel)

            cel = New TableCell
            cel.Controls.Add(New LiteralControl(text))
            row.Controls.Add(cel)

            tbl.Controls.Add(row)
        End Sub
        ''' <summary>
        ''' Wraps plain text in a LiteralControl without encoding it. The headings passed here are
        ''' fixed strings.
        ''' </summary>
        Private Sub AddHeading(ByVal text As String, ByVal tbl As Table)
            AddHeading(New LiteralControl(text), tbl)
        End Sub
        ''' <summary>
        ''' Each heading row is 40 pixels tall with its content aligned to the bottom, which leaves
        ''' space above it. The bold font applies to the whole cell.
        ''' </summary>
        Private Sub AddHeading(ByVal ctrl As Control, ByVal tbl As Table)
            Dim row As New TableRow
            Dim cel As New TableCell
            cel.ColumnSpan = 2
            cel.VerticalAlign = VerticalAlign.Bottom
            cel.Height = New Unit(40)
            cel.Font.Bold = True
            cel.Controls.Add(ctrl)
            row.Controls.Add(cel)
            tbl.Controls.Add(row)
        End Sub
    End Class
    Public NotInheritable Class DefaultChangeEmailTemplate : Inherits TemplateBase
        Friend Sub New(ByVal parentControl As MembershipManager)
            MyBase.New(parentControl)
        End Sub

        ''' <summary>
        ''' Produces a titled panel holding a one-row table (label, text box, required marker), then
        ''' an email validator in its own div, then right-aligned OK and Cancel buttons. The panel
        ''' is added to the container only once it is complete.
        ''' </summary>
        Public Overrides Sub InstantiateIn(ByVal container As Control)
            Dim pnl As Panel = TemplateBase.GetPanel("ChangeEmailPanel")
            pnl.ApplyStyle(Me.m_membershipManager.ViewPanelStyle)

            pnl.Controls.Add(getDiv(Me.TitlePanelStyle))
            pnl.Controls.Add(New LiteralControl(Me.m_membershipManager.ChangeEmailTitle))
            pnl.Controls.Add(endDiv)

            pnl.Controls.Add(getDiv(Me.ContentPanelStyle))
            pnl.Controls.Add(getTable(String.Empty, 3))
            pnl.Controls.Add(getRow)
            pnl.Controls.Add(getCell)
            ' The third argument is the ID of the text box this label belongs to. It has to match
            ' the ID given on the next-but-two line.
            pnl.Controls.Add(GetLabel("ChangeEmailPromptLabel", Me.m_membershipManager.ChangeEmailPrompt, "ChangeEmailTextBox"))
            pnl.Controls.Add(endCell)
            pnl.Controls.Add(getCell)
            pnl.Controls.Add(GetTextBox("ChangeEmailTextBox", String.Empty))
            ' The validator targets the text box by the same ID. The "*" is its in-place text, and
            ' RequiredFieldMessage is passed alongside it.
            pnl.Controls.Add(GetRequiredFieldValidator("ChangeEmailRequired", "*", "ChangeEmailTextBox", Me.m_membershipManager.RequiredFieldMessage))
            pnl.Controls.Add(endCell)
            pnl.Controls.Add(endRow)
            pnl.Controls.Add(endTable)
            pnl.Controls.Add(getDiv)
            ' The format check sits outside the table in its own div, so its message renders below
            ' the input row rather than inside the cell.
            pnl.Controls.Add(GetEmailValidator("ChangeEmailValidator", Me.m_membershipManager.EmailInvalidMessage, "ChangeEmailTextBox", Me.m_membershipManager.EmailInvalidMessage))
            pnl.Controls.Add(endDiv)

            pnl.Controls.Add(getDiv("style=""text-align:right;"""))
            pnl.Controls.Add(GetButton("ChangeEmailOKButton", Me.m_membershipManager.OKButtonText, True))
            pnl.Controls.Add(GetButton("ChangeEmailCancelButton", Me.m_membershipManager.CancelButtonText, False))
            pnl.Controls.Add(endDiv)
            ' Closes the content div opened before the table. The endDiv just above closes the
            ' button div.
            pnl.Controls.Add(endDiv)


            container.Controls.Add(pnl)
        End Sub

    End Class
    Friend NotInheritable Class DefaultChangePasswordTemplate : Inherits TemplateBase
        Friend Sub New(ByVal parentControl As MembershipManager)
            MyBase.New(parentControl)
        End Sub

        ''' <summary>
        ''' Same layout as the email panel with two password rows. Only the new-password box has a
        ''' required validator, and the compare validator ties the two boxes together by their IDs.
        ''' </summary>
        Public Overrides Sub InstantiateIn(ByVal container As Control)
            Dim pnl As Panel = TemplateBase.GetPanel("ChangePasswordPanel")
            pnl.ApplyStyle(Me.m_membershipManager.ViewPanelStyle)

            pnl.Controls.Add(getDiv(Me.TitlePanelStyle))
            pnl.Controls.Add(New LiteralControl(Me.m_membershipManager.ChangePasswordTitle))
            pnl.Controls.Add(endDiv)

            pnl.Controls.Add(getDiv(Me.ContentPanelStyle))
            pnl.Controls.Add(TemplateBase.getTable(String.Empty, 3))
            pnl.Controls.Add(TemplateBase.getRow)
            pnl.Controls.Add(TemplateBase.getCell)
            pnl.Controls.Add(TemplateBase.GetLabel("ChangePasswordPromptLabel", Me.m_membershipManager.NewPasswordPrompt, "ChangePasswordTextBox"))
            pnl.Controls.Add(TemplateBase.endCell)
            pnl.Controls.Add(TemplateBase.getCell)
            ' The box is created in password mode, so its value is masked when shown.
            pnl.Controls.Add(TemplateBase.GetTextBox("ChangePasswordTextBox", String.Empty, TextBoxMode.Password, New Unit(0), New Unit(0)))
            pnl.Controls.Add(TemplateBase.GetRequiredFieldValidator("ChangePasswordRequiredValidator", "*", "ChangePasswordTextBox", Me.m_membershipManager.RequiredFieldMessage))
            pnl.Controls.Add(TemplateBase.endCell)
            pnl.Controls.Add(TemplateBase.endRow)
            pnl.Controls.Add(TemplateBase.getRow)
            pnl.Controls.Add(TemplateBase.getCell)
            pnl.Controls.Add(TemplateBase.GetLabel("ChangePasswordConfirmLabel", Me.m_membershipManager.ConfirmPasswordPrompt, "ChangePasswordConfirmTextBox"))
            pnl.Controls.Add(TemplateBase.endCell)
            pnl.Controls.Add(TemplateBase.getCell)
            pnl.Controls.Add(TemplateBase.GetTextBox("ChangePasswordConfirmTextBox", String.Empty, TextBoxMode.Password, New Unit(0), New Unit(0)))
            pnl.Controls.Add(TemplateBase.endCell)
            pnl.Controls.Add(TemplateBase.endRow)
            pnl.Controls.Add(TemplateBase.endTable)
            pnl.Controls.Add(TemplateBase.getDiv)
            ' Compares ChangePasswordTextBox with ChangePasswordConfirmTextBox, and shows
            ' CompareFieldsMessage when they differ. Both IDs must stay in step with the text
            ' boxes above.
            pnl.Controls.Add(TemplateBase.GetCompareValidator("ChangePasswordCompareValidator", Me.m_membershipManager.CompareFieldsMessage, "ChangePasswordTextBox", "ChangePasswordConfirmTextBox", Me.m_membershipManager.CompareFieldsMessage))
            pnl.Controls.Add(TemplateBase.endDiv)

            pnl.Controls.Add(getDiv)
            ' The reset-password link sits in its own div between the validator and the buttons.
            ' Like the other links built here, it is created with False as its last argument.
            pnl.Controls.Add(TemplateBase.GetLinkButton("ResetPasswordLinkButton", Me.m_membershipManager.ResetPasswordLinkText, False))
            pnl.Controls.Add(TemplateBase.endDiv)

            pnl.Controls.Add(TemplateBase.getDiv("style=""text-align:right;"""))
            pnl.Controls.Add(TemplateBase.GetButton("ChangePasswordOKButton", Me.m_membershipManager.OKButtonText, True))
            pnl.Controls.Add(TemplateBase.GetButton("ChangePasswordCancelButton", Me.m_membershipManager.CancelButtonText, False))
            pnl.Controls.Add(TemplateBase.endDiv)
            pnl.Controls.Add(TemplateBase.endDiv)

            container.Controls.Add(pnl)
        End Sub

    End Class
    Friend NotInheritable Class DefaultChangeQATemplate : Inherits TemplateBase
        Friend Sub New(ByVal parentControl As MembershipManager)
            MyBase.New(parentControl)
        End Sub

        ''' <summary>
        ''' Two rows, question then answer, each with a label, a text box and a required validator.
        ''' The buttons follow directly after the table, inside the content div.
        ''' </summary>
        Public Overrides Sub InstantiateIn(ByVal container As Control)
            Dim pnl As Panel = TemplateBase.GetPanel("ChangeQAPanel")
            pnl.ApplyStyle(Me.m_membershipManager.ViewPanelStyle)

            pnl.Controls.Add(getDiv(Me.TitlePanelStyle))
            pnl.Controls.Add(New LiteralControl(Me.m_membershipManager.ChangeQATitle))
            pnl.Controls.Add(endDiv)

            pnl.Controls.Add(getDiv(Me.ContentPanelStyle))
            pnl.Controls.Add(getTable(String.Empty, 3))
            pnl.Controls.Add(getRow)
            pnl.Controls.Add(getCell)
            pnl.Controls.Add(GetLabel("NewQuestionPromptLabel", Me.m_membershipManager.NewQuestionPrompt, "NewQuestionTextBox"))
            pnl.Controls.Add(endCell)
            pnl.Controls.Add(getCell)
            pnl.Controls.Add(GetTextBox("NewQuestionTextBox", String.Empty))
            pnl.Controls.Add(GetRequiredFieldValidator("NewQuestionRequiredValidator", "*", "NewQuestionTextBox", Me.m_membershipManager.RequiredFieldMessage))
            pnl.Controls.Add(endCell)
            pnl.Controls.Add(endRow)
            pnl.Controls.Add(getRow)
            pnl.Controls.Add(getCell)
            pnl.Controls.Add(GetLabel("NewAnswerPromptLabel", Me.m_membershipManager.NewAnswerPrompt, "NewAnswerTextBox"))
            pnl.Controls.Add(endCell)
            pnl.Controls.Add(getCell)
            pnl.Controls.Add(GetTextBox("NewAnswerTextBox", String.Empty))
            pnl.Controls.Add(GetRequiredFieldValidator("NewAnswerRequiredValidator", "*", "NewAnswerTextBox", Me.m_membershipManager.RequiredFieldMessage))
            pnl.Controls.Add(endCell)
            pnl.Controls.Add(endRow)
            pnl.Controls.Add(endTable)

            pnl.Controls.Add(getDiv("style=""text-align:right;"""))
            pnl.Controls.Add(GetButton("ChangeQAOKButton", Me.m_membershipManager.OKButtonText, True))
            pnl.Controls.Add(GetButton("ChangeQACancelButton", Me.m_membershipManager.CancelButtonText, False))
            pnl.Controls.Add(endDiv)
            ' This endDiv closes the content div opened before the table. The one above closes the
            ' button div.
            pnl.Controls.Add(endDiv)

            container.Controls.Add(pnl)

        End Sub
    End Class
    Friend NotInheritable Class DefaultChangeUserNameTemplate : Inherits TemplateBase
        Friend Sub New(ByVal parentControl As MembershipManager)
            MyBase.New(parentControl)
        End Sub

        ''' <summary>
        ''' A single-row form for the new user name with a required validator, followed by OK and
        ''' Cancel. It has the same structure as the change-email panel without the format check.
        ''' </summary>
        Public Overrides Sub InstantiateIn(ByVal container As Control)
            Dim pnl As Panel = GetPanel("ChangeUserNamePanel")
            pnl.ApplyStyle(Me.m_membershipManager.ViewPanelStyle)

            pnl.Controls.Add(getDiv(Me.TitlePanelStyle))
            pnl.Controls.Add(New LiteralControl(Me.m_membershipManager.ChangeUserNameTitle))
            pnl.Controls.Add(endDiv)

            pnl.Controls.Add(getDiv(Me.ContentPanelStyle))
            pnl.Controls.Add(getTable(String.Empty, 3))
            pnl.Controls.Add(getRow)
            pnl.Controls.Add(getCell)
            pnl.Controls.Add(GetLabel("ChangeUserNamePromptLabel", Me.m_membershipManager.ChangeUserNamePrompt, "ChangeUserNameTextBox"))
            pnl.Controls.Add(endCell)
            pnl.Controls.Add(getCell)
            pnl.Controls.Add(GetTextBox("ChangeUserNameTextBox", String.Empty))
            pnl.Controls.Add(GetRequiredFieldValidator("ChangeUserNameRequiredValidator", "*", "ChangeUserNameTextBox", Me.m_membershipManager.RequiredFieldMessage))
            pnl.Controls.Add(endCell)
            pnl.Controls.Add(endRow)
            pnl.Controls.Add(endTable)
            pnl.Controls.Add(getDiv("style=""text-align:right;"""))
            pnl.Controls.Add(GetButton("ChangeUserNameOKButton", Me.m_membershipManager.OKButtonText, True))
            pnl.Controls.Add(GetButton("ChangeUserNameCancelButton", Me.m_membershipManager.CancelButtonText, False))
            pnl.Controls.Add(endDiv)
            pnl.Controls.Add(endDiv)

            container.Controls.Add(pnl)

        End Sub
    End Class
    Public NotInheritable Class DefaultDeleteMemberTemplate : Inherits TemplateBase
        Friend Sub New(ByVal parentControl As MembershipManager)
            MyBase.New(parentControl)
        End Sub

        ''' <summary>
        ''' Uses fixed title and warning text instead of manager properties. A four-row table holds
        ''' the centred warning, the message, a spacer and a checkbox, and OK and Cancel follow. No
        ''' validators are added, so the only input is the checkbox.
        ''' </summary>
        Public Overrides Sub InstantiateIn(ByVal container As Control)
            Dim pnl As Panel = GetPanel("DeleteMemberPanel")
            pnl.ApplyStyle(Me.m_membershipManager.ViewPanelStyle)

            pnl.Controls.Add(getDiv(Me.TitlePanelStyle))
            pnl.Controls.Add(New LiteralControl("Delete Membership User"))
            pnl.Controls.Add(endDiv)

            pnl.Controls.Add(getDiv(Me.ContentPanelStyle))
            pnl.Controls.Add(getDiv("style=""text-align:center"""))
            pnl.Controls.Add(endDiv)

            pnl.Controls.Add(getTable(String.Empty, 3))
            pnl.Controls.Add(getRow)
            pnl.Controls.Add(getCell("align=""center"""))
            pnl.Controls.Add(New LiteralControl("WARNING"))
            pnl.Controls.Add(endCell)
            pnl.Controls.Add(endRow)
            pnl.Controls.Add(getRow)
            pnl.Controls.Add(getCell("align=""center"""))
            pnl.Controls.Add(New LiteralControl("You are about to delete the record for this member. Data may not be recovered. Please click OK to proceed"))
            pnl.Controls.Add(endCell)
            pnl.Controls.Add(endRow)
            pnl.Controls.Add(getRow)
            pnl.Controls.Add(getCell)
            ' A non-breaking space keeps this empty row from collapsing, so it acts as a gap
            ' before the checkbox.
            pnl.Controls.Add(New LiteralControl("&nbsp;"))
            pnl.Controls.Add(endCell)
            pnl.Controls.Add(endRow)
            pnl.Controls.Add(getRow)
            pnl.Controls.Add(getCell)
            ' Offers the option to remove the member's related data as well, not only the
            ' membership record.
            pnl.Controls.Add(GetCheckBox("DeleteMemberDataCheckBox", "Delete all related data", False, True))
            pnl.Controls.Add(endCell)
            pnl.Controls.Add(endRow)
            pnl.Controls.Add(endTable)
            pnl.Controls.Add(getDiv("style=""text-align:right;"""))
            pnl.Controls.Add(GetButton("DeleteMemberOKButton", Me.m_membershipManager.OKButtonText, True))
            pnl.Controls.Add(GetButton("DeleteMemberCancelButton", Me.m_membershipManager.CancelButtonText, False))
            pnl.Controls.Add(endDiv)
            pnl.Controls.Add(endDiv)

            container.Controls.Add(pnl)

        End Sub
    End Class
    Friend NotInheritable Class DefaultEditCommentsTemplate : Inherits TemplateBase
        Friend Sub New(ByVal parentControl As MembershipManager)
            MyBase.New(parentControl)
        End Sub

        ''' <summary>
        ''' Shows the prompt text in one div, a multi-line text box in the next, then the buttons.
        ''' The text box starts with Nothing as its text.
        ''' </summary>
        Public Overrides Sub InstantiateIn(ByVal container As Control)
            Dim pnl As Panel = TemplateBase.GetPanel("EditCommentsPanel")
            pnl.ApplyStyle(Me.m_membershipManager.ViewPanelStyle)

            pnl.Controls.Add(getDiv(Me.TitlePanelStyle))
            pnl.Controls.Add(New LiteralControl(Me.m_membershipManager.EditCommentsTitle))
            pnl.Controls.Add(endDiv)

            pnl.Controls.Add(getDiv(Me.ContentPanelStyle))
            pnl.Controls.Add(getDiv)
            pnl.Controls.Add(New LiteralControl(Me.m_membershipManager.EditCommentsPrompt))
            pnl.Controls.Add(endDiv)
            pnl.Controls.Add(getDiv)
            ' Unit(Integer) values are in pixels, so the box gets fixed 300 and 400 pixel
            ' dimensions.
            pnl.Controls.Add(GetTextBox("EditCommentsTextBox", Nothing, TextBoxMode.MultiLine, New Unit(300), New Unit(400)))
            pnl.Controls.Add(endDiv)

            pnl.Controls.Add(getDiv("style=""text-align:right;"""))
            pnl.Controls.Add(GetButton("EditCommentsOKButton", Me.m_membershipManager.OKButtonText, True))
            pnl.Controls.Add(GetButton("EditCommentsCancelButton", Me.m_membershipManager.CancelButtonText, False))
            pnl.Controls.Add(endDiv)
            pnl.Controls.Add(endDiv)

            container.Controls.Add(pnl)
        End Sub
    End Class

    Public NotInheritable Class DefaultEditRolesTemplate : Inherits TemplateBase
        Friend Sub New(ByVal parentControl As MembershipManager)
            MyBase.New(parentControl)
        End Sub

        ''' <summary>
        ''' The role choices are a CheckBoxList holding exactly two fixed items, built directly
        ''' rather than through a TemplateBase helper, followed by OK and Cancel.
        ''' </summary>
        Public Overrides Sub InstantiateIn(ByVal container As Control)
            Dim pnl As Panel = TemplateBase.GetPanel("EditRolesPanel")
            pnl.ApplyStyle(Me.m_membershipManager.ViewPanelStyle)

            pnl.Controls.Add(getDiv(Me.TitlePanelStyle))
            pnl.Controls.Add(New LiteralControl(Me.m_membershipManager.EditRolesTitle))
            pnl.Controls.Add(endDiv)

            pnl.Controls.Add(getDiv(Me.ContentPanelStyle))
            Dim lst As New CheckBoxList
            ' The ID is how this list is identified among the panel's child controls.
            lst.ID = "RolesCheckBoxList"
            lst.Items.Add("Administrator")
            lst.Items.Add("Guest")
            pnl.Controls.Add(lst)

            pnl.Controls.Add(getDiv("style=""text-align:right;"""))
            pnl.Controls.Add(GetButton("EditRolesOKButton", Me.m_membershipManager.OKButtonText, True))
            pnl.Controls.Add(GetButton("EditRolesCancelButton", Me.m_membershipManager.CancelButtonText, False))
            pnl.Controls.Add(endDiv)
            pnl.Controls.Add(endDiv)

            container.Controls.Add(pnl)

        End Sub
    End Class
    ''' <summary>
    ''' Implementing INamingContainer gives child controls IDs that are unique within this
    ''' container, which is what lets FindControl below locate the grid and the data source by their
    ''' plain IDs.
    ''' </summary>
    <ToolboxItem(False)> Public Class GridContainer : Inherits Panel : Implements INamingContainer
        ''' <summary>
        ''' Raised at the end of every grid DataBound, after the selection has been adjusted. Only
        ''' at runtime does Initialize attach the parent's setViewSummary to it.
        ''' </summary>
        Private Event GridDataBound As EventHandler
        Private _membershipManager As MembershipManager

        Friend Sub New(ByVal parentControl As MembershipManager)
            MyBase.New()
            _membershipManager = parentControl
        End Sub

        ''' <summary>
        ''' Moves the selection to the first row when the grid exists. Any exception from the
        ''' assignment is ignored, so ReBind never throws.
        ''' </summary>
        Friend Sub ReBind()

            Dim grd As GridView = getGrid()
            If Not IsNothing(grd) Then
                Try
                    grd.SelectedIndex = 0
                Catch ex As Exception

                End Try
            End If

        End Sub
        ''' <summary>
        ''' Each call adds its handlers again, so it should run once per grid instance, or the
        ''' handlers will fire more than once. Nothing is wired when the grid is not found.
        ''' </summary>
        Friend Sub Initialize(ByVal parentControl As MembershipManager, ByVal designMode As Boolean)

            Dim grd As GridView = getGrid()
            If Not grd Is Nothing Then
                If designMode Then
                    ' DataSourceID is cleared first because a data-bound control refuses to bind
                    ' with both DataSourceID and DataSource set.
                    grd.DataSourceID = String.Empty
                    grd.DataSource = getDesignTimeDataSource()
                    grd.DataBind()
                Else
                    ' At runtime the grid's selection changes and the container's own bound event
                    ' both report to the parent. Paging only clears the selection, and the
                    ' DataBound handler below then picks a new row.
                    AddHandler GridDataBound, AddressOf parentControl.setViewSummary
                    AddHandler grd.SelectedIndexChanged, AddressOf parentControl.SelectedUserChanged
                    AddHandler grd.PageIndexChanged, AddressOf gridView_pageIndexChanged
                End If

                ' The binding and bound handlers are wired in both modes, so the design-time
                ' sample also gets the highlight color and a first-row selection.
                AddHandler grd.DataBound, AddressOf gridView_DataBound
                AddHandler grd.DataBinding, AddressOf gridView_DataBinding

            End If

        End Sub

        ''' <summary>
        ''' Produces 26 rows with the same email and user name. Each row gets a fresh Guid in
        ''' ProviderUserKey, so rows still have distinct keys for selection.
        ''' </summary>
        Private Function getDesignTimeDataSource() As DataTable
            Dim tb As New DataTable("Users")
            tb.Columns.Add("Email")
            tb.Columns.Add("UserName")
            tb.Columns.Add("ProviderUserKey")

            Dim row As DataRow
            For x As Integer = 1 To 26
                row = tb.NewRow
                row.Item(0) = "sample@sampleData.com"
                row.Item(1) = "someone"
                row.Item(2) = Guid.NewGuid
                tb.Rows.Add(row)
            Next

            Return tb
        End Function
        ''' <summary>
        ''' Returns the selected row's data key cast to a Guid. With no grid, no selected key or a
        ''' Nothing value, the function falls through and returns the default Guid value. A key that
        ''' is not a Guid makes the CType throw.
        ''' </summary>
        Friend Function getSelectedUserID() As Guid
            Dim grd As GridView = Me.getGrid

            If Not grd Is Nothing AndAlso Not grd.SelectedDataKey Is Nothing Then
                If Not grd.SelectedDataKey.Value Is Nothing Then
                    Return CType(grd.SelectedDataKey.Value, Guid)
                End If
            End If
        End Function
        Friend Function getGrid() As GridView
            ' Searches only within this naming container for the fixed ID and returns Nothing when
            ' it is absent. A control with that ID that is not a GridView makes the cast throw.
            Dim ctrl As Object = Me.FindControl("gridViewMembershipUsers")
            If Not ctrl Is Nothing Then
                Return CType(ctrl, GridView)
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Padding goes into the inline style collection and the list panel style is then applied
        ''' on top. The grid settings below are set again on every container bind, the page size
        ''' from the header's page size list.
        ''' </summary>
        Private Sub GridContainer_DataBinding(ByVal sender As Object, ByVal e As EventArgs) Handles Me.DataBinding
            Dim pnl As Panel = DirectCast(sender, Panel)
            pnl.Style.Add(HtmlTextWriterStyle.Padding, MembershipManager.constants.ViewPanelPadding)

            pnl.ApplyStyle(Me._membershipManager.UserListPanelStyle)
            pnl = Nothing

            Dim grd As GridView = getGrid()
            If Not IsNothing(grd) Then
                With grd
                    ' Paging has to be on for PageSize to limit the rows shown.
                    .AllowPaging = True
                    .GridLines = GridLines.None
                    .ForeColor = _membershipManager.UserListPanelStyle.ForeColor
                    .PageSize = _membershipManager.PageSize
                End With
                grd = Nothing
            End If

        End Sub

        Private Sub GridContainer_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
            Dim grd As GridView = getGrid()
            If Not IsNothing(grd) Then
                ' FindMode picks which of the first two columns is visible. With 0 only column 0
                ' shows. With 2, for example, column 0 hides and column 1 shows. A negative value
                ' hides both.
                Dim FieldToShow As Integer = _membershipManager.FindMode
                grd.Columns(0).Visible = (FieldToShow = 0)
                grd.Columns(1).Visible = (FieldToShow > 0)
                ' Only when the grid's size differs from the manager's are the grid, the data
                ' source's maximumRows default and the binding refreshed. For example, grid 10
                ' against manager 25 sets PageSize 25 and maximumRows "25", then rebinds, and the
                ' next load finds them equal and skips this.
                If grd.PageSize <> _membershipManager.PageSize Then
                    grd.PageSize = _membershipManager.PageSize
                    Dim ods As ObjectDataSource = DirectCast(Me.FindControl("ObjectDataSourceUsers"), ObjectDataSource)
                    If Not ods Is Nothing Then
                        ods.SelectParameters("maximumRows").DefaultValue = CStr(_membershipManager.PageSize)
                    End If
                    grd.DataBind()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Setting -1 leaves no row selected, so the DataBound handler selects the first row of the
        ''' newly shown page.
        ''' </summary>
        Private Sub gridView_pageIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
            Dim grd As GridView = DirectCast(sender, GridView)
            grd.SelectedIndex = -1
        End Sub
        ''' <summary>
        ''' The highlight color is re-read from the manager on every bind, so a change to
        ''' RowHighlightColor shows at the next bind.
        ''' </summary>
        Private Sub gridView_DataBinding(ByVal sender As Object, ByVal e As EventArgs)
            Dim grd As GridView = DirectCast(sender, GridView)
            grd.SelectedRowStyle.BackColor = Me._membershipManager.RowHighlightColor
            grd = Nothing
        End Sub
        ''' <summary>
        ''' Keeps a row selected whenever the page has rows. With no selection (-1) the first row is
        ''' chosen. An index past the last row is also reset; for example 7 on a final page of 3
        ''' rows gives 7 &gt; 2, so 0. An empty page keeps whatever index it had.
        ''' </summary>
        Private Sub gridView_DataBound(ByVal sender As Object, ByVal e As EventArgs)
            Dim grd As GridView = DirectCast(sender, GridView)

            If grd.SelectedIndex = -1 AndAlso grd.Rows.Count > 0 Then
                grd.SelectedIndex = 0
            ElseIf grd.SelectedIndex > grd.Rows.Count - 1 AndAlso grd.Rows.Count > 0 Then
                grd.SelectedIndex = 0
            End If

            ' Raised after the selection fix so that the parent handler sees the adjusted selected
            ' row.
            RaiseEvent GridDataBound(sender, e)

            grd = Nothing
        End Sub
    End Class

#End Region

End Namespace
