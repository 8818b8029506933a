Imports Xunit

' What the import page does on the started site (./test.sh starts it), signed in as the seed's
' security administrator, then the rules and error paths that it rests on.
Public Class ImportADTests

    Private Shared Function Search(page As Browser, text As String) As Browser
        ' An image button's click arrives as its .x and .y coordinates, and ASP.NET needs both to
        ' raise the click. The empty target leaves the event to the button.
        Return page.PostBack("", "SearchTextBox", text, "SearchButton.x", "1", "SearchButton.y", "1")
    End Function

    Private Shared Function SearchUsers(text As String) As Browser
        ' Each call starts a new Browser, so each search runs in a fresh session.
        Return Search(New Browser().Open(), text)
    End Function

    Private Shared Function SearchGroups(text As String) As Browser
        ' The search type is switched in its own postback, named as the event target, before the
        ' text is searched.
        Return Search(New Browser().Open().PostBack("SearchForRadioButton", "SearchForRadioButton", "Security Group"), text)
    End Function

    Private Shared Function AddFirstResult(page As Browser) As Browser
        ' "0" picks the first option, because the lists post option indexes, not values.
        Return page.PostBack("", "SearchResultsListBox", "0", "AddButton", "Add >")
    End Function

    ' The seed's three users stay; what an earlier test imported goes.
    Private Shared Function ImportFirstResult(page As Browser) As Browser
        ' rowid is SQLite's insertion key, so rows past the third are those that earlier tests
        ' added. The delete runs before any postback, so the import counts from the seed.
        Browser.Sql("DELETE FROM [Users] WHERE rowid > 3")
        Return AddFirstResult(page).PostBack("SaveButton")
    End Function

    <Fact>
    Public Sub OpenPage_ListsDomainsWithTheDefaultSelected()
        Dim page As Browser = New Browser().Open()
        ' The domains must come in this order, and the first one, index 0, must be the one
        ' selected.
        Assert.Equal({"localhost", "branch.example"}, page.Items("ADDomainComboBox"))
        Assert.Matches("<option value=""0""[^>]*selected", page.Html)
        Assert.Contains("/styles/site.css", page.Html)
    End Sub

    <Fact>
    Public Sub PickDomain_ShowsItsLDAPQueryPath()
        ' Index 1 picks the second domain, "branch.example".
        Dim page As Browser = New Browser().Open().PostBack("ADDomainComboBox", "ADDomainComboBox", "1")
        Assert.Contains("value=""localhost:636/dc=branch,dc=example""", page.Html)
    End Sub

    <Fact>
    Public Sub SearchUsers_ListsMatchesWithTheirAccount()
        Dim page As Browser = SearchUsers("smith")
        Assert.Equal({"John Smith"}, page.Items("SearchResultsListBox"))
        ' The tooltip pairs the display name with the lower-cased "netbios\sam" that
        ' GetUsersDomainNetBIOSFromDistinguishedName builds.
        Assert.Contains("title=""John Smith (corp\jsmith)""", page.Html)
        Assert.Contains("Status: Records found", page.Html)
    End Sub

    <Fact>
    Public Sub SearchGroups_ListsSecurityGroups()
        Dim page As Browser = SearchGroups("finance")
        ' The names are sorted before comparing, so the order the page lists them in does not
        ' matter.
        Assert.Equal({"Finance Managers", "Finance Team"}, page.Items("SearchResultsListBox").OrderBy(Function(name) name))
        Assert.Contains("Status: Records found", page.Html)
    End Sub

    <Fact>
    Public Sub SwitchSearchType_ClearsResultsAndEnablesViewMembers()
        Dim page As Browser = SearchUsers("smith").PostBack("SearchForRadioButton", "SearchForRadioButton", "Security Group")
        Assert.Empty(page.Items("SearchResultsListBox"))
        ' With "Security Group" chosen, the view-members image turns black; with "User" it is
        ' grey.
        Assert.Contains("black-view-members-16.png", page.Html)
        page.PostBack("SearchForRadioButton", "SearchForRadioButton", "User")
        Assert.Contains("grey-view-members-16.png", page.Html)
    End Sub

    <Fact>
    Public Sub AddUser_MovesItToTheImportList()
        Dim page As Browser = AddFirstResult(SearchUsers("smith"))
        ' The added user leaves the results list rather than being copied.
        Assert.Empty(page.Items("SearchResultsListBox"))
        Assert.Equal({"John Smith"}, page.Items("AddNewUserListBox"))
    End Sub

    <Fact>
    Public Sub AddGroup_ListsItsMembersAndTheNestedGroupsOnce()
        Dim page As Browser = AddFirstResult(SearchGroups("finance team"))
        ' Compared in this exact order. Each of the four people appears once, even though nested
        ' groups can reach the same person more than once.
        Assert.Equal({"Aisha Khan", "John Smith", "Mary Jones", "Peter Brown"}, page.Items("AddNewUserListBox"))
    End Sub

    <Fact>
    Public Sub Remove_ReturnsTheUserToTheResults()
        Dim page As Browser = AddFirstResult(SearchUsers("smith")).PostBack("", "AddNewUserListBox", "0", "RemoveButton", "< Remove")
        Assert.Empty(page.Items("AddNewUserListBox"))
        Assert.Equal({"John Smith"}, page.Items("SearchResultsListBox"))
    End Sub

    <Fact>
    Public Sub Import_StoresTheUsersAndReturnsToTheUserList()
        Dim page As Browser = ImportFirstResult(SearchUsers("smith"))
        Assert.EndsWith("/default.aspx", page.Location)
        ' SELECT * prints every column joined by "|", so the Users table must have exactly these
        ' eight columns in this order. Enabled is stored as the text "True".
        Assert.Equal("corp\jsmith|John|Smith|john.smith@localhost|True|Finance|Sydney|1", Browser.Sql("SELECT * FROM [Users] WHERE UserID = 'corp\jsmith'"))
    End Sub

    <Fact>
    Public Sub Cancel_ForgetsTheCredentialsAndReturnsToTheUserList()
        Dim page As Browser = New Browser().Open()
        ' The form is kept because the Cancel response is only the redirect's body.
        Dim form As String = page.Html
        Assert.EndsWith("/default.aspx", page.PostBack("CancelButton").Location)
        ' Posting the kept form again in the same session shows that Cancel cleared what the
        ' search needs, since the search now ends on the directory error page.
        page.Html = form
        Assert.Contains("/error/aderror.aspx", Search(page, "smith").Location)
    End Sub

    <Fact>
    Public Sub NonSecurityAdministrator_IsSentToTheErrorPage()
        ' An account without the security administrator role is redirected on the first GET,
        ' before any postback.
        Assert.EndsWith("/error/nonsecurityadmin.aspx", New Browser("viewer", "Viewer-2026").Open().Location)
    End Sub

    <Fact>
    Public Sub Search_RefusesTheLoneWildcardAndSaysWhenNothingIsFound()
        ' A lone "*" is refused with a red status. A term that matches nothing gets its own
        ' status.
        Assert.Matches("color:Red;[^>]*>Status: Wildcard queries are not possible", SearchUsers("*").Html)
        Assert.Contains("Status: User not found", SearchUsers("nobody").Html)
    End Sub

    <Fact>
    Public Sub Import_StopsAtTheLicensedNumberOfUsers()
        ImportFirstResult(SearchGroups("finance team"))
        ' This holds only if the seed's licence number is a positive limit that the seed's three
        ' users plus the group's four members would pass. Both sides are compared as the text
        ' sqlite3 prints.
        Assert.Equal(Browser.Sql("SELECT UserLicenses FROM [Licenses]"), Browser.Sql("SELECT COUNT(*) FROM [Users]"))
    End Sub

    <Fact>
    Public Sub Import_NamesAServiceAccount()
        ImportFirstResult(SearchUsers("svc"))
        ' A service account is stored with its sAMAccountName as FirstName and a fixed Surname.
        Assert.Equal("svc-backup$|Managed Service Account", Browser.Sql("SELECT FirstName, Surname FROM [Users] WHERE UserID = 'corp\svc-backup$'"))
    End Sub

    <Fact>
    Public Sub UnreachableDomain_EndsOnTheDirectoryErrorPage()
        Dim page As Browser = New Browser().Open().PostBack("ADDomainComboBox", "ADDomainComboBox", "1")
        ' The search against the second domain gets no directory answer here, and the page
        ' redirects to the error page instead of failing.
        Assert.Contains("/error/aderror.aspx", Search(page, "smith").Location)
    End Sub

    <Fact>
    Public Sub DomainNames_ComeFromTheDistinguishedName()
        Dim domains As New DataTable()
        ' The table is built in memory, so this test needs no database and no running site.
        domains.Columns.Add("FQDN")
        domains.Columns.Add("ADDomainNetBIOS")
        domains.Rows.Add("eu.corp.local", "EU")
        domains.Rows.Add("corp.local", "CORP")
        ' The OU part is dropped and every DC part is kept in order.
        Assert.Equal("eu.corp.local", Passwordstate.ActiveDirectory.GetDomainFQDN("CN=Ann Lee,OU=Staff,DC=eu,DC=corp,DC=local"))
        ' The DN's mixed case still matches "corp.local", and the SAM name is lower-cased along
        ' with CORP. The "eu.corp.local" row is never taken, because the match is exact.
        Assert.Equal("corp\alee", Passwordstate.ActiveDirectory.GetUsersDomainNetBIOSFromDistinguishedName(domains, "ALee", "CN=Ann Lee,DC=Corp,DC=Local", "", ""))
        ' A domain that matches no row gives "".
        Assert.Equal("", Passwordstate.ActiveDirectory.GetUsersDomainNetBIOSFromDistinguishedName(domains, "alee", "CN=Ann Lee,DC=other,DC=local", "", ""))
    End Sub

End Class
