''' <summary>
''' Distribution list membership, run on the hosted test page: the jobs queued for the Exchange
''' server, their action codes and texts, the audit rows and the message on the master page.
''' </summary>
Public Class MembershipTests
    ''' <summary>
    ''' Drives the membership page through PageHost.Render with a job name, a list id and the chosen
    ''' item values, then reads back the ExchangeGroupJobs and AuditLog rows from TestDb. The tests
    ''' check the action code each member type gets, the job texts, the audit outcome and the
    ''' message shown on the page. The constructor empties both tables before every test, so each
    ''' test counts only the jobs and audit rows its own calls produced. Jobs flattens each queued
    ''' row into one string so whole job sets can be compared at once.
    ''' </summary>
    Public Sub New()
        TestDb.Execute("DELETE FROM ExchangeGroupJobs; DELETE FROM AuditLog")
    End Sub

    Private Shared Function Run(ByVal Job As String, ByVal List As String, ByVal ParamArray Items() As String) As String
        ' The items are joined with commas and then escaped as one query value, so arrow
        ' separators and pipes inside an item reach the page unchanged. An empty ParamArray sends
        ' "items=" with nothing after it, which the no-selection test relies on.
        Return PageHost.Render("job=" & Job & "&list=" & List & "&items=" & Uri.EscapeDataString(String.Join(",", Items)))
    End Function

    Private Shared Function Jobs() As String()
        ' Ordering by ActionType gives a fixed order to compare against whatever the input order
        ' was. Each row becomes its seven column values joined by " | ", the same form as the
        ' expected strings.
        Return TestDb.Query("SELECT ActionType, JobText, AccountId, Comments, AccountType, ActionArgument, StatusId FROM ExchangeGroupJobs ORDER BY ActionType").Rows.Cast(Of DataRow).Select(Function(r) String.Join(" | ", r.ItemArray)).ToArray()
    End Function

    <Fact>
    Public Sub AddDLMembers_QueuesEachMemberTypeWithItsCode()
        ' The list's own id 40 is among the items, yet only four jobs come out, so a list is never
        ' queued into itself. The pipe-form contact "20|contact" is still accepted.
        Dim Page As String = Run("AddDL", "40", "2↝mailbox↝LDAP", "20|contact", "30↝mailuser↝LDAP", "41↝distlist↝LDAP", "40↝distlist↝LDAP")
        Assert.Contains("[result=True]", Page)
        Assert.Contains("Distribution list members updated successfully.", Page)
        ' The add codes by member type are 7 for a mailbox, 14 for a contact, 15 for a
        ' distribution list and 80 for a mail user. StatusId 0 marks each job as not yet
        ' processed.
        Assert.Equal({
            "7 | Add MailBox Bob Jones [bob@acme.test] in Distribution list staff@acme.test. | 2 | 40 | 2 | Bob Jones [bob@acme.test]×staff@acme.test | 0",
            "14 | Add Mail Contact Carl Contact [carl@partner.test] in Distribution list staff@acme.test. | 20 | 40 | 2 | Carl Contact [carl@partner.test]×staff@acme.test | 0",
            "15 | Add Distribution List Admins [admins@acme.test] in Distribution list staff@acme.test. | 41 | 40 | 2 | Admins [admins@acme.test]×staff@acme.test | 0",
            "80 | Add Mail User Mia User [mia@ext.test] in Distribution list staff@acme.test. | 30 | 40 | 2 | Mia User [mia@ext.test]×staff@acme.test | 0"}, Jobs())
        Dim Audit As DataTable = TestDb.Query("SELECT LogMessage, LogStatus, AuditAccount FROM AuditLog")
        Assert.Equal(4, Audit.Rows.Count)
        ' Every audit row carries status 1 together with the account that rendered the page.
        Assert.All(Audit.Rows.Cast(Of DataRow), Sub(r) Assert.Equal("1 tester", r("LogStatus") & " " & r("AuditAccount")))
        Assert.Equal("Exchange Distribution List member has been added successfully. Parameters: Member=2↝mailbox↝LDAP", Audit.Rows(0)("LogMessage"))
    End Sub

    <Fact>
    Public Sub AddDLMembers_WithNothingSelectedQueuesNothing()
        Assert.Contains("Please select at least one item.", Run("AddDL", "40"))
        Assert.Contains("Please select at least one item.", Run("AddDLPicker", "40"))
        Assert.Empty(Jobs())
    End Sub

    <Fact>
    Public Sub AddDLMembers_RoomListTakesRoomMailboxesOnly()
        ' Room list 43 keeps only mailbox 4 out of five offered items. The other mailbox, the
        ' contact, the mail user and the group are dropped without an error.
        Assert.Contains("[result=True]", Run("AddDLPicker", "43", "4↝mailbox↝LDAP", "2↝mailbox↝LDAP", "20↝contact↝LDAP", "30↝mailuser↝LDAP", "41↝distlist↝LDAP"))
        Assert.Equal({"7 | Add MailBox Room Orion [orion@acme.test] in Distribution list rooms@acme.test. | 4 | 43 | 2 | Room Orion [orion@acme.test]×rooms@acme.test | 0"}, Jobs())
        ' On list 40 the picker skips the list itself and adds only the mailbox, so one more job
        ' brings the total to two.
        Run("AddDLPicker", "40", "40|distlist", "3|mailbox")
        Assert.Equal(2, Jobs().Length)
    End Sub

    <Fact>
    Public Sub AddDLMembers_MalformedValueStopsAndAuditsTheError()
        ' The item "99" has no separators, so splitting it overruns the array. The job already
        ' queued for the first item stays, and one audit row with status 2 records the error, so
        ' processing stops at the bad item without undoing earlier ones.
        Dim Page As String = Run("AddDL", "40", "2↝mailbox↝LDAP", "99")
        Assert.Contains("[result=False]", Page)
        Assert.Contains("Error : Index was outside the bounds of the array.", Page)
        Assert.Single(Jobs())
        Assert.Equal(1, TestDb.Query("SELECT * FROM AuditLog WHERE LogStatus = 2").Rows.Count)
    End Sub

    <Fact>
    Public Sub RemoveDLMembers_QueuesRemovalCodes()
        Assert.Contains("[result=True]", Run("RemoveDL", "40", "2↝mailbox↝LDAP", "20↝contact↝LDAP", "30↝mailuser↝LDAP", "41↝distlist↝LDAP", "40↝distlist↝LDAP"))
        ' Removal uses its own set of codes, different from the add codes. After sorting, the
        ' mailbox removal (21) comes first.
        Assert.Equal({"21", "58", "59", "81"}, Jobs().Select(Function(j) j.Split(" "c)(0)))
        Assert.StartsWith("21 | Remove MailBox Bob Jones [bob@acme.test] in Distribution list staff@acme.test.", Jobs()(0))
        Assert.Equal(4, TestDb.Query("SELECT * FROM AuditLog WHERE LogMessage LIKE '%removed successfully%'").Rows.Count)
        ' Removing a plain mailbox or contact from room list 43 queues nothing, so the job count
        ' stays at four.
        Run("RemoveDL", "43", "2↝mailbox↝LDAP", "20↝contact↝LDAP")
        Assert.Equal(4, Jobs().Length)
    End Sub
End Class
