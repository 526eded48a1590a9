''' <summary>The export tables; customer and reseller logins run on the hosted page with their session role.</summary>
Public Class ExportTests
    <Fact>
    Public Sub GetDataToExportMailboxPermissions_ExportsOneOrganization()
        ' "100" selects one organization. The four keys must come back in this order, one table
        ' per permission kind.
        Dim Tables As Dictionary(Of String, DataTable) = ExchangeHelper.GetDataToExportMailboxPermissions("100")
        Assert.Equal({"Send_As", "Send_On_Behalf", "Full_Access", "Calendar_Permissions"}, Tables.Keys)
        Assert.Equal("Mailbox|Mailbox Type|User or Group|Permissions|User or Group Type", Columns(Tables("Send_As")))
        Assert.Equal("Alice Smith - alice@acme.test|User Mailbox|Bob Jones|Send As|Mailbox", String.Join("|", Tables("Send_As").Rows(0).ItemArray))
        Assert.Equal("Admins|DistributionList", Tables("Full_Access").Rows(0)("User or Group") & "|" & Tables("Full_Access").Rows(0)("User or Group Type"))
        ' The calendar table puts Permissions before User or Group, unlike the other three tables.
        Assert.Equal("Mailbox|Mailbox Type|Permissions|User or Group|User or Group Type", Columns(Tables("Calendar_Permissions")))
        Assert.Empty(Tables("Calendar_Permissions").Rows)
        ' An organization with no data gives an empty dictionary, not four empty tables.
        Assert.Empty(ExchangeHelper.GetDataToExportMailboxPermissions("999"))
    End Sub

    ''' <summary>
    ''' Organization "0" asks for all organizations. The role is read from the session, so these
    ''' cases go through the hosted page, which writes each table as [name:columns:rows]. With no
    ''' role, the company and owner columns are added. Reseller drops Company, CompanyId and
    ''' OwnerName. Customer 10 keeps only Organization and sees 1 row instead of 2. Its Full_Access
    ''' table still carries CompanyId and OwnerName, unlike Send_As.
    ''' </summary>
    <Theory>
    <InlineData("", "0", "[Send_As:Mailbox|Mailbox Type|User or Group|Permissions|Company|Customer|Organization|CompanyId|OwnerName|CustomerId|User or Group Type:2]")>
    <InlineData("Reseller", "0", "[Send_As:Mailbox|Mailbox Type|User or Group|Permissions|Customer|Organization|CustomerId|User or Group Type:2]")>
    <InlineData("Customer", "10", "[Send_As:Mailbox|Mailbox Type|User or Group|Permissions|Organization|User or Group Type:1]")>
    <InlineData("Customer", "10", "[Full_Access:Mailbox|Mailbox Type|User or Group|Permissions|Organization|CompanyId|OwnerName|User or Group Type:1]")>
    Public Sub GetDataToExportMailboxPermissions_AllOrganizationsByRole(ByVal Role As String, ByVal Customer As String, ByVal Expected As String)
        Assert.Contains(Expected, PageHost.Render("job=ExportPermissions&org=0&role=" & Role & "&customer=" & Customer))
    End Sub

    <Fact>
    Public Sub GetDataToExportMailboxForwarding_ExportsOneHosting()
        ' Hosting "7" has four mailboxes. Flags come out as Yes or No, and a mailbox without
        ' forwarding has an empty Forward To.
        Dim Table As DataTable = ExchangeHelper.GetDataToExportMailboxForwarding("7")
        Assert.Equal("Mailbox|Mailbox Type|Forwarding Enabled|Forward To|Deliver and Forward", Columns(Table))
        Assert.Equal("Alice Smith - alice@acme.test|User Mailbox|Yes|bob@acme.test|Yes", String.Join("|", Table.Rows(0).ItemArray))
        Assert.Equal("Bob Jones - bob@acme.test|User Mailbox|No||No", String.Join("|", Table.Rows(1).ItemArray))
        Assert.Equal(4, Table.Rows.Count)
    End Sub

    ''' <summary>
    ''' Hosting "0" adds the owner and organization columns, depending on role: Company and Customer
    ''' only with no role, and Customer dropped for a customer login, which sees 1 row. A specific
    ''' hosting gives just the five base columns whatever the role.
    ''' </summary>
    <Theory>
    <InlineData("", "0", "0", "[Mailbox|Mailbox Type|Forwarding Enabled|Forward To|Deliver and Forward|Company|Customer|Company Id|Owner Name|Customer Id|Organization:5]")>
    <InlineData("Reseller", "0", "0", "[Mailbox|Mailbox Type|Forwarding Enabled|Forward To|Deliver and Forward|Customer|Company Id|Owner Name|Customer Id|Organization:5]")>
    <InlineData("Customer", "0", "11", "[Mailbox|Mailbox Type|Forwarding Enabled|Forward To|Deliver and Forward|Company Id|Owner Name|Customer Id|Organization:1]")>
    <InlineData("Reseller", "7", "0", "[Mailbox|Mailbox Type|Forwarding Enabled|Forward To|Deliver and Forward:4]")>
    Public Sub GetDataToExportMailboxForwarding_ColumnsByRoleAndHosting(ByVal Role As String, ByVal Hosting As String, ByVal Customer As String, ByVal Expected As String)
        Assert.Contains(Expected, PageHost.Render("job=ExportForwarding&hosting=" & Hosting & "&role=" & Role & "&customer=" & Customer))
    End Sub

    <Fact>
    Public Sub GetDataToExportMailContacts_ExportsReadableColumns()
        ' Both calls differ only in the third argument. "500" yields rows and "999" none. The
        ' country id also appears resolved to its name, and the disabled flag appears as Yes or
        ' No.
        Dim Table As DataTable = ExchangeHelper.GetDataToExportMailContacts("7", "1", "500", "", "", "MailContacts", "", "", "-1")
        Assert.Equal("SIPAddress|CountryId|HideFromAddressLists|Country|DisplayName|InternalEmail|ExternalEmail|PhoneNumber|Disabled", Columns(Table))
        Assert.Equal("sip:carl@acme.test|1|False|Germany|Carl Contact|carl@acme.test|carl@partner.test|555-1|No", String.Join("|", Table.Rows(0).ItemArray))
        Assert.Equal("France|Yes", Table.Rows(1)("Country") & "|" & Table.Rows(1)("Disabled"))
        Assert.Empty(ExchangeHelper.GetDataToExportMailContacts("7", "1", "999", "", "", "MailContacts", "", "", "-1").Rows)
    End Sub

    <Fact>
    Public Sub GetDataToExportDistributionList_ParsesMembersAndManagers()
        ' Row 0 is Admins and row 1 is All Staff. The member, manager and alias lists appear
        ' joined by ";", and a plain distribution list has an empty Type. Group 999 gives no rows.
        Dim Table As DataTable = ExchangeHelper.GetDataToExportDistributionList(100)
        Assert.Equal("DisplayName|Type|PrimaryEmail|MemberEmails|ManagerEmails|EmailAliases|Requireallsendersareauthenticated", Columns(Table))
        Assert.Equal("All Staff||staff@acme.test|alice@acme.test;bob@acme.test|alice@acme.test;bob@acme.test|team@acme.test;all@acme.test|True", String.Join("|", Table.Rows(1).ItemArray))
        Assert.Equal("Admins|SecurityGroup|admins@acme.test||", String.Join("|", Table.Rows(0).ItemArray.Take(5)))
        Assert.Equal("DynamicDL,Old List,RoomList", Table.Rows(2)("Type") & "," & Table.Rows(3)("DisplayName") & "," & Table.Rows(4)("Type"))
        Assert.Empty(ExchangeHelper.GetDataToExportDistributionList(999).Rows)
    End Sub
End Class
