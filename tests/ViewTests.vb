Imports Xunit

''' <summary>
''' The summary of the selected member and the edit views behind its links.
''' </summary>
<Collection("Site")>
Public Class ViewTests

    ''' <summary>
    ''' A new member, found by user name and selected in the list.
    ''' </summary>
    Private Shared Function OpenMember(ByVal userName As String, Optional ByVal approved As Boolean = True) As Browser
        ' Creates the member through Run.aspx before any page loads, so the search in Find can
        ' list it; approved goes over as the text "True" or "False" because Call only passes
        ' strings.
        TestSite.Call("Members", "Create", userName, approved.ToString)
        Return Find(userName)
    End Function

    ''' <summary>
    ''' The page with the members whose user names hold searchKey listed, the first selected.
    ''' </summary>
    Friend Shared Function Find(ByVal searchKey As String, Optional ByVal pageName As String = "Manager.aspx") As Browser
        ' Each Find builds a new Browser, so it starts with an empty cookie container and a fresh
        ' GET; pageName lets the same search run on another page.
        Dim page As New Browser(pageName)
        ' SetField turns the short ID into the full control name (the one ending in "$FindMode")
        ' and replaces the value the GET rendered, so the post carries "User Name".
        page.SetField("FindMode", "User Name")
        page.SetField("SearchKey", searchKey)
        ' Click first looks for a __doPostBack link ending in $RefreshButton and otherwise posts
        ' it as a submit button; either way the response replaces Html and the field list.
        page.Click("RefreshButton")
        Return page
    End Function

    <Fact>
    Public Sub SelectingAMemberShowsItsSummary()
        ' The random suffix keeps the search from matching members made by other tests, while both
        ' members share the prefix so one search lists both.
        Dim first As String = TestSite.UniqueName("summary")
        TestSite.Call("Members", "Create", first & "-a", "True")
        TestSite.Call("Members", "Create", first & "-b", "False")
        Dim page As Browser = Find(first)
        ' Selecting "-b" instead of relying on the first row checks that SelectRow posts the
        ' grid's own postback target and argument.
        page.SelectRow(first & "-b")
        ' The bracketed marker is looked for in the raw Html; the test expects the page to write
        ' it when the selection event runs.
        Assert.Contains("[UserSelected:" & first & "-b]", page.Html)
        Assert.Equal(first & "-b", page.Text("UserNameLabel"))
        Assert.Equal(first & "-b@example.com", page.Text("EmailLabel"))
        Assert.Equal("Not Approved", page.Text("IsApprovedLabel"))
        Assert.Equal("Colour?", page.Text("PasswordQuestionLabel"))
        Assert.Equal("blue", page.Text("PasswordAnswerLabel"))
        Assert.Equal("(Clear)", page.Text("PasswordFormatLabel"))
        Assert.Equal("*****", page.Text("PasswordLabel"))
        ' Text gives Nothing when no element with that ID is rendered, so these Equal checks also
        ' fail if the summary view is missing.
        Assert.Equal("Not Locked Out", page.Text("LastLockoutDateLabel"))
        Assert.Contains(first & "-b / " & first & "-b@example.com", page.Html)
        ' Styles left unset give no attribute text, not a stray "<span" inside the view's tags.
        Assert.DoesNotMatch("<\w+ <span", page.Html)
    End Sub

    <Fact>
    Public Sub ApproveAndDisapproveToggleWithAComment()
        Dim page As Browser = OpenMember(TestSite.UniqueName("approve"))
        ' The same link toggles both ways, so the second click must restore Approved; Contains is
        ' used for CommentLabel so other comment text does not fail the check.
        page.Click("ChangeApprovedLinkButton")
        Assert.Equal("Not Approved", page.Text("IsApprovedLabel"))
        Assert.Contains("Admin Disapproval", page.Text("CommentLabel"))
        page.Click("ChangeApprovedLinkButton")
        Assert.Equal("Approved", page.Text("IsApprovedLabel"))
        Assert.Contains("Admin Approval", page.Text("CommentLabel"))
    End Sub

    <Fact>
    Public Sub UnlockFreesALockedOutMember()
        Dim name As String = TestSite.UniqueName("locked")
        TestSite.Call("Members", "Create", name, "True")
        ' Call strips the "ok:" prefix, so "True" is Lock's own result, and the lock happens
        ' before Find renders the summary.
        Assert.Equal("True", TestSite.Call("Members", "Lock", name))
        Dim page As Browser = Find(name)
        Assert.StartsWith("Locked out: ", page.Text("LastLockoutDateLabel"))
        page.Click("ChangeLockedoutLinkButton")
        Assert.Equal("Not Locked Out", page.Text("LastLockoutDateLabel"))
        ' "secret1" is the password the test expects Create to have set; validating it after the
        ' unlock shows the member can sign in again.
        Assert.Equal("True", TestSite.Call("Members", "Validate", name, "secret1"))
    End Sub

    <Fact>
    Public Sub ChangeEmailSavesTheAddressAndRaisesViewOKSelected()
        Dim name As String = TestSite.UniqueName("email")
        Dim page As Browser = OpenMember(name)
        page.Click("ChangeEmailLinkButton")
        Assert.Contains("[ViewChanged:changeEmail]", page.Html)
        ' Any prefix is allowed before the ID because controls inside naming containers render
        ' with a prefixed id.
        Assert.Matches("id=""[^""]*ChangeEmailRequired""", page.Html)
        Assert.Matches("id=""[^""]*ChangeEmailValidator""", page.Html)
        ' SetField can only find the text box once the link click has rendered the change-email
        ' view.
        page.SetField("ChangeEmailTextBox", "changed@example.org")
        page.Click("ChangeEmailOKButton")
        Assert.Contains("[ViewOKSelected:changeEmail]", page.Html)
        Assert.Equal("changed@example.org", page.Text("EmailLabel"))
        ' Null means no element with that ID was rendered at all, which is not the same as an
        ' empty label, since an empty one gives "".
        Assert.Null(page.Text("ErrorMessageLabel"))
    End Sub

    <Fact>
    Public Sub CancelReturnsToTheSummary()
        Dim page As Browser = OpenMember(TestSite.UniqueName("cancel"))
        page.Click("ChangeQALinkButton")
        ' UserNameLabel is absent while the question-and-answer view shows, so Null here proves
        ' the view switched and NotNull below proves cancel switched back.
        Assert.Null(page.Text("UserNameLabel"))
        page.Click("ChangeQACancelButton")
        Assert.Contains("[ViewChanged:summaryView]", page.Html)
        Assert.NotNull(page.Text("UserNameLabel"))
    End Sub

    <Fact>
    Public Sub ChangePasswordSetsTheNewPassword()
        Dim name As String = TestSite.UniqueName("password")
        Dim page As Browser = OpenMember(name)
        page.Click("ChangePasswordLinkButton")
        page.SetField("ChangePasswordTextBox", "changed2")
        page.SetField("ChangePasswordConfirmTextBox", "changed2")
        page.Click("ChangePasswordOKButton")
        Assert.Null(page.Text("ErrorMessageLabel"))
        ' The password is checked on the server through Call because the summary only shows
        ' asterisks.
        Assert.Equal("True", TestSite.Call("Members", "Validate", name, "changed2"))
    End Sub

    ''' <summary>
    ''' Clear only: for Hashed and Encrypted, Mono's SqlMembershipProvider.ResetPassword encodes the
    ''' Nothing answer it is given and throws (see README).
    ''' </summary>
    <Theory>
    <InlineData("Clear")>
    Public Sub ResetPasswordSetsTheFormatQuestionAndPassword(ByVal format As String)
        Dim name As String = TestSite.UniqueName("reset")
        Dim page As Browser = OpenMember(name)
        page.Click("ChangePasswordLinkButton")
        ' ResetPasswordLinkButton sits in the change-password view, so the first click is needed
        ' to render it.
        page.Click("ResetPasswordLinkButton")
        Assert.Null(page.Text("ErrorMessageLabel"))
        page.SetField("ResetPasswordTextBox", "reset22")
        page.SetField("ResetPasswordConfirmTextBox", "reset22")
        page.SetField("ResetPasswordQuestionTextBox", "Pet?")
        page.SetField("ResetPasswordAnswerTextBox", "cat")
        ' The format list is a select, so this overrides the option ReadFields took (the selected
        ' one, or else the first); format must match an option value.
        page.SetField("ResetPasswordFormatList", format)
        page.Click("ResetPasswordOKButton")
        Assert.Null(page.Text("ErrorMessageLabel"))
        ' The summary wraps the format in parentheses, so "Clear" reads "(Clear)".
        Assert.Equal("(" & format & ")", page.Text("PasswordFormatLabel"))
        Assert.Equal("Pet?", page.Text("PasswordQuestionLabel"))
        Assert.Equal("True", TestSite.Call("Members", "Validate", name, "reset22"))
    End Sub

    <Fact>
    Public Sub ChangeQuestionAndAnswerNeedsBoth()
        Dim name As String = TestSite.UniqueName("qa")
        Dim page As Browser = OpenMember(name)
        page.Click("ChangeQALinkButton")
        page.SetField("NewQuestionTextBox", "Town?")
        ' Setting an empty answer keeps the field in the post as blank, which the view must
        ' reject.
        page.SetField("NewAnswerTextBox", "")
        page.Click("ChangeQAOKButton")
        Assert.Equal("A new Question and Answer are required", page.Text("ErrorMessageLabel"))
        ' Only the answer is set again; the question posted is whatever the error response
        ' rendered in its text box.
        page.SetField("NewAnswerTextBox", "Leeds")
        page.Click("ChangeQAOKButton")
        Assert.Null(page.Text("ErrorMessageLabel"))
        Assert.Equal("Town?", page.Text("PasswordQuestionLabel"))
        ' QuestionAndAnswer joins question and answer with "|", which reads back the stored answer
        ' the page never shows.
        Assert.Equal("Town?|Leeds", TestSite.Call("Members", "QuestionAndAnswer", name))
    End Sub

    <Fact>
    Public Sub ChangeUserNameRefusesANameInUse()
        Dim tag As String = TestSite.UniqueName("rename")
        TestSite.Call("Members", "Create", tag & "-b", "True")
        Dim page As Browser = OpenMember(tag & "-a")
        page.SelectRow(tag & "-a")
        page.Click("ChangeUserNameLinkButton")
        page.SetField("ChangeUserNameTextBox", tag & "-b")
        page.Click("ChangeUserNameOKButton")
        Assert.Equal("UserName already in use", page.Text("ErrorMessageLabel"))
        ' After cancel the error label is gone, so a refusal does not carry over into the next
        ' view.
        page.Click("ChangeUserNameCancelButton")
        Assert.Null(page.Text("ErrorMessageLabel"))

        page.Click("ChangeUserNameLinkButton")
        page.SetField("ChangeUserNameTextBox", tag & "-a2")
        page.Click("ChangeUserNameOKButton")
        Assert.Equal(tag & "-a2", page.Text("UserNameLabel"))
        ' The old name no longer existing shows the member was renamed, not copied.
        Assert.Equal("False", TestSite.Call("Members", "Exists", tag & "-a"))
    End Sub

    <Fact>
    Public Sub EditCommentsSavesTheText()
        Dim page As Browser = OpenMember(TestSite.UniqueName("comments"))
        page.Click("EditCommentsLinkButton")
        ' The ampersand is a real test: Post percent-encodes it as %26, and Text HTML-decodes the
        ' label's &amp; back to "&".
        page.SetField("EditCommentsTextBox", "Called about A & B")
        page.Click("EditCommentsOKButton")
        Assert.Equal("Called about A & B", page.Text("CommentLabel"))
    End Sub

    <Fact>
    Public Sub DeleteMemberRemovesIt()
        Dim name As String = TestSite.UniqueName("delete")
        Dim page As Browser = OpenMember(name)
        page.Click("DeleteMemberLinkButton")
        page.Click("DeleteMemberOKButton")
        Assert.Null(page.Text("ErrorMessageLabel"))
        Assert.Equal("False", TestSite.Call("Members", "Exists", name))
        Assert.DoesNotContain(">" & name & "</a>", page.Html)

        ' A control set to another provider deletes the member from that provider's store.
        Dim other As String = TestSite.UniqueName("deleteother")
        ' CreateIn returns the new member's key as text, which goes into BindUser.aspx's query
        ' string together with the provider name.
        Dim bound As New Browser("BindUser.aspx?provider=OtherStore&id=" & TestSite.Call("Members", "CreateIn", "OtherStore", other, "True"))
        bound.Click("DeleteMemberLinkButton")
        bound.Click("DeleteMemberOKButton")
        Assert.Null(bound.Text("ErrorMessageLabel"))
        ' ExistsIn asks OtherStore itself, so the delete must have reached that provider and not
        ' the default one.
        Assert.Equal("False", TestSite.Call("Members", "ExistsIn", "OtherStore", other))
    End Sub

    <Fact>
    Public Sub NewMemberWizardCreatesAndContinueResetsIt()
        Dim name As String = TestSite.UniqueName("wizard")
        Dim page As New Browser("Manager.aspx")
        page.Click("NewMemberLinkButton")
        ' FieldName takes the first name on the page that equals or ends in "$UserName", so these
        ' short IDs must be unique within the wizard step.
        page.SetField("UserName", name)
        page.SetField("Password", "wizard1")
        page.SetField("ConfirmPassword", "wizard1")
        page.SetField("Email", name & "@example.com")
        ' With no postback link ending in this ID, Click posts it as a submit button, adding its
        ' name and rendered value to the form.
        page.Click("StepNextButtonButton")
        Assert.Equal("True", TestSite.Call("Members", "Exists", name))
        page.Click("ContinueButtonButton")
        Assert.Null(page.Text("ErrorMessageLabel"))
        Assert.Contains("[ViewChanged:summaryView]", page.Html)
    End Sub

    <Fact>
    Public Sub EditRolesSavesTheTickedRoles()
        Dim name As String = TestSite.UniqueName("roles")
        Dim role As String = TestSite.UniqueName("Editors")
        ' A unique role name lets RolesOf be compared with Equal against this one role.
        TestSite.Call("Members", "CreateRole", role, "")
        Dim page As Browser = OpenMember(name)
        page.Click("EditRolesLinkButton")
        ' ReadFields skipped the box as unchecked; Check finds it through its label and adds its
        ' name with its value, or "on" when it has none.
        page.Check(role)
        page.Click("EditRolesOKButton")
        Assert.Null(page.Text("ErrorMessageLabel"))
        Assert.Equal(role, TestSite.Call("Members", "RolesOf", name))
        Assert.Contains(role, page.Text("RolesLabel"))
    End Sub
End Class
