' Builds the default control trees the membership manager uses when no template path is set: a
' paged user grid, a new-user wizard panel and a reset-password form. The grid template creates a
' fresh GridView and ObjectDataSource on each InstantiateIn and adds them side by side, so the
' grid can find its data source by ID. A nested template renders each column cell as a select
' link. The two panel templates inherit helpers from TemplateBase and append controls to one Panel
' in render order, taking text and styles from the MembershipManager passed to their constructors.
Imports System
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.Security
Imports System.Drawing
Imports System.ComponentModel
Imports Microsoft.VisualBasic

Namespace UI.WebControls
#Region "Default Membership View Template"
  ''' <summary>
  ''' Default template for the MembershipManager View. If the TemplatePath is not set in the MembershipManager, 
  ''' the MembershipManager uses this internal DefaultMembershipViewTemplate to display the Membership Information.
  ''' </summary>
  Friend NotInheritable Class DefaultGridTemplate
    Implements ITemplate
    ' Defines the variables for controls that will be instantiated in the template. 
    Public gridview1 As GridView
    ''' <summary>
    ''' Both fields are replaced on every InstantiateIn call, so gridview1 always refers to the grid
    ''' from the most recent instantiation.
    ''' </summary>
    Private objectDataSource1 As ObjectDataSource

    Public Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
      ' Creation must run before layout, because LayoutControls adds whatever the fields hold at
      ' that moment.
      InitializeControls()
      LayoutControls(container)

    End Sub

    Private Sub InitializeControls()
      Me.gridview1 = New GridView
      Me.objectDataSource1 = New ObjectDataSource

      With Me.gridview1
        .ID = "gridViewMembershipUsers"
        ' Must equal the ObjectDataSource ID set below. Both controls are added to the same
        ' container, so the grid resolves the data source by this ID within that naming container.
        .DataSourceID = "ObjectDataSourceUsers"
        ' Lets code read the selected user's ProviderUserKey from the grid's data keys after a
        ' Select link is clicked.
        .DataKeyNames = New String() {"ProviderUserKey"}
        .AutoGenerateColumns = False

        ' Both columns use the link template, so clicking either field selects the row.
        Dim userEmailField As New TemplateField()
        userEmailField.ItemTemplate = New GridLinkTemplate("Email")
        userEmailField.HeaderText = "Email"

        .Columns.Add(userEmailField)

        Dim userNameField As New TemplateField()
        userNameField.ItemTemplate = New GridLinkTemplate("UserName")
        userNameField.HeaderText = "User Name"
        ' The column stays defined but is not rendered, so only the email links appear.
        userNameField.Visible = False

        .Columns.Add(userNameField)

      End With

      With Me.objectDataSource1
        .ID = "ObjectDataSourceUsers"
        .SelectMethod = "findUsers"
        ' The ObjectDataSource creates this type by name, calls findUsers for the rows and calls
        ' getUserCount for the total that paging needs.
        .TypeName = "EldaFen.Web.Security.SqlMembershipProvider"
        .SelectCountMethod = "getUserCount"
        .EnablePaging = True

        ' ControlParameter looks up controls with IDs FindMode and SearchKey from the data
        ' source's naming container, so those controls must exist there. The list's SelectedIndex
        ' becomes the mode value.
        .SelectParameters.Add(New ControlParameter("mode", System.TypeCode.Object, "FindMode", "SelectedIndex"))
        .SelectParameters.Add(New ControlParameter("searchKey", System.TypeCode.String, "SearchKey", "Text"))
        ' These names match ObjectDataSource's default paging parameter names, maximumRows and
        ' startRowIndex.
        .SelectParameters.Add(New Parameter("maximumRows", System.TypeCode.Int32, "20"))
        .SelectParameters.Add(New Parameter("startRowIndex", System.TypeCode.Int32, "0"))

      End With

    End Sub

    ' LayoutControls method adds the ObjectDataSource and GridView controls to the container.
    Private Sub LayoutControls(ByVal container As Control)
      container.Controls.Add(Me.objectDataSource1)
      container.Controls.Add(Me.gridview1)
    End Sub

    ''' <summary>
    ''' Cell template for the grid's columns. Each instantiation yields one LinkButton whose text is
    ''' filled from the named field of the row being bound.
    ''' </summary>
    Private Class GridLinkTemplate
      Implements ITemplate

      ''' <summary>
      ''' Name of the data item property read during binding. For example, Email puts the user's
      ''' email in the link text.
      ''' </summary>
      Private fieldName As String

      Sub New(ByVal boundFieldName As String)
        fieldName = boundFieldName
      End Sub

      Private Sub TemplateControl_DataBinding(ByVal sender As Object, ByVal e As EventArgs)

        ' The sender is the LinkButton from InstantiateIn. Its naming container is the
        ' GridViewRow, whose DataItem holds the current user while the row is being data-bound.
        Dim l As LinkButton = CType(sender, LinkButton)
        Dim row As GridViewRow = CType(l.NamingContainer, GridViewRow)
        ' DataBinder.Eval reads the property by name through reflection. The value is HTML-encoded
        ' before it becomes link text, since LinkButton renders Text as given.
        l.Text = HttpUtility.HtmlEncode(CStr(DataBinder.Eval(row.DataItem, fieldName)))
        ' The row's naming container is the GridView, so the link takes the grid's text color
        ' instead of the default link color.
        l.ForeColor = (CType(row.NamingContainer, GridView)).ForeColor

      End Sub

      ''' <summary>
      ''' GridView calls this once per data row for each column using the template, so each cell
      ''' gets its own LinkButton and handler.
      ''' </summary>
      Public Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
        Dim l As New LinkButton

        ' The Select command makes the GridView mark this row as selected and raise its selection
        ' events.
        l.CommandName = "Select"
        ' Clicking a user link skips page validation, so validators elsewhere on the page do not
        ' block the selection.
        l.CausesValidation = False

        AddHandler l.DataBinding, AddressOf TemplateControl_DataBinding

        container.Controls.Add(l)
      End Sub
    End Class
  End Class

#End Region

#Region "Default Create New User Template"
  ''' <summary>
  ''' Default template for creating new Membership Users. If the TemplatePath is not set in the 
  ''' MembershipManager, the MembershipManager uses this internal class to display the "Create New User" 
  ''' panel when the "Create New User" button is clicked.
  ''' </summary>
  Public NotInheritable Class DefaultNewMemberTemplate : Inherits TemplateBase
    Friend Sub New(ByVal parentControl As MembershipManager)
      MyBase.New(parentControl)
    End Sub

    Public Overrides Sub InstantiateIn(ByVal container As Control)
      Dim newMemberPanel As Panel = GetPanel("NewMemberPanel")
      ' The outer panel takes the manager's view style. The title section and the content section
      ' each sit between a getDiv and an endDiv, added in order.
      newMemberPanel.ApplyStyle(m_membershipManager.ViewPanelStyle)

      newMemberPanel.Controls.Add(getDiv(TitlePanelStyle))
      newMemberPanel.Controls.Add(New LiteralControl("New Member"))
      newMemberPanel.Controls.Add(endDiv)

      newMemberPanel.Controls.Add(getDiv(ContentPanelStyle))

      Dim newMember As New CreateUserWizard()
      newMember.ID = "CreateUserWizard"
      newMember.DisplayCancelButton = True
      ' The wizard creates the account without signing in as the new user, so the current session
      ' is unchanged.
      newMember.LoginCreatedUser = False
      newMember.StepPreviousButtonType = ButtonType.Link
      ' With the link type and empty text, the previous-step link renders with no text.
      newMember.StepPreviousButtonText = String.Empty
      newMemberPanel.Controls.Add(newMember)
      newMemberPanel.Controls.Add(endDiv)

      container.Controls.Add(newMemberPanel)
    End Sub

  End Class

#End Region

#Region "Default Reset Password Template"
  Friend NotInheritable Class DefaultResetPasswordTemplate : Inherits TemplateBase
    Friend Sub New(ByVal parentControl As MembershipManager)
      MyBase.New(parentControl)
    End Sub

    Public Overrides Sub InstantiateIn(ByVal container As System.Web.UI.Control)
      ' All controls are appended to this one panel in sequence. Each row opens with getRow and
      ' getCell and closes with endCell and endRow before the next row begins, so a new field must
      ' be inserted as a full row in the same pattern.
      Dim resetPasswordPanel As Panel = GetPanel("ResetPasswordPanel")
      resetPasswordPanel.ApplyStyle(m_membershipManager.ViewPanelStyle)

      resetPasswordPanel.Controls.Add(getDiv(TitlePanelStyle))
      resetPasswordPanel.Controls.Add(New LiteralControl(m_membershipManager.ResetPasswordTitle))
      resetPasswordPanel.Controls.Add(endDiv)

      resetPasswordPanel.Controls.Add(getDiv(ContentPanelStyle))

      resetPasswordPanel.Controls.Add(getTable(String.Empty, 3))
      ' New Password
      resetPasswordPanel.Controls.Add(getRow)
      resetPasswordPanel.Controls.Add(getCell)
      resetPasswordPanel.Controls.Add(GetLabel("ResetPasswordPromptLabel", m_membershipManager.NewPasswordPrompt, "ResetPasswordTextBox"))
      resetPasswordPanel.Controls.Add(endCell)
      resetPasswordPanel.Controls.Add(getCell)
      resetPasswordPanel.Controls.Add(GetTextBox("ResetPasswordTextBox", String.Empty, TextBoxMode.Password, New Unit(0), New Unit(0)))
      ' Only the first password box has a required validator. The compare validator below checks
      ' that both boxes agree.
      resetPasswordPanel.Controls.Add(GetRequiredFieldValidator("ResetPasswordRequiredValidator", "*", "ResetPasswordTextBox", m_membershipManager.RequiredFieldMessage))
      resetPasswordPanel.Controls.Add(endCell)
      resetPasswordPanel.Controls.Add(endRow)
      ' Confirm Password
      resetPasswordPanel.Controls.Add(getRow)
      resetPasswordPanel.Controls.Add(getCell)
      resetPasswordPanel.Controls.Add(GetLabel("ResetPasswordConfirmPromptLabel", m_membershipManager.ConfirmPasswordPrompt, "ResetPasswordConfirmTextBox"))
      resetPasswordPanel.Controls.Add(endCell)
      resetPasswordPanel.Controls.Add(getCell)
      resetPasswordPanel.Controls.Add(GetTextBox("ResetPasswordConfirmTextBox", String.Empty, TextBoxMode.Password, New Unit(0), New Unit(0)))
      resetPasswordPanel.Controls.Add(endCell)
      resetPasswordPanel.Controls.Add(endRow)
      ' Confirm Validator
      resetPasswordPanel.Controls.Add(getRow)
      resetPasswordPanel.Controls.Add(getCell)
      ' A non-breaking space fills the label cell so the validator row keeps its two-cell layout.
      resetPasswordPanel.Controls.Add(New LiteralControl("&nbsp;"))
      resetPasswordPanel.Controls.Add(endCell)
      resetPasswordPanel.Controls.Add(getCell)
      ' CompareFieldsMessage is passed twice, once as the displayed text and once as the error
      ' message.
      resetPasswordPanel.Controls.Add(GetCompareValidator("ResetPasswordCompareValidator", m_membershipManager.CompareFieldsMessage, "ResetPasswordTextBox", "ResetPasswordConfirmTextBox", m_membershipManager.CompareFieldsMessage))
      resetPasswordPanel.Controls.Add(endCell)
      resetPasswordPanel.Controls.Add(endRow)
      ' Question
      resetPasswordPanel.Controls.Add(getRow)
      resetPasswordPanel.Controls.Add(getCell)
      resetPasswordPanel.Controls.Add(GetLabel("ResetPasswordQuestionPromptLabel", m_membershipManager.NewQuestionPrompt, "ResetPasswordQuestionTextBox"))
      resetPasswordPanel.Controls.Add(endCell)
      resetPasswordPanel.Controls.Add(getCell)
      resetPasswordPanel.Controls.Add(GetTextBox("ResetPasswordQuestionTextBox", String.Empty))
      resetPasswordPanel.Controls.Add(GetRequiredFieldValidator("ResetPasswordQuestionRequiredValidator", "*", "ResetPasswordQuestionTextBox", m_membershipManager.RequiredFieldMessage))
      resetPasswordPanel.Controls.Add(endCell)
      resetPasswordPanel.Controls.Add(endRow)
      ' Answer 
      resetPasswordPanel.Controls.Add(getRow)
      resetPasswordPanel.Controls.Add(getCell)
      resetPasswordPanel.Controls.Add(GetLabel("ResetPasswordAnswerPromptLabel", m_membershipManager.NewAnswerPrompt, "ResetPasswordAnswerTextBox"))
      resetPasswordPanel.Controls.Add(endCell)
      resetPasswordPanel.Controls.Add(getCell)
      resetPasswordPanel.Controls.Add(GetTextBox("ResetPasswordAnswerTextBox", String.Empty))
      resetPasswordPanel.Controls.Add(GetRequiredFieldValidator("ResetPasswordAnswerRequiredValidator", "*", "ResetPasswordAnswerTextBox", m_membershipManager.RequiredFieldMessage))
      resetPasswordPanel.Controls.Add(endCell)
      resetPasswordPanel.Controls.Add(endRow)


      resetPasswordPanel.Controls.Add(getRow)
      resetPasswordPanel.Controls.Add(getCell)
      resetPasswordPanel.Controls.Add(GetLabel("ResetPasswordFormatPromptLabel", m_membershipManager.ResetPasswordFormatPrompt, "ResetPasswordFormatList"))
      resetPasswordPanel.Controls.Add(endCell)
      resetPasswordPanel.Controls.Add(getCell)
      ' A list containing the different ResetPasswordFormat.
      Dim resetPasswordFormatList As New DropDownList
      resetPasswordFormatList.ID = "ResetPasswordFormatList"
      resetPasswordFormatList.Items.Add(New ListItem("Clear", MembershipPasswordFormat.Clear.ToString))
      resetPasswordFormatList.Items.Add(New ListItem("Hashed", MembershipPasswordFormat.Hashed.ToString))
      resetPasswordFormatList.Items.Add(New ListItem("Encrypted", MembershipPasswordFormat.Encrypted.ToString))
      resetPasswordFormatList.SelectedIndex = 0
      resetPasswordPanel.Controls.Add(resetPasswordFormatList)
      resetPasswordPanel.Controls.Add(endCell)
      resetPasswordPanel.Controls.Add(endRow)

      resetPasswordPanel.Controls.Add(endTable)

      ' Add the OK and Cancel Buttons.
      resetPasswordPanel.Controls.Add(getDiv("style=""text-align:right;"""))
      ' The two buttons differ only in ID, text and the third argument, which is True for OK and
      ' False for Cancel.
      resetPasswordPanel.Controls.Add(GetButton("ResetPasswordOKButton", m_membershipManager.OKButtonText, True))
      resetPasswordPanel.Controls.Add(GetButton("ResetPasswordCancelButton", m_membershipManager.CancelButtonText, False))
      resetPasswordPanel.Controls.Add(endDiv)

      ' Closes the content div opened before the table.
      resetPasswordPanel.Controls.Add(endDiv)

      container.Controls.Add(resetPasswordPanel)

    End Sub

  End Class

#End Region

End Namespace
