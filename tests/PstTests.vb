Imports System.IO
Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports ExchangeStandIn

''' <summary>PST export jobs of Alice's mailbox (1) on the Exchange stand-in EXSRV1, and the Outlook package.</summary>
Public Class PstTests
    ''' <summary>
    ''' Tests PST export jobs for mailbox 1. SaveExportPST queues an ExchangeGroupJobs row with
    ''' ActionType 53, and ExchangeJobHandler.ProcessJobs turns that row into an export request on
    ''' EXSRV1 plus a PSTJobs row. ExportPST then reads that state into the form controls, and the
    ''' Suspend, Resume, Cancel and Remove calls change it. Tests move a request between states with
    ''' Server.SetRequestStatus, naming it "J" plus the job id without hyphens, and run ProcessJobs
    ''' again so the database picks up the new status. The controls are fields so that every
    ''' ShowExportForm call fills the same instances, and the constructor clears the job, PST, audit
    ''' and quota tables.
    ''' </summary>
    Private ReadOnly Server As ExchangeServer = ExchangeServer.Connect("EXSRV1")
    Private ReadOnly ResumeButton As New LinkButton, Suspend As New LinkButton, Cancel As New LinkButton, Save As New Button
    Private ReadOnly Emails As New TextBox, BadItems As New TextBox, JobField As New HiddenField
    Private ReadOnly AddForm As New HtmlGenericControl("div"), StatusForm As New HtmlGenericControl("div")
    Private ReadOnly Title As New Literal, EmailLabel As New Literal, Status As New Literal, Detail As New Literal, MailboxLabel As New Literal

    Public Sub New()
        TestDb.Execute("DELETE FROM ExchangeGroupJobs; DELETE FROM PSTJobs; DELETE FROM AuditLog; DELETE FROM PSTQuotaUsage")
    End Sub

    Private Sub ShowExportForm(Optional ByVal Bulk As Boolean = False)
        ' The controls are passed in the order ExportPST expects. Bulk switches which address goes
        ' into the emails box.
        ExchangeHelper.ExportPST("1", ResumeButton, Suspend, Emails, AddForm, StatusForm, Title, EmailLabel, JobField, Cancel, Save, Status, Detail, MailboxLabel, Bulk, BadItems)
    End Sub

    ''' <summary>Saves an export job for Alice, lets the job handler make its request, and returns its id.</summary>
    Private Shared Function NewExportJob(Optional ByVal Process As Boolean = True) As String
        ' The leading "5" becomes the bad-item limit stored in Comments. The email list is
        ' trimmed, its empty trailing entry is dropped, and "Priority" is saved as ActionData.
        ExchangeHelper.SaveExportPST("5", " a@x.test, b@x.test,", "1", "1", "10", "tester", "Alice", "auditor", "7", "Priority")
        ' ActionType 53 marks the export job, and the constructor has emptied the table, so this
        ' query finds only that job.
        Dim JobId As String = TestDb.Query("SELECT JobId FROM ExchangeGroupJobs WHERE ActionType = 53").Rows(0)(0)
        ' Passing False leaves the job unprocessed, so the Pending state can be observed.
        If Process Then BusinessObjects.ExchangeJobHandler.ProcessJobs(JobId, True)
        Return JobId
    End Function

    Private Shared Function Row(ByVal Sql As String, ByVal JobId As String) As String
        ' The query returns the first row as a " | "-joined string. For queries that do not use
        ' @JobId, the parameter is simply ignored.
        Return String.Join(" | ", TestDb.Query(Sql, "@JobId", JobId).Rows(0).ItemArray)
    End Function

    <Fact>
    Public Sub ExportPST_ShowsTheAddFormWithoutJob()
        ShowExportForm()
        ' When the mailbox has no job, the add form is shown, the status form is hidden and Save
        ' is visible.
        Assert.Equal("''|none|True", AddForm.Style("Display") & "|" & StatusForm.Style("Display") & "|" & Save.Visible)
        ' The emails box starts with the mailbox's own address, and the bad-items box starts at 0.
        Assert.Equal("Alice Smith -alice@acme.test|alice@acme.test|0", MailboxLabel.Text & "|" & Emails.Text & "|" & BadItems.Text)
        ShowExportForm(True)
        Assert.Equal("alice@home.test", Emails.Text)
    End Sub

    <Fact>
    Public Sub ExportPST_ShowsTheStatusFormWhileTheJobRuns()
        Dim JobId As String = NewExportJob(False)
        ShowExportForm()
        ' A saved but unprocessed job shows as Pending, with the emails joined without spaces and
        ' the limit 5 read back from Comments.
        Assert.Equal("none|''|Pending|a@x.test,b@x.test|5", AddForm.Style("Display") & "|" & StatusForm.Style("Display") & "|" & Status.Text & "|" & EmailLabel.Text & "|" & BadItems.Text)
        BusinessObjects.ExchangeJobHandler.ProcessJobs(JobId, True)
        ShowExportForm()
        ' Once processed, the job id goes into the hidden field and the status becomes Queued.
        ' Suspend is offered and Resume is hidden.
        Assert.Equal(JobId & "|Queued|True|False", JobField.Value & "|" & Status.Text & "|" & Suspend.Visible & "|" & ResumeButton.Visible)
        ExchangeHelper.SuspendPSTJob(JobId)
        ShowExportForm()
        Assert.Equal("Suspended|True", Status.Text & "|" & ResumeButton.Visible)
        ' After the request completes and is processed again, the page falls back to the add form.
        Server.SetRequestStatus("J" & JobId.Replace("-", ""), "Completed")
        BusinessObjects.ExchangeJobHandler.ProcessJobs(JobId, True)
        ShowExportForm()
        Assert.Equal("''|none", AddForm.Style("Display") & "|" & StatusForm.Style("Display"))
    End Sub

    <Fact>
    Public Sub SaveExportPST_StoresLimitEmailsAndActionData()
        Dim JobId As String = NewExportJob(False)
        ' Comments holds the limit and the cleaned emails joined by the arrow. StatusId stays 0
        ' until the job handler runs.
        Assert.Equal("Export PST for mailbox [Alice Smith - alice@acme.test] | 1 | 5↝a@x.test,b@x.test | Priority | 0", Row("SELECT JobText, AccountId, Comments, ActionData, StatusId FROM ExchangeGroupJobs WHERE JobId = @JobId", JobId))
        ' The audit row records status 1 under the auditing account passed to SaveExportPST, not
        ' under the requesting account.
        Assert.Equal("1 | auditor", Row("SELECT LogStatus, AuditAccount FROM AuditLog", JobId))
    End Sub

    <Fact>
    Public Sub ProcessJobs_CopiesTheRequestStatus()
        Dim JobId As String = NewExportJob()
        ' After processing, the PST row reads Queued and the job's StatusId becomes 1.
        Assert.Equal("Queued | 1", Row("SELECT p.Status, j.StatusId FROM PSTJobs p JOIN ExchangeGroupJobs j ON j.JobId = p.JobId WHERE p.JobId = @JobId", JobId))
        Server.SetRequestStatus("J" & JobId.Replace("-", ""), "Failed")
        BusinessObjects.ExchangeJobHandler.ProcessJobs(JobId, True)
        ' A failed request is copied as Failed with StatusId 3, and the reason goes into
        ' LastLogEntry.
        Assert.StartsWith("Failed | 3 | Mailbox export request J", Row("SELECT p.Status, j.StatusId, j.LastLogEntry FROM PSTJobs p JOIN ExchangeGroupJobs j ON j.JobId = p.JobId WHERE p.JobId = @JobId", JobId))
    End Sub

    <Fact>
    Public Sub SuspendAndResumePSTJob_ChangeTheRequest()
        Dim JobId As String = NewExportJob()
        ExchangeHelper.SuspendPSTJob(JobId)
        Assert.Equal("Suspended", Server.GetRequestStatus("J" & JobId.Replace("-", "")))
        ' Suspending an already suspended job throws a plain Exception that names the current
        ' status.
        Assert.Equal("Cannot suspend job, job is Suspended", Assert.Throws(Of Exception)(Sub() ExchangeHelper.SuspendPSTJob(JobId)).Message)
        ExchangeHelper.ResumePSTJob(JobId)
        ' Resuming returns both the PST row and the job to Queued and StatusId 1.
        Assert.Equal("Queued | 1", Row("SELECT p.Status, j.StatusId FROM PSTJobs p JOIN ExchangeGroupJobs j ON j.JobId = p.JobId WHERE p.JobId = @JobId", JobId))
    End Sub

    <Theory>
    <InlineData("InProgress", "Processing")>
    <InlineData("Completed", "Completed")>
    Public Sub ResumeAndSuspendPSTJob_RefuseFinishedOrRunningJobs(ByVal ServerStatus As String, ByVal JobStatus As String)
        Dim JobId As String = NewExportJob()
        Server.SetRequestStatus("J" & JobId.Replace("-", ""), ServerStatus)
        ' The server status InProgress is reported as Processing. Both resume and suspend refuse a
        ' job that is running or completed.
        Assert.Equal("Cannot resume job, job is " & JobStatus, Assert.Throws(Of Exception)(Sub() ExchangeHelper.ResumePSTJob(JobId)).Message)
        Assert.Equal("Cannot suspend job, job is " & JobStatus, Assert.Throws(Of Exception)(Sub() ExchangeHelper.SuspendPSTJob(JobId)).Message)
    End Sub

    <Fact>
    Public Sub CancelPSTJob_RemovesTheRequestAndAudits()
        Dim JobId As String = NewExportJob()
        ExchangeHelper.CancelPSTJob(JobId, "1", "auditor", "a@x.test", "a@x.test")
        ' Cancelling marks the job Removed with StatusId 5 and a fixed log entry, and deletes the
        ' export request from the server, so reading its status then throws.
        Assert.Equal("Removed | 5 | Mailbox Export PST job is cancelled", Row("SELECT p.Status, j.StatusId, j.LastLogEntry FROM PSTJobs p JOIN ExchangeGroupJobs j ON j.JobId = p.JobId WHERE p.JobId = @JobId", JobId))
        Assert.Throws(Of InvalidOperationException)(Sub() Server.GetRequestStatus("J" & JobId.Replace("-", "")))
        ' The audit message names the mailbox and passes the emails argument along as a parameter.
        Assert.Single(TestDb.Query("SELECT * FROM AuditLog WHERE LogMessage = 'Export PST job for mailbox [Alice Smith - alice@acme.test] cancelled successfully. Parameters: Emails=a@x.test'").Rows)
        Assert.Equal("Cannot resume job, job is Removed", Assert.Throws(Of Exception)(Sub() ExchangeHelper.ResumePSTJob(JobId)).Message)
    End Sub

    <Fact>
    Public Sub CancelPSTJobById_CancelsAndCountsAMissingJobAsCancelled()
        Dim JobId As String = NewExportJob()
        ' This seeds a quota row for mailbox 1 so the test can show that cancelling by id clears
        ' it.
        TestDb.Execute("INSERT INTO PSTQuotaUsage VALUES ('1', 1, 100)")
        ExchangeHelper.CancelPSTJob(JobId, "auditor")
        Assert.Equal("Removed | 5", Row("SELECT p.Status, j.StatusId FROM PSTJobs p JOIN ExchangeGroupJobs j ON j.JobId = p.JobId WHERE p.JobId = @JobId", JobId))
        Assert.Empty(TestDb.Query("SELECT * FROM PSTQuotaUsage").Rows)
        ' An unknown job id still writes a success audit row, under the same action id 18 as a
        ' real cancellation.
        ExchangeHelper.CancelPSTJob("no-such-job", "auditor")
        Assert.Equal({"Export PST job for mailbox [Alice Smith - alice@acme.test] cancelled successfully.", "no-such-job related to PST Import/Export cancelled successfully."},
                     TestDb.Query("SELECT LogMessage FROM AuditLog WHERE ActionId = 18 ORDER BY LogMessage").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub RemovePSTJob_RemovesTheFileThenTheRow()
        Dim JobId As String = NewExportJob()
        Server.SetRequestStatus("J" & JobId.Replace("-", ""), "Completed")
        ' The exported file is named "J" plus the job id without hyphens and exists once the
        ' request completes.
        Dim PstFile As String = "/tmp/workflows-tests/pst/J" & JobId.Replace("-", "") & ".pst"
        Assert.True(File.Exists(PstFile))
        ' RemovePSTJob deletes the file as well as the PSTJobs row.
        ExchangeHelper.RemovePSTJob(JobId, "auditor")
        Assert.False(File.Exists(PstFile))
        Assert.Empty(TestDb.Query("SELECT * FROM PSTJobs").Rows)
    End Sub

    <Fact>
    Public Sub OutLookProfile_ZipsProfileReadmeAndRegistryFile()
        Dim Page As String = PageHost.Render("job=Outlook&mailbox=1&domain=1")
        ' The page reports the zip through a fileUrl marker and opens the download handler in a
        ' new window.
        Assert.Contains("[fileUrl=~/Cache/Temp/Setup-Alice Smith_1.zip]", Page)
        Assert.Contains("window.open('UserConfig/DownloadHandler.ashx')", Page)
        ' The working folder sits under the base path that the page prints, and the zip is written
        ' next to it with the same name plus ".zip".
        Dim Folder As String = Regex.Match(Page, "\[base=(.*?)\]").Groups(1).Value & "cache/temp/Setup-Alice Smith_1"
        Using Zip As ZipArchive = ZipFile.OpenRead(Folder & ".zip")
            Assert.Equal({"Alice Smith_1.reg", "Outlook.prf", "ReadMe.txt"}, Zip.Entries.Select(Function(e) e.Name).OrderBy(Function(n) n))
            Dim Profile As String = New StreamReader(Zip.GetEntry("Outlook.prf").Open()).ReadToEnd
            Assert.Contains("ProfileName=Alice Smith", Profile)
            Assert.Contains("HomeServer=casarray.example.test", Profile)
            Assert.Contains("RPCProxyServer=rpc.example.test", Profile)
            ' The registry file points at the Outlook.prf inside the setup folder.
            Assert.Contains("Setup-Alice Smith_1\\Outlook.prf", New StreamReader(Zip.GetEntry("Alice Smith_1.reg").Open()).ReadToEnd)
        End Using
        ' The stale file left in the working folder does not appear in the rebuilt zip, which
        ' still has exactly three entries.
        File.WriteAllText(Path.Combine(Folder, "stale.txt"), "old")
        PageHost.Render("job=Outlook&mailbox=1&domain=2")
        Using Zip As ZipArchive = ZipFile.OpenRead(Folder & ".zip")
            Assert.Equal(3, Zip.Entries.Count)
            ' Domain 2 writes a different home server into the profile.
            Assert.Contains("HomeServer=rpcsrv2", New StreamReader(Zip.GetEntry("Outlook.prf").Open()).ReadToEnd)
        End Using
        File.Delete(Folder & ".zip")
        ' A directory at the zip's path makes the zip write fail.
        Directory.CreateDirectory(Folder & ".zip")
        Page = PageHost.Render("job=Outlook&mailbox=1&domain=1")
        ' On that failure the page shows an error and no download link, and the working folder is
        ' still removed.
        Assert.Contains("class=""msg-error""", Page)
        Assert.DoesNotContain("[fileUrl=~", Page)
        Assert.False(Directory.Exists(Folder))
        ' Removing the blocking directory keeps later tests from failing on it.
        Directory.Delete(Folder & ".zip")
    End Sub
End Class
