-- The panel's tables that the helper library reads and writes, in their plainest form.
-- Written for both SQL Server and SQLite: plain types, no IDENTITY (ids come from the caller).

CREATE TABLE Companies (CompanyId INT PRIMARY KEY, CompanyName NVARCHAR(200), OwnerName NVARCHAR(200));
CREATE TABLE Customers (CustomerId INT PRIMARY KEY, CompanyId INT, CustomerName NVARCHAR(200));
CREATE TABLE Countries (CountryId INT PRIMARY KEY, CountryName NVARCHAR(100));

-- An Exchange organization; HostedOrgId is the hosted organization that contacts are keyed by.
CREATE TABLE Organizations (OrganizationID INT PRIMARY KEY, HostedOrgId INT, ExchHostingId INT,
    CompanyId INT, CustomerId INT, OrganizationName NVARCHAR(200), SGMemberId INT);

CREATE TABLE Mailboxes (MailboxID INT PRIMARY KEY, OrganizationID INT, MailboxDisplayName NVARCHAR(200),
    EmailAddress NVARCHAR(200), UPN NVARCHAR(200), UserLDAPUrl NVARCHAR(400), MailboxType NVARCHAR(50),
    ADUserId INT, AlternateEmail NVARCHAR(200), ForwardingEnabled INT DEFAULT 0,
    ForwardTo NVARCHAR(200), DeliverAndForward INT DEFAULT 0);

CREATE TABLE MailContacts (MailContactID INT PRIMARY KEY, HostedOrgId INT, MailContactDisplayName NVARCHAR(200),
    ExternalEmailAddress NVARCHAR(200), PrimarySMTPEmail NVARCHAR(200), ContactLDAPUrl NVARCHAR(400),
    Disabled BIT DEFAULT 0, PhoneNumber NVARCHAR(50), SIPAddress NVARCHAR(200), CountryId INT,
    HideFromOtherALs BIT DEFAULT 0, ADUserId INT, PendingAction INT DEFAULT 0, IsMailContact BIT DEFAULT 1,
    IsSyncWithBackend BIT DEFAULT 1, SetExternalAsPrimary BIT DEFAULT 0);

CREATE TABLE MailUsers (MailUserId INT PRIMARY KEY, OrganizationID INT, DisplayName NVARCHAR(200),
    ExternalEmailAddress NVARCHAR(200), UPN NVARCHAR(200), UserLDAPUrl NVARCHAR(400), Status INT DEFAULT 1);

-- GroupMembers and ManagerUPN hold comma-separated "name×email" entries.
CREATE TABLE DistributionLists (DistListID INT PRIMARY KEY, OrganizationID INT, DistListName NVARCHAR(200),
    EmailAddress NVARCHAR(200), EmailAddresses NVARCHAR(1000), LDAPGroup NVARCHAR(400),
    DistributionListType INT DEFAULT 0, Disabled BIT DEFAULT 0, RequireSenderAuthentication BIT DEFAULT 0,
    ManagerUPN NVARCHAR(1000), GroupMembers NVARCHAR(4000));

-- PermissionType: SendAs, SendOnBehalf, FullAccess or Calendar.
CREATE TABLE MailboxPermissions (MailboxID INT, PermissionType NVARCHAR(20), Member NVARCHAR(200),
    MemberType INT, Permissions NVARCHAR(200));

-- Queued Exchange jobs; StatusId is a GroupOperationStatus.
CREATE TABLE ExchangeGroupJobs (JobId NVARCHAR(40) PRIMARY KEY, JobText NVARCHAR(1000), CompanyId INT,
    CustomerId INT, ExchHostingId INT, OrganizationID INT, AccountId NVARCHAR(40), ActionType INT,
    JobDate DATETIME, ActionBy NVARCHAR(100), Comments NVARCHAR(1000), AccountType INT,
    ActionArgument NVARCHAR(1000), StatusId INT DEFAULT 0, LastLogEntry NVARCHAR(1000) DEFAULT '',
    ActionData NVARCHAR(100) DEFAULT 'Normal');

CREATE TABLE AuditLog (LogDate DATETIME, ModuleId INT, ActionId INT, LogMessage NVARCHAR(2000),
    LogDetailedMessage NVARCHAR(4000), LogStatus INT, AuditAccount NVARCHAR(100));

-- A PST export (53) or import (63) request on the Exchange server; Status is a MailboxPSTJobStatus name.
CREATE TABLE PSTJobs (JobId NVARCHAR(40) PRIMARY KEY, MailboxId INT, SGMemberId INT, JobType INT,
    Status NVARCHAR(20), StatusComments NVARCHAR(1000));

-- UsageType 1 export, 2 import.
CREATE TABLE PSTQuotaUsage (AccountId NVARCHAR(40), UsageType INT, UsedBytes BIGINT);

CREATE TABLE ExchangeServerGroupMembers (SGMemberId INT PRIMARY KEY, ServerAlias NVARCHAR(100),
    CASExternalFQDN NVARCHAR(200), ProviderId INT);

-- Per AD domain: the RPC virtual directory's server and FQDN, and the CAS array ('' when none).
CREATE TABLE ADDomains (ADDomainId INT PRIMARY KEY, SGMemberId INT, RPCServerName NVARCHAR(100),
    RPCFQDN NVARCHAR(200), CASArrayFQDN NVARCHAR(200) DEFAULT '');

-- Quota of a hosting for a resource; -1 is unlimited.
CREATE TABLE HostingResources (ExchHostingId INT, ResourceInternalId INT, Quota INT, AddonQuota INT DEFAULT 0);

CREATE TABLE ResellerAllocations (CompanyId INT, ResourceInternalId INT, PackageTypeId INT, ProviderId INT,
    TotalQuota INT);

CREATE TABLE Packages (PackageId INT, CategoryId INT, DisplayIndex INT DEFAULT 0);
