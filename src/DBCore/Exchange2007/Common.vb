Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Compression
Imports RendaVik.MachPanel.Utility.Constants

Namespace Global.RendaVik.MachPanel.DBCore.Exchange2007
    ''' <summary>
    ''' Shared helpers for the Exchange pages: quota checks, address lookups, permission pickers and
    ''' the Outlook setup package. The package methods write into one folder, and CreateZipFile must
    ''' run after them so the zip holds Outlook.prf, ReadMe.txt and the .reg file.
    ''' </summary>
    Public Class Common
        ''' <summary>
        ''' True while the hosting's quota for the resource (-1 unlimited, add-ons counted) is above
        ''' the number of mailboxes of that kind it has: 285 user and linked, 326 shared, 282 the rest.
        ''' </summary>
        Public Shared Function AddMailboxAllowed(ByVal Cmd As SqlCommand, ByVal ExchHostingId As String, ByVal CompanyId As String, ByVal ResourceInternalId As String) As Boolean
            Dim Quota As DataTable = General.GetTable(Cmd, "SELECT Quota, AddonQuota FROM HostingResources WHERE ExchHostingId = @ExchHostingId AND ResourceInternalId = @ResourceInternalId", "@ExchHostingId", ExchHostingId, "@ResourceInternalId", ResourceInternalId)
            ' A hosting with no quota row for the resource may not add any mailbox.
            If Quota.Rows.Count = 0 Then
                Return False
            End If
            Dim Total As Integer = Quota.Rows(0)("Quota")
            Dim Addon As Integer = Quota.Rows(0)("AddonQuota")
            ' Either value signalling unlimited allows the mailbox without counting. For example
            ' Quota 10 with AddonQuota -1 returns True.
            If Total = -1 OrElse Addon <= -1 Then
                Return True
            End If
            ' The default filter counts every type other than user, linked and shared, so any
            ' resource id other than 285 and 326 counts those remaining types.
            Dim TypeFilter As String = "m.MailboxType NOT IN ('User Mailbox', 'Linked Mailbox', 'Shared Mailbox')"
            If ResourceInternalId = "285" Then
                TypeFilter = "m.MailboxType IN ('User Mailbox', 'Linked Mailbox')"
            ElseIf ResourceInternalId = "326" Then
                TypeFilter = "m.MailboxType = 'Shared Mailbox'"
            End If
            Dim Used As Integer = General.GetScalar(Cmd, "SELECT COUNT(*) FROM Mailboxes m JOIN Organizations o ON o.OrganizationID = m.OrganizationID WHERE o.ExchHostingId = @ExchHostingId AND " & TypeFilter, "@ExchHostingId", ExchHostingId)
            ' Strictly greater, so the last free slot can still be used but not exceeded. For
            ' example Quota 10, AddonQuota 2 and 11 used gives 12 > 11, so True; with 12 used,
            ' False.
            Return Total + Addon > Used
        End Function

        Public Shared Function GetHostedOrgIDByExOrgID(ByVal OrganizationId As String) As String
            Return CStr(General.GetScalar(Nothing, "SELECT HostedOrgId FROM Organizations WHERE OrganizationID = @OrganizationID", "@OrganizationID", OrganizationId))
        End Function

        ''' <summary>
        ''' "" while no mailbox, contact, mail user or group of the organization has the address,
        ''' else the display name of the one that has it.
        ''' </summary>
        Public Shared Function CheckAliasInUse(ByVal OrganizationId As String, ByVal EmailAddress As String, ByVal IsEdit As Boolean, ByVal Cmd As SqlCommand) As String
            Dim Owner As Object = General.GetScalar(Cmd,
                "SELECT MailboxDisplayName FROM Mailboxes WHERE OrganizationID = @OrganizationID AND (LOWER(EmailAddress) = @Email OR LOWER(UPN) = @Email) " &
                "UNION ALL SELECT c.MailContactDisplayName FROM MailContacts c JOIN Organizations o ON o.HostedOrgId = c.HostedOrgId WHERE o.OrganizationID = @OrganizationID AND (LOWER(c.ExternalEmailAddress) = @Email OR LOWER(c.PrimarySMTPEmail) = @Email) " &
                "UNION ALL SELECT DisplayName FROM MailUsers WHERE OrganizationID = @OrganizationID AND (LOWER(ExternalEmailAddress) = @Email OR LOWER(UPN) = @Email) " &
                "UNION ALL SELECT DistListName FROM DistributionLists WHERE OrganizationID = @OrganizationID AND LOWER(EmailAddress) = @Email",
                "@OrganizationID", OrganizationId, "@Email", EmailAddress.Trim.ToLower)
            ' No matching row gives "". If several entities share the address, only one name is
            ' returned.
            Return If(Owner Is Nothing, "", CStr(Owner))
        End Function

        ''' <summary>Every mailbox, contact, mail user and group; "No records found." when none.</summary>
        Public Shared Function GetAllUPNAndLDAPOfEntitiesInOrg(ByVal Cmd As SqlCommand, ByVal OrganizationId As String) As DataTable
            ' Every branch produces the same five columns, so the type tag in EntityType is what
            ' tells mailbox, contact, mail user and group rows apart.
            Return General.GetRecords(Cmd,
                "SELECT 'mailbox' AS EntityType, MailboxID AS EntityId, MailboxDisplayName AS DisplayName, UPN, UserLDAPUrl AS LDAPUrl FROM Mailboxes WHERE OrganizationID = @OrganizationID " &
                "UNION ALL SELECT 'contact', c.MailContactID, c.MailContactDisplayName, c.ExternalEmailAddress, c.ContactLDAPUrl FROM MailContacts c JOIN Organizations o ON o.HostedOrgId = c.HostedOrgId WHERE o.OrganizationID = @OrganizationID " &
                "UNION ALL SELECT 'mailuser', MailUserId, DisplayName, UPN, UserLDAPUrl FROM MailUsers WHERE OrganizationID = @OrganizationID " &
                "UNION ALL SELECT 'distlist', DistListID, DistListName, EmailAddress, LDAPGroup FROM DistributionLists WHERE OrganizationID = @OrganizationID",
                "@OrganizationID", OrganizationId)
        End Function

        Public Shared Function PopulateMailboxesAndDLForMBPermissions(ByVal SecurityDLOnly As Boolean, ByVal OrganizationId As String, ByVal MBOnly As Boolean, ByVal MailboxId As String, ByVal SimpleDLOnly As Boolean, ByVal DLId As String) As DataTable
            Return PermissionItems(SecurityDLOnly, OrganizationId, MBOnly, MailboxId, SimpleDLOnly, DLId, False, False)
        End Function

        ''' <summary>With WithEmailAddress, each item's text also shows its address.</summary>
        Public Shared Function PopulateMailboxesAndDLForMBPermissions(ByVal SecurityDLOnly As Boolean, ByVal OrganizationId As String, ByVal MBOnly As Boolean, ByVal MailboxId As String, ByVal WithEmailAddress As Boolean) As DataTable
            ' The overloads without a DLId pass "0", so only a list whose id is "0" would be left
            ' out.
            Return PermissionItems(SecurityDLOnly, OrganizationId, MBOnly, MailboxId, False, "0", WithEmailAddress, False)
        End Function

        Public Shared Function PopulateMailboxesAndDLForMBPermissionsAndSharedMailboxes(ByVal SecurityDLOnly As Boolean, ByVal OrganizationId As String, ByVal MBOnly As Boolean, ByVal MailboxId As String) As DataTable
            Return PermissionItems(SecurityDLOnly, OrganizationId, MBOnly, MailboxId, False, "0", False, True)
        End Function

        ''' <summary>
        ''' ItemText and ItemValue ("id↝type↝ldap") rows: the organization's mailboxes other than
        ''' MailboxId, shared ones only with IncludeShared, then its groups other than DLId unless
        ''' MBOnly, only security groups with SecurityDLOnly and only plain ones with SimpleDLOnly.
        ''' </summary>
        Private Shared Function PermissionItems(ByVal SecurityDLOnly As Boolean, ByVal OrganizationId As String, ByVal MBOnly As Boolean, ByVal MailboxId As String, ByVal SimpleDLOnly As Boolean, ByVal DLId As String, ByVal WithEmailAddress As Boolean, ByVal IncludeShared As Boolean) As DataTable
            Dim Items As New DataTable
            Items.Columns.Add("ItemText", GetType(String))
            Items.Columns.Add("ItemValue", GetType(String))
            ' The ORDER BY runs per query, so all mailboxes come first in name order, followed by
            ' all groups in name order.
            For Each Row As DataRow In General.GetTable(Nothing, "SELECT MailboxID, MailboxDisplayName, EmailAddress, UserLDAPUrl, MailboxType FROM Mailboxes WHERE OrganizationID = @OrganizationID AND MailboxID <> @MailboxID ORDER BY MailboxDisplayName", "@OrganizationID", OrganizationId, "@MailboxID", MailboxId).Rows
                ' A shared mailbox is kept only with IncludeShared; every other mailbox type is
                ' always kept.
                If IncludeShared OrElse Not Row("MailboxType").ToString = "Shared Mailbox" Then
                    ' ItemValue joins id, kind and LDAP URL with "↝", for example "7↝mailbox↝"
                    ' followed by the URL. Callers split on that character, so the kind tells
                    ' mailbox ids from list ids.
                    Items.Rows.Add(Row("MailboxDisplayName") & If(WithEmailAddress, " - " & Row("EmailAddress"), ""), Row("MailboxID") & "↝mailbox↝" & Row("UserLDAPUrl"))
                End If
            Next
            If Not MBOnly Then
                For Each Row As DataRow In General.GetTable(Nothing, "SELECT DistListID, DistListName, EmailAddress, LDAPGroup, DistributionListType FROM DistributionLists WHERE OrganizationID = @OrganizationID AND DistListID <> @DistListID ORDER BY DistListName", "@OrganizationID", OrganizationId, "@DistListID", DLId).Rows
                    Dim ListType As DistributionListType = Row("DistributionListType")
                    ' Each flag removes the lists that lack its type independently of the other,
                    ' so with both set a list has to pass both tests.
                    If (SecurityDLOnly AndAlso ListType <> DistributionListType.SecurityGroup) OrElse (SimpleDLOnly AndAlso ListType <> DistributionListType.DistributionGroup) Then
                        Continue For
                    End If
                    Items.Rows.Add(Row("DistListName") & If(WithEmailAddress, " - " & Row("EmailAddress"), ""), Row("DistListID") & "↝distlist↝" & Row("LDAPGroup"))
                Next
            End If
            Return Items
        End Function

        ''' <summary>An Outlook profile (Outlook.prf) for the mailbox on the given servers.</summary>
        Public Shared Sub OutlookProfileGenerator(ByVal MailboxName As String, ByVal ServerAlias As String, ByVal ServerFQDN As String, ByVal FolderPath As String, ByVal ProviderId As String, ByVal RPCServerFQDN As String)
            ' WriteAllText replaces any existing Outlook.prf. RPC over HTTP is enabled exactly
            ' when RPCServerFQDN is non-empty. The trailing "" makes the file end with a line
            ' break.
            File.WriteAllText(Path.Combine(FolderPath, "Outlook.prf"), String.Join(vbCrLf, {
                "; Outlook profile for " & MailboxName & " on " & ServerAlias & " (provider " & ProviderId & ")",
                "[General]", "Custom=1", "ProfileName=" & MailboxName, "DefaultProfile=Yes", "OverwriteProfile=Yes",
                "[Service List]", "ServiceX=Microsoft Exchange Server",
                "[ServiceX]", "MailboxName=" & MailboxName, "HomeServer=" & ServerFQDN,
                "EnableRPCOverHTTP=" & If(RPCServerFQDN = "", "0", "1"), "RPCProxyServer=" & RPCServerFQDN,
                "RPCProxyPrincipalName=msstd:" & RPCServerFQDN, ""}))
        End Sub

        Public Shared Sub ReadMeGenerator(ByVal FolderPath As String, ByVal MailboxName As String)
            ' The folder name in step 2 comes from FolderName, the same way the .reg file builds
            ' its path, so the instructions and the registry entry point to the same C:\ folder.
            File.WriteAllText(Path.Combine(FolderPath, "ReadMe.txt"), String.Join(vbCrLf, {
                "Outlook setup for " & MailboxName,
                "1. Close Outlook.",
                "2. Extract this package to C:\ so that its folder is C:\" & FolderName(FolderPath) & ".",
                "3. Double-click the .reg file and confirm, so that Outlook imports Outlook.prf.",
                "4. Start Outlook: it opens with the profile " & MailboxName & ".", ""}))
        End Sub

        ''' <summary>A .reg file that has that Outlook version import the package's profile.</summary>
        Public Shared Sub RegisteryFileGenerator(ByVal FileName As String, ByVal FolderPath As String, ByVal OutlookVersion As String)
            ' .reg string values escape backslashes, so for folder "Pkg" the written line is
            ' "ImportPRF"="C:\\Pkg\\Outlook.prf".
            File.WriteAllText(Path.Combine(FolderPath, FileName & ".reg"), String.Join(vbCrLf, {
                "Windows Registry Editor Version 5.00", "",
                "[HKEY_CURRENT_USER\Software\Microsoft\Office\" & OutlookVersion & "\Outlook\Setup]",
                """ImportPRF""=""C:\\" & FolderName(FolderPath) & "\\Outlook.prf""",
                ""}))
        End Sub

        ''' <summary>The folder's own name; the panel's paths may use either separator.</summary>
        Private Shared Function FolderName(ByVal FolderPath As String) As String
            ' Trailing separators are trimmed first so the last segment is not empty:
            ' "C:\Temp\Pkg\" and "/srv/out/Pkg" both give "Pkg".
            Return FolderPath.TrimEnd("\"c, "/"c).Split("\"c, "/"c).Last
        End Function

        ''' <summary>Zips the folder to the folder's path & ".zip", replacing an older zip.</summary>
        Public Shared Sub CreateZipFile(ByVal FolderPath As String)
            ' ZipFile.CreateFromDirectory throws when the target file already exists, so any
            ' earlier zip is deleted first. The zip sits beside the folder, for example
            ' "C:\Temp\Pkg" becomes "C:\Temp\Pkg.zip".
            If File.Exists(FolderPath & ".zip") Then
                File.Delete(FolderPath & ".zip")
            End If
            ZipFile.CreateFromDirectory(FolderPath, FolderPath & ".zip")
        End Sub
    End Class
End Namespace
