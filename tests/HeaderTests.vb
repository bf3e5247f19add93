Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The header's title, find controls and links, and the user lists they fill.
''' </summary>
<Collection("Site")>
Public Class HeaderTests

    ''' <summary>
    ''' Drives the header of Manager.aspx: fields are set, RefreshButton posts back, and the
    ''' rendered list is checked. ListedCount counts anchors whose text starts with a tag, and each
    ''' test creates members under its own unique tag. That way the counts stay exact even though
    ''' other tests' members share the database. Set-up runs inside the site through TestSite.Call.
    ''' </summary>
    Private Shared Function ListedCount(ByVal page As Browser, ByVal text As String) As Integer
        Return Regex.Matches(page.Html, ">" & Regex.Escape(text) & "[^<]*</a>").Count
    End Function

    <Fact>
    Public Sub GoFindsMembersByEmailOrUserNameAtTheChosenPageSize()
        Dim tag As String = TestSite.UniqueName("find")
        TestSite.Call("Members", "CreateMany", tag, "21")
        Dim page As New Browser("Manager.aspx")
        Assert.Contains("Membership Manager", page.Text("mm"))

        page.SetField("SearchKey", tag)
        page.Click("RefreshButton")
        ' Of 21 matches only 20 are listed at the default page size. The default find mode links
        ' e-mail addresses, as the -01 address shows.
        Assert.Equal(20, ListedCount(page, tag))
        Assert.Contains(tag & "-01@example.com", page.Html)

        page.SetField("PageSize", "50")
        page.SetField("FindMode", "User Name")
        page.Click("RefreshButton")
        ' At page size 50 all 21 fit. In User Name mode the links show names, so the -21 address
        ' must not appear as link text.
        Assert.Equal(21, ListedCount(page, tag))
        Assert.Contains(">" & tag & "-21</a>", page.Html)
        Assert.DoesNotContain(tag & "-21@example.com</a>", page.Html)

        ' The list shows a name as text, not as markup.
        TestSite.Call("Members", "Create", tag & "-1<2&3", "True")
        ' Refresh repeats the search with the same key, mode and page size, so the new member
        ' joins the list.
        page.Click("RefreshButton")
        Assert.Contains(">" & tag & "-1&lt;2&amp;3</a>", page.Html)
    End Sub

    <Fact>
    Public Sub UnapprovedListsOnlyTheUnapproved()
        Dim waiting As String = TestSite.UniqueName("00waiting")
        Dim approved As String = TestSite.UniqueName("00approved")
        TestSite.Call("Members", "Create", waiting, "False")
        TestSite.Call("Members", "Create", approved, "True")

        Dim page As New Browser("Manager.aspx")
        page.SetField("FindMode", "Unapproved")
        page.Click("RefreshButton")
        Assert.Contains(">" & waiting & "</a>", page.Html)
        ' The approved name must appear nowhere on the page, not merely be absent as a link.
        Assert.DoesNotContain(approved, page.Html)
    End Sub

    <Fact>
    Public Sub NewMemberToolsAndHelpFollowTheView()
        Dim page As New Browser("Manager.aspx")
        ' The view number in the help link follows the current view. Opening the new member view
        ' also raises ViewChanged, which TestPage records in the events literal.
        Assert.Contains("view=0", page.Html)
        page.Click("NewMemberLinkButton")
        Assert.Contains("NewMemberPanel", page.Html)
        Assert.Contains("view=8", page.Html)
        Assert.Contains("[ViewChanged:newMember]", page.Html)

        page.Click("ToolsLinkButton")
        Assert.Contains("Membership Manager Tools", page.Html)
        ' Opening Tools replaces the new member panel rather than adding to it.
        Assert.DoesNotContain("NewMemberPanel", page.Html)
    End Sub
End Class
