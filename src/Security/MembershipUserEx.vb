' Holds one membership user's credentials, password answer, storage format, salt, failure
' counters, approval flag and login and activity dates as public fields with no behaviour. The
' parameterless constructor leaves every field at its default, while the Boolean overload fills
' placeholder values.
Imports System.Web.Security

Namespace Security
Public Class MembershipUserEx
    Public UserName As String
    Public Password As String
    Public PasswordAnswer As String
    Public PasswordFormat As MembershipPasswordFormat
    Public PasswordSalt As String
    Public FailedPasswordAttemptCount As Integer
    Public FailedPasswordAnswerAttemptCount As Integer
    Public IsApproved As Boolean
    Public LastLoginDate As Date
    Public LastActivityDate As Date

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The argument's value is never read, so passing False still fills the sample values. Salt,
    ''' both failure counters and IsApproved stay at their defaults, and both dates take the same
    ''' current local time.
    ''' </summary>
    Public Sub New(ByVal SampleData As Boolean)
        UserName = "Sample User"
        Password = "Sample Password"
        PasswordAnswer = "Sample Answer"
        PasswordFormat = MembershipPasswordFormat.Clear
        LastLoginDate = Now
        LastActivityDate = Now
    End Sub
End Class
End Namespace
