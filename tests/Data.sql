-- Test data: two organizations of two customers, with mailboxes, contacts, mail users, lists,
-- permissions, quotas, allocations and packages. Loaded after db/Schema.sql by tests/run.
INSERT INTO Companies VALUES (1, 'Contoso Hosting', 'Olivia Owner');
INSERT INTO Companies VALUES (2, 'Fabrikam Reseller', 'Rita Reseller');
INSERT INTO Customers VALUES (10, 1, 'Acme Ltd');
INSERT INTO Customers VALUES (11, 2, 'Globex Inc');
INSERT INTO Countries VALUES (1, 'Germany');
INSERT INTO Countries VALUES (2, 'France');
INSERT INTO Organizations VALUES (100, 500, 7, 1, 10, 'Acme', 1);
INSERT INTO Organizations VALUES (101, 501, 8, 2, 11, 'Globex', 1);
INSERT INTO ExchangeServerGroupMembers VALUES (1, 'EXSRV1', 'mail.example.test', 1);
INSERT INTO ADDomains VALUES (1, 1, 'rpcsrv1', 'rpc.example.test', 'casarray.example.test');
INSERT INTO ADDomains VALUES (2, 1, 'rpcsrv2', 'rpc2.example.test', '');

INSERT INTO Mailboxes VALUES (1, 100, 'Alice Smith', 'alice@acme.test', 'alice@acme.test', 'LDAP://CN=Alice Smith,OU=Acme,DC=example,DC=test', 'User Mailbox', 1001, 'alice@home.test', 1, 'bob@acme.test', 1);
INSERT INTO Mailboxes VALUES (2, 100, 'Bob Jones', 'bob@acme.test', 'bob@acme.test', 'LDAP://CN=Bob Jones,OU=Acme,DC=example,DC=test', 'User Mailbox', 1002, '', 0, NULL, 0);
INSERT INTO Mailboxes VALUES (3, 100, 'Shared Desk', 'desk@acme.test', 'desk@acme.test', 'LDAP://CN=Shared Desk,OU=Acme,DC=example,DC=test', 'Shared Mailbox', 1003, '', 0, NULL, 0);
INSERT INTO Mailboxes VALUES (4, 100, 'Room Orion', 'orion@acme.test', 'orion@acme.test', 'LDAP://CN=Room Orion,OU=Acme,DC=example,DC=test', 'Room Mailbox', 1004, '', 0, NULL, 0);
INSERT INTO Mailboxes VALUES (5, 101, 'Gina Globex', 'gina@globex.test', 'gina@globex.test', 'LDAP://CN=Gina Globex,OU=Globex,DC=example,DC=test', 'User Mailbox', 1005, '', 1, 'gina@else.test', 0);

INSERT INTO MailContacts VALUES (20, 500, 'Carl Contact', 'carl@partner.test', 'carl@acme.test', 'LDAP://CN=Carl Contact,OU=Acme,DC=example,DC=test', 0, '555-1', 'sip:carl@acme.test', 1, 0, 2001, 0, 1, 1, 0);
INSERT INTO MailContacts VALUES (21, 500, 'Dora Disabled', 'dora@partner.test', 'dora@acme.test', 'LDAP://CN=Dora Disabled,OU=Acme,DC=example,DC=test', 1, '555-2', '', 2, 1, 2002, 0, 1, 1, 0);

INSERT INTO MailUsers VALUES (30, 100, 'Mia User', 'mia@ext.test', 'mia@acme.test', 'LDAP://CN=Mia User,OU=Acme,DC=example,DC=test', 1);
INSERT INTO MailUsers VALUES (31, 100, 'Ian Inactive', 'ian@ext.test', 'ian@acme.test', 'LDAP://CN=Ian Inactive,OU=Acme,DC=example,DC=test', 0);

INSERT INTO DistributionLists VALUES (40, 100, 'All Staff', 'staff@acme.test', 'team@acme.test,all@acme.test', 'LDAP://CN=All Staff,OU=Acme', 0, 0, 1, 'Alice Smith×alice@acme.test,Bob Jones×bob@acme.test', 'Alice Smith×alice@acme.test,Bob Jones×bob@acme.test,');
INSERT INTO DistributionLists VALUES (41, 100, 'Admins', 'admins@acme.test', '', 'LDAP://CN=Admins,OU=Acme', 2, 0, 0, NULL, NULL);
INSERT INTO DistributionLists VALUES (42, 100, 'Dynamic Sales', 'sales@acme.test', '', 'LDAP://CN=Dynamic Sales,OU=Acme', 3, 0, 0, NULL, '');
INSERT INTO DistributionLists VALUES (43, 100, 'Rooms', 'rooms@acme.test', '', 'LDAP://CN=Rooms,OU=Acme', 4, 0, 0, NULL, NULL);
INSERT INTO DistributionLists VALUES (44, 100, 'Old List', 'old@acme.test', '', 'LDAP://CN=Old List,OU=Acme', 0, 1, 0, NULL, NULL);

INSERT INTO MailboxPermissions VALUES (1, 'SendAs', 'Bob Jones', 1, 'Send As');
INSERT INTO MailboxPermissions VALUES (1, 'FullAccess', 'Admins', 2, 'Full Access');
INSERT INTO MailboxPermissions VALUES (5, 'SendAs', 'Gina Globex', 1, 'Send As');

INSERT INTO HostingResources VALUES (7, 285, 2, 0);
INSERT INTO HostingResources VALUES (7, 326, 1, 1);
INSERT INTO HostingResources VALUES (7, 282, -1, 0);

INSERT INTO ResellerAllocations VALUES (1, 500, 1, 1, -1);
INSERT INTO ResellerAllocations VALUES (1, 501, 1, 1, 0);
INSERT INTO ResellerAllocations VALUES (1, 502, 1, 1, 5);
INSERT INTO ResellerAllocations VALUES (1, 503, 1, 1, 1);

INSERT INTO Packages VALUES (1, 1, 0);
INSERT INTO Packages VALUES (2, 1, 0);
INSERT INTO Packages VALUES (3, 2, 0);
