Imports System.Drawing
Imports System.Reflection
Imports System.Security.Principal
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports EldaFen.Web.UI.WebControls

''' <summary>
''' A licence of the tests' own: the pages start behind the licence check with it.
''' </summary>
Public Class TestLicense
    Inherits System.ComponentModel.License

    Public Overrides ReadOnly Property LicenseKey() As String
        Get
            Return "test"
        End Get
    End Property

    Public Overrides Sub Dispose()
    End Sub
End Class

''' <summary>
''' Code-behind of the test pages holding the control "mm". Query string: license=none|trial
''' (otherwise a TestLicense), user=NAME signs that user in, provider=NAME sets the control's
''' membership provider, id=GUID binds the control to a member,
''' styled=1 sets a style, a text and the row highlight on the first request. The control's events
''' are written to the literal "events".
''' </summary>
Public Class TestPage
    Inherits Page

    Private ReadOnly Property Manager() As MembershipManager
        Get
            Return CType(FindControl("mm"), MembershipManager)
        End Get
    End Property

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        If Request.QueryString("user") IsNot Nothing Then
            Context.User = New GenericPrincipal(New GenericIdentity(Request.QueryString("user")), New String() {})
        End If
        Select Case Request.QueryString("license")
            Case "none"
            Case "trial"
                Manager.license = New ExpiringLicense
            Case Else
                Manager.license = New TestLicense
        End Select
        AddHandler Manager.ViewChanged, Sub(s, a) Record("ViewChanged:" & a.View.ToString)
        AddHandler Manager.ViewOKSelected, Sub(s, a) Record("ViewOKSelected:" & a.View.ToString)
        AddHandler Manager.UserSelected, Sub(s, a) Record("UserSelected:" & a.User.UserName)
    End Sub

    Private Sub Record(ByVal text As String)
        CType(FindControl("events"), Literal).Text &= "[" & text & "]"
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        If Not IsPostBack Then
            If Request.QueryString("provider") IsNot Nothing Then Manager.ProviderName = Request.QueryString("provider")
            If Request.QueryString("id") IsNot Nothing Then Manager.UserID = New Guid(Request.QueryString("id"))
            If Request.QueryString("styled") IsNot Nothing Then
                Manager.TitleBarStyle.BackColor = Color.DarkRed
                Manager.Title = "Styled Manager"
                Manager.RowHighlightColor = Color.Gold
            End If
        End If
        MyBase.OnLoad(e)
    End Sub
End Class

''' <summary>
''' Run.aspx?type=T&amp;method=M&amp;arg=...: runs the Public Shared method M of type T of this
''' assembly inside the request and writes "ok:" and its result, or "error:" and the exception.
''' </summary>
Public Class RunPage
    Inherits Page

    Private _result As String

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Dim args() As Object = If(Request.QueryString.GetValues("arg"), New String() {})
        Try
            Dim type As Type = GetType(RunPage).Assembly.GetType("EldaFen.Web.Tests." & Request.QueryString("type"), True)
            _result = "ok:" & CStr(type.GetMethod(Request.QueryString("method")).Invoke(Nothing, args))
        Catch ex As TargetInvocationException
            _result = "error:" & ex.InnerException.ToString
        Catch ex As Exception
            _result = "error:" & ex.ToString
        End Try
    End Sub

    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        Response.ContentType = "text/plain"
        writer.Write(_result)
    End Sub
End Class
