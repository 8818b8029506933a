CREATE TABLE [ADDomains] (FQDN TEXT, ADDomainNetBIOS TEXT, PAReadID INTEGER, ADDomainLDAP TEXT, SiteID INTEGER, LDAP TEXT, DefaultDomain TEXT);
CREATE TABLE [PrivilegedAccounts] (PrivilegedAccountID INTEGER, UserName TEXT, Password TEXT);
CREATE TABLE [SecurityAdministrators] (UserID TEXT, Role TEXT);
CREATE TABLE [Licenses] (UserLicenses INTEGER);
CREATE TABLE [Users] (UserID TEXT, FirstName TEXT, Surname TEXT, EmailAddress TEXT, Enabled TEXT, Department TEXT, Office TEXT, SiteID INTEGER);
