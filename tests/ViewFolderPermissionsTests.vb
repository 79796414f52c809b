Imports System.IO
Imports Xunit

' Each test signs in through the sign-in stand-in and uses the page over HTTP, as a browser does.
Public Class ViewFolderPermissionsTests
    Implements IClassFixture(Of Site)

    ''' <summary>
    ''' Shared by every test in the class through the class fixture, so changes that one test saves
    ''' stay for the tests that run after it. That is why the tests that change access each use
    ''' their own list ID.
    ''' </summary>
    Private ReadOnly Site As Site

    ''' <summary>
    ''' xUnit builds the fixture once and passes the same instance to each new test-class object.
    ''' </summary>
    Public Sub New(ByVal Site As Site)
        Me.Site = Site
    End Sub

    ''' <summary>
    ''' The query string sets the signed-in user, the current list and the flags the page reads. The
    ''' returned browser is already on whatever page the sign-in leads to, so Address shows the
    ''' final path after any redirects.
    ''' </summary>
    Private Function SignIn(ByVal Query As String) As Browser
        Return New Browser(Site, "/signin.axd?" & Query)
    End Function

    <Fact>
    Public Sub Job1_AnAdminSeesTheEntriesAndTheirMenus()
        ' Rows are rendered as "name: access" and come out in name order when no sort is applied.
        Dim Page As Browser = SignIn("UserID=ann&PasswordListID=10&FolderPermissions=A")
        Assert.Equal({"Ann Admin: Admin", "Ben Viewer: View", "Domain Admins: View", "Helpdesk: Modify"}, Page.Rows)
        ' MenuItem gives the tag a menu entry is rendered with, then its tooltip text, or Nothing
        ' when the entry is missing. An "a" entry can be clicked; a "span" entry is shown as text,
        ' and the text after it gives the reason.
        Assert.Equal("span ", Page.MenuItem("Ben Viewer", "Change Access to 'View'"))
        Assert.Equal("a ", Page.MenuItem("Ben Viewer", "Change Access to 'Modify'"))
        ' Only security groups get group-membership entries, so a user row has none.
        Assert.Null(Page.MenuItem("Ben Viewer", "View Local Security Group Membership"))
        Assert.Equal("a ", Page.MenuItem("Helpdesk", "View Local Security Group Membership"))
        Assert.Equal("a ", Page.MenuItem("Domain Admins", "View Active Directory Security Group Membership"))
        ' With no user culture given, the expiry tooltip uses the default culture format.
        Assert.Contains("title=""Access will expire at 3/1/2027 5:30 PM""", Page.Row("Ben Viewer"))
        ' Entries without an expiry have no expiry icon at all.
        Assert.DoesNotContain("expires.png", Page.Row("Ann Admin"))
        Assert.Contains("href=", Page.GrantButton)
        Assert.Contains("Active Directory Security Groups", Page.Html)
        Assert.Contains("The helpdesk team", Page.Html)
        ' Only group rows get an expand control for their members; a user row like Ben's has none.
        Assert.Contains("rgExpand", Page.Row("Helpdesk"))
        Assert.DoesNotContain("rgExpand", Page.Row("Ben Viewer"))
    End Sub

    <Fact>
    Public Sub TheExpiryTooltipIsInTheUsersCultureBeforeTheBrowsers()
        Dim Page As Browser = SignIn("UserID=ann&PasswordListID=10&FolderPermissions=A&UserCultureInfo=de-DE")
        ' The user's culture changes both the date order and the clock to 24-hour, so the tooltip
        ' differs from the one in Job1.
        Assert.Contains("title=""Access will expire at 01.03.2027 17:30""", Page.Row("Ben Viewer"))
    End Sub

    <Fact>
    Public Sub Job2_TheSortSeedOpensTheFolderThatItEncodes()
        Dim Page As Browser = SignIn("UserID=ann&PasswordListID=30&FolderPermissions=A")
        ' The expected rows are those of list 10 in Job1, not those of the signed-in list 30. This
        ' shows the page takes its folder from the query rather than from the sign-in.
        Page.Open("/ViewFolderPermissions.aspx?ContextMenu=True&SortSeed=0801")
        Assert.Equal({"Ann Admin: Admin", "Ben Viewer: View", "Domain Admins: View", "Helpdesk: Modify"}, Page.Rows)
    End Sub

    <Fact>
    Public Sub WhoCannotOpenThePageIsSentAway()
        ' Without signing in, the page redirects to the sign-in address.
        Assert.Equal("/signin.axd", New Browser(Site, "/ViewFolderPermissions.aspx").Address)
        Dim Page As Browser = SignIn("UserID=dan&PasswordListID=10&FolderPermissions=V")
        Assert.Equal("/error/insufficientpermissions.aspx", Page.Address)
        ' A postback from the error page must not bind the grid.
        Page.PostBack("RadAjaxManager1", "Rebind")
        Assert.Empty(Page.Rows)
        ' Redirects are turned off here, so the body of the redirect response itself is read. It
        ' must not contain any entry from the folder.
        Dim Client As New Net.Http.HttpClient(New Net.Http.HttpClientHandler With {.AllowAutoRedirect = False}) With {.BaseAddress = New Uri(Site.Address)}
        Client.GetAsync("/signin.axd?UserID=dan&PasswordListID=10&FolderPermissions=V").Wait()
        Assert.DoesNotContain("Ben Viewer", Client.GetAsync("/ViewFolderPermissions.aspx").Result.Content.ReadAsStringAsync().Result)
        ' A list ID with no record goes to the not-found page instead of the permission check.
        Assert.Equal("/error/recordnotfound.aspx", SignIn("UserID=ann&PasswordListID=99&NavigatedFromAdministration=True").Address)
    End Sub

    <Fact>
    Public Sub AFolderWhoseParentPropagatesInheritsItsPermissions()
        Dim Page As Browser = SignIn("UserID=ann&PasswordListID=41&FolderPermissions=A")
        Assert.Contains("This folder Is inheriting permissions from its upper-level folder", Page.Html)
        ' When inheritance blocks changes, the grant button has a reason tooltip and no link.
        Assert.Contains("title=""The Parent folder is configured to propagate permissions down", Page.GrantButton)
        Assert.DoesNotContain("href=", Page.GrantButton)
        Assert.Equal("span You cannot make changes to this Folder as it is inheriting permissions from its parent folder", Page.MenuItem("Ben Viewer", "Remove Access"))
    End Sub

    <Fact>
    Public Sub AFolderNotManagedManuallyInheritsFromItsLists()
        Dim Page As Browser = SignIn("UserID=ann&PasswordListID=50&FolderPermissions=A")
        Assert.Contains("This folder is inheriting permissions from its nested Password Lists", Page.Html)
        Assert.Contains("title=""Permissions are not being managed manually on the Folder""", Page.GrantButton)
        ' Even the admin's own row is locked while the folder takes its permissions from its
        ' lists.
        Assert.Equal("span This folder is inheriting permissions from its nested Password Lists, preventing the management of permissions here", Page.MenuItem("Ann Admin", "Change Access to 'View'"))
    End Sub

    <Fact>
    Public Sub AGroupMemberWithoutAdminRightsOnlyViews()
        ' Cat can see Helpdesk's Modify row but is not an administrator, so every change is
        ' refused.
        Dim Page As Browser = SignIn("UserID=cat&PasswordListID=10&FolderPermissions=M")
        Assert.Contains("Helpdesk: Modify", Page.Rows)
        Assert.DoesNotContain("href=", Page.GrantButton)
        Assert.Equal("span You cannot make changes to this Folder as your require Administrator rights to do this", Page.MenuItem("Ann Admin", "Remove Access"))
    End Sub

    <Fact>
    Public Sub ImpersonationFormsSignInPassiveNodesAndOtherSitesDisableWhatTheyShould()
        ' All of these flags are set together, and each assertion below checks the effect of one
        ' of them.
        Dim Page As Browser = SignIn("UserID=ann&PasswordListID=60&FolderPermissions=A&ImpersonatingUser=True&FormsBasedAuthentication=True&PassiveNode=True")
        Assert.Contains("title=""You cannot use this feature when impersonating another user's account""", Page.GrantButton)
        Assert.Equal("span You cannot use this feature when impersonating another user's account", Page.MenuItem("Ben Viewer", "Remove Access"))
        Assert.Equal("span Users And Security Groups for non 'Internal' Site Locations can only have View access.", Page.MenuItem("Ben Viewer", "Change Access to 'Admin'"))
        Assert.DoesNotContain("Active Directory Security Groups", Page.Html)
        ' The grid-layout combo box is rendered disabled under these conditions.
        Assert.Contains("<select disabled=""disabled"" name=""GridActionsComboBox""", Page.Html)
    End Sub

    <Fact>
    Public Sub Job3_AnAdminChangesAUsersAndAGroupsAccess()
        ' a viewer posts back the disabled "Change Access to 'Modify'" of Ben's menu
        Dim Page As Browser = SignIn("UserID=cat&PasswordListID=20&FolderPermissions=V")
        ' Entry 3 of the first row's menu is the disabled Modify change. The unchanged rows show
        ' that the server ignores a hand-made postback from a viewer.
        Page.PostBack("RadGrid1$i1$RadMenu1", "3")
        Assert.Equal({"Ann Admin: Admin", "Ben Viewer: View", "Helpdesk: View"}, Page.Rows)

        Page = SignIn("UserID=ann&PasswordListID=20&FolderPermissions=A")
        ' Click follows the entry's link, so it only works on entries rendered as "a".
        Page.Click("Ben Viewer", "Change Access to 'Modify'")
        Page.Click("Helpdesk", "Change Access to 'Admin'")
        Assert.Equal({"Ann Admin: Admin", "Ben Viewer: Modify", "Helpdesk: Admin"}, Page.Rows)
    End Sub

    <Fact>
    Public Sub Job4_AnAdminRemovesAMember()
        Dim Page As Browser = SignIn("UserID=ann&PasswordListID=30&FolderPermissions=A")
        Page.Click("Ben Viewer", "Remove Access")
        Assert.Equal({"Ann Admin: Admin"}, Page.Rows)
    End Sub

    <Fact>
    Public Sub AChangeAndARemovalReachEveryNestedFolderAndList()
        Dim Page As Browser = SignIn("UserID=ann&PasswordListID=40&FolderPermissions=A")
        ' The guest entry's menu is locked against changes.
        Assert.Equal("span You cannot make changes to Guest permissions", Page.MenuItem("Dan Nobody", "Change Access to 'View'"))
        Page.Click("Ben Viewer", "Change Access to 'Modify'")
        Page.Click("Helpdesk", "Remove Access")

        ' Lists 41 and 42 are both expected to show the same result after the change and the
        ' removal.
        For Each Nested As String In {"41", "42"}
            Page = SignIn("UserID=ann&NavigatedFromAdministration=True&PasswordListID=" & Nested)
            Assert.Equal({"Ann Admin: Admin", "Ben Viewer: Modify"}, Page.Rows)
        Next
        ' List 43 keeps its own single entry, unchanged by the change and the removal.
        Assert.Equal({"Ben Viewer: View"}, SignIn("UserID=ann&NavigatedFromAdministration=True&PasswordListID=43").Rows)

        ' Assert.Single fails unless the mail folder holds exactly one file, so no other test in
        ' this run may write mail there.
        Dim Mail As String = File.ReadAllText(Assert.Single(Directory.GetFiles(Path.Combine(Site.Data, "mail"))))
        Assert.Contains("To: ann@example.test", Mail)
        Assert.Contains("Password reset recommended for the Password List 'Nested List'", Mail)
    End Sub

    <Fact>
    Public Sub Job5_AGroupsMembershipWindowOpens()
        Dim Page As Browser = SignIn("UserID=ann&PasswordListID=10&FolderPermissions=A")
        Page.Click("Helpdesk", "View Local Security Group Membership")
        ' Clicking the entry renders a script call that opens the membership window. The group's
        ' ID, name and member type go in the query string, followed by the window size.
        Assert.Contains("top.openMyRadWindow('/passwords/shared/viewsecuritygroupmembership.aspx?SecurityGroupID=1&SecurityGroupName=Helpdesk&MemberType=Local Security Group', 450, 550);", Page.Html)
    End Sub

    <Fact>
    Public Sub Job6_TheGridLayoutIsSavedAndAppliedNextTime()
        ' At this resolution the grid shows 10 of list 70's 11 rows per page, which is why page 1
        ' holds a single row.
        Const Visit As String = "UserID=gus&NavigatedFromAdministration=True&PasswordListID=70&ScreenResolution=800x600"
        Dim Page As Browser = SignIn(Visit)
        Assert.Equal(10, Page.Rows.Length)
        Page.PostBack("RadGrid1", "Page$1")
        Assert.Single(Page.Rows)

        ' Choosing "0" saves right away, and the next visit shows all 11 rows.
        Page.PostBack("GridActionsComboBox", "", "GridActionsComboBox", "0")
        Assert.Contains("displayPopupMessage('Grid Settings Successfully Saved.');", Page.Html)
        ' After saving, the combo box goes back to its placeholder option.
        Assert.Contains("<option selected=""selected"" value=""Grid Layout Actions..."">", Page.Html)
        Assert.Equal(11, SignIn(Visit).Rows.Length)

        Page.PostBack("GridActionsComboBox", "", "GridActionsComboBox", "25")
        ' "25" only selects a page size; the separate Save choice stores it.
        Page.PostBack("GridActionsComboBox", "", "GridActionsComboBox", "Save")
        Assert.Contains("displayPopupMessage('Grid Settings Successfully Saved.');", Page.Html)
        Page = SignIn(Visit)
        Assert.Equal(11, Page.Rows.Length)
        Assert.DoesNotContain("Page$1", Page.Html)
        ' At another resolution the saved layout does not apply, and the grid again shows 10 rows.
        Assert.Equal(10, SignIn(Visit.Replace("800x600", "1024x768")).Rows.Length)
    End Sub

    <Fact>
    Public Sub Job7_ARefreshClearsTheSortingAndBindsTheGridAgain()
        Dim Page As Browser = SignIn("UserID=ann&PasswordListID=10&FolderPermissions=A")
        ' The second sort on the same column reverses the order, which puts Helpdesk first.
        Page.PostBack("RadGrid1", "Sort$UserSecurityGroup")
        Page.PostBack("RadGrid1", "Sort$UserSecurityGroup")
        Assert.Equal("Helpdesk: Modify", Page.Rows.First)
        Assert.Contains("function refreshGrid() { __doPostBack('RadAjaxManager1','Rebind'); }", Page.Html)
        ' Rebind clears the sort, and the rows return to name order.
        Page.PostBack("RadAjaxManager1", "Rebind")
        Assert.Equal("Ann Admin: Admin", Page.Rows.First)
    End Sub

    <Fact>
    Public Sub Job8_TheFilterMenuKeepsElevenFunctionsAndFilters()
        Dim Page As Browser = SignIn("UserID=ann&PasswordListID=10&FolderPermissions=A")
        ' The filter select lists the no-filter option plus ten comparisons, eleven in all.
        ' Changing it posts back to the grid.
        Assert.Contains("<select name=""RadGrid1$f1"" onchange=""__doPostBack('RadGrid1','Filter')""><option>NoFilter</option><option>Contains</option><option>DoesNotContain</option>" &
                        "<option>StartsWith</option><option>EndsWith</option><option>EqualTo</option><option>NotEqualTo</option><option>GreaterThan</option>" &
                        "<option>LessThan</option><option>GreaterThanOrEqualTo</option><option>LessThanOrEqualTo</option></select>", Page.Html)
        ' The filter value and function are posted as form fields; Contains "Help" leaves only
        ' Helpdesk.
        Page.PostBack("RadGrid1", "Filter", "RadGrid1$v1", "Help", "RadGrid1$f1", "Contains")
        Assert.Equal({"Helpdesk: Modify"}, Page.Rows)
    End Sub

    <Fact>
    Public Sub Job9_BackGoesWhereTheUserCameFrom()
        Dim Page As Browser = SignIn("UserID=ann&PasswordListID=10&FolderPermissions=A")
        Page.PostBack("BackButton", "")
        Assert.Equal("/passwords/shared/folder.aspx", Page.Address)
        ' Arriving from administration changes where Back leads.
        Page = SignIn("UserID=ann&PasswordListID=10&NavigatedFromAdministration=True")
        Page.PostBack("BackButton", "")
        Assert.Equal("/admin/passwords/folders.aspx", Page.Address)
    End Sub

    <Fact>
    Public Sub Job10_GrantPermissionsOpensItsPage()
        Dim Page As Browser = SignIn("UserID=ann&PasswordListID=10&FolderPermissions=A")
        ' The grant button's postback redirects to the add-permissions page.
        Page.PostBack("GrantPermissionsButton", "")
        Assert.Equal("/passwords/shared/addfolderpermissions.aspx", Page.Address)
    End Sub
End Class
