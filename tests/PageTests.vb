Imports System.Drawing
Imports Xunit
Imports EldaFen.Web.UI.WebControls

''' <summary>
''' A control bound to one member, page-supplied templates and appearance kept
''' across postbacks.
''' </summary>
<Collection("Site")>
Public Class PageTests

    ''' <summary>
    ''' Checks the control in pages and in code. BindUser.aspx binds it to one member through id=,
    ''' and Templates.aspx supplies its own templates. With styled=1, TestPage sets appearance on
    ''' the first request only. MembershipManagerAutoFormat applies named style schemes.
    ''' ANewUserIDLoadsTheNewMemberInRequest builds a control with a TestLicense so that it passes
    ''' the licence check, and runs inside a site request.
    ''' </summary>
    <Fact>
    Public Sub BindToUserIDShowsOneMemberAndRefreshesAfterAChange()
        Dim name As String = TestSite.UniqueName("bound")
        Dim id As String = TestSite.Call("Members", "Create", name, "True")
        Dim page As New Browser("BindUser.aspx?id=" & id)
        Assert.DoesNotContain("gridViewMembershipUsers", page.Html)
        ' When bound, the member list and the search box under the control mm are not rendered.
        Assert.DoesNotContain("mm$SearchKey", page.Html)
        Assert.Equal(name, page.Text("UserNameLabel"))

        page.Click("ChangeEmailLinkButton")
        page.SetField("ChangeEmailTextBox", "bound@example.org")
        page.Click("ChangeEmailOKButton")
        Assert.Null(page.Text("ErrorMessageLabel"))
        ' The e-mail label shows the new address right after the OK postback, so the bound member
        ' is read again after the change.
        Assert.Equal("bound@example.org", page.Text("EmailLabel"))

        ' A random Guid matches no member, so the control shows its empty message and no details.
        Dim unknown As New Browser("BindUser.aspx?id=" & Guid.NewGuid.ToString)
        Assert.Contains("No User selected", unknown.Html)
        Assert.Null(unknown.Text("UserNameLabel"))
        ' Runs inside a site request, where the membership providers are configured.
        TestSite.Call("PageTests", "ANewUserIDLoadsTheNewMemberInRequest")
    End Sub

    ''' <summary>
    ''' A UserID set after the member's extended information was read loads the new member's.
    ''' </summary>
    Public Shared Function ANewUserIDLoadsTheNewMemberInRequest() As String
        Dim first As String = TestSite.UniqueName("firstbound"), second As String = TestSite.UniqueName("secondbound")
        ' The first CurrentUserEx call reads the member's extended information before UserID
        ' changes.
        Dim manager As New MembershipManager With {.license = New TestLicense, .BindToUserID = True, .UserID = New Guid(Members.Create(first, "True"))}
        Assert.Equal(first, manager.CurrentUserEx().UserName)
        ' The next CurrentUserEx must return the second member, not the information read for the
        ' first.
        manager.UserID = New Guid(Members.Create(second, "True"))
        Assert.Equal(second, manager.CurrentUserEx().UserName)
        Return String.Empty
    End Function

    <Fact>
    Public Sub APageTemplateReplacesTheDefaultAndIsBoundByID()
        Dim name As String = TestSite.UniqueName("templated")
        TestSite.Call("Members", "Create", name, "True")
        Dim page As Browser = ViewTests.Find(name, "Templates.aspx")
        Assert.Contains("Page summary of", page.Html)
        ' The template shows UserNameLabel but has no EmailLabel, so controls are bound by ID. Its
        ' ChangeEmailLinkButton still opens the change view.
        Assert.Equal(name, page.Text("UserNameLabel"))
        Assert.Null(page.Text("EmailLabel"))
        page.Click("ChangeEmailLinkButton")
        Assert.Contains("ChangeEmailTextBox", page.Html)
    End Sub

    <Fact>
    Public Sub StylesTextsAndHighlightSurviveAPostback()
        TestSite.Call("Members", "Create", TestSite.UniqueName("styled"), "True")
        Dim page As New Browser("Manager.aspx?styled=1")
        ' The first pass checks the initial render and the second checks the render after a
        ' NewMemberLinkButton postback. TestPage sets nothing on postbacks, so the control must
        ' have kept the styles itself.
        For i As Integer = 1 To 2
            Assert.Contains("Styled Manager", page.Html)
            Assert.Contains("background-color:DarkRed", page.Html)
            Assert.Contains("background-color:Gold", page.Html)
            page.Click("NewMemberLinkButton")
        Next
    End Sub

    <Fact>
    Public Sub AutoFormatAppliesASchemeAndRemoveFormattingClearsIt()
        Dim manager As New MembershipManager
        ' Elegant is expected to set background colours. Remove Formatting clears them and returns
        ' the row highlight to Color.Empty.
        MembershipManagerAutoFormat.setStyle(manager, "Elegant")
        Assert.False(manager.TitleBarStyle.BackColor.IsEmpty)
        Assert.False(manager.ViewPanelTitleStyle.BackColor.IsEmpty)
        MembershipManagerAutoFormat.setStyle(manager, "Remove Formatting")
        Assert.True(manager.TitleBarStyle.BackColor.IsEmpty)
        Assert.True(manager.ViewPanelTitleStyle.BackColor.IsEmpty)
        Assert.Equal(Color.Empty, manager.RowHighlightColor)
    End Sub
End Class
