Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.ComponentModel
Imports System.Web.Security

Namespace UI.WebControls
    ''' <summary>
    ''' Kept out of the designer toolbox, since the owning MembershipManager builds it. As a naming
    ''' container it scopes child IDs, so the FindControl calls below find template controls such as
    ''' "SummaryPanel" by plain ID inside this container.
    ''' </summary>
    <ToolboxItem(False)> _
    Public Class ViewContainer
        Inherits System.Web.UI.WebControls.Panel
        Implements System.Web.UI.INamingContainer

        ''' <summary>
        ''' The owning manager, assigned only in the constructor. Every user property, provider
        ''' name, view switch, rebind and error message below goes through it.
        ''' </summary>
        Private m_membershipManager As MembershipManager

        ''' <summary>
        ''' No member checks the manager for Nothing, so a container built without one throws
        ''' NullReferenceException on first use.
        ''' </summary>
        Public Sub New(ByVal mm As MembershipManager)
            m_membershipManager = mm
        End Sub

        ''' <summary>
        ''' Returns the same instance as MembershipManagerControl, but publicly.
        ''' </summary>
        Public ReadOnly Property ParentControl() As MembershipManager
            Get
                Return m_membershipManager
            End Get
        End Property

        ''' <summary>
        ''' A panel the template lacks is skipped, so a page template may leave out any view it does
        ''' not use.
        ''' </summary>
        Private Sub SetPanelVisible(ByVal panelName As String, ByVal visible As Boolean)
            Dim p As Control = MyBase.FindControl(panelName)
            If Not IsNothing(p) Then
                p.Visible = visible
            End If
        End Sub

        ''' <summary>
        ''' Shows the panel matching currentView, hides the others, then fills that panel's controls
        ''' from the selected user. It must run after the templates are in the control tree, since
        ''' every lookup is by ID.
        ''' </summary>
        Friend Sub setView(ByVal currentView As MembershipManager.TemplateViews)
            ' The eight user-editing panels need a selected user. Design mode counts as having
            ' one, so the designer can render them without data.
            Dim showSummary As Boolean = m_membershipManager.CurrentUser IsNot Nothing OrElse DesignMode

            ' What we are doing here is just setting the visibility of
            ' on templates based on the currentView parameter that was passed in.

            SetPanelVisible("SummaryPanel", (currentView = MembershipManager.TemplateViews.summaryView) And showSummary)
            ' Each flag is true for at most one panel. For example, currentView = changeEmail with
            ' no CurrentUser outside design mode gives False here and for every other panel, so
            ' nothing shows.
            SetPanelVisible("ChangeEmailPanel", (currentView = MembershipManager.TemplateViews.changeEmail) And showSummary)
            SetPanelVisible("ChangePasswordPanel", (currentView = MembershipManager.TemplateViews.changePassword) And showSummary)
            SetPanelVisible("ChangeQAPanel", (currentView = MembershipManager.TemplateViews.changeQA) And showSummary)
            SetPanelVisible("ChangeUserNamePanel", (currentView = MembershipManager.TemplateViews.changeUserName) And showSummary)
            SetPanelVisible("EditCommentsPanel", (currentView = MembershipManager.TemplateViews.editComments) And showSummary)
            SetPanelVisible("ResetPasswordPanel", (currentView = MembershipManager.TemplateViews.resetPassword) And showSummary)
            SetPanelVisible("DeleteMemberPanel", (currentView = MembershipManager.TemplateViews.deleteMember) And showSummary)
            ' NewMemberPanel and EditRolesPanel ignore showSummary, so they can appear with no
            ' user selected.
            SetPanelVisible("NewMemberPanel", currentView = MembershipManager.TemplateViews.newMember)
            SetPanelVisible("EditRolesPanel", currentView = MembershipManager.TemplateViews.editRoles)

            ' Modify the post template with dynamic stuff
            Try
                ' An exception in any fill step jumps to the outer catch, and the panel visibility
                ' set above is kept.
                Select Case currentView
                    Case MembershipManager.TemplateViews.deleteMember
                        ' Nothing to do
                    Case MembershipManager.TemplateViews.changeEmail
                        ' Text boxes are refilled on every call, so input left from an earlier
                        ' edit is replaced by the current values. Password and answer boxes are
                        ' emptied rather than prefilled.
                        setTextBoxText("ChangeEmailTextBox", Email)
                    Case MembershipManager.TemplateViews.changePassword
                        setTextBoxText("ChangePasswordTextBox", String.Empty)
                        setTextBoxText("ChangePasswordConfirmTextBox", String.Empty)
                    Case MembershipManager.TemplateViews.changeQA
                        setTextBoxText("NewQuestionTextBox", PasswordQuestion)
                        setTextBoxText("NewAnswerTextBox", String.Empty)
                    Case MembershipManager.TemplateViews.changeUserName
                        setTextBoxText("ChangeUserNameTextBox", UserName)
                    Case MembershipManager.TemplateViews.editComments
                        setTextBoxText("EditCommentsTextBox", Comments)
                    Case MembershipManager.TemplateViews.resetPassword
                        setTextBoxText("ResetPasswordTextBox", String.Empty)
                        setTextBoxText("ResetPasswordConfirmTextBox", String.Empty)
                        ' Selects the item whose value is the enum name, e.g. "Hashed". If the
                        ' list has no such value, the SelectedValue setter throws and the outer
                        ' catch reports the message.
                        setDropDownValue("ResetPasswordFormatList", PasswordFormat.ToString)
                        setTextBoxText("ResetPasswordAnswerTextBox", String.Empty)
                        setTextBoxText("ResetPasswordQuestionTextBox", String.Empty)
                    Case MembershipManager.TemplateViews.editRoles
                        setupRoles()
                    ' Reached for summaryView and for every view not listed above, newMember
                    ' included. The helpers skip labels the template lacks.
                    Case Else
                        ' We are in user information view mode
                        setLabelText("UserNameLabel", HttpUtility.HtmlEncode(UserName))
                        setLabelText("EmailLabel", HttpUtility.HtmlEncode(Email))
                        setLabelText("RolesLabel", HttpUtility.HtmlEncode(GetUserRoles()))
                        setControlVisible("EditRolesLinkButton", Roles.Enabled)
                        ' IIf returns Object, and the chosen string is converted implicitly to the
                        ' String parameter.
                        setLabelText("IsApprovedLabel", IIf(IsApproved, "Approved", "Not Approved"))
                        setLinkbuttonText("ChangeApprovedLinkButton", IIf(IsApproved, "Disapprove", "Approve"))
                        setLabelText("CreationDateLabel", CreationDate.ToShortDateString)
                        ' IIf evaluates both arms, so LastLockoutDate is read even when the user
                        ' is not locked out.
                        setLabelText("LastLockoutDateLabel", IIf(IsLockedOut, "Locked out: " + LastLockoutDate.ToShortDateString, "Not Locked Out"))
                        ' The empty text leaves the link button with no visible caption when the
                        ' user is not locked out.
                        setLinkbuttonText("ChangeLockedoutLinkButton", IIf(IsLockedOut, "unlock", String.Empty))
                        setLabelText("LastLoginDateLabel", LastLoginDate.ToShortDateString)
                        setLabelText("IsOnlineLabel", IIf(IsOnline, "Currently Online", String.Empty))
                        setLabelText("LastActivityDateLabel", LastActivityDate.ToShortDateString)
                        ' getPassword returns either the mask or the readable password. Encoding
                        ' keeps markup characters in it from rendering.
                        setLabelText("PasswordLabel", HttpUtility.HtmlEncode(getPassword))
                        setLabelText("PasswordFormatLabel", getPasswordFormat)
                        setLabelText("LastPasswordChangedDateLabel", LastPasswordChangedDate.ToString)
                        setLabelText("FailedPasswordAttemptCountLabel", FailedPasswordAttemptCount.ToString)
                        setLabelText("PasswordQuestionLabel", HttpUtility.HtmlEncode(PasswordQuestion))
                        setLabelText("PasswordAnswerLabel", HttpUtility.HtmlEncode(PasswordAnswer))
                        setLabelText("FailedPasswordAnswerAttemptCountLabel", FailedPasswordAnswerAttemptCount.ToString)
                        ' getComments already encodes and turns CR+LF into "<br/>", so no further
                        ' encoding is done here.
                        setLabelText("CommentLabel", getComments)

                        ' The inner catch swallows a failure reading UserID, which leaves the
                        ' label unset and produces no error message from the outer handler.
                        Try
                            setLabelText("UserIDLabel", UserID.ToString)
                        Catch ex As Exception

                        End Try
                End Select

            Catch ex As Exception
                ' The message is handed to the manager for display, and setView returns normally.
                m_membershipManager.SetErrorMessage(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Builds a comma-separated list of the user's roles. For example, roles {"Admin",
        ''' "Editors"} give "Admin, Editors". An empty array has upper bound -1, so the loop is
        ''' skipped, the builder stays empty and "none" is returned. With role management off, it
        ''' returns "Not enabled" without calling the provider.
        ''' </summary>
        Private Function GetUserRoles() As String
            If Not Roles.Enabled Then
                Return "Not enabled"
            Else
                Dim roleNames As String() = Roles.Provider.GetRolesForUser(UserName)
                Dim roleList As New System.Text.StringBuilder
                For i As Integer = 0 To roleNames.GetUpperBound(0)
                    roleList.Append(roleNames(i))
                    ' The separator goes only between names, never after the last one.
                    If i < roleNames.GetUpperBound(0) Then
                        roleList.Append(", ")
                    End If
                Next
                If roleList.Length > 0 Then
                    Return roleList.ToString
                End If
            End If
            Return "none"
        End Function

        ''' <summary>
        ''' Lists every role in the checkbox list and checks the ones the selected user holds. It
        ''' does nothing when the template has no RolesCheckBoxList, and it leaves the list empty
        ''' when role management is off.
        ''' </summary>
        Private Sub setupRoles()
            Dim cbl As CheckBoxList = CType(FindControl("RolesCheckBoxList"), CheckBoxList)
            If Not IsNothing(cbl) Then
                ' Clearing first keeps repeated calls from adding the roles twice.
                cbl.Items.Clear()
                If Roles.Enabled Then
                    Dim allRoles As String() = Roles.Provider.GetAllRoles()
                    For i As Integer = 0 To allRoles.GetUpperBound(0)
                        ' Items are added in allRoles order, so an index into allRoles is also an
                        ' index into cbl.Items. The loop below relies on this.
                        cbl.Items.Add(allRoles(i))
                    Next
                    Dim usersRoles As String() = Roles.Provider.GetRolesForUser(UserName)
                    For j As Integer = 0 To usersRoles.GetUpperBound(0)
                        ' Array.IndexOf compares names exactly. A held role that is not in
                        ' allRoles gives -1 and is skipped.
                        Dim position As Integer = Array.IndexOf(allRoles, usersRoles(j))
                        If position >= 0 Then cbl.Items(position).Selected = True
                    Next
                End If
            End If
        End Sub

        Private Sub setControlVisible(ByVal id As String, ByVal visible As Boolean)
            Dim c As Control = MyBase.FindControl(id)
            If c IsNot Nothing Then
                c.Visible = visible
            End If
        End Sub

        ''' <summary>
        ''' Like the other setters, this skips an absent ID. If a control with that ID is of another
        ''' type, the CType cast throws InvalidCastException, which setView's catch reports.
        ''' </summary>
        Private Sub setLabelText(ByVal id As String, ByVal text As String)
            Dim l As Label = CType(MyBase.FindControl(id), Label)
            If l IsNot Nothing Then
                l.Text = text
            End If
        End Sub

        Private Sub setLinkbuttonText(ByVal id As String, ByVal text As String)
            Dim l As LinkButton = CType(MyBase.FindControl(id), LinkButton)
            If l IsNot Nothing Then
                l.Text = text
            End If
        End Sub

        Private Sub setTextBoxText(ByVal id As String, ByVal text As String)
            Dim t As TextBox = CType(MyBase.FindControl(id), TextBox)
            If t IsNot Nothing Then
                t.Text = text
            End If
        End Sub

        Private Sub setDropDownValue(ByVal id As String, ByVal value As String)
            Dim d As DropDownList = CType(MyBase.FindControl(id), DropDownList)
            If d IsNot Nothing Then
                d.SelectedValue = value
            End If
        End Sub

        ''' <summary>
        ''' The standard membership record of the selected user, or Nothing when none is selected.
        ''' The properties below fall back to defaults in that case.
        ''' </summary>
        Protected ReadOnly Property User() As System.Web.Security.MembershipUser
            Get
                Return m_membershipManager.CurrentUser
            End Get
        End Property

        ''' <summary>
        ''' The extended record of the selected user. Password, PasswordAnswer, PasswordFormat and
        ''' both attempt counts are read from here rather than from User.
        ''' </summary>
        Protected ReadOnly Property UserEx() As EldaFen.Web.Security.MembershipUserEx
            Get
                Return m_membershipManager.CurrentUserEx
            End Get
        End Property

        Friend ReadOnly Property MembershipManagerControl() As MembershipManager
            Get
                Return m_membershipManager
            End Get
        End Property

        ''' <summary>
        ''' Fetched from the manager on every access. getUserID and setView read it inside their own
        ''' Try blocks.
        ''' </summary>
        Friend ReadOnly Property UserID() As System.Guid
            Get
                Return m_membershipManager.getSelectedUserID()
            End Get
        End Property

        ''' <summary>
        ''' Returns empty when no user is selected, as Email, Comments and PasswordQuestion also do.
        ''' </summary>
        Public ReadOnly Property UserName() As String
            Get
                If User Is Nothing Then
                    Return String.Empty
                End If
                Return User.UserName
            End Get
        End Property

        Public ReadOnly Property Email() As String
            Get
                If User Is Nothing Then
                    Return String.Empty
                End If
                Return User.Email
            End Get
        End Property

        ''' <summary>
        ''' Defaults to True with no user, so the summary shows "Approved" and the link reads
        ''' "Disapprove".
        ''' </summary>
        Public ReadOnly Property IsApproved() As Boolean
            Get
                If User Is Nothing Then
                    Return True
                End If
                Return User.IsApproved
            End Get
        End Property


        Public ReadOnly Property Comments() As String
            Get
                If User Is Nothing Then
                    Return String.Empty
                End If
                Return User.Comment
            End Get
        End Property

        ''' <summary>
        ''' With no user, this and the other date properties return the current time.
        ''' </summary>
        Public ReadOnly Property CreationDate() As Date
            Get
                If User Is Nothing Then
                    Return Now()
                End If
                Return User.CreationDate
            End Get
        End Property


        ''' <summary>
        ''' Defaults to False with no user, as IsOnline also does.
        ''' </summary>
        Public ReadOnly Property IsLockedOut() As Boolean
            Get
                If User Is Nothing Then
                    Return False
                End If
                Return User.IsLockedOut
            End Get
        End Property

        Public ReadOnly Property IsOnline() As Boolean
            Get
                If User Is Nothing Then
                    Return False
                End If
                Return User.IsOnline
            End Get
        End Property


        Public ReadOnly Property LastActivityDate() As Date
            Get
                If User Is Nothing Then
                    Return Now()
                End If
                Return User.LastActivityDate
            End Get
        End Property

        Public ReadOnly Property LastLockoutDate() As Date
            Get
                If User Is Nothing Then
                    Return Now()
                End If
                Return User.LastLockoutDate
            End Get
        End Property

        Public ReadOnly Property LastLoginDate() As Date
            Get
                If User Is Nothing Then
                    Return Now()
                End If
                Return User.LastLoginDate
            End Get
        End Property


        Public ReadOnly Property LastPasswordChangedDate() As Date
            Get
                If User Is Nothing Then
                    Return Now()
                End If
                Return User.LastPasswordChangedDate
            End Get
        End Property

        Public ReadOnly Property PasswordQuestion() As String
            Get
                If User Is Nothing Then
                    Return String.Empty
                End If
                Return User.PasswordQuestion
            End Get
        End Property

        ''' <summary>
        ''' When UserEx is Nothing the getter ends without Return, so Visual Basic yields the
        ''' Integer default, 0.
        ''' </summary>
        Public ReadOnly Property FailedPasswordAnswerAttemptCount() As Integer
            Get
                If Not UserEx Is Nothing Then
                    Return UserEx.FailedPasswordAnswerAttemptCount
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same fallback as above: 0 when UserEx is Nothing.
        ''' </summary>
        Public ReadOnly Property FailedPasswordAttemptCount() As Integer
            Get
                If Not UserEx Is Nothing Then
                    Return UserEx.FailedPasswordAttemptCount
                End If
            End Get
        End Property

        Public ReadOnly Property Password() As String
            Get
                If UserEx Is Nothing Then
                    Return String.Empty
                End If
                Return UserEx.Password
            End Get
        End Property

        ''' <summary>
        ''' The answer is shown only when stored in Clear format. Hashed and Encrypted formats
        ''' return a fixed mask.
        ''' </summary>
        Public ReadOnly Property PasswordAnswer() As String
            Get
                If UserEx Is Nothing Then
                    Return String.Empty
                End If
                If UserEx.PasswordFormat = MembershipPasswordFormat.Clear Then
                    Return UserEx.PasswordAnswer
                Else
                    Return "*******"
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reports Clear when no extended record exists.
        ''' </summary>
        Public ReadOnly Property PasswordFormat() As System.Web.Security.MembershipPasswordFormat
            Get
                If UserEx Is Nothing Then
                    Return MembershipPasswordFormat.Clear
                End If
                Return UserEx.PasswordFormat
            End Get
        End Property

        ''' <summary>
        ''' Wraps the format name in parentheses, so Hashed gives "(Hashed)". Returns empty when
        ''' there is no extended record.
        ''' </summary>
        Public Function getPasswordFormat() As String
            If UserEx Is Nothing Then
                Return String.Empty
            End If
            Return String.Format("({0})", UserEx.PasswordFormat.ToString)
        End Function
        ''' <summary>
        ''' Chooses the displayed password by format. Hashed leaves passwordText as Nothing, Clear
        ''' reads it from UserEx, and any other case (Encrypted, or no UserEx) asks the user's
        ''' provider through GetPassword when that provider allows retrieval.
        ''' </summary>
        Public Function getPassword() As String
            Dim passwordText As String = Nothing
            Try
                ' The first branch is empty, so a hashed password never reaches the retrieval
                ' branches below.
                If Not UserEx Is Nothing AndAlso UserEx.PasswordFormat = MembershipPasswordFormat.Hashed Then
                ElseIf Not UserEx Is Nothing AndAlso UserEx.PasswordFormat = MembershipPasswordFormat.Clear Then
                    passwordText = UserEx.Password
                ElseIf Not User Is Nothing AndAlso Membership.Providers(User.ProviderName).EnablePasswordRetrieval Then
                    ' Any exception from the provider lookup or GetPassword is swallowed, leaving
                    ' passwordText as Nothing.
                    passwordText = User.GetPassword
                End If
            Catch ex As Exception

            End Try
            ' Both Nothing and the manager's MaskPasswords setting give the same mask, so an
            ' unknown password looks the same as a hidden one.
            If IsNothing(passwordText) OrElse m_membershipManager.MaskPasswords Then
                Return "*****"
            Else
                Return passwordText
            End If
        End Function

        ''' <summary>
        ''' Handles the create-user wizard's Continue. It returns the wizard to step 0 with the
        ''' entered fields cleared, so the next user starts blank, and then calls ReBind. The sender
        ''' is cast to CreateUserWizard, the control InitializeBindings attaches this to.
        ''' </summary>
        Protected Sub CreateUserWizard_ContinueButtonClick(ByVal sender As Object, ByVal e As System.EventArgs)
            With CType(sender, CreateUserWizard)
                .ActiveStepIndex = 0
                .UserName = String.Empty
                .Email = String.Empty
                .Question = String.Empty
                .Answer = String.Empty
            End With
            m_membershipManager.ReBind()
        End Sub

        ''' <summary>
        ''' Returns UserID as text, or the empty string if reading it throws.
        ''' </summary>
        Public Function getUserID() As String
            Dim id As String = String.Empty
            Try
                id = UserID.ToString
            Catch ex As Exception

            End Try
            Return id
        End Function

        ''' <summary>
        ''' Returns the encoded comment with line breaks as "&lt;br/&gt;", or empty when no user is
        ''' selected.
        ''' </summary>
        Public Function getComments() As String
            If User Is Nothing Then
                Return String.Empty
            End If
            Return cleanString(User.Comment)
        End Function

        ''' <summary>
        ''' This and the two handlers below attach by ID and skip absent controls. AddHandler adds
        ''' again on every call, so wiring the same control twice makes each event run the handler
        ''' twice.
        ''' </summary>
        Protected Sub AddDatabindingHandler(ByVal controlName As String, ByVal handler As EventHandler)
            Dim c As Control = MyBase.FindControl(controlName)
            If Not IsNothing(c) Then
                AddHandler c.DataBinding, handler
            End If
        End Sub

        Protected Sub AddLinkButtonHandler(ByVal controlName As String, ByVal handler As EventHandler)
            Dim lb As LinkButton = CType(MyBase.FindControl(controlName), LinkButton)
            If Not IsNothing(lb) Then
                AddHandler lb.Click, handler
            End If
        End Sub

        Protected Sub AddButtonHandler(ByVal controlName As String, ByVal handler As EventHandler)
            Dim lb As Button = CType(MyBase.FindControl(controlName), Button)
            If Not IsNothing(lb) Then
                AddHandler lb.Click, handler
            End If
        End Sub

        ''' <summary>
        ''' Encodes first and inserts the break tags afterwards, so the tags themselves are not
        ''' escaped. For example, "a&lt;b" + vbCrLf + "c" becomes "a&amp;lt;b&lt;br/&gt;c". Only
        ''' CR+LF pairs are replaced, and a lone LF is left as is.
        ''' </summary>
        Protected Function cleanString(ByVal value As String) As String
            If value Is Nothing Then
                Return String.Empty
            End If
            Return HttpUtility.HtmlEncode(value).Replace(vbCrLf, "<br/>")
        End Function

        ''' <summary>
        ''' Joins the controls of the instantiated templates to their handlers by ID. An ID that a
        ''' page-supplied template lacks is skipped.
        ''' </summary>
        Friend Sub InitializeBindings()
            ' Summary links
            AddLinkButtonHandler("ChangeUserNameLinkButton", AddressOf m_membershipManager.setViewChangeUserName)
            AddLinkButtonHandler("ChangeEmailLinkButton", AddressOf m_membershipManager.setViewChangeEmail)
            AddLinkButtonHandler("EditRolesLinkButton", AddressOf m_membershipManager.setViewEditRoles)
            AddLinkButtonHandler("ChangePasswordLinkButton", AddressOf m_membershipManager.setViewChangePassword)
            AddLinkButtonHandler("ChangeQALinkButton", AddressOf m_membershipManager.setViewChangeQA)
            AddLinkButtonHandler("EditCommentsLinkButton", AddressOf m_membershipManager.setViewEditComments)
            AddLinkButtonHandler("DeleteMemberLinkButton", AddressOf m_membershipManager.setViewDeleteMember)
            ' Approval and lockout act at once on click with no form panel of their own, so they
            ' go to local handlers rather than a view switch.
            AddLinkButtonHandler("ChangeApprovedLinkButton", AddressOf OnChangeApproved)
            AddLinkButtonHandler("ChangeLockedoutLinkButton", AddressOf OnChangeLockout)
            AddLinkButtonHandler("ResetPasswordLinkButton", AddressOf m_membershipManager.setViewResetPassword)

            ' OK buttons
            AddButtonHandler("ChangeEmailOKButton", AddressOf OnChangeEmail)
            AddButtonHandler("ChangePasswordOKButton", AddressOf OnChangePassword)
            AddButtonHandler("ChangeQAOKButton", AddressOf OnChangeQA)
            AddButtonHandler("ChangeUserNameOKButton", AddressOf OnChangeUserName)
            AddButtonHandler("EditCommentsOKButton", AddressOf OnEditComments)
            AddButtonHandler("ResetPasswordOKButton", AddressOf OnResetPassword)
            AddButtonHandler("DeleteMemberOKButton", AddressOf OnDeleteMember)
            AddButtonHandler("EditRolesOKButton", AddressOf OnRolesSave)

            ' Cancel buttons return to the summary
            For Each cancelButton As String In New String() {"ChangeEmailCancelButton", "ChangePasswordCancelButton", "ChangeQACancelButton", "ChangeUserNameCancelButton", "EditCommentsCancelButton", "ResetPasswordCancelButton", "DeleteMemberCancelButton", "EditRolesCancelButton"}
                ' All eight cancel buttons share one handler, and IDs the template lacks are
                ' skipped.
                AddButtonHandler(cancelButton, AddressOf m_membershipManager.setViewSummary)
            Next

            ' The wizard gets two handlers: Continue resets it, and Cancel returns to the summary
            ' view.
            Dim wizard As CreateUserWizard = CType(MyBase.FindControl("CreateUserWizard"), CreateUserWizard)
            If Not IsNothing(wizard) Then
                AddHandler wizard.ContinueButtonClick, AddressOf CreateUserWizard_ContinueButtonClick
                AddHandler wizard.CancelButtonClick, AddressOf m_membershipManager.setViewSummary
            End If
        End Sub

        'All postback code goes here
#Region "All postback code"

        ''' <summary>
        ''' Every postback handler here follows one shape. It calls the provider, then calls ReBind
        ''' or switches to the summary, and raises the OK event where one is raised. Any exception
        ''' skips the remaining steps, and its message goes to SetErrorMessage. This handler passes
        ''' the selected user's ID and one comment string for each direction.
        ''' </summary>
        Friend Sub OnChangeApproved(ByVal sender As Object, ByVal e As EventArgs)
            Try
                EldaFen.Web.Security.SqlMembershipProvider.ToggleApproved(UserID, "Admin Approval", "Admin Disapproval", True, m_membershipManager.ProviderName)
                m_membershipManager.setViewSummary(Nothing, Nothing)
            Catch ex As Exception
                m_membershipManager.SetErrorMessage(ex.Message)
            End Try
        End Sub

        Friend Sub OnChangeLockout(ByVal sender As Object, ByVal e As EventArgs)
            Try
                ' Neither this handler nor OnChangeApproved raises an OK event.
                EldaFen.Web.Security.SqlMembershipProvider.UnlockUser(UserID, "Admin Unlock", True, m_membershipManager.ProviderName)
                m_membershipManager.setViewSummary(Nothing, Nothing)
            Catch ex As Exception
                m_membershipManager.SetErrorMessage(ex.Message)
            End Try
        End Sub

        Friend Sub OnChangeEmail(ByVal sender As Object, ByVal e As EventArgs)
            Try
                Dim emailBox As TextBox = CType(MyBase.FindControl("ChangeEmailTextBox"), TextBox)
                ' An input control the template lacks is treated like any failure: the message is
                ' reported and nothing is saved.
                If emailBox Is Nothing Then Throw New Exception("Template requires ChangeEmailTextBox")
                ' The manager's ChangeEmailComment is passed along with the new address.
                EldaFen.Web.Security.SqlMembershipProvider.SetEmail(UserID, emailBox.Text, m_membershipManager.ChangeEmailComment, True, m_membershipManager.ProviderName)
                m_membershipManager.ReBind()
                m_membershipManager.RaiseOKEvent(MembershipManager.TemplateViews.changeEmail)
            Catch ex As Exception
                m_membershipManager.SetErrorMessage(ex.Message)
            End Try
        End Sub

        Friend Sub OnChangePassword(ByVal sender As Object, ByVal e As EventArgs)
            Try
                Dim passwordBox As TextBox = CType(MyBase.FindControl("ChangePasswordTextBox"), TextBox)
                If passwordBox Is Nothing Then Throw New Exception("Template requires ChangePasswordTextBox")
                ' User.ProviderName is read without a Nothing check, so with no selected user the
                ' resulting exception is reported like any other.
                If Not Membership.Providers(User.ProviderName).EnablePasswordRetrieval Then
                    Throw New Exception(String.Format("Provider not configured for PasswordRetrieval. Please try {0}.", m_membershipManager.ResetPasswordLinkText))
                Else
                    ' The change is also refused when the provider requires question and answer
                    ' and the stored password is Hashed.
                    If Membership.Providers(User.ProviderName).RequiresQuestionAndAnswer AndAlso UserEx.PasswordFormat = MembershipPasswordFormat.Hashed Then
                        Throw New Exception("Provider requires Question and Answer. Unable to change passwords.")
                    End If

                End If
                ' ChangePassword is called by user name, while most other provider calls here pass
                ' UserID.
                EldaFen.Web.Security.SqlMembershipProvider.ChangePassword(UserName, passwordBox.Text, m_membershipManager.ProviderName)
                m_membershipManager.ReBind()
                m_membershipManager.RaiseOKEvent(MembershipManager.TemplateViews.changePassword)
            Catch ex As Exception
                m_membershipManager.SetErrorMessage(ex.Message)
            End Try
        End Sub

        Friend Sub OnChangeQA(ByVal sender As Object, ByVal e As EventArgs)
            Try
                Dim newQuestion As String = Nothing
                Dim newAnswer As String = Nothing
                Dim question As TextBox = CType(MyBase.FindControl("NewQuestionTextBox"), TextBox)
                Dim answer As TextBox = CType(MyBase.FindControl("NewAnswerTextBox"), TextBox)
                If question Is Nothing Then Throw New Exception("Template requires NewQuestionTextBox")
                If answer Is Nothing Then Throw New Exception("Template requires NewAnswerTextBox")
                newQuestion = question.Text
                newAnswer = answer.Text
                ' Or evaluates both sides, and a blank in either field rejects the change.
                If String.IsNullOrEmpty(newQuestion) Or String.IsNullOrEmpty(newAnswer) Then
                    Throw New Exception("A new Question and Answer are required")
                End If
                ' Needs password retrieval enabled, the same requirement as OnChangePassword.
                If Membership.Providers(User.ProviderName).EnablePasswordRetrieval Then
                    EldaFen.Web.Security.SqlMembershipProvider.ChangePasswordQuestionAndAnswer(UserName, newQuestion, newAnswer, m_membershipManager.ProviderName)
                Else
                    Throw New Exception(String.Format("Provider not configured for PasswordRetrieval. Try {0}, {1}", m_membershipManager.ChangePasswordTitle, m_membershipManager.ResetPasswordLinkText))
                End If
                m_membershipManager.ReBind()
                m_membershipManager.RaiseOKEvent(MembershipManager.TemplateViews.changeQA)
            Catch ex As Exception
                m_membershipManager.SetErrorMessage(ex.Message)
            End Try
        End Sub

        Private Sub OnChangeUserName(ByVal sender As Object, ByVal e As EventArgs)
            Try
                Dim newName As TextBox = CType(MyBase.FindControl("ChangeUserNameTextBox"), TextBox)
                If newName Is Nothing Then Throw New Exception("Template requires ChangeUserNameTextBox")
                ' The user is identified by UserID, so the rename does not depend on the old name.
                EldaFen.Web.Security.SqlMembershipProvider.ChangeUserName(UserID, newName.Text, m_membershipManager.ProviderName)
                m_membershipManager.ReBind()
                m_membershipManager.RaiseOKEvent(MembershipManager.TemplateViews.changeUserName)
            Catch ex As Exception
                m_membershipManager.SetErrorMessage(ex.Message)
            End Try
        End Sub

        Friend Sub OnEditComments(ByVal sender As Object, ByVal e As EventArgs)
            Try
                Dim commentsBox As TextBox = CType(MyBase.FindControl("EditCommentsTextBox"), TextBox)
                If commentsBox Is Nothing Then Throw New Exception("Template requires EditCommentsTextBox")
                EldaFen.Web.Security.SqlMembershipProvider.SetComments(UserID, commentsBox.Text, m_membershipManager.ProviderName)
                ' Returns to the summary instead of calling ReBind, as OnResetPassword and
                ' OnRolesSave also do.
                m_membershipManager.setViewSummary(Nothing, Nothing)
                m_membershipManager.RaiseOKEvent(MembershipManager.TemplateViews.editComments)
            Catch ex As Exception
                m_membershipManager.SetErrorMessage(ex.Message)
            End Try
        End Sub

        Friend Sub OnResetPassword(ByVal sender As Object, ByVal e As EventArgs)
            Try
                Dim newPassword As String = String.Empty
                Dim newQuestion As String = String.Empty
                Dim newAnswer As String = String.Empty
                Dim newFormat As MembershipPasswordFormat
                Dim passBox As TextBox = CType(MyBase.FindControl("ResetPasswordTextBox"), TextBox)
                Dim formatBox As DropDownList = CType(MyBase.FindControl("ResetPasswordFormatList"), DropDownList)
                Dim answerBox As TextBox = CType(MyBase.FindControl("ResetPasswordAnswerTextBox"), TextBox)
                Dim questionBox As TextBox = CType(MyBase.FindControl("ResetPasswordQuestionTextBox"), TextBox)
                If passBox Is Nothing Then Throw New Exception("Template requires ResetPasswordTextBox")
                If formatBox Is Nothing Then Throw New Exception("Template requires ResetPasswordFormatList")
                If questionBox Is Nothing Then Throw New Exception("Template requires ResetPasswordQuestionTextBox")
                If answerBox Is Nothing Then Throw New Exception("Template requires ResetPasswordAnswerTextBox")
                ' The list values must be MembershipPasswordFormat names or numbers, and setView
                ' selects the current format by name. An unknown value makes Enum.Parse throw.
                newFormat = CType([Enum].Parse(GetType(MembershipPasswordFormat), formatBox.SelectedValue), MembershipPasswordFormat)
                newPassword = passBox.Text
                newQuestion = questionBox.Text
                newAnswer = answerBox.Text
                ' Only the password is required. Question and answer may be empty and are passed
                ' through as typed.
                If String.IsNullOrEmpty(newPassword) Then
                    Throw New Exception("A new Password is required")
                End If

                EldaFen.Web.Security.SqlMembershipProvider.ResetPassword(UserID, newPassword, newFormat, newQuestion, newAnswer, m_membershipManager.ProviderName)
                m_membershipManager.setViewSummary(Nothing, Nothing)
                m_membershipManager.RaiseOKEvent(MembershipManager.TemplateViews.resetPassword)
            Catch ex As Exception
                m_membershipManager.SetErrorMessage(ex.Message)
            End Try
        End Sub

        Friend Sub OnDeleteMember(ByVal sender As Object, ByVal e As EventArgs)
            Try
                Dim chk As CheckBox = CType(MyBase.FindControl("DeleteMemberDataCheckBox"), CheckBox)
                ' When the template has no checkbox, related data is deleted along with the user.
                Dim deleteMembershipDataToo As Boolean = True
                If chk IsNot Nothing Then
                    deleteMembershipDataToo = chk.Checked
                End If

                ' Deletes through the user's own provider by name, and ReBind then refreshes the
                ' manager's data.
                Membership.Providers(User.ProviderName).DeleteUser(UserName, deleteMembershipDataToo)
                m_membershipManager.ReBind()
                m_membershipManager.RaiseOKEvent(MembershipManager.TemplateViews.deleteMember)
            Catch ex As Exception
                m_membershipManager.SetErrorMessage(ex.Message)
            End Try
        End Sub

        Friend Sub OnRolesSave(ByVal sender As Object, ByVal e As EventArgs)
            Try
                Dim chk As CheckBoxList = CType(MyBase.FindControl("RolesCheckBoxList"), CheckBoxList)
                ' The provider calls take arrays of user names, and this one holds only the
                ' selected user.
                Dim users() As String = {UserName}
                Dim newRoles() As String = Nothing
                Dim curRoles() As String = Roles.GetRolesForUser(UserName)
                ' chk is not checked for Nothing, so a template without RolesCheckBoxList throws
                ' here and the message is reported.
                For Each item As ListItem In chk.Items
                    If item.Selected Then
                        If IsNothing(newRoles) Then
                            newRoles = New String() {item.Text}
                        Else
                            ' Grows the array by one. For example, after "Admin" the Length is 1,
                            ' so ReDim sets upper bound 1 (size 2) and "Editors" goes into slot 1.
                            ReDim Preserve newRoles(newRoles.Length)
                            newRoles(newRoles.GetUpperBound(0)) = item.Text
                        End If
                    End If
                Next

                ' All current roles are removed before the checked ones are added, so a role that
                ' stays checked is removed and re-added rather than left alone.
                If Not IsNothing(curRoles) AndAlso curRoles.Length > 0 Then
                    Roles.Provider.RemoveUsersFromRoles(users, curRoles)
                End If
                ' newRoles stays Nothing when no box is checked, which leaves the user with no
                ' roles.
                If Not IsNothing(newRoles) Then
                    Roles.Provider.AddUsersToRoles(users, newRoles)
                End If
                m_membershipManager.setViewSummary(Nothing, Nothing)
                m_membershipManager.RaiseOKEvent(MembershipManager.TemplateViews.editRoles)
            Catch ex As Exception
                m_membershipManager.SetErrorMessage(ex.Message)
            End Try
        End Sub

#End Region

    End Class
End Namespace
