Imports RendaVik.MachPanel.DBCore
Imports RendaVik.MachPanel.DBCore.Exchange2007
Imports RendaVik.MachPanel.Utility.Constants

Namespace BusinessObjects
    ''' <summary>Processes queued Exchange group jobs against the Exchange server.</summary>
    Public Class ExchangeJobHandler
        ''' <summary>
        ''' Processes the group job now. A PST export (53) or import (63) job with no request yet
        ''' gets its request on the Exchange server and its PST job row; otherwise the request's
        ''' status is copied into the PST job row and the group job. Completed and Removed PST jobs
        ''' are left as they are.
        ''' </summary>
        Public Shared Sub ProcessJobs(ByVal JobId As String, ByVal Force As Boolean)
            ' The job row's ActionType decides everything below; only the PST export (53) and
            ' import (63) types are handled, and any other type returns without touching the job.
            Dim Job As DataRow = Standalone.GetJob(JobId).Rows(0)
            Dim JobType As Integer = Job("ActionType")
            If JobType <> 53 AndAlso JobType <> 63 Then
                Return
            End If
            Dim Kind As String = If(JobType = 53, "Export", "Import")
            ' The request name is derived from the job id alone, so every later call finds the
            ' same request on the server without the name being stored.
            Dim Name As String = Standalone.RequestName(JobId, JobType)
            Dim PSTJob As DataTable = Standalone.FindPSTJob(JobId)
            ' No PST row means the first pass for this job: create the request, record it and
            ' return; the request's status is read on later calls.
            If PSTJob.Rows.Count = 0 Then
                ' The mailbox comes from the job's AccountId, and its organization's SGMemberId
                ' picks the Exchange server that receives the request.
                Dim Mailbox As DataRow = General.GetRecords(Nothing, "SELECT m.MailboxID, m.UPN, o.SGMemberId FROM Mailboxes m JOIN Organizations o ON o.OrganizationID = m.OrganizationID WHERE m.MailboxID = @MailboxID", "@MailboxID", Job("AccountId")).Rows(0)
                Standalone.ExchangeServerOf(Mailbox("SGMemberId")).NewRequest(Kind, Name, Mailbox("UPN"), Standalone.PSTFilePath(JobId, JobType))
                ' The SGMemberId is stored on the PST row so later passes and cancellation reach
                ' the same server. Status is stored as the enum name, which is why the status
                ' checks below compare strings.
                General.Execute(Nothing, "INSERT INTO PSTJobs (JobId, MailboxId, SGMemberId, JobType, Status, StatusComments) VALUES (@JobId, @MailboxId, @SGMemberId, @JobType, @Status, '')",
                                       "@JobId", JobId, "@MailboxId", Mailbox("MailboxID"), "@SGMemberId", Mailbox("SGMemberId"), "@JobType", JobType, "@Status", MailboxPSTJobStatus.Queued.ToString)
                Standalone.UpdateJobStatus(JobId, GroupOperationStatus.Processing, "Mailbox " & Kind.ToLower & " request " & Name & " created.")
                Return
            End If
            Dim Current As String = PSTJob.Rows(0)("Status")
            ' Completed and Removed are final, so the server is not asked again once the row has
            ' reached either.
            If Current = MailboxPSTJobStatus.Completed.ToString OrElse Current = MailboxPSTJobStatus.Removed.ToString Then
                Return
            End If
            Dim ServerStatus As String = Standalone.ExchangeServerOf(PSTJob.Rows(0)("SGMemberId")).GetRequestStatus(Name)
            Dim Status As MailboxPSTJobStatus
            ' Group status defaults to Processing. Queued and any server status not listed (for
            ' example "InProgress", via Case Else) leave the group job Processing.
            Dim JobStatus As GroupOperationStatus = GroupOperationStatus.Processing
            Select Case ServerStatus
                Case "Queued" : Status = MailboxPSTJobStatus.Queued
                Case "Suspended" : Status = MailboxPSTJobStatus.Suspended : JobStatus = GroupOperationStatus.Suspended
                Case "AutoSuspended" : Status = MailboxPSTJobStatus.SuspendedSystem : JobStatus = GroupOperationStatus.Suspended
                Case "Completed" : Status = MailboxPSTJobStatus.Completed : JobStatus = GroupOperationStatus.Completed
                Case "Failed" : Status = MailboxPSTJobStatus.Failed : JobStatus = GroupOperationStatus.Failed
                Case Else : Status = MailboxPSTJobStatus.Processing
            End Select
            ' The same text goes to both rows, for example "Mailbox export request Jab12cd34 is
            ' Completed.".
            Dim Comment As String = "Mailbox " & Kind.ToLower & " request " & Name & " is " & ServerStatus & "."
            Standalone.UpdatePSTJobStatus(JobId, Status, Comment)
            Standalone.UpdateJobStatus(JobId, JobStatus, Comment)
        End Sub
    End Class
End Namespace
