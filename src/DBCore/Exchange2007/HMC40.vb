Imports System.Data.SqlClient

Namespace Global.RendaVik.MachPanel.DBCore.Exchange2007
    ''' <summary>
    ''' Single-row lookups by id and the permission export queries. Its Friend SQL fragments are
    ''' also concatenated into Standalone's queries.
    ''' </summary>
    Public Class HMC40
        Public Shared Function GetDListPrimaryEmail(ByVal DistListId As String) As String
            Return CStr(General.GetScalar(Nothing, "SELECT EmailAddress FROM DistributionLists WHERE DistListID = @DistListID", "@DistListID", DistListId))
        End Function

        Public Shared Function GetMBDetail(ByVal MailboxId As String) As SqlDataReader
            ' The caller must read and close the returned reader; the same applies to every
            ' reader-returning method here.
            Return General.GetReader("SELECT * FROM Mailboxes WHERE MailboxID = @MailboxID", "@MailboxID", MailboxId)
        End Function

        Public Shared Function GetPrimaryEmailByMBID(ByVal MailboxId As String) As String
            Return CStr(General.GetScalar(Nothing, "SELECT EmailAddress FROM Mailboxes WHERE MailboxID = @MailboxID", "@MailboxID", MailboxId))
        End Function

        Public Shared Function GetMailContact(ByVal MailContactId As String) As SqlDataReader
            Return General.GetReader("SELECT * FROM MailContacts WHERE MailContactID = @MailContactID", "@MailContactID", MailContactId)
        End Function

        Public Shared Function GetDistributionList(ByVal DistListId As String) As SqlDataReader
            Return General.GetReader("SELECT * FROM DistributionLists WHERE DistListID = @DistListID", "@DistListID", DistListId)
        End Function

        ''' <summary>The contacts of the hosted organization; empty filters match all, IsMailContact "-1" takes both kinds.</summary>
        Friend Const MailContactsSql As String = "SELECT * FROM MailContacts WHERE HostedOrgId = @HostedOrgId AND (@Name = '' OR MailContactDisplayName LIKE CONCAT('%', @Name, '%')) AND (@Email = '' OR PrimarySMTPEmail LIKE CONCAT('%', @Email, '%') OR ExternalEmailAddress LIKE CONCAT('%', @Email, '%')) AND (@SIPAddress = '' OR SIPAddress LIKE CONCAT('%', @SIPAddress, '%')) AND (@PhoneNumber = '' OR PhoneNumber LIKE CONCAT('%', @PhoneNumber, '%')) AND (@IsMailContact = '-1' OR IsMailContact = @IsMailContact) ORDER BY MailContactDisplayName"

        ''' <summary>Fills TableName of the data set with the contacts; "No records found." when none.</summary>
        Public Shared Function GetMailContacts(ByVal Ds As DataSet, ByVal HostedOrgId As String, ByVal ContactName As String, ByVal PrimarySMTPEmail As String, ByVal TableName As String, ByVal SIPAddress As String, ByVal PhoneNumber As String, ByVal IsMailContact As String) As DataSet
            Dim Dt As DataTable = General.GetRecords(Nothing, MailContactsSql, "@HostedOrgId", HostedOrgId, "@Name", ContactName, "@Email", PrimarySMTPEmail, "@SIPAddress", SIPAddress, "@PhoneNumber", PhoneNumber, "@IsMailContact", IsMailContact)
            ' The table is renamed before being added. DataSet.Tables.Add throws if the set
            ' already holds a table of that name, so each call needs a distinct TableName.
            Dt.TableName = TableName
            Ds.Tables.Add(Dt)
            ' The same DataSet that was passed in is returned, now holding one more table.
            Return Ds
        End Function

        Public Shared Function GetSendAsPermissionsToExport(ByVal Cmd As SqlCommand, ByVal OrganizationId As String, Optional ByVal CompanyId As String = "0", Optional ByVal CustomerName As String = "", Optional ByVal OrganizationName As String = "", Optional ByVal DomainName As String = "", Optional ByVal UPN As String = "") As DataTable
            ' The four export methods differ only in the PermissionType string they pass.
            Return PermissionsToExport(Cmd, "SendAs", OrganizationId, CompanyId, CustomerName, OrganizationName, DomainName, UPN)
        End Function

        Public Shared Function GetSendOnBehalfPermissionsToExport(ByVal Cmd As SqlCommand, ByVal OrganizationId As String, Optional ByVal CompanyId As String = "0", Optional ByVal CustomerName As String = "", Optional ByVal OrganizationName As String = "", Optional ByVal DomainName As String = "", Optional ByVal UPN As String = "") As DataTable
            Return PermissionsToExport(Cmd, "SendOnBehalf", OrganizationId, CompanyId, CustomerName, OrganizationName, DomainName, UPN)
        End Function

        Public Shared Function GetFullAccessPermissionsToExport(ByVal Cmd As SqlCommand, ByVal OrganizationId As String, Optional ByVal CompanyId As String = "0", Optional ByVal CustomerName As String = "", Optional ByVal OrganizationName As String = "", Optional ByVal DomainName As String = "", Optional ByVal UPN As String = "") As DataTable
            Return PermissionsToExport(Cmd, "FullAccess", OrganizationId, CompanyId, CustomerName, OrganizationName, DomainName, UPN)
        End Function

        Public Shared Function GetCalendarPermissionsToExport(ByVal Cmd As SqlCommand, ByVal OrganizationId As String, Optional ByVal CompanyId As String = "0", Optional ByVal CustomerName As String = "", Optional ByVal OrganizationName As String = "", Optional ByVal DomainName As String = "", Optional ByVal UPN As String = "") As DataTable
            Return PermissionsToExport(Cmd, "Calendar", OrganizationId, CompanyId, CustomerName, OrganizationName, DomainName, UPN)
        End Function

        ''' <summary>
        ''' The mailbox permissions of one type with their owners. OrganizationId "0" means every
        ''' organization, CompanyId "0" every company, and empty name filters match all.
        ''' </summary>
        Private Shared Function PermissionsToExport(ByVal Cmd As SqlCommand, ByVal PermissionType As String, ByVal OrganizationId As String, ByVal CompanyId As String, ByVal CustomerName As String, ByVal OrganizationName As String, ByVal DomainName As String, ByVal UPN As String) As DataTable
            ' OwnerJoins must follow the Mailboxes alias m, because OwnerFilters and the WHERE
            ' clause use the aliases o, cu and co that it introduces. All seven parameters are
            ' passed on every call, since each filter tests its own parameter for "0" or "".
            Return General.GetRecords(Cmd,
                "SELECT CONCAT(m.MailboxDisplayName, ' - ', m.UPN) AS Mailbox, m.MailboxType, p.Member, p.MemberType, p.Permissions, " & OwnerColumns &
                " FROM MailboxPermissions p JOIN Mailboxes m ON m.MailboxID = p.MailboxID" & OwnerJoins &
                " WHERE p.PermissionType = @PermissionType AND (@OrganizationId = '0' OR o.OrganizationID = @OrganizationId)" & OwnerFilters & " ORDER BY m.MailboxDisplayName, p.Member",
                "@PermissionType", PermissionType, "@OrganizationId", OrganizationId, "@CompanyId", CompanyId, "@CustomerName", CustomerName, "@OrganizationName", OrganizationName, "@DomainName", DomainName, "@UPN", UPN)
        End Function

        ''' <summary>Owner columns, joins and filters shared by the mailbox exports (alias m for Mailboxes).</summary>
        Friend Const OwnerColumns As String = "co.CompanyName AS Company, cu.CustomerName AS Customer, o.OrganizationName AS Organization, o.CompanyId, co.OwnerName, o.CustomerId"
        ''' <summary>
        ''' Organizations is an inner join, so a mailbox without an organization row is dropped.
        ''' Customers and Companies are left joins, so organizations without either still appear
        ''' with NULL names.
        ''' </summary>
        Friend Const OwnerJoins As String = " JOIN Organizations o ON o.OrganizationID = m.OrganizationID LEFT JOIN Customers cu ON cu.CustomerId = o.CustomerId LEFT JOIN Companies co ON co.CompanyId = o.CompanyId"
        Friend Const OwnerFilters As String = " AND (@CompanyId = '0' OR o.CompanyId = @CompanyId) AND (@CustomerName = '' OR cu.CustomerName LIKE CONCAT('%', @CustomerName, '%')) AND (@OrganizationName = '' OR o.OrganizationName LIKE CONCAT('%', @OrganizationName, '%')) AND (@DomainName = '' OR m.UPN LIKE CONCAT('%@', @DomainName)) AND (@UPN = '' OR m.UPN LIKE CONCAT('%', @UPN, '%'))"
    End Class
End Namespace
