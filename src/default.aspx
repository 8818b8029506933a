<%@ Page Language="C#" %>
<!DOCTYPE html>
<html>
<head><title>Users</title></head>
<body>
<form id="form1" runat="server">
<h1>Users</h1>
<asp:SqlDataSource ID="UsersDataSource" runat="server" ConnectionString="<%$ ConnectionStrings:PasswordstateConnectionString %>" ProviderName="<%$ ConnectionStrings:PasswordstateConnectionString.ProviderName %>" SelectCommand="SELECT UserID, FirstName, Surname, EmailAddress, Enabled, Department, Office, SiteID FROM [Users] ORDER BY UserID" />
<asp:GridView ID="UsersGridView" runat="server" DataSourceID="UsersDataSource" />
<p><a href="importad.aspx">Import users from Active Directory</a></p>
</form>
</body>
</html>
