-- Stand-in for a real installation's data: the directory stand-in's domain (default) and one that
-- can't be reached from here, their privileged accounts, a finite licence count, users already
-- there, a security administrator (secadmin) and a signed-in user who isn't one (viewer).
INSERT INTO [PrivilegedAccounts] VALUES (1, 'cn=svc-import,dc=localhost', 'Import-2026');
INSERT INTO [PrivilegedAccounts] VALUES (2, 'cn=svc-branch,dc=branch,dc=example', 'Branch-2026');
INSERT INTO [ADDomains] VALUES ('localhost', 'CORP', 1, '', 1, 'True', 'True');
INSERT INTO [ADDomains] VALUES ('branch.example', 'BRANCH', 2, 'localhost:636/dc=branch,dc=example', 2, 'False', 'False');
INSERT INTO [Licenses] VALUES (6);
INSERT INTO [Users] VALUES ('corp\secadmin', 'Sam', 'Admin', 'secadmin@localhost', 'True', 'IT', 'Sydney', 1);
INSERT INTO [Users] VALUES ('corp\viewer', 'Vera', 'Viewer', 'viewer@localhost', 'True', 'IT', 'Sydney', 1);
INSERT INTO [Users] VALUES ('branch\lwong', 'Lee', 'Wong', 'lee.wong@branch.example', 'True', '', '', 2);
INSERT INTO [SecurityAdministrators] VALUES ('secadmin', 'PS User Accounts');
INSERT INTO [SecurityAdministrators] VALUES ('viewer', 'PS Reports');
