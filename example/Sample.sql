-- Sample data for the example: one organization with three mailboxes and two lists.
INSERT INTO Organizations VALUES (200, 600, 9, 1, 20, 'Northwind', 1);
INSERT INTO Mailboxes VALUES (201, 200, 'Anna Admin', 'anna@northwind.test', 'anna@northwind.test', 'LDAP://CN=Anna Admin,OU=Northwind', 'User Mailbox', 1, '', 0, NULL, 0);
INSERT INTO Mailboxes VALUES (202, 200, 'Ben Buyer', 'ben@northwind.test', 'ben@northwind.test', 'LDAP://CN=Ben Buyer,OU=Northwind', 'User Mailbox', 2, '', 0, NULL, 0);
INSERT INTO Mailboxes VALUES (203, 200, 'Front Desk', 'desk@northwind.test', 'desk@northwind.test', 'LDAP://CN=Front Desk,OU=Northwind', 'Shared Mailbox', 3, '', 0, NULL, 0);
INSERT INTO DistributionLists VALUES (210, 200, 'Everyone', 'everyone@northwind.test', 'all@northwind.test', 'LDAP://CN=Everyone,OU=Northwind', 0, 0, 1, 'Anna Admin×anna@northwind.test', 'Anna Admin×anna@northwind.test,Ben Buyer×ben@northwind.test');
INSERT INTO DistributionLists VALUES (211, 200, 'IT Admins', 'it@northwind.test', '', 'LDAP://CN=IT Admins,OU=Northwind', 2, 0, 0, NULL, 'Anna Admin×anna@northwind.test');
