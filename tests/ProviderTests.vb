Imports System.IO
Imports System.Security.Principal
Imports System.Web
Imports System.Web.Security
Imports Xunit
Imports EldaFen.Web.Security
Imports SqlMembershipProvider = EldaFen.Web.Security.SqlMembershipProvider

''' <summary>
''' The shared helpers of EldaFen.Web.Security.SqlMembershipProvider (ChangeUserName is tested
''' through its view in ViewTests), called inside a request of the test site (TestSite.Call runs
''' the Shared method of the same name plus "InRequest" there) with the provider configured by
''' name against the SQL Server stand-in.
''' </summary>
<Collection("Site")>
Public Class ProviderTests

    ''' <summary>
    ''' Exercises the Shared helpers of the EldaFen SqlMembershipProvider inside site requests. Each
    ''' Fact only asks TestSite.Call to run its InRequest method, so assertions fail there, and
    ''' RunPage catches them and writes them after error:. The last argument of most helpers names a
    ''' provider; the tests pass String.Empty for the ordinary one, and NoReset, QuestionRequired
    ''' and HashedPasswords for providers that refuse operations. NewMember creates an approved
    ''' member and returns its key, handing back its unique name by reference.
    ''' </summary>
    Private Shared Function NewMember(ByVal prefix As String, ByRef name As String) As Guid
        name = TestSite.UniqueName(prefix)
        Return New Guid(Members.Create(name, "True"))
    End Function

    <Fact>
    Public Sub HelpersLookUpAMember()
        ' Everything, member creation included, happens in the site request.
        TestSite.Call("ProviderTests", "HelpersLookUpAMemberInRequest")
    End Sub

    Public Shared Function HelpersLookUpAMemberInRequest() As String
        Dim name As String = Nothing
        Dim id As Guid = NewMember("lookup", name)
        ' These helpers map between key, name and e-mail. A name that matches nobody gives
        ' Guid.Empty, while an unknown key in GetEmail throws.
        Assert.Equal(name, SqlMembershipProvider.GetUser(id, String.Empty).UserName)
        Assert.Equal(id, SqlMembershipProvider.GetUserID(name))
        Assert.Equal(id, SqlMembershipProvider.GetUserID(name, "NoReset"))
        Assert.Equal(Guid.Empty, SqlMembershipProvider.GetUserID(name & "-missing", String.Empty))
        Assert.Equal(name & "@example.com", SqlMembershipProvider.GetEmail(id, String.Empty))
        Assert.Equal("Invalid User ID provided to aspNetUser.GetEmail.", Assert.Throws(Of Exception)(Sub() SqlMembershipProvider.GetEmail(Guid.NewGuid, String.Empty)).Message)
        ' An unknown provider name is reported with that name in quotes.
        Assert.Contains("Invalid provider name ""Missing""", Assert.Throws(Of Exception)(Sub() SqlMembershipProvider.GetUser(id, "Missing")).Message)

        ' Under the default provider's Clear format, the extended information exposes the stored
        ' password and answer as written: secret1 and blue.
        Dim info As MembershipUserEx = SqlMembershipProvider.GetMembershipUserEx(id, String.Empty)
        Assert.Equal("secret1", info.Password)
        Assert.Equal(MembershipPasswordFormat.Clear, info.PasswordFormat)
        Assert.Equal("blue", info.PasswordAnswer)
        Assert.True(info.IsApproved)
        Assert.Equal("blue", SqlMembershipProvider.GetPasswordAnswer(id))
        Assert.True(SqlMembershipProvider.HaveMachineKey())

        ' With no user on HttpContext the current name is empty. Once a GenericPrincipal is set,
        ' the CurrentUser helpers resolve the name, e-mail and key from it.
        Assert.Equal(String.Empty, SqlMembershipProvider.CurrentUserName())
        HttpContext.Current.User = New GenericPrincipal(New GenericIdentity(name), New String() {})
        Assert.Equal(name, SqlMembershipProvider.CurrentUserName())
        Assert.Equal(name & "@example.com", SqlMembershipProvider.CurrentUserEmail())
        Assert.Equal(id, SqlMembershipProvider.CurrentUserID())
        Return String.Empty
    End Function

    <Fact>
    Public Sub HelpersChangeEmailApprovalLockAndComments()
        TestSite.Call("ProviderTests", "HelpersChangeEmailApprovalLockAndCommentsInRequest")
    End Sub

    Public Shared Function HelpersChangeEmailApprovalLockAndCommentsInRequest() As String
        Dim name As String = Nothing
        Dim id As Guid = NewMember("change", name)
        ' The third argument becomes the member's comment, so a member without comments gets
        ' exactly moved.
        SqlMembershipProvider.SetEmail(id, "moved@example.org", "moved", False, String.Empty)
        Assert.Equal("moved@example.org", SqlMembershipProvider.GetEmail(id, String.Empty))
        Assert.Equal("moved", SqlMembershipProvider.GetComments(id, String.Empty))

        ' With True, the comment ends in ": held", so the flag puts a prefix before the text.
        SqlMembershipProvider.SetApproved(id, False, "held", True, String.Empty)
        Assert.False(Membership.GetUser(name).IsApproved)
        Assert.EndsWith(": held", SqlMembershipProvider.GetComments(id, String.Empty))
        ' The member was unapproved, so ToggleApproved approves it. The first text, approved
        ' again, is appended after a line break.
        SqlMembershipProvider.ToggleApproved(id, "approved again", "disapproved", False, String.Empty)
        Assert.True(Membership.GetUser(name).IsApproved)
        Assert.EndsWith(Environment.NewLine & "approved again", SqlMembershipProvider.GetComments(id, String.Empty))

        ' SetComments replaces every comment and AppendComments adds a line, so the result is
        ' fresh, a line break, then more.
        SqlMembershipProvider.SetComments(id, "fresh", String.Empty)
        SqlMembershipProvider.AppendComments(id, "more", False, String.Empty)
        Assert.Equal("fresh" & Environment.NewLine & "more", SqlMembershipProvider.GetComments(id, String.Empty))

        ' After Lock the member is locked out, and GetMembershipUserEx returns Nothing for it.
        Members.Lock(name)
        Assert.Null(SqlMembershipProvider.GetMembershipUserEx(id, String.Empty))
        SqlMembershipProvider.UnlockUser(id, "unlocked", False, String.Empty)
        Assert.False(Membership.GetUser(name).IsLockedOut)
        Assert.EndsWith(Environment.NewLine & "unlocked", SqlMembershipProvider.GetComments(id, String.Empty))
        ' An unknown key fails with a message that names the helper.
        Assert.Equal("Invalid User ID provided to aspNetUser.SetApproved.", Assert.Throws(Of Exception)(Sub() SqlMembershipProvider.SetApproved(Guid.NewGuid, True, "x", False, String.Empty)).Message)
        Return String.Empty
    End Function

    <Fact>
    Public Sub PasswordsQuestionsAndResetsAndTheirRefusals()
        TestSite.Call("ProviderTests", "PasswordsQuestionsAndResetsAndTheirRefusalsInRequest")
    End Sub

    Public Shared Function PasswordsQuestionsAndResetsAndTheirRefusalsInRequest() As String
        Dim name As String = Nothing
        Dim id As Guid = NewMember("passwords", name)
        ' ChangePassword sets a new password by name without the old one.
        SqlMembershipProvider.ChangePassword(name, "second2", String.Empty)
        Assert.True(Membership.ValidateUser(name, "second2"))
        SqlMembershipProvider.ChangePasswordQuestionAndAnswer(name, "Pet?", "dog", String.Empty)
        Assert.Equal("Pet?", Membership.GetUser(name).PasswordQuestion)
        Assert.Equal("dog", SqlMembershipProvider.GetPasswordAnswer(id))

        ' The reset takes the key, the new password, its format, and optionally a new question and
        ' answer.
        SqlMembershipProvider.ResetPassword(id, "third3", MembershipPasswordFormat.Clear, "Car?", "ford", String.Empty)
        Assert.True(Membership.ValidateUser(name, "third3"))
        Assert.Equal("Car?", Membership.GetUser(name).PasswordQuestion)
        ' Without a new question and answer a clear password keeps the old ones.
        SqlMembershipProvider.ResetPassword(id, "fourth4", MembershipPasswordFormat.Clear, Nothing, Nothing, String.Empty)
        ' The answer is still ford after the second reset.
        Assert.Equal("ford", SqlMembershipProvider.GetPasswordAnswer(id))

        ' NoReset refuses because reset is disabled, and QuestionRequired refuses because it needs
        ' question and answer. An unknown key has no info to reset.
        Assert.Equal("Unable to reset password unless EnablePasswordReset=True in Web.Config", Assert.Throws(Of Exception)(Sub() SqlMembershipProvider.ResetPassword(id, "fifth5", MembershipPasswordFormat.Clear, "Q", "A", "NoReset")).Message)
        Assert.Equal("Unable to reset password unless RequiresQuestionAndAnswer=False in Web.config", Assert.Throws(Of Exception)(Sub() SqlMembershipProvider.ResetPassword(id, "fifth5", MembershipPasswordFormat.Clear, "Q", "A", "QuestionRequired")).Message)
        Assert.Equal("Invalid UserID. Unable to retrieve User Info.", Assert.Throws(Of Exception)(Sub() SqlMembershipProvider.ResetPassword(Guid.NewGuid, "fifth5", MembershipPasswordFormat.Clear, "Q", "A", String.Empty)).Message)

        Dim hashed As String = TestSite.UniqueName("hashed")
        Dim status As MembershipCreateStatus
        ' The member is created through the framework directly, under a provider whose passwords
        ' cannot be read back.
        Membership.Providers("HashedPasswords").CreateUser(hashed, "secret1", hashed & "@example.com", "Colour?", "blue", True, Nothing, status)
        Assert.Equal(MembershipCreateStatus.Success, status)
        Assert.Equal("Provider configured to disable Password Retrieval and require Q&A", Assert.Throws(Of Exception)(Sub() SqlMembershipProvider.ChangePassword(hashed, "other1", "HashedPasswords")).Message)
        Return String.Empty
    End Function

    <Fact>
    Public Sub FindUsersAndCountsPageTheirResults()
        TestSite.Call("ProviderTests", "FindUsersAndCountsPageTheirResultsInRequest")
    End Sub

    Public Shared Function FindUsersAndCountsPageTheirResultsInRequest() As String
        Dim tag As String = TestSite.UniqueName("paged")
        Members.CreateMany(tag, "5")
        Dim total As Integer
        ' The arguments after the key are the row count and the 0-based start row. With 5 matches,
        ' 2 rows from row 2 are the third and fourth names, -03 and -04, and total reports all 5.
        Dim page As MembershipUserCollection = SqlMembershipProvider.FindUsers(SqlMembershipProvider.findMode.UserName, tag, 2, 2, total)
        Assert.Equal(5, total)
        Assert.Equal({tag & "-03", tag & "-04"}, page.Cast(Of MembershipUser).Select(Function(u) u.UserName))
        ' In Email mode the key is a LIKE pattern, so tag-05@% matches only one address.
        page = SqlMembershipProvider.FindUsers(SqlMembershipProvider.findMode.Email, tag & "-05@%", 10, 0, total)
        Assert.Equal(1, total)
        Assert.Equal(tag & "-05", page.Cast(Of MembershipUser).Single().UserName)
        ' getUserCount counts every match whatever the page size and start row.
        Assert.Equal(5, New SqlMembershipProvider().getUserCount(SqlMembershipProvider.findMode.UserName, tag, 20, 0))
        Return String.Empty
    End Function

    ''' <summary>
    ''' The last page of the unapproved members holds one of them: startRowIndex is a row number,
    ''' the procedure takes a page number.
    ''' </summary>
    <Fact>
    Public Sub UnapprovedUsersArePagedByPage()
        TestSite.Call("ProviderTests", "UnapprovedUsersArePagedByPageInRequest")
    End Sub

    Public Shared Function UnapprovedUsersArePagedByPageInRequest() As String
        For i As Integer = 1 To 3
            Members.Create(TestSite.UniqueName("unapproved"), "False")
        Next
        Dim total As Integer
        ' This call only fetches the total, which may include other tests' unapproved members,
        ' hence at least 3.
        SqlMembershipProvider.FindUnapprovedUsers(Nothing, 1, 0, total)
        Assert.True(total >= 3)
        ' Asking for N-1 rows from row N-1 becomes page 1 of size N-1, which holds only the last
        ' row. For total 3, that is 2 rows from row 2, page 1, and one member.
        Dim lastPage As MembershipUserCollection = SqlMembershipProvider.FindUnapprovedUsers(Nothing, total - 1, total - 1, total)
        Assert.Equal(1, lastPage.Count)
        Assert.False(lastPage.Cast(Of MembershipUser).Single().IsApproved)
        ' The count must agree with the total reported by FindUnapprovedUsers.
        Assert.Equal(total, New SqlMembershipProvider().getUserCount(SqlMembershipProvider.findMode.Unapproved, Nothing, 20, 0))
        Return String.Empty
    End Function

    <Fact>
    Public Sub EmailCredentialsMailsTheNameAndPassword()
        TestSite.Call("ProviderTests", "EmailCredentialsMailsTheNameAndPasswordInRequest")
    End Sub

    Private Shared Function MailTo(ByVal address As String) As String
        ' Returns the text of the first file in MailFolder with a To: line for the address, or
        ' Nothing when no file has one.
        For Each file As String In Directory.GetFiles(TestSite.MailFolder)
            Dim text As String = IO.File.ReadAllText(file)
            If text.Contains("To: " & address) Then Return text
        Next
        Return Nothing
    End Function

    Public Shared Function EmailCredentialsMailsTheNameAndPasswordInRequest() As String
        Dim name As String = Nothing, templated As String = Nothing
        NewMember("mailed", name)
        ' Nothing for the template and the sender gives the default body and sender, which the
        ' following checks pin down.
        SqlMembershipProvider.EmailCredentials(name & "@example.com", Nothing, Nothing, False, String.Empty)
        Dim mail As String = MailTo(name & "@example.com")
        Assert.Contains("From: members@example.com", mail)
        Assert.Contains("User Name: " & name, mail)
        Assert.Contains("Password: secret1", mail)

        NewMember("templated", templated)
        ' A template path under the site root and an explicit sender replace both defaults, and
        ' the template receives the member's name and password.
        SqlMembershipProvider.EmailCredentials(templated & "@example.com", "~/CredentialsTemplate.txt", "desk@example.com", False, String.Empty)
        mail = MailTo(templated & "@example.com")
        Assert.Contains("From: desk@example.com", mail)
        Assert.Contains("Dear " & templated & ", your password is secret1.", mail)

        ' An address with no member is refused, and so is a provider with retrieval disabled.
        Assert.Equal("No user found for this Email", Assert.Throws(Of Exception)(Sub() SqlMembershipProvider.EmailCredentials("nobody@example.net", Nothing, Nothing, False, String.Empty)).Message)
        Assert.Equal("Password Retrieval is disabled.", Assert.Throws(Of Exception)(Sub() SqlMembershipProvider.EmailCredentials(name & "@example.com", Nothing, Nothing, False, "NoReset")).Message)
        ' Once locked, the member's info cannot be read, just as GetMembershipUserEx returned
        ' Nothing above.
        Members.Lock(name)
        Assert.Equal("Unable to retrieve User Info.", Assert.Throws(Of Exception)(Sub() SqlMembershipProvider.EmailCredentials(name & "@example.com", Nothing, Nothing, False, String.Empty)).Message)
        Return String.Empty
    End Function
End Class
