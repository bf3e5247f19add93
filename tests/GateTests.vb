Imports System.Web.Security
Imports Xunit

''' <summary>
''' The licence gate and the role gate in front of the control.
''' </summary>
<Collection("Site")>
Public Class GateTests

    ''' <summary>
    ''' Checks the licence gate and the role gate by loading test pages with query strings. With
    ''' license=none the page has no licence, license=trial gives it an ExpiringLicense, and no
    ''' parameter gives it a TestLicense. The user= parameter chooses the signed-in user. The
    ''' presence of FindMode markup is taken as the sign that the manager itself rendered.
    ''' AddToAdministrators runs inside the site through TestSite.Call, so the role member exists
    ''' before the pages are requested.
    ''' </summary>
    <Fact>
    Public Sub WithoutALicenceOnlyTheLicenceMessageShows()
        ' With no licence, only the message and the purchase link may render, so the absence of
        ' FindMode shows that the find controls were withheld.
        Dim page As New Browser("Manager.aspx?license=none")
        Assert.Contains("requires a run-time license which is missing or expired", page.Html)
        Assert.Contains("view=purchase", page.Html)
        Assert.DoesNotContain("FindMode", page.Html)
    End Sub

    <Fact>
    Public Sub ATrialLicenceMarksTheTitleAndShowsThePurchaseLink()
        ' A trial licence still renders the manager but marks the title and adds the purchase
        ' link. The licensed page afterwards checks that none of these marks appear without it.
        Dim trial As New Browser("Manager.aspx?license=trial")
        Assert.Contains("Membership Manager (Unlicensed)", trial.Html)
        Assert.Contains("view=purchase", trial.Html)

        Dim licensed As New Browser("Manager.aspx")
        Assert.Contains("FindMode", licensed.Html)
        Assert.DoesNotContain("(Unlicensed)", licensed.Html)
        Assert.DoesNotContain("view=purchase", licensed.Html)
    End Sub

    <Fact>
    Public Sub RolesDisabledShowTheRoleMessage()
        ' The page under noroles is expected to ask for the Administrator role while roles are
        ' off, so the control reports that instead of rendering.
        Dim page As New Browser("noroles/RoleGate.aspx")
        Assert.Contains("This control is configured for viewing by members of the Administrator role, but Roles have not be enabled for this web site.", page.Html)
    End Sub

    <Fact>
    Public Sub OnlyMembersOfTheRoleSeeTheManager()
        ' A unique name keeps this member apart from those of other tests that share the site's
        ' database.
        Dim admin As String = TestSite.UniqueName("admin")
        TestSite.Call("GateTests", "AddToAdministrators", admin)

        ' The outsider is signed in through user= but belongs to no role, so the gate message
        ' replaces the manager.
        Dim outsider As New Browser("RoleGate.aspx?user=" & TestSite.UniqueName("outsider"))
        Assert.Contains("This control may only be viewed by members of the Administrator role", outsider.Html)
        Assert.DoesNotContain("FindMode", outsider.Html)

        Dim member As New Browser("RoleGate.aspx?user=" & admin)
        Assert.Contains("FindMode", member.Html)

        ' Manager.aspx is expected to set no role, so the same kind of outsider sees the manager
        ' there.
        Dim roleCheckOff As New Browser("Manager.aspx?user=" & TestSite.UniqueName("outsider"))
        Assert.Contains("FindMode", roleCheckOff.Html)
    End Sub

    ''' <summary>
    ''' Runs inside a site request. The role is created only when absent, because Roles.CreateRole
    ''' fails for a role that already exists. The empty return is what RunPage writes after ok:.
    ''' </summary>
    Public Shared Function AddToAdministrators(ByVal userName As String) As String
        If Not Roles.RoleExists("Administrator") Then Roles.CreateRole("Administrator")
        Membership.CreateUser(userName, "secret1", userName & "@example.com")
        Roles.AddUserToRole(userName, "Administrator")
        Return String.Empty
    End Function
End Class
