Imports Xunit

''' <summary>
''' The tools, roles and about panels, each with its way back to the members.
''' </summary>
<Collection("Site")>
Public Class PanelTests

    ''' <summary>
    ''' Walks the Tools panel and the Roles and About panels reached from it. Each test starts on
    ''' Manager.aspx through OpenTools and ends with a back link, and RefreshButton reappearing
    ''' shows that the members view has returned. Role set-up runs inside the site through
    ''' TestSite.Call with unique names. A role is picked by setting the RolesListBox field before
    ''' clicking an action link.
    ''' </summary>
    Private Shared Function OpenTools() As Browser
        Dim page As New Browser("Manager.aspx")
        page.Click("ToolsLinkButton")
        Return page
    End Function

    <Fact>
    Public Sub ToolsListsItsLinksAndTheProvidersAndGoesBack()
        Dim page As Browser = OpenTools()
        Assert.Contains("Membership Manager Tools", page.Html)
        Assert.Contains(">Roles</a>", page.Html)
        Assert.Contains(">About</a>", page.Html)
        ' The tools panel names the configured membership providers, EldaFenMembership and
        ' QuestionRequired among them.
        Assert.Contains("EldaFenMembership", page.Html)
        Assert.Contains("QuestionRequired", page.Html)
        ' RefreshButton belongs to the members header, so its absence shows that the tools view
        ' replaced it.
        Assert.DoesNotContain("RefreshButton", page.Html)
        page.Click("ToolsBackLinkButton")
        Assert.Contains("RefreshButton", page.Html)
        Assert.DoesNotContain("Membership Manager Tools", page.Html)
    End Sub

    <Fact>
    Public Sub RolesAreListedCreatedShownAndDeleted()
        Dim member As String = TestSite.UniqueName("rolemember")
        Dim staffed As String = TestSite.UniqueName("Staffed")
        TestSite.Call("Members", "Create", member, "True")
        TestSite.Call("Members", "CreateRole", staffed, member)
        Dim page As Browser = OpenTools()
        page.Click("RolesLinkButton")
        Assert.Contains(">" & staffed & "</option>", page.Html)

        page.Click("AddRoleLinkButton")
        ' OK with an empty box must give a prompt instead of creating a role.
        page.Click("CreateRoleOKButton")
        Assert.Contains("Please enter a role name", page.Html)
        Dim created As String = TestSite.UniqueName("Created")
        page.SetField("CreateRoleTextBox", created)
        page.Click("CreateRoleOKButton")
        Assert.Contains(">" & created & "</option>", page.Html)

        page.SetField("RolesListBox", created)
        page.Click("ShowRoleUsersLinkButton")
        ' The new role has no users, so the user list shows its empty message.
        Assert.Contains("No Users in this Role", page.Html)
        page.Click("RoleUsersBackLinkButton")
        page.SetField("RolesListBox", staffed)
        page.Click("ShowRoleUsersLinkButton")
        Assert.Contains(">" & member & "</option>", page.Html)
        page.Click("RoleUsersBackLinkButton")

        page.SetField("RolesListBox", staffed)
        page.Click("DeleteRolesLinkButton")
        ' The role holds exactly the one member added at set-up, so the delete warning counts 1.
        Assert.Contains("This role has 1 members.", page.Html)
        page.Click("DeleteRoleOKButton")
        Assert.DoesNotContain(">" & staffed & "</option>", page.Html)
        ' After deletion the member belongs to no role, which RolesOf reports as an empty string.
        Assert.Equal(String.Empty, TestSite.Call("Members", "RolesOf", member))

        page.Click("RolesBackLinkButton")
        Assert.Contains("RefreshButton", page.Html)
    End Sub

    <Fact>
    Public Sub AboutShowsTheVersionSettingsAndNotes()
        Dim page As Browser = OpenTools()
        page.Click("AboutLinkButton")
        Assert.Contains("About Membership Manager", page.Html)
        ' The expected version is read from the control's own assembly at run time, so it always
        ' matches the build under test.
        Assert.Contains("Membership Manager " & GetType(EldaFen.Web.UI.WebControls.MembershipManager).Assembly.GetName().Version.ToString, page.Html)
        ' These patterns include the table markup around each setting. The default provider is
        ' expected to use clear passwords, allow retrieval and allow five attempts.
        Assert.Matches("Password Format</td><td>Clear<", page.Html)
        Assert.Matches("Enable Password Retrieval</td><td>True<", page.Html)
        Assert.Matches("Max Invalid Password Attempts</td><td>5<", page.Html)
        Assert.Contains("You should be able to change unhashed passwords, change Q & A and reset passwords", page.Html)
        page.Click("AboutBackLinkButton")
        Assert.Contains("RefreshButton", page.Html)
    End Sub
End Class
