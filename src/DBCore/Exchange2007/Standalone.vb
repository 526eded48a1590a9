Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports ExchangeStandIn
Imports RendaVik.MachPanel.Utility.Constants

Namespace Global.RendaVik.MachPanel.DBCore.Exchange2007
    ''' <summary>
    ''' Database lookups, group job and PST job bookkeeping, and server lookups. PST requests go to
    ''' the Exchange server of the mailbox's server group member, and the request name is derived
    ''' from the job id throughout.
    ''' </summary>
    Public Class Standalone
#Region "Entities"
        Public Shared Function GetMBDetail(ByVal MailboxId As String) As SqlDataReader
            Return HMC40.GetMBDetail(MailboxId)
        End Function

        Public Shared Function GetAlternateEmailofADUserByMBID(ByVal MailboxId As String) As String
            ' COALESCE turns a NULL AlternateEmail into "".
            Return CStr(General.GetScalar(Nothing, "SELECT COALESCE(AlternateEmail, '') FROM Mailboxes WHERE MailboxID = @MailboxID", "@MailboxID", MailboxId))
        End Function

        ''' <summary>The organization's mailboxes; empty name and address filters match all.</summary>
        Public Shared Function GetMailboxesByOrganizationID2(ByVal OrganizationId As String, ByVal DisplayName As String, ByVal EmailAddress As String) As SqlDataReader
            Return General.GetReader("SELECT * FROM Mailboxes WHERE OrganizationID = @OrganizationID AND (@DisplayName = '' OR MailboxDisplayName LIKE CONCAT('%', @DisplayName, '%')) AND (@EmailAddress = '' OR EmailAddress LIKE CONCAT('%', @EmailAddress, '%')) ORDER BY MailboxDisplayName",
                                     "@OrganizationID", OrganizationId, "@DisplayName", DisplayName, "@EmailAddress", EmailAddress)
        End Function

        Public Shared Function GetRoomMailboxesByOrganizationId(ByVal OrganizationId As String) As SqlDataReader
            Return General.GetReader("SELECT * FROM Mailboxes WHERE OrganizationID = @OrganizationID AND MailboxType = 'Room Mailbox' ORDER BY MailboxDisplayName", "@OrganizationID", OrganizationId)
        End Function

        ''' <summary>One mail user, or with id 0 all of the organization's.</summary>
        Public Shared Function GetMailUser(ByVal OrganizationId As String, ByVal MailUserId As String) As SqlDataReader
            If MailUserId = "0" Then
                ' Id "0" means every mail user of the organization, in name order.
                Return General.GetReader("SELECT * FROM MailUsers WHERE OrganizationID = @OrganizationID ORDER BY DisplayName", "@OrganizationID", OrganizationId)
            End If
            ' The organization is part of the filter as well, so an id that belongs to another
            ' organization returns no rows.
            Return General.GetReader("SELECT * FROM MailUsers WHERE OrganizationID = @OrganizationID AND MailUserId = @MailUserId", "@OrganizationID", OrganizationId, "@MailUserId", MailUserId)
        End Function

        Public Shared Function GetMailContacts(ByVal HostedOrgId As String, ByVal ContactName As String, ByVal Email As String, ByVal SIPAddress As String, ByVal PhoneNumber As String, ByVal IsMailContact As String) As SqlDataReader
            Return General.GetReader(HMC40.MailContactsSql, "@HostedOrgId", HostedOrgId, "@Name", ContactName, "@Email", Email, "@SIPAddress", SIPAddress, "@PhoneNumber", PhoneNumber, "@IsMailContact", IsMailContact)
        End Function

        Public Shared Function GetDistributionList(ByVal DistListId As String) As SqlDataReader
            Return HMC40.GetDistributionList(DistListId)
        End Function

        ''' <summary>The organization's lists; empty name, address and type filters match all.</summary>
        Public Shared Function GetDistributionLists(ByVal OrganizationId As String, ByVal DistListName As String, ByVal EmailAddress As String, ByVal DistributionListType As String) As SqlDataReader
            Return General.GetReader("SELECT * FROM DistributionLists WHERE OrganizationID = @OrganizationID AND (@DistListName = '' OR DistListName LIKE CONCAT('%', @DistListName, '%')) AND (@EmailAddress = '' OR EmailAddress LIKE CONCAT('%', @EmailAddress, '%')) AND (@DistributionListType = '' OR DistributionListType = @DistributionListType) ORDER BY DistListName",
                                     "@OrganizationID", OrganizationId, "@DistListName", DistListName, "@EmailAddress", EmailAddress, "@DistributionListType", DistributionListType)
        End Function

        ''' <summary>The lists with their members and managers as "name×email" entries; "No records found." when none.</summary>
        Public Shared Function GetDistributionListForExport(ByVal OrganizationId As Integer) As DataTable
            ' The organization id is an Integer here, unlike the String ids used elsewhere in this
            ' class.
            Return General.GetRecords(Nothing, "SELECT DistListName, EmailAddress AS PrimaryEmailAddress, GroupMembers, ManagerUPN, EmailAddresses, DistributionListType, RequireSenderAuthentication FROM DistributionLists WHERE OrganizationID = @OrganizationID ORDER BY DistListName", "@OrganizationID", OrganizationId)
        End Function

        ''' <summary>Forwarding of every mailbox of the hosting ("0": all hostings) with its owners.</summary>
        Public Shared Function GetMailboxForwardingByExchHostingIdFromDB(ByVal ExchHostingId As String, Optional ByVal CompanyId As String = "0", Optional ByVal CustomerName As String = "", Optional ByVal OrganizationName As String = "", Optional ByVal DomainName As String = "", Optional ByVal UPN As String = "") As SqlDataReader
            ' "0" as ExchHostingId drops the hosting filter, and the owner filters behave as in
            ' HMC40's exports. ForwardTo is "" instead of NULL for mailboxes without forwarding.
            Return General.GetReader("SELECT m.MailBoxDisplayName, m.UPN, m.MailboxType, m.ForwardingEnabled, COALESCE(m.ForwardTo, '') AS ForwardTo, m.DeliverAndForward, " & HMC40.OwnerColumns &
                                     " FROM Mailboxes m" & HMC40.OwnerJoins & " WHERE (@ExchHostingId = '0' OR o.ExchHostingId = @ExchHostingId)" & HMC40.OwnerFilters & " ORDER BY m.MailboxDisplayName",
                                     "@ExchHostingId", ExchHostingId, "@CompanyId", CompanyId, "@CustomerName", CustomerName, "@OrganizationName", OrganizationName, "@DomainName", DomainName, "@UPN", UPN)
        End Function
#End Region

#Region "Group jobs"
        ''' <summary>Queues a job with each of its arguments, status pending, and returns its new id.</summary>
        Public Shared Function Insert_ExchangeGroupJobs(ByVal JobText As String, ByVal CompanyId As String, ByVal CustomerId As String, ByVal ExchHostingId As String, ByVal OrganizationId As String, ByVal AccountId As String, ByVal ActionType As Integer, ByVal JobDate As DateTime, ByVal ActionBy As String, ByVal Comments As String, ByVal AccountType As ExchangeGroupActionsAccountType, ByVal ActionArgument As String) As String
            ' The id is a dashed GUID string; RequestName later removes the dashes from it.
            Dim JobId As String = Guid.NewGuid.ToString
            ' Enums are stored as their integer values here, unlike PSTJobs.Status, which holds
            ' the enum name. A new job starts Pending, with an empty LastLogEntry and ActionData
            ' "Normal".
            General.Execute(Nothing, "INSERT INTO ExchangeGroupJobs (JobId, JobText, CompanyId, CustomerId, ExchHostingId, OrganizationID, AccountId, ActionType, JobDate, ActionBy, Comments, AccountType, ActionArgument, StatusId, LastLogEntry, ActionData) " &
                            "VALUES (@JobId, @JobText, @CompanyId, @CustomerId, @ExchHostingId, @OrganizationID, @AccountId, @ActionType, @JobDate, @ActionBy, @Comments, @AccountType, @ActionArgument, @StatusId, '', 'Normal')",
                            "@JobId", JobId, "@JobText", JobText, "@CompanyId", CompanyId, "@CustomerId", CustomerId, "@ExchHostingId", ExchHostingId, "@OrganizationID", OrganizationId, "@AccountId", AccountId,
                            "@ActionType", ActionType, "@JobDate", JobDate, "@ActionBy", ActionBy, "@Comments", Comments, "@AccountType", CInt(AccountType), "@ActionArgument", ActionArgument, "@StatusId", CInt(GroupOperationStatus.Pending))
            Return JobId
        End Function

        Public Shared Sub UpdatExchangeGroupJobActionData(ByVal Cmd As SqlCommand, ByVal JobId As String, ByVal ActionData As String)
            General.Execute(Cmd, "UPDATE ExchangeGroupJobs SET ActionData = @ActionData WHERE JobId = @JobId", "@ActionData", ActionData, "@JobId", JobId)
        End Sub

        Public Shared Function GetJob(ByVal JobId As String) As DataTable
            Return General.GetRecords(Nothing, "SELECT * FROM ExchangeGroupJobs WHERE JobId = @JobId", "@JobId", JobId)
        End Function

        Friend Shared Sub UpdateJobStatus(ByVal JobId As String, ByVal Status As GroupOperationStatus, ByVal LastLogEntry As String)
            ' LastLogEntry is replaced, not appended, so only the latest message is kept.
            General.Execute(Nothing, "UPDATE ExchangeGroupJobs SET StatusId = @StatusId, LastLogEntry = @LastLogEntry WHERE JobId = @JobId", "@StatusId", CInt(Status), "@LastLogEntry", LastLogEntry, "@JobId", JobId)
        End Sub
#End Region

#Region "PST jobs"
        Private Const PSTJobSql As String = "SELECT * FROM PSTJobs WHERE JobId = @JobId"

        Public Shared Function GetPSTJobByJobId(ByVal JobId As String) As DataTable
            Return General.GetRecords(Nothing, PSTJobSql, "@JobId", JobId)
        End Function

        ''' <summary>The job's PST job row, or no row while no request was made for it.</summary>
        Friend Shared Function FindPSTJob(ByVal JobId As String) As DataTable
            ' This uses GetTable rather than GetRecords so that a missing PST row shows as zero
            ' rows. ProcessJobs and CancelPstJob test that count to tell whether a request was
            ' made.
            Return General.GetTable(Nothing, PSTJobSql, "@JobId", JobId)
        End Function

        Friend Shared Sub UpdatePSTJobStatus(ByVal JobId As String, ByVal Status As MailboxPSTJobStatus, ByVal StatusComments As String)
            ' Status is written as the enum name, for example "Queued", which is what ProcessJobs
            ' and CancelPstJob compare against.
            General.Execute(Nothing, "UPDATE PSTJobs SET Status = @Status, StatusComments = @StatusComments WHERE JobId = @JobId", "@Status", Status.ToString, "@StatusComments", StatusComments, "@JobId", JobId)
        End Sub

        ''' <summary>Export requests are named "J" and the job id without dashes, import requests without the "J".</summary>
        Friend Shared Function RequestName(ByVal JobId As String, ByVal JobType As Integer) As String
            ' For JobId "ab12-cd34", type 53 gives "Jab12cd34" and type 63 gives "ab12cd34".
            Return If(JobType = 53, "J", "") & JobId.Replace("-", "")
        End Function

        ''' <summary>The exported file of the request, under the folder the "PSTExportFolder" setting names.</summary>
        Friend Shared Function PSTFilePath(ByVal JobId As String, ByVal JobType As Integer) As String
            ' For the export of "ab12-cd34", this is the "PSTExportFolder" setting combined with
            ' "Jab12cd34.pst".
            Return Path.Combine(ConfigurationManager.AppSettings("PSTExportFolder"), RequestName(JobId, JobType) & ".pst")
        End Function

        ''' <summary>The Exchange server of the server group member.</summary>
        Friend Shared Function ExchangeServerOf(ByVal SGMemberId As String) As ExchangeServer
            ' Each call reads the member row again, through SGMember with Load set, and calls
            ' ExchangeServer.Connect with its ServerAlias.
            Return ExchangeServer.Connect(New SGMember(SGMemberId, True).ServerAlias)
        End Function

        Public Shared Sub ResumeMailboxExportRequest(ByVal SGMemberId As String, ByVal JobId As String, ByVal UPN As String)
            ' The request name is rebuilt from the job id and the fixed type, so the UPN argument
            ' does not affect which request is resumed or suspended.
            ExchangeServerOf(SGMemberId).ResumeRequest(RequestName(JobId, 53))
        End Sub

        Public Shared Sub ResumeMailboxImportRequest(ByVal SGMemberId As String, ByVal JobId As String, ByVal UPN As String)
            ExchangeServerOf(SGMemberId).ResumeRequest(RequestName(JobId, 63))
        End Sub

        Public Shared Sub SuspendMailboxExportRequest(ByVal SGMemberId As String, ByVal JobId As String, ByVal UPN As String)
            ExchangeServerOf(SGMemberId).SuspendRequest(RequestName(JobId, 53))
        End Sub

        Public Shared Sub SuspendMailboxImportRequest(ByVal SGMemberId As String, ByVal JobId As String, ByVal UPN As String)
            ExchangeServerOf(SGMemberId).SuspendRequest(RequestName(JobId, 63))
        End Sub

        Public Shared Sub CancelMailboxPstExportJob(ByVal JobId As String, ByVal UPN As String, ByVal AuditAccount As String, ByVal Comment As String, ByVal MarkJobCancelled As Boolean)
            CancelPstJob(JobId, 53, Comment, MarkJobCancelled)
        End Sub

        Public Shared Sub CancelMailboxPstImportJob(ByVal JobId As String, ByVal UPN As String, ByVal AuditAccount As String, ByVal Comment As String, ByVal MarkJobCancelled As Boolean)
            CancelPstJob(JobId, 63, Comment, MarkJobCancelled)
        End Sub

        ''' <summary>Removes the request from the Exchange server, if one was made, and marks the jobs cancelled.</summary>
        Private Shared Sub CancelPstJob(ByVal JobId As String, ByVal JobType As Integer, ByVal Comment As String, ByVal MarkJobCancelled As Boolean)
            ' With no PST row, no request exists, so nothing is sent to the server.
            Dim PSTJob As DataTable = FindPSTJob(JobId)
            If PSTJob.Rows.Count > 0 Then
                ' A request that is already Removed is not removed again, so a repeated cancel
                ' only rewrites the comment.
                If PSTJob.Rows(0)("Status") <> MailboxPSTJobStatus.Removed.ToString Then
                    ' The server removal runs before the status update, so if RemoveRequest
                    ' throws, the PST row keeps its previous status.
                    ExchangeServerOf(PSTJob.Rows(0)("SGMemberId")).RemoveRequest(RequestName(JobId, JobType))
                End If
                UpdatePSTJobStatus(JobId, MailboxPSTJobStatus.Removed, Comment)
            End If
            ' The group job is marked Cancelled whenever asked, even when no PST row existed.
            If MarkJobCancelled Then
                UpdateJobStatus(JobId, GroupOperationStatus.Cancelled, Comment)
            End If
        End Sub

        Public Shared Sub Delete_PSTQuotaUsageRecord(ByVal AccountId As String, ByVal UsageType As Integer)
            ' Every usage row of that account and usage type is deleted, not just one.
            General.Execute(Nothing, "DELETE FROM PSTQuotaUsage WHERE AccountId = @AccountId AND UsageType = @UsageType", "@AccountId", AccountId, "@UsageType", UsageType)
        End Sub

        ''' <summary>Deletes the job's exported file when it is there.</summary>
        Public Shared Sub RemovePSTFile(ByVal JobId As String, ByVal AuditAccount As String, ByVal Comment As String, ByVal MarkJobCancelled As Boolean)
            ' The path is the one PSTFilePath gives for type 53, so it names the export request's
            ' file.
            Dim FilePath As String = PSTFilePath(JobId, 53)
            If File.Exists(FilePath) Then
                File.Delete(FilePath)
            End If
        End Sub

        Public Shared Sub RemovePSTJobById(ByVal JobId As String)
            General.Execute(Nothing, "DELETE FROM PSTJobs WHERE JobId = @JobId", "@JobId", JobId)
        End Sub
#End Region

#Region "Servers"
        Private Const SGMemberSql As String = "SELECT * FROM ExchangeServerGroupMembers WHERE SGMemberId = @SGMemberId"

        Public Shared Function GetExchangeServerGroupMember(ByVal SGMemberId As String) As SqlDataReader
            Return General.GetReader(SGMemberSql, "@SGMemberId", SGMemberId)
        End Function

        ''' <summary>"server↝fqdn" of the domain's RPC virtual directory, else the member's own.</summary>
        Public Shared Function GetRPCVirtualDirectoryFQDN(ByVal Member As SGMember, ByVal ADDomainId As String) As String
            ' A domain row overrides the member, using its RPC server name and FQDN joined by the
            ' same "↝" separator, for example "EX01↝mail.example.com".
            Dim Domain As DataTable = General.GetTable(Nothing, "SELECT RPCServerName, RPCFQDN FROM ADDomains WHERE ADDomainId = @ADDomainId", "@ADDomainId", ADDomainId)
            If Domain.Rows.Count = 0 Then
                Return Member.ServerAlias & "↝" & Member.CASExternalFQDN
            End If
            Return Domain.Rows(0)("RPCServerName") & "↝" & Domain.Rows(0)("RPCFQDN")
        End Function

        ''' <summary>The domain's CAS array FQDN, "" where it has none.</summary>
        Public Shared Function GetCASArrayFQDN(ByVal Member As SGMember, ByVal ADDomainId As String) As String
            ' Only the domain row is read; COALESCE gives "" when its CASArrayFQDN is NULL.
            Return CStr(General.GetScalar(Nothing, "SELECT COALESCE(CASArrayFQDN, '') FROM ADDomains WHERE ADDomainId = @ADDomainId", "@ADDomainId", ADDomainId))
        End Function

        ''' <summary>A server group member, loaded by id.</summary>
        Public Class SGMember
            Public Property SGMemberId As String
            Public Property ServerAlias As String
            Public Property CASExternalFQDN As String
            Public Property ProviderId As String

            ''' <summary>
            ''' With Load False only SGMemberId is set and the other properties stay Nothing.
            ''' </summary>
            Public Sub New(ByVal SGMemberId As String, ByVal Load As Boolean)
                Me.SGMemberId = SGMemberId
                If Load Then
                    Dim Row As DataRow = General.GetRecords(Nothing, SGMemberSql, "@SGMemberId", SGMemberId).Rows(0)
                    ServerAlias = Row("ServerAlias")
                    ' ToString turns a NULL column into "", so CASExternalFQDN and ProviderId are
                    ' never DBNull.
                    CASExternalFQDN = Row("CASExternalFQDN").ToString
                    ProviderId = Row("ProviderId").ToString
                End If
            End Sub
        End Class
#End Region
    End Class
End Namespace
