Imports System.Data
Imports System.Reflection
Imports Passwordstate
Imports System.Collections.Generic
Imports Telerik.Web.UI
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement

Partial Public Class admin_users_importad
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents litHead As System.Web.UI.WebControls.Literal
    Protected WithEvents RadCodeBlock1 As Telerik.Web.UI.RadCodeBlock
    Protected WithEvents RadScriptManager1 As Telerik.Web.UI.RadScriptManager
    Protected WithEvents RadAjaxManager1 As Telerik.Web.UI.RadAjaxManager
    Protected WithEvents Image2 As System.Web.UI.WebControls.Image
    Protected WithEvents RadTabStrip1 As Telerik.Web.UI.RadTabStrip
    Protected WithEvents Label9 As System.Web.UI.WebControls.Label
    Protected WithEvents SearchTextBox As System.Web.UI.WebControls.TextBox
    Protected WithEvents SearchButton As System.Web.UI.WebControls.ImageButton
    Protected WithEvents ADDomainComboBox As Telerik.Web.UI.RadComboBox
    Protected WithEvents ADDomainLDAP As System.Web.UI.WebControls.TextBox
    Protected WithEvents SearchForRadioButton As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents VertSpacingImage1 As System.Web.UI.WebControls.Image
    Protected WithEvents ViewDetailsButton As System.Web.UI.WebControls.ImageButton
    Protected WithEvents SearchResultsListBox As Telerik.Web.UI.RadListBox
    Protected WithEvents AddButton As Telerik.Web.UI.RadButton
    Protected WithEvents RemoveButton As Telerik.Web.UI.RadButton
    Protected WithEvents AddNewUserListBox As Telerik.Web.UI.RadListBox
    Protected WithEvents DetailsPage As Telerik.Web.UI.RadPageView
    Protected WithEvents RadMultiPage1 As Telerik.Web.UI.RadMultiPage
    Protected WithEvents StatusLabel As System.Web.UI.WebControls.Label
    Protected WithEvents SaveButton As System.Web.UI.WebControls.LinkButton
    Protected WithEvents CancelButton As System.Web.UI.WebControls.LinkButton
    Protected WithEvents loadingImage1 As System.Web.UI.WebControls.Image
    Protected WithEvents RadAjaxLoadingPanel1 As Telerik.Web.UI.RadAjaxLoadingPanel
    Protected WithEvents loadingImage2 As System.Web.UI.WebControls.Image
    Protected WithEvents RadAjaxLoadingPanel2 As Telerik.Web.UI.RadAjaxLoadingPanel
    Protected WithEvents MainPanel As Telerik.Web.UI.RadAjaxPanel
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Holds the SIDs of security groups already expanded during one recursive membership walk. A
    ''' page instance lives for one request, so this table starts empty on every request and needs
    ''' its column added in Page_Load before any handler uses it.
    ''' </summary>
    Public SecurityGroupProcessed As DataTable = New DataTable


    ''' <summary>
    ''' Runs before the postback event handlers, so both branches prepare SecurityGroupProcessed.
    ''' Only the first request checks the session, applies styling, enforces the "PS User Accounts"
    ''' security admin role and fills the domain list.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not Page.IsPostBack Then

            Common.QuerySessionStatus(Page.Request.Url.AbsolutePath)
            litHead.Text = Environment.NewLine & Common.ReturnCSSStyling()

            RadAjaxLoadingPanel1.Transparency = 1

            ' Redirect with True ends the response, so a user without the role never reaches
            ' QueryADDomains.
            If Not SecurityAdmin.QueryIfSecurityAdminRole("PS User Accounts") Then
                Response.Redirect("/error/nonsecurityadmin.aspx", True)
            End If

            SecurityGroupProcessed.Columns.Add("ObjectSID")

            QueryADDomains()

        Else

            ' The column is added again on postbacks because the table is rebuilt empty for every
            ' request. Without it, the one-value Rows.Add in QuerySecurityGroupMembership would
            ' fail for having more values than columns.
            SecurityGroupProcessed.Columns.Add("ObjectSID")

        End If

    End Sub


    ''' <summary>
    ''' Copies the user name and password of the given privileged account into session, where every
    ''' directory query on this page reads them. With several rows the last one wins, and with none
    ''' the session keeps whatever values it had.
    ''' </summary>
    Public Sub QueryPrivilegedAccountCredentials(ByVal PrivilegedAccountID As String)

        Dim dt As DataTable = PrivilegedAccount.QueryPrivilegedAccount(PrivilegedAccountID, "", True)

        For Each dr As DataRow In dt.Rows

            Session("PrivilegedAccountUserName") = dr("UserName").ToString
            Session("PrivilegedAccountPassword") = dr("Password").ToString

        Next

        dt.Dispose()

    End Sub


    ''' <summary>
    ''' Fills the domain combo box from the domain table in row order. Each item carries attributes
    ''' that the search, import and selection-change handlers read back later: credential ID, LDAP
    ''' path, site ID and LDAP flag. The row flagged as default becomes the selected item and
    ''' supplies the session credentials.
    ''' </summary>
    Public Sub QueryADDomains()

        Dim DomainIndex As Integer = 0
        Dim DefaultDomainFoundText As String = ""
        Dim dtADDomains As DataTable = Passwordstate.ActiveDirectory.QueryADDomains("", "", "True")

        If dtADDomains.Rows.Count = 0 Then
            ' Records the page path and this method's name in session for the not-found page. The
            ' redirect passes False, so execution continues to the Dispose and selection lines
            ' after the If block.
            System.Web.HttpContext.Current.Session("FunctionCall") = "Page = " & Page.Request.Url.AbsolutePath & ", Method = " & System.Reflection.MethodInfo.GetCurrentMethod().Name
            Response.Redirect("/error/recordnotfound.aspx", False)
        Else

            For Each dr As DataRow In dtADDomains.Rows

                Dim ADDomain As RadComboBoxItem = New RadComboBoxItem()
                ADDomain.Text = dr("FQDN")
                ADDomain.Value = dr("ADDomainNetBIOS")

                ADDomain.Attributes.Add("PAReadID", dr("PAReadID"))
                ADDomain.Attributes.Add("ADDomainLDAP", dr("ADDomainLDAP"))
                ADDomain.Attributes.Add("SiteID", dr("SiteID").ToString)
                ADDomain.Attributes.Add("LDAP", dr("LDAP").ToString)


                ' Inserting at a running index keeps the combo items in the same order as the
                ' table rows.
                ADDomainComboBox.Items().Insert(DomainIndex, ADDomain)
                DomainIndex += 1

                ' The flag is compared as text. If several rows are marked default, the last one
                ' decides both the selected item and the credentials loaded.
                If dr("DefaultDomain") = "True" Then
                    DefaultDomainFoundText = dr("ADDomainNetBIOS")
                    QueryPrivilegedAccountCredentials(dr("PAReadID"))
                End If

            Next

        End If

        dtADDomains.Dispose()
        ADDomainComboBox.SelectedIndex = ADDomainComboBox.Items.IndexOf(ADDomainComboBox.Items.FindItemByValue(DefaultDomainFoundText))

    End Sub


    ''' <summary>
    ''' Starts each search with an empty result list.
    ''' </summary>
    Protected Sub SearchButton_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles SearchButton.Click

        SearchResultsListBox.Items.Clear()

        ' Only a search text of exactly "*" is refused. Anything else, including empty text, goes
        ' to the query chosen by the radio list, and the query methods themselves ignore empty
        ' text.
        If Not SearchTextBox.Text = "*" Then

            If SearchForRadioButton.SelectedValue = "User" Then

                QueryAD()

            Else
                QueryADGroup()
            End If

            ' Resets a red colour left by an earlier refused search; the status text itself is set
            ' inside QueryAD or QueryADGroup.
            StatusLabel.ForeColor = System.Drawing.Color.Empty

        Else
            StatusLabel.Text = "Status: Wildcard queries are not possible when searching your domain."
            StatusLabel.ForeColor = System.Drawing.Color.Red
        End If

    End Sub


    ''' <summary>
    ''' Finds security groups whose cn contains the search text and lists them with the group name
    ''' as text and the SID string as value, which AddButton_Click later passes to
    ''' QuerySecurityGroupMembership. Connection settings come from the selected domain item and
    ''' credentials from session.
    ''' </summary>
    Public Sub QueryADGroup()

        If SearchTextBox.Text <> "" Then

            Dim DESearchForGroup As DirectorySearcher
            Dim DEntry As DirectoryEntry
            Dim ADPath As String
            Dim TargetDomain As String
            Dim LDAP As String
            Dim result As SearchResult
            Dim AuthenticationType As AuthenticationTypes
            Dim BlankLDAPSearch As Boolean

            Try
                BlankLDAPSearch = False
                TargetDomain = ""
                LDAP = "True"
                AuthenticationType = AuthenticationTypes.Secure
                TargetDomain = ADDomainComboBox.SelectedItem.Text
                LDAP = ADDomainComboBox.SelectedItem.Attributes("LDAP")

                If LDAP = "False" Then
                    AuthenticationType = AuthenticationTypes.SecureSocketsLayer
                    TargetDomain += ":636"
                End If

                DEntry = New DirectoryEntry("LDAP://" & TargetDomain, Session("PrivilegedAccountUserName").ToString(), Session("PrivilegedAccountPassword").ToString(), AuthenticationType)
                ' A non-empty LDAP filter text replaces the whole path, so the search root becomes
                ' that path instead of the domain. The credentials and authentication type set
                ' above stay in force.
                If ADDomainLDAP.Text <> "" Then
                    DEntry.Path = "LDAP://" & ADDomainLDAP.Text
                End If
                DESearchForGroup = New DirectorySearcher(DEntry)

                ' A non-zero page size makes the searcher request paged results, so matches beyond
                ' a single server page are still returned.
                DESearchForGroup.PageSize = 1000
                DESearchForGroup.SearchScope = DirectoryServices.SearchScope.Subtree

                ' The text is lower-cased and escaped before being wrapped in wildcards, e.g.
                ' "Admins(1)" gives the filter "(&(objectClass=group)(cn=*admins\281\29*))".
                ADPath = Strings.LCase(SearchTextBox.Text)
                DESearchForGroup.Filter = "(&(objectClass=group)(cn=*" & EscapeLdapFilterValue(ADPath) & "*))"

                Dim GroupSearchResults As SearchResultCollection = DESearchForGroup.FindAll()
                For Each result In GroupSearchResults
                    ' The flag turns True as soon as any result arrives and picks the status
                    ' message below.
                    BlankLDAPSearch = True

                    ' objectSID holds the binary SID. Converting it gives the S-1-... string form
                    ' used as the item value and later as the identity for
                    ' GroupPrincipal.FindByIdentity.
                    Dim groupSid As System.Security.Principal.SecurityIdentifier = New System.Security.Principal.SecurityIdentifier(DirectCast(result.Properties("objectSID")(0), Byte()), 0)
                    Dim groupSidString As String = groupSid.ToString()

                    ADPath = result.GetDirectoryEntry().Properties("name").Value()

                    Dim UserListBoxItem As New RadListBoxItem(ADPath, groupSidString)
                    UserListBoxItem.ImageUrl = "~/images/securitygroups_12x12.png"
                    UserListBoxItem.Attributes.Add("MemberType", "Active Directory Security Group")

                    SearchResultsListBox.Items.Add(UserListBoxItem)

                Next
                GroupSearchResults.Dispose()
                DESearchForGroup.Dispose()
                DEntry.Dispose()

                If BlankLDAPSearch = False Then
                    StatusLabel.Text = "Status: Security Group not found"
                Else
                    StatusLabel.Text = "Status: Records found"
                End If

            Catch ex As Exception

                ' With a custom LDAP path set and a "domain does not exist" error, the user gets
                ' an alert and stays on the page. Every other failure redirects to the directory
                ' error page with the domain, NetBIOS name and filter text URL-encoded.
                If ADDomainLDAP.Text <> "" And ex.Message.Contains("specified domain either does not exist") Then
                    RadAjaxManager1.Alert("There is an issue communicating with your domain. If you are trying to query a non-trusted domain, please remove the LDAP Filter.")
                Else
                    System.Web.HttpContext.Current.Response.Redirect("/error/aderror.aspx?FQDN=" & System.Web.HttpContext.Current.Server.UrlEncode(ADDomainComboBox.SelectedItem.Text) & "&netbiosname=" & System.Web.HttpContext.Current.Server.UrlEncode(ADDomainComboBox.SelectedValue) & "&LDAPQueryString=" & System.Web.HttpContext.Current.Server.UrlEncode(ADDomainLDAP.Text))
                End If
            End Try
        End If

    End Sub


    ''' <summary>
    ''' Finds user objects whose account name, surname or given name contains the search text and
    ''' adds one item per match. Each item carries in its attributes the fields SaveButton_Click
    ''' later reads: domain-qualified user ID, names, email, department, office and enabled state.
    ''' </summary>
    Public Sub QueryAD()
        If SearchTextBox.Text <> "" Then

            Dim DESearchForUsers As DirectorySearcher
            Dim DEntry As DirectoryEntry
            Dim result As SearchResult
            Dim UserEmailAddress, strPath As String
            Dim BlankLDAPSearch As Boolean
            Dim TargetDomain As String
            Dim LDAP As String
            Dim AuthenticationType As AuthenticationTypes
            Dim UserCN, UserSamAccountName As String

            Try
                strPath = ""
                UserCN = ""
                UserEmailAddress = ""
                UserSamAccountName = ""

                TargetDomain = ""
                LDAP = "True"
                AuthenticationType = AuthenticationTypes.Secure
                BlankLDAPSearch = False
                TargetDomain = ADDomainComboBox.SelectedItem.Text
                LDAP = ADDomainComboBox.SelectedItem.Attributes("LDAP")

                If LDAP = "False" Then
                    AuthenticationType = AuthenticationTypes.SecureSocketsLayer
                    TargetDomain += ":636"
                End If

                DEntry = New DirectoryEntry("LDAP://" & TargetDomain, Session("PrivilegedAccountUserName").ToString(), Session("PrivilegedAccountPassword").ToString(), AuthenticationType)
                If ADDomainLDAP.Text <> "" Then
                    DEntry.Path = "LDAP://" & ADDomainLDAP.Text
                End If
                DESearchForUsers = New DirectorySearcher(DEntry)
                DESearchForUsers.PageSize = 1000
                DESearchForUsers.SearchScope = DirectoryServices.SearchScope.Subtree

                strPath = EscapeLdapFilterValue(Strings.LCase(SearchTextBox.Text))
                ' With text "smi" the filter becomes
                ' "(&(&(objectClass=user))(|(SAMAccountName=*smi*)(sn=*smi*)(givenname=*smi*)))",
                ' so a match on any one of the three attributes is enough.
                DESearchForUsers.Filter = "(&(&(objectClass=user))(|(SAMAccountName=*" & strPath & "*)(sn=*" & strPath & "*)(givenname=*" & strPath & "*)))"

                Dim UserSearchResults As SearchResultCollection = DESearchForUsers.FindAll()
                For Each result In UserSearchResults

                    Dim UserDepartmentAttribute As String = ""
                    Dim UserOfficeAttribute As String = ""

                    UserCN = result.GetDirectoryEntry().Properties("name").Value()
                    ' The user ID is "NETBIOS\account" in lower case, e.g. domain value "CORP" and
                    ' account "JSmith" give "corp\jsmith".
                    UserSamAccountName = LCase(ADDomainComboBox.SelectedValue & "\" & result.GetDirectoryEntry().Properties("SAMAccountName").Value())
                    UserEmailAddress = result.GetDirectoryEntry().Properties("mail").Value()

                    If UserSamAccountName <> "" Then

                        Dim UserListBoxItem As New RadListBoxItem(UserCN, "")
                        UserListBoxItem.ImageUrl = "~/images/useraccount_12x12.png"
                        UserListBoxItem.ToolTip = UserCN & " (" & UserSamAccountName & ")"
                        UserListBoxItem.Attributes.Add("MemberType", "User Account")
                        ' Attribute values are cut to fixed maximum lengths: 100 for user ID and
                        ' email, 50 for names, and 300 for department and office.
                        UserListBoxItem.Attributes.Add("UserID", Left(UserSamAccountName, 100))
                        UserListBoxItem.Attributes.Add("FirstName", Left(result.GetDirectoryEntry().Properties("givenname").Value(), 50))
                        UserListBoxItem.Attributes.Add("Surname", Left(result.GetDirectoryEntry().Properties("sn").Value(), 50))
                        UserListBoxItem.Attributes.Add("EmailAddress", Left(UserEmailAddress, 100))

                        ' Department and office are read only when present on the entry; otherwise
                        ' they stay empty strings.
                        If result.GetDirectoryEntry().Properties.Contains("department") Then
                            UserDepartmentAttribute = result.GetDirectoryEntry().Properties("department").Value.ToString
                        End If

                        If result.GetDirectoryEntry().Properties.Contains("physicalDeliveryOfficeName") Then
                            UserOfficeAttribute = result.GetDirectoryEntry().Properties("physicalDeliveryOfficeName").Value.ToString
                        End If

                        UserListBoxItem.Attributes.Add("Department", Left(UserDepartmentAttribute, 300))
                        UserListBoxItem.Attributes.Add("Office", Left(UserOfficeAttribute, 300))

                        ' Enabled is stored as the text "True" or "False", which SaveButton_Click
                        ' passes on to AddNewADUser.
                        If IsActive(result.GetDirectoryEntry) Then
                            UserListBoxItem.Attributes.Add("Enabled", "True")
                        Else
                            UserListBoxItem.Attributes.Add("Enabled", "False")
                        End If

                        SearchResultsListBox.Items.Add(UserListBoxItem)

                        BlankLDAPSearch = True
                    End If

                Next
                UserSearchResults.Dispose()
                DESearchForUsers.Dispose()
                DEntry.Dispose()

                If BlankLDAPSearch = False Then
                    StatusLabel.Text = "Status: User not found"
                Else
                    StatusLabel.Text = "Status: Records found"
                End If

            Catch ex As Exception
                ' Any failure, including a session credential that is Nothing when ToString is
                ' called on it, redirects to the directory error page with the domain, NetBIOS
                ' name and filter text.
                System.Web.HttpContext.Current.Response.Redirect("/error/aderror.aspx?FQDN=" & System.Web.HttpContext.Current.Server.UrlEncode(ADDomainComboBox.SelectedItem.Text) & "&netbiosname=" & System.Web.HttpContext.Current.Server.UrlEncode(ADDomainComboBox.SelectedValue) & "&LDAPQueryString=" & System.Web.HttpContext.Current.Server.UrlEncode(ADDomainLDAP.Text))
            End Try

        End If
    End Sub


    ''' <summary>
    ''' Escapes the characters that have meaning inside an LDAP filter value as a backslash plus two
    ''' hex digits. The backslash is replaced first so that the backslashes added by later
    ''' replacements are not escaped again, e.g. "x\y(z)" becomes "x\5cy\28z\29". Nothing is
    ''' returned unchanged.
    ''' </summary>
    Private Function EscapeLdapFilterValue(ByVal value As String) As String
        If value Is Nothing Then
            Return value
        End If
        Return value.Replace("\", "\5c").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
    End Function


    ''' <summary>
    ''' Clears the privileged credentials from session before leaving the import page; the redirect
    ''' is relative to this page's folder.
    ''' </summary>
    Protected Sub CancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Session("PrivilegedAccountUserName") = Nothing
        Session("PrivilegedAccountPassword") = Nothing
        Response.Redirect("default.aspx")
    End Sub


    ''' <summary>
    ''' Runs the same user or group query as the search button but does not clear the result list
    ''' first. ASP.NET raises change events before the click event of the same postback, so after
    ''' editing the text and pressing search, this runs first and SearchButton_Click then clears the
    ''' list and queries again.
    ''' </summary>
    Protected Sub SearchTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SearchTextBox.TextChanged
        If Not SearchTextBox.Text = "*" Then

            If SearchForRadioButton.SelectedValue = "User" Then
                QueryAD()
            Else
                QueryADGroup()
            End If
        Else
            StatusLabel.Text = "Status: No records found."
        End If
    End Sub


    ''' <summary>
    ''' Creates an account for each item in the import list from its stored attributes, subject to
    ''' the license count, then clears the session credentials and returns to the user list. An
    ''' empty import list does nothing and stays on the page.
    ''' </summary>
    Protected Sub SaveButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SaveButton.Click

        Dim LicensedNumberOfUsers As Integer = License.QueryNumberOfLicenses()
        Dim NumberOfUsers As Integer = Passwordstate.User.QueryNumberOfUsers()

        If AddNewUserListBox.Items.Count > 0 Then

            ' Walks the list from last item to first, which decides which items get the remaining
            ' licenses.
            For i As Integer = AddNewUserListBox.Items.Count - 1 To 0 Step -1

                Dim strUserID, strFirstName, strSurname, strEmailAddress, strEnabled, strDepartment, strOffice As String

                strUserID = AddNewUserListBox.Items(i).Attributes.Item("UserID")
                strFirstName = AddNewUserListBox.Items(i).Attributes.Item("FirstName")
                strSurname = AddNewUserListBox.Items(i).Attributes.Item("Surname")
                strEmailAddress = AddNewUserListBox.Items(i).Attributes.Item("EmailAddress")
                strEnabled = AddNewUserListBox.Items(i).Attributes.Item("Enabled")
                strDepartment = AddNewUserListBox.Items(i).Attributes.Item("Department")
                strOffice = AddNewUserListBox.Items(i).Attributes.Item("Office")

                ' Missing name or email attributes become empty strings. Department and office are
                ' passed on as read, and items added through group membership have neither
                ' attribute.
                If strFirstName = Nothing Then
                    strFirstName = ""
                End If
                If strSurname = Nothing Then
                    strSurname = ""
                End If
                If strEmailAddress = Nothing Then
                    strEmailAddress = ""
                End If

                ' The counter includes the current item before the check. For example, with 10
                ' licenses and 8 existing users, the last two items in the list give counts 9 and
                ' 10 and are added, while the next gives 11 and is skipped without any message.
                NumberOfUsers += 1

                ' An ID containing "$" with no first name or surname is stored with the account
                ' part as first name and "Managed Service Account" as surname, e.g. "corp\svc01$"
                ' gives first name "svc01$".
                If strUserID.Contains("$") And strFirstName = "" And strSurname = "" Then

                    If strUserID.Contains("\") Then
                        Dim UserIDSplit As String() = strUserID.ToLower().Trim().Split("\")
                        strFirstName = UserIDSplit(1)
                    Else
                        strFirstName = strUserID
                    End If
                    strSurname = "Managed Service Account"
                End If


                ' A license count of 0 or -1 lets every item through regardless of the user count.
                If LicensedNumberOfUsers = 0 Or LicensedNumberOfUsers = -1 Or NumberOfUsers <= LicensedNumberOfUsers Then
                    ' Every imported user gets the site ID of the currently selected domain,
                    ' whichever domain the item was found in.
                    Passwordstate.User.AddNewADUser(LCase(strUserID), strFirstName, strSurname, strEmailAddress, "", strEnabled, strDepartment, strOffice, ADDomainComboBox.SelectedItem.Attributes("SiteID"))
                End If

            Next

            Session("PrivilegedAccountUserName") = Nothing
            Session("PrivilegedAccountPassword") = Nothing
            Response.Redirect("default.aspx")

        End If

    End Sub


    Protected Sub AddButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddButton.Click

        ' add the selected accounts to the import list
        If SearchForRadioButton.SelectedValue = "Security Group" Then
            ' In group mode the import list is rebuilt from scratch, so each Add replaces earlier
            ' group expansions with the members of the groups now selected.
            AddNewUserListBox.Items().Clear()
        End If

        ' Walks the search results in reverse. Group items are expanded into their user members
        ' through QuerySecurityGroupMembership, using the selected domain's FQDN and the group
        ' SID; other items go to the import list directly.
        For X As Integer = SearchResultsListBox.Items.Count - 1 To 0 Step -1
            If SearchResultsListBox.Items(X).Selected = True Then

                If SearchResultsListBox.Items(X).Attributes("MemberType") = "Active Directory Security Group" Then

                    QuerySecurityGroupMembership(SearchResultsListBox.Items(X).Text, ADDomainComboBox.SelectedItem.Text, SearchResultsListBox.Items(X).Value)

                Else

                    AddNewUserListBox.Items.Add(SearchResultsListBox.SelectedItem)

                End If

            End If
        Next

        ' Sorting keeps the import list alphabetical after each addition, and clearing its
        ' selection leaves no item marked for RemoveButton_Click.
        AddNewUserListBox.SortItems()

        AddNewUserListBox.ClearSelection()
    End Sub


    Protected Sub RemoveButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RemoveButton.Click

        ' remove the selected accounts from the import list
        Dim i As Integer

        ' In user mode, removed items are returned to the search results so they can be added
        ' again. In group mode they are only dropped, because the search list then holds groups
        ' rather than users.
        If SearchForRadioButton.SelectedValue = "User" Then
            i = AddNewUserListBox.Items.Count - 1
            Do While i >= 0

                If AddNewUserListBox.Items(i).Selected = True Then
                    SearchResultsListBox.Items.Add(AddNewUserListBox.SelectedItem)
                    AddNewUserListBox.Items.Remove(AddNewUserListBox.SelectedItem)

                End If

                i = i - 1
            Loop
        Else
            i = AddNewUserListBox.Items.Count - 1
            Do While i >= 0

                If AddNewUserListBox.Items(i).Selected = True Then

                    AddNewUserListBox.Items.Remove(AddNewUserListBox.SelectedItem)

                End If

                i = i - 1
            Loop
        End If

        SearchResultsListBox.SortItems()
        SearchResultsListBox.ClearSelection()

    End Sub


    ''' <summary>
    ''' Adds every user found in a group to the import list, descending into nested groups by
    ''' recursion. The group is found by SID in a PrincipalContext bound with the session
    ''' credentials, and SecurityGroupProcessed keeps the walk from expanding a group twice.
    ''' </summary>
    Public Sub QuerySecurityGroupMembership(ByVal strSecurityGroup As String, ByVal FQDN As String, ByVal ObjectSID As String)

        Try
            Dim LDAP As String
            LDAP = "True"
            LDAP = ADDomainComboBox.SelectedItem.Attributes("LDAP")

            Dim dtAllDomains As DataTable = Passwordstate.ActiveDirectory.QueryAllDomainsSortedByFQDNLength()

            Dim ctx As PrincipalContext
            Dim UserNetBIOSDomain As String
            Dim group As GroupPrincipal

            ' The selected domain's LDAP flag picks the binding: "True" uses the default context
            ' options, and anything else connects to port 636 with SSL and Negotiate. Nested
            ' groups reuse this choice even when they sit in another domain.
            If LDAP = "True" Then
                ctx = New PrincipalContext(ContextType.Domain, FQDN, Session("PrivilegedAccountUserName").ToString(), Session("PrivilegedAccountPassword").ToString())
            Else
                ctx = New PrincipalContext(ContextType.Domain, FQDN + ":636", Nothing, ContextOptions.SecureSocketLayer Or ContextOptions.Negotiate, Session("PrivilegedAccountUserName").ToString(), Session("PrivilegedAccountPassword").ToString())
            End If

            ' If no group matches the SID, the import list is left unchanged and only the domain
            ' table and context are disposed.
            group = GroupPrincipal.FindByIdentity(ctx, ObjectSID)

            If group IsNot Nothing Then
                For Each member As Principal In group.GetMembers()

                    If member.StructuralObjectClass <> "group" Then

                        ' Each non-group member is reloaded as a UserPrincipal by distinguished
                        ' name in the member's own context to get its user properties; members
                        ' that do not resolve to a user are skipped.
                        Dim foundUser As UserPrincipal = UserPrincipal.FindByIdentity(member.Context, IdentityType.DistinguishedName, member.DistinguishedName)
                        If foundUser IsNot Nothing Then

                            Dim DisplayName As String = foundUser.DisplayName
                            Dim FirstName As String = foundUser.GivenName
                            Dim Surname As String = foundUser.Surname
                            Dim EmailAddress As String = foundUser.EmailAddress
                            UserNetBIOSDomain = ""
                            ' The domain-qualified user ID is resolved against all known domains
                            ' from the member's distinguished name. When that yields an empty
                            ' string, it falls back to the NetBIOS name stored for this group's
                            ' FQDN plus the account name, in lower case.
                            UserNetBIOSDomain = Passwordstate.ActiveDirectory.GetUsersDomainNetBIOSFromDistinguishedName(dtAllDomains, foundUser.SamAccountName, member.DistinguishedName, Session("PrivilegedAccountUserName").ToString(), Session("PrivilegedAccountPassword").ToString())

                            If UserNetBIOSDomain = "" Then
                                UserNetBIOSDomain = LCase(GetUsersNetBIOSDomain(FQDN) & "\" & foundUser.SamAccountName)
                            End If

                            ' Item text is the display name and the value is the email address.
                            ' The attributes mirror those QueryAD sets, apart from department and
                            ' office.
                            Dim UserListBoxItem As New RadListBoxItem(DisplayName, EmailAddress)
                            UserListBoxItem.ImageUrl = "~/images/useraccount_12x12.png"
                            UserListBoxItem.ToolTip = DisplayName & " (" & UserNetBIOSDomain & ")"

                            UserListBoxItem.Attributes.Add("UserID", UserNetBIOSDomain)
                            UserListBoxItem.Attributes.Add("FirstName", FirstName)
                            UserListBoxItem.Attributes.Add("Surname", Surname)
                            UserListBoxItem.Attributes.Add("EmailAddress", EmailAddress)
                            UserListBoxItem.Attributes.Add("Enabled", foundUser.Enabled)

                            If UserNetBIOSDomain <> "" Then
                                AddNewUserListBox.Items.Add(UserListBoxItem)
                            End If
                        End If
                    Else

                        ' Records the current group's SID before checking the nested one, so a
                        ' cycle stops. If A contains B and B contains A, A is recorded and B is
                        ' expanded; inside B the check finds A already recorded and does not
                        ' recurse.
                        SecurityGroupProcessed.Rows.Add(ObjectSID)
                        If Common.QueryValueExistsInDataTable(SecurityGroupProcessed, "ObjectSID", member.Sid.Value) = False Then
                            ' The nested group is queried in the domain derived from its own
                            ' distinguished name.
                            Dim MemberFQDN As String = Passwordstate.ActiveDirectory.GetDomainFQDN(member.DistinguishedName)
                            QuerySecurityGroupMembership(member.Name, MemberFQDN, member.Sid.Value)
                        End If

                    End If

                Next
                group.Dispose()
            End If

            dtAllDomains.Dispose()
            ctx.Dispose()

        Catch ex As Exception
            ' A failure at any recursion depth redirects to the directory error page with the
            ' selected domain's details.
            System.Web.HttpContext.Current.Response.Redirect("/error/aderror.aspx?FQDN=" & System.Web.HttpContext.Current.Server.UrlEncode(ADDomainComboBox.SelectedItem.Text) & "&netbiosname=" & System.Web.HttpContext.Current.Server.UrlEncode(ADDomainComboBox.SelectedValue) & "&LDAPQueryString=" & System.Web.HttpContext.Current.Server.UrlEncode(ADDomainLDAP.Text))
        End Try

    End Sub


    ''' <summary>
    ''' Looks up the NetBIOS name stored for an FQDN in the ADDomains table via OLE DB, with the SQL
    ''' Server Native Client provider prefixed to the configured connection string. The FQDN is a
    ''' positional parameter, and Nothing becomes an empty string. With several matches the last row
    ''' wins; with none the result is "".
    ''' </summary>
    Public Function GetUsersNetBIOSDomain(ByVal FQDN As String) As String

        Dim NetBIOSShortname As String = ""
        Dim sqlString As String = ""

        Try

            Dim connection As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            connection.Open()

            sqlString = "SELECT * FROM [ADDomains] WHERE (FQDN = ?)"

            Dim command As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand(sqlString, connection)
            command.Parameters.AddWithValue("FQDN", If(FQDN, ""))

            Dim reader As System.Data.OleDb.OleDbDataReader = command.ExecuteReader()

            If reader.HasRows Then
                While reader.Read()
                    NetBIOSShortname = reader("ADDomainNetBIOS").ToString
                End While
            End If

            reader.Dispose()
            command.Dispose()
            connection.Dispose()

        Catch ex As Exception
            ' On a database error the page redirects to the directory error page.
            System.Web.HttpContext.Current.Response.Redirect("/error/aderror.aspx?FQDN=" & System.Web.HttpContext.Current.Server.UrlEncode(ADDomainComboBox.SelectedItem.Text) & "&netbiosname=" & System.Web.HttpContext.Current.Server.UrlEncode(ADDomainComboBox.SelectedValue) & "&LDAPQueryString=" & System.Web.HttpContext.Current.Server.UrlEncode(ADDomainLDAP.Text))
        End Try

        GetUsersNetBIOSDomain = NetBIOSShortname

    End Function


    ''' <summary>
    ''' Switching between user and group search empties the result list, since its items are of the
    ''' other kind. The view-details button is enabled only for groups, with an image to match.
    ''' </summary>
    Protected Sub SearchForRadioButton_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SearchForRadioButton.SelectedIndexChanged
        SearchResultsListBox.Items().Clear()
        If SearchForRadioButton.SelectedValue = "User" Then
            ViewDetailsButton.Enabled = False
            ViewDetailsButton.ImageUrl = "~/images/grey-view-members-16.png"
        Else
            ViewDetailsButton.Enabled = True
            ViewDetailsButton.ImageUrl = "~/images/black-view-members-16.png"
        End If
    End Sub


    Private Function IsActive(ByVal de As DirectoryEntry) As Boolean
        ' Returns true if the account is active
        If de.NativeGuid Is Nothing Then
            Return False
        End If
        ' Bit 2 of userAccountControl is the account-disabled flag. So 512 (a normal account)
        ' gives 512 And 2 = 0 and returns True, while 514 gives 2 and returns False; an entry
        ' whose NativeGuid is Nothing returns False before this point.
        Dim val As Integer = CInt(de.Properties("userAccountControl").Value)
        Return Not Convert.ToBoolean(val And 2)
    End Function

    ''' <summary>
    ''' Changing domains reloads the session credentials from that domain's privileged account. It
    ''' also shows the domain's stored LDAP path in the filter box, which the next search uses as
    ''' its root.
    ''' </summary>
    Protected Sub ADDomainComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles ADDomainComboBox.SelectedIndexChanged
        QueryPrivilegedAccountCredentials(ADDomainComboBox.SelectedItem.Attributes("PAReadID"))
        ADDomainLDAP.Text = ADDomainComboBox.SelectedItem.Attributes("ADDomainLDAP")
    End Sub


End Class
