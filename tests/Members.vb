Imports System.Web.Security

''' <summary>
''' Member set-up and checks that the UI tests run inside a request of the test site
''' (TestSite.Call). Every member gets the password "secret1" and the question "Colour?" / "blue".
''' </summary>
Public Class Members

    ''' <summary>
    ''' Holds Shared set-up and check helpers that RunPage invokes by name. RunPage passes
    ''' query-string values as strings and writes CStr of the result, so each method takes String
    ''' arguments, converts them itself with CBool or CInt, and returns a String. Create and Exists
    ''' use the default provider through CreateIn and ExistsIn, which take a provider name. Create
    ''' returns the new ProviderUserKey, which tests turn back into a Guid.
    ''' </summary>
    Public Shared Function Create(ByVal userName As String, ByVal approved As String) As String
        Return CreateIn(Membership.Provider.Name, userName, approved)
    End Function

    Public Shared Function CreateIn(ByVal providerName As String, ByVal userName As String, ByVal approved As String) As String
        Dim status As MembershipCreateStatus
        ' A Nothing provider key lets the provider choose one. Failures such as a duplicate name
        ' come back in status rather than as an exception, so status is checked next.
        Dim user As MembershipUser = Membership.Providers(providerName).CreateUser(userName, "secret1", userName & "@example.com", "Colour?", "blue", CBool(approved), Nothing, status)
        If status <> MembershipCreateStatus.Success Then Throw New Exception("CreateUser: " & status.ToString)
        Return user.ProviderUserKey.ToString
    End Function

    ''' <summary>
    ''' count approved members named prefix-01, prefix-02 and so on.
    ''' </summary>
    Public Shared Function CreateMany(ByVal prefix As String, ByVal count As String) As String
        ' Prefix p and count 3 give p-01, p-02 and p-03. The {1:00} format pads to two digits, so
        ' up to 99 names sort in creation order.
        For i As Integer = 1 To CInt(count)
            Create(String.Format("{0}-{1:00}", prefix, i), "True")
        Next
        Return String.Empty
    End Function

    Public Shared Function Lock(ByVal userName As String) As String
        ' Each wrong password counts as a failed attempt, and reaching MaxInvalidPasswordAttempts
        ' locks the member. The result is "True" when the lock took hold.
        For i As Integer = 1 To Membership.MaxInvalidPasswordAttempts
            Membership.ValidateUser(userName, "wrong")
        Next
        Return Membership.GetUser(userName).IsLockedOut.ToString
    End Function

    Public Shared Function Validate(ByVal userName As String, ByVal password As String) As String
        Return Membership.ValidateUser(userName, password).ToString
    End Function

    Public Shared Function QuestionAndAnswer(ByVal userName As String) As String
        Dim user As MembershipUser = Membership.GetUser(userName)
        ' The question and the answer, which is read through the EldaFen provider helper, are
        ' joined with | for the caller to split.
        Return user.PasswordQuestion & "|" & EldaFen.Web.Security.SqlMembershipProvider.GetPasswordAnswer(CType(user.ProviderUserKey, Guid))
    End Function

    Public Shared Function Exists(ByVal userName As String) As String
        Return ExistsIn(Membership.Provider.Name, userName)
    End Function

    Public Shared Function ExistsIn(ByVal providerName As String, ByVal userName As String) As String
        Return (Membership.Providers(providerName).GetUser(userName, False) IsNot Nothing).ToString
    End Function

    Public Shared Function CreateRole(ByVal roleName As String, ByVal userName As String) As String
        Roles.CreateRole(roleName)
        ' An empty userName creates the role with no members.
        If userName.Length > 0 Then Roles.AddUserToRole(userName, roleName)
        Return String.Empty
    End Function

    Public Shared Function RolesOf(ByVal userName As String) As String
        ' A member with no roles yields an empty string.
        Return String.Join(",", Roles.GetRolesForUser(userName))
    End Function
End Class
