Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports System.Web.UI.Control
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.IO
Imports RendaVik.MachPanel.Utility
Imports RendaVik.MachPanel.DBCore
Imports System.Data.SqlClient
Imports RendaVik.MachPanel.Utility.Constants
Imports CheckBox = System.Web.UI.WebControls.CheckBox
Imports TextBox = System.Web.UI.WebControls.TextBox

''' <summary>
''' Every member is Shared and there are no fields, so calls need no set-up order; each one works
''' only from its arguments, the database and the current page or session.
''' </summary>
Public Class ExchangeHelper
    ''' <summary>
    ''' Returns whether one more mailbox of the given type fits the hosting quota, and shows a quota
    ''' error with a purchase link on the page's master when it does not.
    ''' </summary>
    Public Shared Function AddMailboxAllowed(ByVal MailboxType As String, ByVal ExchHostingId As String, ByVal CompanyId As String, ByVal CustomerId As String, ByVal ClientMode As Boolean, ByVal Page As Web.UI.Page) As Boolean
        Dim Result As Boolean = False
        ' 282 is the id for any MailboxType other than the three named strings; the match is
        ' case-sensitive, so "shared mailbox" in lower case also falls back to 282.
        Dim ResourceInternalId As String = "282"
        If MailboxType.Equals("Shared Mailbox") Then
            ResourceInternalId = "326"
        ElseIf MailboxType.Equals("User Mailbox") Or MailboxType.Equals("Linked Mailbox") Then
            ResourceInternalId = "285"
        End If
        ' Any exception from the quota check is swallowed and leaves Result False, so a failing
        ' lookup is reported to the user as a quota refusal rather than as an error.
        Try
            Result = Exchange2007.Common.AddMailboxAllowed(Nothing, ExchHostingId, CompanyId, ResourceInternalId)
        Catch ex As Exception
        End Try

        If Not Result Then
            ' The resource label follows the same id: 282 picks DGN1110579, 326 picks DGN1110528,
            ' and 285 keeps the DGN1110570 default set here.
            Dim ResourceName As String = Resources.Content.DGN1110570
            If ResourceInternalId = "282" Then
                ResourceName = Resources.Content.DGN1110579
            ElseIf ResourceInternalId = "326" Then
                ResourceName = Resources.Content.DGN1110528
            End If

            ' The label gets the localized mailbox word as a prefix, giving "<Mailbox>: <label>",
            ' and MP090 is appended after it below.
            ResourceName = Resources.Content.Mailbox & ": " & ResourceName

            ' Page.Master receives the message, so the page passed in must have a master page;
            ' CustomerId, ExchHostingId, the constant 16 and ClientMode go to
            ' AppendPurchaseMoreLinkToQuotaErrorMessage as they stand.
            Helper.Msg_Error(Page.Master, Helper.AppendPurchaseMoreLinkToQuotaErrorMessage(ResourceName & " " & Resources.Content.MP090, CustomerId, ExchHostingId, 16, ClientMode))
        End If
        Return Result
    End Function


    ''' <summary>
    ''' Fills four table cells with a resource's quota, net allowance, usage and remainder. Net is
    ''' Total times ParentQuota plus any add-on, and the remainder is that less Used, never shown
    ''' below zero. Example: Total 5, ParentQuota 2, Addon 3, Used 4 gives Net "10 + 3
    ''' &lt;GN00001489&gt;" and Remain 9; with Used 15 the remainder −2 is shown as 0.
    ''' </summary>
    Public Shared Sub ShowResourceValue(ByVal Total As Double, ByVal Addon As Double, ByVal Used As Integer, ByVal Quota As HtmlTableCell, ByVal Net As HtmlTableCell, ByVal UsedQuota As HtmlTableCell, ByVal Remain As HtmlTableCell, ByVal ParentQuota As Double, Optional ByVal AppendType As String = "")
        ' A Total of -1 writes the GN0000908 text into Quota, Net and Remain and skips both the
        ' arithmetic and the AppendType suffix; UsedQuota is still set at the end.
        If Total = -1 Then
            Quota.InnerText = Resources.Content.GN0000908
            Net.InnerText = Resources.Content.GN0000908
            Remain.InnerText = Resources.Content.GN0000908
        Else
            ' The Double is converted to text by late binding, so the cell shows the number in the
            ' current culture's format.
            Quota.InnerText = Total
            ' With ParentQuota -1 and a nonzero Total, Net and Remain show GN0000908 text. A zero
            ' Total with ParentQuota -1 does not match and goes on to the arithmetic below.
            If ParentQuota = -1 And Not Total = 0 Then
                Net.InnerText = Resources.Content.GN0000908
                Remain.InnerText = Resources.Content.GN0000908
            Else
                Net.InnerText = Total * ParentQuota
                ' An Addon of -1 or lower appends SMI5962 text to the net figure and sets Remain
                ' to GN0000908 text instead of a number.
                If Addon <= -1 Then
                    Net.InnerText += " " & Resources.Content.SMI5962
                    Remain.InnerText = Resources.Content.GN0000908
                ElseIf Not Addon = 0 Then
                    ' Any other nonzero Addon is shown after the base figure, e.g. "10 + 3
                    ' <GN00001489>", and is added into the remainder.
                    Net.InnerText += " + " & Addon & " " & Resources.Content.GN00001489
                    Remain.InnerText = Total * ParentQuota + Addon - Used
                Else
                    ' With no add-on the remainder is the scaled total less usage, e.g. 5 × 2 − 4
                    ' = 6.
                    Remain.InnerText = (Total * ParentQuota) - Used
                End If
            End If


            ' Remain can hold GN0000908 text here, which CDbl cannot parse; that exception is
            ' swallowed and the text stays. Only a numeric remainder below zero is replaced by
            ' "0".
            Try
                If CDbl(Remain.InnerText) < 0 Then
                    Remain.InnerText = "0"
                End If
            Catch ex As Exception

            End Try

            ' The suffix is added after the clamp so CDbl above sees a bare number. It goes after
            ' the whole Net text, so an add-on net reads "10 + 3 <GN00001489><suffix>", and it is
            ' appended to GN0000908 text in Remain as well.
            Quota.InnerText += AppendType
            Net.InnerText += AppendType
            Remain.InnerText += AppendType
        End If
        ' Any negative Used shows the literal English "Unlimited" without the suffix; any other
        ' value shows the count followed by the suffix.
        UsedQuota.InnerText = IIf(Used < 0, "Unlimited", Used.ToString() & AppendType)
    End Sub
    ''' <summary>
    ''' Shows a yes or error icon for an on/off resource and fills net, used and remaining cells,
    ''' scaling Total by two parent quotas. The icon is yes when Total + Addon is at least 1 or
    ''' either value is -1; e.g. Total 0 with Addon 1 shows yes, Total 0 with Addon 0 shows error.
    ''' </summary>
    Public Shared Sub ShowBooleanResourceValue(ByVal Total As Double, ByVal Addon As Double, ByVal Used As Integer, ByVal Quota As Image, ByVal Net As HtmlTableCell, ByVal UsedQuota As HtmlTableCell, ByVal Remain As HtmlTableCell, ByVal ParentQuota As Double, ByVal Parent2Quota As Double)
        If Total + Addon >= 1 Or Total = -1 Or Addon = -1 Then
            Quota.ImageUrl = "~/App_Themes/Default/Images/icons/yes.png"
        Else
            Quota.ImageUrl = "~/App_Themes/Default/Images/icons/error.png"
        End If
        ' The three -1 checks run in order and the first that matches writes GN0000908 text to Net
        ' and Remain: ParentQuota -1 needs nonzero Parent2Quota and Total, Parent2Quota -1 needs
        ' nonzero Total, and Total -1 stands alone.
        If ParentQuota = -1 And Not Parent2Quota = 0 And Not Total = 0 Then
            Net.InnerText = Resources.Content.GN0000908
            Remain.InnerText = Resources.Content.GN0000908
        ElseIf Parent2Quota = -1 And Not Total = 0 Then
            Net.InnerText = Resources.Content.GN0000908
            Remain.InnerText = Resources.Content.GN0000908
        ElseIf Total = -1 Then
            Net.InnerText = Resources.Content.GN0000908
            Remain.InnerText = Resources.Content.GN0000908
        Else
            ' Net is the product of all three values; e.g. Total 1, ParentQuota 2, Parent2Quota 3
            ' gives 6, and with Addon 0 and Used 1 the remainder is 5.
            Net.InnerText = Total * ParentQuota * Parent2Quota
            If Addon <= -1 Then
                Net.InnerText += " " & Resources.Content.SMI5962
                Remain.InnerText = Resources.Content.GN0000908
            ElseIf Not Addon = 0 Then
                Net.InnerText += " + " & Addon & " " & Resources.Content.GN00001489
                Remain.InnerText = (Total * ParentQuota * Parent2Quota) + Addon - Used
            Else
                Remain.InnerText = (Total * ParentQuota * Parent2Quota) - Used
            End If

            ' The same clamp as in ShowResourceValue, but it only runs on the arithmetic branch,
            ' and no suffix is appended anywhere in this method.
            Try
                If CDbl(Remain.InnerText) < 0 Then
                    Remain.InnerText = "0"
                End If
            Catch ex As Exception

            End Try
        End If

        ' The test compares text, so only exactly -1 shows "Unlimited"; another negative such as
        ' -2 is shown as a number, unlike ShowResourceValue where every negative counts.
        UsedQuota.InnerText = IIf(Used.ToString = "-1", "Unlimited", Used.ToString)
    End Sub

#Region "MailBoxPermissions"


#Region "Mailbox Permissions"

    ''' <summary>
    ''' Get all DLs and mailboxes to be used in Organization Actions -> Mailbox Permissions
    ''' </summary>
    ''' <param name="UC"></param>
    ''' <remarks></remarks>
    Public Shared Sub PopulateMailboxesAndDLForMBPermissions(ByVal UC As SelectableUserControl, ByVal SecurityDLOnly As Boolean, ByVal OrganizationId As String, ByVal MBOnly As Boolean, ByVal MailboxId As String, ByVal SimpleDLOnly As Boolean, ByVal DLId As String)
        ' The returned table must have ItemText and ItemValue columns; each row becomes a ListItem
        ' in table order. FillSelectable gets True as its third argument with the second left at
        ' its default, as in every permission overload here that fills a SelectableUserControl.
        Dim DT As DataTable = Exchange2007.Common.PopulateMailboxesAndDLForMBPermissions(SecurityDLOnly, OrganizationId, MBOnly, MailboxId, SimpleDLOnly, DLId)
        Dim collection As New List(Of System.Web.UI.WebControls.ListItem)()
        For Each DRow As DataRow In DT.Rows
            Dim item As New System.Web.UI.WebControls.ListItem
            item.Text = DRow("ItemText")
            item.Value = DRow("ItemValue")
            collection.Add(item)
        Next
        UC.FillSelectable(collection, , True)
    End Sub

    ''' <summary>
    ''' Get all DLs and mailboxes to be used in Organization Actions -> Mailbox Permissions
    ''' </summary>
    ''' <param name="List"></param>
    ''' <remarks></remarks>
    Public Shared Sub PopulateMailboxesAndDLForMBPermissions(ByVal List As ListControl, ByVal SecurityDLOnly As Boolean, ByVal OrganizationId As String, ByVal MBOnly As Boolean, ByVal MailboxId As String, ByVal SimpleDLOnly As Boolean, ByVal DLId As String)
        ' Items are cleared before binding so entries from an earlier fill do not stay when the
        ' control appends data-bound items. The view's ItemText and ItemValue columns become each
        ' item's text and value.
        Dim DT As DataTable = Exchange2007.Common.PopulateMailboxesAndDLForMBPermissions(SecurityDLOnly, OrganizationId, MBOnly, MailboxId, SimpleDLOnly, DLId)
        List.Items.Clear()
        List.DataTextField = "ItemText"
        List.DataValueField = "ItemValue"
        List.DataSource = DT.DefaultView
        List.DataBind()
    End Sub


    ''' <summary>
    ''' Same binding for a DropDownList, with SimpleDLOnly fixed to False and DLId to "0" in the
    ''' data call.
    ''' </summary>
    Public Shared Sub PopulateMailboxesAndDLForMBPermissions(ByVal DDL As DropDownList, ByVal SecurityDLOnly As Boolean, ByVal OrganizationId As String, ByVal MBOnly As Boolean, ByVal MailboxId As String)
        Dim dt As DataTable = Exchange2007.Common.PopulateMailboxesAndDLForMBPermissions(SecurityDLOnly, OrganizationId, MBOnly, MailboxId, False, "0")
        DDL.Items.Clear()
        DDL.DataTextField = "ItemText"
        DDL.DataValueField = "ItemValue"
        DDL.DataSource = dt.DefaultView
        DDL.DataBind()
    End Sub
    ''' <summary>
    ''' Reads from PopulateMailboxesAndDLForMBPermissionsAndSharedMailboxes, which takes no
    ''' SimpleDLOnly or DLId argument, and binds the result like the other DropDownList overload.
    ''' </summary>
    Public Shared Sub PopulateMailboxesAndDLForMBPermissionsAndSharedMailboxes(ByVal DDL As DropDownList, ByVal SecurityDLOnly As Boolean, ByVal OrganizationId As String, ByVal MBOnly As Boolean, ByVal MailboxId As String)
        Dim dt As DataTable = Exchange2007.Common.PopulateMailboxesAndDLForMBPermissionsAndSharedMailboxes(SecurityDLOnly, OrganizationId, MBOnly, MailboxId)
        DDL.Items.Clear()
        DDL.DataTextField = "ItemText"
        DDL.DataValueField = "ItemValue"
        DDL.DataSource = dt.DefaultView
        DDL.DataBind()
    End Sub
    ''' <summary>
    ''' SelectableUserControl counterpart of the previous method: rows are copied into ListItems and
    ''' passed to FillSelectable with True as the third argument.
    ''' </summary>
    Public Shared Sub PopulateMailboxesAndDLForMBPermissionsAndSharedMailboxes(ByVal UC As SelectableUserControl, ByVal SecurityDLOnly As Boolean, ByVal OrganizationId As String, ByVal MBOnly As Boolean, ByVal MailboxId As String)
        Dim dt As DataTable = Exchange2007.Common.PopulateMailboxesAndDLForMBPermissionsAndSharedMailboxes(SecurityDLOnly, OrganizationId, MBOnly, MailboxId)
        Dim collection As New List(Of System.Web.UI.WebControls.ListItem)()
        For Each DRow As DataRow In dt.Rows
            Dim item As New System.Web.UI.WebControls.ListItem
            item.Text = DRow("ItemText")
            item.Value = DRow("ItemValue")
            collection.Add(item)
        Next
        UC.FillSelectable(collection, , True)
    End Sub
    ''' <summary>
    ''' Five-argument SelectableUserControl overload; it passes SimpleDLOnly False and DLId "0" to
    ''' the data call, as the DropDownList overload does.
    ''' </summary>
    Public Shared Sub PopulateMailboxesAndDLForMBPermissions(ByVal UC As SelectableUserControl, ByVal SecurityDLOnly As Boolean, ByVal OrganizationId As String, ByVal MBOnly As Boolean, ByVal MailboxId As String)
        Dim DT As DataTable = Exchange2007.Common.PopulateMailboxesAndDLForMBPermissions(SecurityDLOnly, OrganizationId, MBOnly, MailboxId, False, "0")
        Dim collection As New List(Of System.Web.UI.WebControls.ListItem)()
        For Each DRow As DataRow In DT.Rows
            Dim item As New System.Web.UI.WebControls.ListItem
            item.Text = DRow("ItemText")
            item.Value = DRow("ItemValue")
            collection.Add(item)
        Next
        UC.FillSelectable(collection, , True)
    End Sub
    ''' <summary>
    ''' OverLoadWithEmaillAddress is only forwarded as the fifth argument to a different overload of
    ''' the data call; this method reads nothing from it itself.
    ''' </summary>
    Public Shared Sub PopulateMailboxesAndDLForMBPermissions(ByVal UC As SelectableUserControl, ByVal SecurityDLOnly As Boolean, ByVal OrganizationId As String, ByVal MBOnly As Boolean, ByVal MailboxId As String, ByVal OverLoadWithEmaillAddress As Boolean)
        Dim DT As DataTable = Exchange2007.Common.PopulateMailboxesAndDLForMBPermissions(SecurityDLOnly, OrganizationId, MBOnly, MailboxId, OverLoadWithEmaillAddress)
        Dim collection As New List(Of System.Web.UI.WebControls.ListItem)()
        For Each DRow As DataRow In DT.Rows
            Dim item As New System.Web.UI.WebControls.ListItem
            item.Text = DRow("ItemText")
            item.Value = DRow("ItemValue")
            collection.Add(item)
        Next
        UC.FillSelectable(collection, , True)
    End Sub



#End Region

#End Region

#Region "Distribution Lists"

    ''' <summary>
    ''' Add Dl members
    ''' </summary>
    ''' <param name="Page"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function AddDLMembers(ByVal DListId As String, _
    ByVal Page As Page, _
    ByVal OneMemberIsRequired As Boolean, _
    ByVal LBX_Selected As ListBox, _
    ByVal CompanyId As String, _
    ByVal CustomerId As String, _
    ByVal ExHostingID As String, _
    ByVal OrganizationID As String, _
    ByVal ActionBy As String) As Boolean
        ' Queues one add-member job per selected entry and writes an audit record for each. An
        ' empty list box shows GN0000311 and returns False without queuing anything. Otherwise
        ' every item is split into id and type, its details are read, and Insert_ExchangeGroupJobs
        ' is called with job code 7, 14, 80 or 15 for mailbox, contact, mail user or list. An
        ' exception stops the loop, is logged, shows EGN0000001 with the message and returns
        ' False; jobs queued before it stay queued.
        Dim DR As SqlClient.SqlDataReader
        Dim Result As Boolean = True
        Dim ItemText As String = ""
        Dim DLEmail As String = ""

        Try
            ' The list's primary email is read first because every job description and audit text
            ' below quotes it.
            DLEmail = Exchange2007.HMC40.GetDListPrimaryEmail(DListId)
            If LBX_Selected.Items.Count = 0 Then
                Helper.Msg_Error(Page.Master, Resources.Content.GN0000311)
                Result = False
            End If
            If Result = True Then
                Dim Pair As String
                Dim EntID As String = ""
                Dim EntType As String = ""
                For Each item As System.Web.UI.WebControls.ListItem In LBX_Selected.Items
                    Pair = item.Value
                    Dim SplitKey As String
                    ' A value holds one separator kind: values from the populate methods use ↝ and
                    ' others use |. Example: "42↝mailbox↝<LDAP URL>" splits into id "42" and type
                    ' "mailbox", and "42|contact" into id "42" and type "contact"; a value with
                    ' neither separator makes index 1 throw and ends the loop.
                    If Pair.Contains("↝") Then
                        SplitKey = "↝"
                    Else
                        SplitKey = "|"
                    End If
                    EntType = Pair.Split(SplitKey)(1)
                    EntID = Pair.Split(SplitKey)(0)

                    ' Only the four type strings below queue a job; any other type goes straight
                    ' to the audit entry, which still reports the member as added.
                    If EntType = "mailbox" Then
                        DR = Exchange2007.HMC40.GetMBDetail(EntID)
                        ' The first row is read without checking Read's result, so a missing
                        ' record makes the column read throw and sends control to the outer Catch.
                        DR.Read()
                        Dim LDAPURL As String = DR("UserLDAPUrl")
                        ItemText = DR("MailboxDisplayName")
                        DR.Close()
                        Dim MBEmail As String = Exchange2007.HMC40.GetPrimaryEmailByMBID(EntID)
                        ' Mailboxes queue code 7 with the member id and DListId; the last argument
                        ' joins "<name> [<email>]" and the list email with ×.
                        Exchange2007.Standalone.Insert_ExchangeGroupJobs("Add MailBox " & ItemText & " [" & MBEmail & "] in Distribution list " & DLEmail & ".", CompanyId, CustomerId, ExHostingID, OrganizationID, EntID, 7, Now, ActionBy, DListId, ExchangeGroupActionsAccountType.DistributionList, ItemText & " [" & MBEmail & "]×" & DLEmail)
                    ElseIf EntType = "contact" Then
                        DR = Exchange2007.HMC40.GetMailContact(EntID)
                        DR.Read()
                        ItemText = DR("MailContactDisplayName")
                        Dim EXTEmail As String = DR("ExternalEmailAddress")
                        Dim LDAPURL As String = DR("ContactLDAPUrl")
                        DR.Close()
                        ' Contacts queue code 14 and quote their external email address rather
                        ' than an internal one.
                        Exchange2007.Standalone.Insert_ExchangeGroupJobs("Add Mail Contact " & ItemText & " [" & EXTEmail & "] in Distribution list " & DLEmail & ".", CompanyId, CustomerId, ExHostingID, OrganizationID, EntID, 14, Now, ActionBy, DListId, ExchangeGroupActionsAccountType.DistributionList, ItemText & " [" & EXTEmail & "]×" & DLEmail)
                    ElseIf EntType = "mailuser" Then
                        DR = Exchange2007.Standalone.GetMailUser(OrganizationID, EntID)
                        DR.Read()
                        ItemText = DR("DisplayName")
                        Dim EXTEmail As String = DR("ExternalEmailAddress")
                        Dim LDAPURL As String = DR("UserLDAPURL")
                        DR.Close()
                        ' Mail users are read through Exchange2007.Standalone.GetMailUser scoped
                        ' by OrganizationID and queue code 80.
                        Exchange2007.Standalone.Insert_ExchangeGroupJobs("Add Mail User " & ItemText & " [" & EXTEmail & "] in Distribution list " & DLEmail & ".", CompanyId, CustomerId, ExHostingID, OrganizationID, EntID, 80, Now, ActionBy, DListId, ExchangeGroupActionsAccountType.DistributionList, ItemText & " [" & EXTEmail & "]×" & DLEmail)
                    ElseIf EntType = "distlist" Then
                        ' A list is never made a member of itself; selecting it is skipped
                        ' silently, and Continue For also skips its audit entry.
                        If DListId = EntID Then
                            Continue For
                        Else
                            DR = Exchange2007.HMC40.GetDistributionList(EntID)
                            DR.Read()
                            ItemText = DR("DistListName")
                            Dim pEmail As String = DR("EmailAddress")
                            Dim LDAPURL As String = DR("LDAPGroup")
                            DR.Close()
                            ' Nested lists queue code 15 and quote the nested list's own email
                            ' address.
                            Exchange2007.Standalone.Insert_ExchangeGroupJobs("Add Distribution List " & ItemText & " [" & pEmail & "] in Distribution list " & DLEmail & ".", CompanyId, CustomerId, ExHostingID, OrganizationID, EntID, 15, Now, ActionBy, DListId, ExchangeGroupActionsAccountType.DistributionList, ItemText & " [" & pEmail & "]×" & DLEmail)
                        End If
                    End If

                    ' Each audit entry names the item's display text, not the looked-up name, and
                    ' passes level 1 where the error path passes 2; a logging failure is swallowed
                    ' so it cannot stop the remaining members.
                    Try
                        Dim LogMessage As String = "Exchange Distribution List member has been added successfully. Parameters: Member=" & item.Text
                        Dim LogDetailedMessage As String = "Exchange DistributionList member has been added successfully. Parameters: DistributionListID=" & DListId & " " & DLEmail & ", Member=" & item.Text
                        Call SystemSettings.InsertAuditLog(Now, 13, 5, LogMessage, LogDetailedMessage, 1, Page.Session("AuditAccount"))
                    Catch ex As Exception

                    End Try

                Next
                ' The success message is shown once after the loop, even when every item was
                ' skipped.
                Result = True
                Msg_Success(Page.Master, Resources.Content.Exch00923)
            End If
        Catch ex As Exception
            Result = False
            ' ItemText is the display name read last, so the log names the member whose lookup
            ' last succeeded before the exception.
            Try
                Dim LogMessage As String = "Error while adding Exchange DistributionList member. ExceptionDetails: " & ex.Message & ", DLEmail=" & DLEmail & ", Member=" & ItemText
                Dim LogDetailedMessage As String = "Error while adding Exchange DistributionList member. ExceptionDetails: " & ex.Message & " Parameters: DistributionListID=" & DListId & " " & DLEmail & ", Member=" & ItemText
                Call SystemSettings.InsertAuditLog(Now, 13, 5, LogMessage, LogDetailedMessage, 2, Page.Session("AuditAccount"))
            Catch ex1 As Exception

            End Try
            ' The raw exception message is shown to the user after the generic EGN0000001 text.
            Helper.Msg_Error(Page.Master, Resources.Content.EGN0000001 & " : " & ex.Message)
        End Try
        Return Result
    End Function
    Public Shared Function AddDLMembers(ByVal DListId As String, _
   ByVal Page As Page, _
   ByVal OneMemberIsRequired As Boolean, _
   ByVal UCListMember As SelectableUserControl, _
   ByVal CompanyId As String, _
   ByVal CustomerId As String, _
   ByVal ExHostingID As String, _
   ByVal OrganizationID As String, _
   ByVal ActionBy As String) As Boolean
        ' Same flow as the list-box overload, but the selection comes from a SelectableUserControl
        ' and the target list's type limits what is queued. For a RoomList only mailboxes whose
        ' MailboxType is "room mailbox" in any letter case are queued; other mailboxes are skipped
        ' without an audit entry, while contacts, mail users and lists queue nothing but are still
        ' logged as added.
        Dim DR As SqlClient.SqlDataReader
        Dim Result As Boolean = True
        Dim ItemText As String = ""
        Dim DLEmail As String = ""

        Try
            DLEmail = Exchange2007.HMC40.GetDListPrimaryEmail(DListId)
            ' The list's DistributionListType is read once before the loop and converted to the
            ' enum implicitly, so a missing row or an unconvertible value throws into the outer
            ' Catch.
            DR = Exchange2007.Standalone.GetDistributionList(DListId)
            DR.Read()
            Dim DistListType As DistributionListType = DR("DistributionListType")
            DR.Close()

            ' GetSelectedListItems supplies the chosen items; an empty collection shows GN0000311
            ' and returns False.
            Dim SelectedItems As ListItemCollection = UCListMember.GetSelectedListItems

            If SelectedItems.Count = 0 Then
                Helper.Msg_Error(Page.Master, Resources.Content.GN0000311)
                Result = False
            End If
            If Result = True Then
                Dim EntID As String = ""
                Dim EntType As String = ""
                For Each item As System.Web.UI.WebControls.ListItem In SelectedItems
                    EntID = item.Value
                    Dim SplitKey As String
                    If EntID.Contains("↝") Then
                        SplitKey = "↝"
                    Else
                        SplitKey = "|"
                    End If
                    EntType = EntID.Split(SplitKey)(1)
                    EntID = EntID.Split(SplitKey)(0)

                    If EntType = "mailbox" Then
                        DR = Exchange2007.HMC40.GetMBDetail(EntID)
                        DR.Read()
                        Dim LDAPURL As String = DR("UserLDAPUrl")
                        ItemText = DR("MailboxDisplayName")
                        Dim MailboxType As String = DR("MailboxType")
                        DR.Close()
                        Dim MBEmail As String = Exchange2007.HMC40.GetPrimaryEmailByMBID(EntID)
                        ' The room check runs after the detail read and the email lookup, so a
                        ' mailbox that ends up skipped still needs both to succeed.
                        If DistListType = DistributionListType.RoomList And Not MailboxType.ToLower.Equals("room mailbox") Then
                            Continue For
                        End If
                        Exchange2007.Standalone.Insert_ExchangeGroupJobs("Add MailBox " & ItemText & " [" & MBEmail & "] in Distribution list " & DLEmail & ".", CompanyId, CustomerId, ExHostingID, OrganizationID, EntID, 7, Now, ActionBy, DListId, ExchangeGroupActionsAccountType.DistributionList, ItemText & " [" & MBEmail & "]×" & DLEmail)
                    ElseIf EntType = "contact" Then
                        ' Contacts are queued only for non-room lists; for a RoomList this branch
                        ' does nothing but the audit entry below still runs.
                        If Not DistListType = DistributionListType.RoomList Then
                            DR = Exchange2007.HMC40.GetMailContact(EntID)
                            DR.Read()
                            ItemText = DR("MailContactDisplayName")
                            Dim EXTEmail As String = DR("ExternalEmailAddress")
                            Dim LDAPURL As String = DR("ContactLDAPUrl")
                            DR.Close()
                            Exchange2007.Standalone.Insert_ExchangeGroupJobs("Add Mail Contact " & ItemText & " [" & EXTEmail & "] in Distribution list " & DLEmail & ".", CompanyId, CustomerId, ExHostingID, OrganizationID, EntID, 14, Now, ActionBy, DListId, ExchangeGroupActionsAccountType.DistributionList, ItemText & " [" & EXTEmail & "]×" & DLEmail)
                        End If
                    ElseIf EntType = "mailuser" Then
                        If Not DistListType = DistributionListType.RoomList Then
                            DR = Exchange2007.Standalone.GetMailUser(OrganizationID, EntID)
                            DR.Read()
                            ItemText = DR("DisplayName")
                            Dim EXTEmail As String = DR("ExternalEmailAddress")
                            Dim LDAPURL As String = DR("UserLDAPURL")
                            DR.Close()
                            Exchange2007.Standalone.Insert_ExchangeGroupJobs("Add Mail User " & ItemText & " [" & EXTEmail & "] in Distribution list " & DLEmail & ".", CompanyId, CustomerId, ExHostingID, OrganizationID, EntID, 80, Now, ActionBy, DListId, ExchangeGroupActionsAccountType.DistributionList, ItemText & " [" & EXTEmail & "]×" & DLEmail)
                        End If

                    ElseIf EntType = "distlist" Then
                        ' Lists are nested only into non-room lists, and the self-reference check
                        ' sits inside that test.
                        If Not DistListType = DistributionListType.RoomList Then
                            If DListId = EntID Then
                                Continue For
                            Else
                                DR = Exchange2007.HMC40.GetDistributionList(EntID)
                                DR.Read()
                                ItemText = DR("DistListName")
                                Dim pEmail As String = DR("EmailAddress")
                                Dim LDAPURL As String = DR("LDAPGroup")
                                DR.Close()
                                Exchange2007.Standalone.Insert_ExchangeGroupJobs("Add Distribution List " & ItemText & " [" & pEmail & "] in Distribution list " & DLEmail & ".", CompanyId, CustomerId, ExHostingID, OrganizationID, EntID, 15, Now, ActionBy, DListId, ExchangeGroupActionsAccountType.DistributionList, ItemText & " [" & pEmail & "]×" & DLEmail)
                            End If
                        End If
                    End If

                    Try
                        Dim LogMessage As String = "Exchange Distribution List member has been added successfully. Parameters: Member=" & item.Text
                        Dim LogDetailedMessage As String = "Exchange DistributionList member has been added successfully. Parameters: DistributionListID=" & DListId & " " & DLEmail & ", Member=" & item.Text
                        Call SystemSettings.InsertAuditLog(Now, 13, 5, LogMessage, LogDetailedMessage, 1, Page.Session("AuditAccount"))
                    Catch ex As Exception

                    End Try

                Next
                Result = True
                Msg_Success(Page.Master, Resources.Content.Exch00923)
            End If
        Catch ex As Exception
            Result = False
            Try
                ' The short log message leaves out the member; only the detailed one names the
                ' list and the last ItemText.
                Dim LogMessage As String = "Error while adding Exchange DistributionList member. ExceptionDetails: " & ex.Message
                Dim LogDetailedMessage As String = "Error while adding Exchange DistributionList member. ExceptionDetails: " & ex.Message & " Parameters: DistributionListID=" & DListId & " " & DLEmail & ", Member=" & ItemText
                Call SystemSettings.InsertAuditLog(Now, 13, 5, LogMessage, LogDetailedMessage, 2, Page.Session("AuditAccount"))
            Catch ex1 As Exception

            End Try
            Helper.Msg_Error(Page.Master, Resources.Content.EGN0000001 & " : " & ex.Message)
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Remove Dl members
    ''' </summary>
    ''' <param name="DListId"></param>
    ''' <param name="Page"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RemoveDLMembers(ByVal DListId As String, _
    ByVal Page As Page, _
    ByVal OneMemberIsRequired As Boolean, _
    ByVal UCListMember As SelectableUserControl, _
    ByVal CompanyId As String, _
    ByVal CustomerId As String, _
    ByVal ExHostingID As String, _
    ByVal OrganizationID As String, _
    ByVal ActionBy As String) As Boolean
        ' Mirror of the SelectableUserControl AddDLMembers that queues removal jobs instead: codes
        ' 21, 58, 81 and 59 for mailbox, contact, mail user and list. The same RoomList rules
        ' apply: non-room mailboxes and the list itself are skipped without an audit entry, and
        ' contacts, mail users and lists on a RoomList queue nothing but are still logged as
        ' removed.
        Dim DR As SqlClient.SqlDataReader
        Dim Result As Boolean = True
        Dim ItemText As String = ""
        Dim DLEmail As String = ""
        Try
            DLEmail = Exchange2007.HMC40.GetDListPrimaryEmail(DListId)
            DR = Exchange2007.Standalone.GetDistributionList(DListId)
            DR.Read()
            Dim DistListType As DistributionListType = DR("DistributionListType")
            DR.Close()
            Dim SelectedItems As ListItemCollection = UCListMember.GetSelectedListItems
            If SelectedItems.Count = 0 Then
                Helper.Msg_Error(Page.Master, Resources.Content.GN0000311)
                Result = False
            End If
            If Result = True Then
                Dim EntID As String = ""
                Dim EntType As String = ""
                For Each item As System.Web.UI.WebControls.ListItem In SelectedItems
                    EntID = item.Value
                    Dim SplitKey As String
                    If EntID.Contains("↝") Then
                        SplitKey = "↝"
                    Else
                        SplitKey = "|"
                    End If
                    EntType = EntID.Split(SplitKey)(1)
                    ' From here EntID is the id part, which cannot contain the separator it was
                    ' split on, so each later EntID.Split(SplitKey)(0) returns the same id
                    ' unchanged.
                    EntID = EntID.Split(SplitKey)(0)
                    If EntType = "mailbox" Then
                        DR = Exchange2007.HMC40.GetMBDetail(EntID.Split(SplitKey)(0))
                        DR.Read()
                        Dim LDAPURL As String = DR("UserLDAPUrl")
                        ItemText = DR("MailboxDisplayName")
                        Dim MBType As String = DR("MailboxType")
                        DR.Close()
                        Dim MBEmail As String = Exchange2007.HMC40.GetPrimaryEmailByMBID(EntID.Split(SplitKey)(0))

                        If DistListType = DistributionListType.RoomList And Not MBType.ToLower.Equals("room mailbox") Then
                            Continue For
                        End If

                        ' The job text reads "Remove ... in Distribution list", and the member id
                        ' and DListId are passed as in the add path.
                        Exchange2007.Standalone.Insert_ExchangeGroupJobs("Remove MailBox " & ItemText & " [" & MBEmail & "] in Distribution list " & DLEmail & ".", CompanyId, CustomerId, ExHostingID, OrganizationID, EntID.Split(SplitKey)(0), 21, Now, ActionBy, DListId, ExchangeGroupActionsAccountType.DistributionList, ItemText & " [" & MBEmail & "]×" & DLEmail)
                    ElseIf EntType = "contact" Then
                        If Not DistListType = DistributionListType.RoomList Then
                            DR = Exchange2007.HMC40.GetMailContact(EntID.Split(SplitKey)(0))
                            DR.Read()
                            ItemText = DR("MailContactDisplayName")
                            Dim EXTEmail As String = DR("ExternalEmailAddress")
                            Dim LDAPURL As String = DR("ContactLDAPUrl")
                            DR.Close()
                            Exchange2007.Standalone.Insert_ExchangeGroupJobs("Remove Mail Contact " & ItemText & " [" & EXTEmail & "] in Distribution list " & DLEmail & ".", CompanyId, CustomerId, ExHostingID, OrganizationID, EntID.Split(SplitKey)(0), 58, Now, ActionBy, DListId, ExchangeGroupActionsAccountType.DistributionList, ItemText & " [" & EXTEmail & "]×" & DLEmail)
                        End If
                    ElseIf EntType = "mailuser" Then
                        If Not DistListType = DistributionListType.RoomList Then
                            DR = Exchange2007.Standalone.GetMailUser(OrganizationID, EntID.Split(SplitKey)(0))
                            DR.Read()
                            ItemText = DR("DisplayName")
                            Dim EXTEmail As String = DR("ExternalEmailAddress")
                            Dim LDAPURL As String = DR("UserLDAPURL")
                            DR.Close()
                            Exchange2007.Standalone.Insert_ExchangeGroupJobs("Remove Mail User " & ItemText & " [" & EXTEmail & "] in Distribution list " & DLEmail & ".", CompanyId, CustomerId, ExHostingID, OrganizationID, EntID.Split(SplitKey)(0), 81, Now, ActionBy, DListId, ExchangeGroupActionsAccountType.DistributionList, ItemText & " [" & EXTEmail & "]×" & DLEmail)
                        End If
                    ElseIf EntType = "distlist" Then
                        If Not DistListType = DistributionListType.RoomList Then
                            If DListId = EntID.Split(SplitKey)(0) Then
                                Continue For
                            Else
                                DR = Exchange2007.HMC40.GetDistributionList(EntID.Split(SplitKey)(0))
                                DR.Read()
                                ItemText = DR("DistListName")
                                Dim pEmail As String = DR("EmailAddress")
                                Dim LDAPURL As String = DR("LDAPGroup")
                                DR.Close()
                                Exchange2007.Standalone.Insert_ExchangeGroupJobs("Remove Distribution List " & ItemText & " [" & pEmail & "] in Distribution list " & DLEmail & ".", CompanyId, CustomerId, ExHostingID, OrganizationID, EntID.Split(SplitKey)(0), 59, Now, ActionBy, DListId, ExchangeGroupActionsAccountType.DistributionList, ItemText & " [" & pEmail & "]×" & DLEmail)
                            End If
                        End If
                    End If
                    Try
                        Dim LogMessage As String = "Exchange Distribution List member has been removed successfully. Parameters: Member=" & item.Text
                        Dim LogDetailedMessage As String = "Exchange DistributionList member has been removed successfully. Parameters: DistributionListID=" & DListId & " " & DLEmail & ", Member=" & item.Text
                        Call SystemSettings.InsertAuditLog(Now, 13, 5, LogMessage, LogDetailedMessage, 1, Page.Session("AuditAccount"))
                    Catch ex As Exception

                    End Try
                Next
                Result = True
                ' The same Exch00923 success text is shown as for adding members.
                Msg_Success(Page.Master, Resources.Content.Exch00923)
            End If
        Catch ex As Exception
            Result = False
            Try
                Dim LogMessage As String = "Error while removing Exchange DistributionList member. ExceptionDetails: " & ex.Message & " Parameters: DLEmail=" & DLEmail & ", Member=" & ItemText
                Dim LogDetailedMessage As String = "Error while removing Exchange DistributionList member. ExceptionDetails: " & ex.Message & " Parameters: DistributionListID=" & DListId & " " & DLEmail & ", Member=" & ItemText
                Call SystemSettings.InsertAuditLog(Now, 13, 5, LogMessage, LogDetailedMessage, 2, Page.Session("AuditAccount"))
            Catch ex1 As Exception

            End Try
            Helper.Msg_Error(Page.Master, Resources.Content.EGN0000001 & " : " & ex.Message)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Binds a ListControl with every mailbox of the organization, its enabled mail contacts and
    ''' its enabled distribution groups other than DistListID, sorted by display text. No membership
    ''' test is made, so current members are listed too. Each source has its own Try with an empty
    ''' Catch, so a source whose call throws adds no rows, or only those read before the failure,
    ''' and the others still load.
    ''' </summary>
    Public Shared Sub PopulateMailboxesAndContactsNonMembers(ByRef List As ListControl, ByVal OrganizationID As String, ByVal DistListID As String)
        Dim DR As SqlDataReader
        Dim Dt As New DataTable
        Dt.Columns.Add("ItemText", Type.GetType("System.String"))
        Dt.Columns.Add("ItemValue", Type.GetType("System.String"))
        Dt.AcceptChanges()
        List.Items.Clear()
        Try
            DR = Exchange2007.Standalone.GetMailboxesByOrganizationID2(OrganizationID, "", "")
            While DR.Read
                Dim nRow As DataRow
                nRow = Dt.NewRow
                nRow.Item("ItemText") = DR("MailboxDisplayName") & " - " & DR("EmailAddress") & " (Mailbox)"
                ' Values take the form id↝mailbox↝<LDAP URL>; AddDLMembers and RemoveDLMembers
                ' read only the first two parts.
                nRow.Item("ItemValue") = DR("MailboxID") & "↝" & "mailbox" & "↝" & DR("UserLDAPUrl")
                Dt.Rows.Add(nRow)
            End While
            DR.Close()
        Catch ex As Exception

        End Try

        Try
            ' Contacts are keyed by the hosted organization id from GetHostedOrgIDByExOrgID, while
            ' mailboxes and lists use OrganizationID directly; the trailing arguments are passed
            ' as they stand.
            DR = Exchange2007.Standalone.GetMailContacts(Exchange2007.Common.GetHostedOrgIDByExOrgID(OrganizationID), "", "", "", "", "1")
            While DR.Read
                ' Disabled contacts are left out; only rows whose Disabled is False are added.
                If DR("Disabled") = False Then
                    Dim nRow As DataRow
                    nRow = Dt.NewRow
                    nRow.Item("ItemText") = DR("MailContactDisplayName") & " - " & DR("ExternalEmailAddress") & " (Contact)"
                    nRow.Item("ItemValue") = DR("MailContactID") & "↝" & "contact" & "↝" & DR("ContactLDAPUrl")
                    Dt.Rows.Add(nRow)
                End If
            End While
            DR.Close()
        Catch ex As Exception

        End Try
        Try
            DR = Exchange2007.Standalone.GetDistributionLists(OrganizationID, "", "", "")
            While DR.Read
                If DR("Disabled") = False Then
                    ' The list being edited is excluded by comparing its id with DistListID under
                    ' late binding.
                    If Not DR("DistListID") = DistListID Then

                        ' Only the DistributionGroup type passes here; security groups, dynamic
                        ' lists and room lists are left out.
                        If (DR("DistributionListType") = DistributionListType.DistributionGroup) Then
                            Dim nRow As DataRow
                            nRow = Dt.NewRow
                            nRow.Item("ItemText") = DR("DistListName") & " - " & DR("EmailAddress") & " (Group)"
                            nRow.Item("ItemValue") = DR("DistListID") & "↝" & "distlist" & "↝" & DR("LDAPGroup")
                            Dt.Rows.Add(nRow)

                        End If
                    End If
                End If
            End While
            DR.Close()
        Catch ex As Exception

        End Try

        Dt.AcceptChanges()
        ' Binding to the sorted DefaultView, not the table itself, gives the control its
        ' alphabetical order by ItemText.
        Dt.DefaultView.Sort = "ItemText Asc"
        List.DataTextField = "ItemText"
        List.DataValueField = "ItemValue"
        List.DataSource = Dt.DefaultView
        List.DataBind()
    End Sub

    ''' <summary>
    ''' Fills the except-if picker with every entity of the organization except the list itself,
    ''' using ^ instead of ↝ in the values: id^type^LDAP URL. An exception whose message contains
    ''' "no record" means an empty organization and yields an empty picker; any other exception is
    ''' rethrown. Items with identical text and value are kept once, after sorting.
    ''' </summary>
    Public Shared Sub PopulateDynamicDLExceptIf(ByRef UC_ExceptIfDDL As SelectableUserControl, ByVal OrganizationID As String, ByVal DistListID As String)
        Dim dt As New DataTable
        dt.Columns.Add("ItemText", Type.GetType("System.String"))
        dt.Columns.Add("ItemValue", Type.GetType("System.String"))
        dt.AcceptChanges()
        Dim dt_members As DataTable = Nothing
        Try
            dt_members = Exchange2007.Common.GetAllUPNAndLDAPOfEntitiesInOrg(Nothing, OrganizationID)
        Catch ex As Exception
            ' Only the "no record" case is tolerated; dt_members then stays Nothing and the loop
            ' below is skipped.
            If Not ex.Message.ToLower.Contains("no record") Then
                Throw ex
            End If
        End Try

        If dt_members IsNot Nothing Then
            For Each dRow As DataRow In dt_members.Rows
                ' Only the entity of type "distlist" whose id equals DistListID is skipped; an
                ' entity of another type that shares that id value is still listed.
                If dRow("EntityType") = "distlist" And DistListID = dRow("EntityId") Then
                    Continue For
                Else
                    Dim nRow As DataRow
                    nRow = dt.NewRow
                    ' The entity type appears in parentheses exactly as returned, e.g.
                    ' "(distlist)", rather than the "(Group)" or "(Mailbox)" used by the other
                    ' pickers.
                    nRow.Item("ItemText") = dRow("DisplayName") & " - " & dRow("UPN") & " (" & dRow("EntityType") & ")"
                    nRow.Item("ItemValue") = dRow("EntityId") & "^" & dRow("EntityType") & "^" & dRow("LDAPUrl")
                    dt.Rows.Add(nRow)
                End If
            Next
        End If
        dt.AcceptChanges()
        dt.DefaultView.Sort = "ItemText Asc"
        Dim collection As New List(Of System.Web.UI.WebControls.ListItem)()
        ' Iterating the DefaultView gives the sorted order; iterating dt.Rows would ignore the
        ' sort.
        For Each DRow As DataRowView In dt.DefaultView
            Dim item As New System.Web.UI.WebControls.ListItem
            item.Text = DRow("ItemText")
            item.Value = DRow("ItemValue")
            ' The duplicate test compares text and value case-sensitively against every earlier
            ' item, so an entity returned twice appears once; the work grows with the square of
            ' the item count.
            If Not collection.Exists(Function(i As System.Web.UI.WebControls.ListItem)
                                         Return i.Text.Equals(item.Text) AndAlso i.Value.Equals(item.Value)
                                     End Function) Then
                collection.Add(item)
            End If
        Next
        UC_ExceptIfDDL.FillSelectable(collection)
    End Sub

    ''' <summary>
    ''' SelectableUserControl version that also lists mail users and can include security groups.
    ''' Mailboxes, active mail users, enabled contacts and enabled groups are gathered in separate
    ''' Try blocks, sorted by display text and passed to FillSelectable; as in the ListControl
    ''' version no membership test is made.
    ''' </summary>
    Public Shared Sub PopulateMailboxesAndContactsNonMembers(ByRef UCListMember As SelectableUserControl, ByVal OrganizationID As String, ByVal DistListID As String, ByVal skipSecurityGroup As Boolean)
        Dim DR As SqlDataReader
        Dim Dt As New DataTable
        Dt.Columns.Add("ItemText", Type.GetType("System.String"))
        Dt.Columns.Add("ItemValue", Type.GetType("System.String"))
        Dt.AcceptChanges()
        Try
            DR = Exchange2007.Standalone.GetMailboxesByOrganizationID2(OrganizationID, "", "")
            While DR.Read
                Dim nRow As DataRow
                nRow = Dt.NewRow
                nRow.Item("ItemText") = DR("MailboxDisplayName") & " - " & DR("EmailAddress") & " (Mailbox)"
                nRow.Item("ItemValue") = DR("MailboxID") & "↝" & "mailbox" & "↝" & DR("UserLDAPUrl")
                Dt.Rows.Add(nRow)
            End While
            DR.Close()
        Catch ex As Exception

        End Try

        Try
            ' The call passes 0 where AddDLMembers passes a single mail-user id, and every
            ' returned row is read; only rows whose Status text is "1" are listed.
            DR = Exchange2007.Standalone.GetMailUser(OrganizationID, 0)
            While DR.Read
                If DR("Status").ToString = "1" Then
                    Dim nRow As DataRow
                    nRow = Dt.NewRow
                    nRow.Item("ItemText") = DR("DisplayName") & " - " & DR("ExternalEmailAddress") & " (MailUser)"
                    nRow.Item("ItemValue") = DR("MailUserId") & "↝" & "mailuser" & "↝" & DR("UserLDAPUrl")
                    Dt.Rows.Add(nRow)
                End If
            End While
            DR.Close()
        Catch ex As Exception

        End Try

        Try
            DR = Exchange2007.Standalone.GetMailContacts(Exchange2007.Common.GetHostedOrgIDByExOrgID(OrganizationID), "", "", "", "", "1")
            While DR.Read
                If DR("Disabled") = False Then
                    Dim nRow As DataRow
                    nRow = Dt.NewRow
                    nRow.Item("ItemText") = DR("MailContactDisplayName") & " - " & DR("ExternalEmailAddress") & " (Contact)"
                    nRow.Item("ItemValue") = DR("MailContactID") & "↝" & "contact" & "↝" & DR("ContactLDAPUrl")
                    Dt.Rows.Add(nRow)
                End If
            End While
            DR.Close()
        Catch ex As Exception

        End Try
        Try
            DR = Exchange2007.Standalone.GetDistributionLists(OrganizationID, "", "", "")
            While DR.Read
                If DR("Disabled") = False Then
                    If Not DR("DistListID") = DistListID Then
                        ' Distribution groups and dynamic lists always pass; security groups pass
                        ' only when skipSecurityGroup is False. Example: a SecurityGroup with
                        ' skipSecurityGroup True is left out, and a room list never passes.
                        If (DR("DistributionListType") = DistributionListType.DistributionGroup) Or (DR("DistributionListType") = DistributionListType.DynamicDL) Or (DR("DistributionListType") = DistributionListType.SecurityGroup And skipSecurityGroup = False) Then
                            Dim nRow As DataRow
                            nRow = Dt.NewRow
                            nRow.Item("ItemText") = DR("DistListName") & " - " & DR("EmailAddress") & " (Group)"
                            nRow.Item("ItemValue") = DR("DistListID") & "↝" & "distlist" & "↝" & DR("LDAPGroup")
                            Dt.Rows.Add(nRow)
                        End If
                    End If
                End If
            End While
            DR.Close()
        Catch ex As Exception

        End Try

        Dt.AcceptChanges()
        Dt.DefaultView.Sort = "ItemText Asc"
        Dim collection As New List(Of System.Web.UI.WebControls.ListItem)()
        For Each DRow As DataRowView In Dt.DefaultView
            Dim item As New System.Web.UI.WebControls.ListItem
            item.Text = DRow("ItemText")
            item.Value = DRow("ItemValue")
            collection.Add(item)
        Next
        ' FillSelectable gets the list alone here, without the True used by the permission
        ' overloads.
        UCListMember.FillSelectable(collection)
    End Sub

    ''' <summary>
    ''' Fills a DropDownList with all mailboxes, enabled contacts and every enabled list of any
    ''' type, with no list excluded, sorted by display text.
    ''' </summary>
    Public Shared Sub PopulateMailboxesAndContacts(ByRef List As System.Web.UI.WebControls.DropDownList, ByVal OrganizationID As String)
        List.Items.Clear()
        Dim DR As SqlDataReader
        Dim Dt As New DataTable
        Dt.Columns.Add("ItemText", Type.GetType("System.String"))
        Dt.Columns.Add("ItemValue", Type.GetType("System.String"))
        Dt.AcceptChanges()
        List.Items.Clear()
        Try
            DR = Exchange2007.Standalone.GetMailboxesByOrganizationID2(OrganizationID, "", "")
            While DR.Read
                Dim nRow As DataRow
                nRow = Dt.NewRow
                nRow.Item("ItemText") = DR("MailboxDisplayName") & " - " & DR("EmailAddress") & " (Mailbox)"
                nRow.Item("ItemValue") = DR("MailboxID") & "↝" & "mailbox" & "↝" & DR("UserLDAPUrl")
                Dt.Rows.Add(nRow)
            End While
            DR.Close()
        Catch ex As Exception

        End Try

        Try
            DR = Exchange2007.Standalone.GetMailContacts(Exchange2007.Common.GetHostedOrgIDByExOrgID(OrganizationID), "", "", "", "", "1")
            While DR.Read
                If DR("Disabled") = False Then
                    Dim nRow As DataRow
                    nRow = Dt.NewRow
                    nRow.Item("ItemText") = DR("MailContactDisplayName") & " - " & DR("ExternalEmailAddress") & " (Contact)"
                    nRow.Item("ItemValue") = DR("MailContactID") & "↝" & "contact" & "↝" & DR("ContactLDAPUrl")
                    Dt.Rows.Add(nRow)
                End If
            End While
            DR.Close()
        Catch ex As Exception

        End Try
        Try
            DR = Exchange2007.Standalone.GetDistributionLists(OrganizationID, "", "", "")
            While DR.Read
                If DR("Disabled") = False Then
                    Dim nRow As DataRow
                    nRow = Dt.NewRow
                    ' No DistributionListType filter is applied here, so room lists, security
                    ' groups and dynamic lists all appear.
                    nRow.Item("ItemText") = DR("DistListName") & " - " & DR("EmailAddress") & " (Group)"
                    nRow.Item("ItemValue") = DR("DistListID") & "↝" & "distlist" & "↝" & DR("LDAPGroup")
                    Dt.Rows.Add(nRow)
                End If
            End While
            DR.Close()
        Catch ex As Exception

        End Try

        Dt.AcceptChanges()
        Dt.DefaultView.Sort = "ItemText Asc"
        List.DataTextField = "ItemText"
        List.DataValueField = "ItemValue"
        List.DataSource = Dt.DefaultView
        List.DataBind()
    End Sub
    ''' <summary>
    ''' ListControl version that lists every enabled list type but leaves out DistListID.
    ''' </summary>
    Public Shared Sub PopulateMailboxesAndContacts(ByRef List As ListControl, ByVal OrganizationID As String, ByVal DistListID As String)
        List.Items.Clear()
        Dim DR As SqlDataReader
        Dim Dt As New DataTable
        Dt.Columns.Add("ItemText", Type.GetType("System.String"))
        Dt.Columns.Add("ItemValue", Type.GetType("System.String"))
        Dt.AcceptChanges()
        List.Items.Clear()
        Try
            DR = Exchange2007.Standalone.GetMailboxesByOrganizationID2(OrganizationID, "", "")
            While DR.Read
                Dim nRow As DataRow
                nRow = Dt.NewRow
                nRow.Item("ItemText") = DR("MailboxDisplayName") & " - " & DR("EmailAddress") & " (Mailbox)"
                nRow.Item("ItemValue") = DR("MailboxID") & "↝" & "mailbox" & "↝" & DR("UserLDAPUrl")
                Dt.Rows.Add(nRow)
            End While
            DR.Close()
        Catch ex As Exception

        End Try

        Try
            DR = Exchange2007.Standalone.GetMailContacts(Exchange2007.Common.GetHostedOrgIDByExOrgID(OrganizationID), "", "", "", "", "1")
            While DR.Read
                If DR("Disabled") = False Then
                    Dim nRow As DataRow
                    nRow = Dt.NewRow
                    nRow.Item("ItemText") = DR("MailContactDisplayName") & " - " & DR("ExternalEmailAddress") & " (Contact)"
                    nRow.Item("ItemValue") = DR("MailContactID") & "↝" & "contact" & "↝" & DR("ContactLDAPUrl")
                    Dt.Rows.Add(nRow)
                End If
            End While
            DR.Close()
        Catch ex As Exception

        End Try
        Try
            DR = Exchange2007.Standalone.GetDistributionLists(OrganizationID, "", "", "")
            While DR.Read
                If DR("Disabled") = False Then
                    If Not DR("DistListID") = DistListID Then
                        Dim nRow As DataRow
                        nRow = Dt.NewRow
                        nRow.Item("ItemText") = DR("DistListName") & " - " & DR("EmailAddress") & " (Group)"
                        nRow.Item("ItemValue") = DR("DistListID") & "↝" & "distlist" & "↝" & DR("LDAPGroup")
                        Dt.Rows.Add(nRow)
                    End If
                End If
            End While
            DR.Close()
        Catch ex As Exception

        End Try
        Dt.AcceptChanges()
        Dt.DefaultView.Sort = "ItemText Asc"
        List.DataTextField = "ItemText"
        List.DataValueField = "ItemValue"
        List.DataSource = Dt.DefaultView
        List.DataBind()
    End Sub
    ''' <summary>
    ''' Mailboxes are always included. The flags add mail users, contacts and groups. Groups need
    ''' IncludeDLs, distribution and security groups pass, and dynamic lists pass only with
    ''' IncludeDynamicDL. The list itself is always excluded.
    ''' </summary>
    Public Shared Sub PopulateMailboxesAndContacts(ByRef UCSelectableSelected As SelectableUserControl, ByVal OrganizationID As String, ByVal DistListID As String, ByVal IncludeContacts As Boolean, ByVal IncludeDLs As Boolean, ByVal IncludeDynamicDL As Boolean, Optional ByVal IncludeMailUsers As Boolean = False)
        Dim DR As SqlDataReader
        Dim Dt As New DataTable
        Dt.Columns.Add("ItemText", Type.GetType("System.String"))
        Dt.Columns.Add("ItemValue", Type.GetType("System.String"))
        Dt.AcceptChanges()
        Try
            DR = Exchange2007.Standalone.GetMailboxesByOrganizationID2(OrganizationID, "", "")
            While DR.Read
                Dim nRow As DataRow
                nRow = Dt.NewRow
                nRow.Item("ItemText") = DR("MailboxDisplayName") & " - " & DR("EmailAddress") & " (Mailbox)"
                nRow.Item("ItemValue") = DR("MailboxID") & "↝" & "mailbox" & "↝" & DR("UserLDAPUrl")
                Dt.Rows.Add(nRow)
            End While
            DR.Close()
        Catch ex As Exception

        End Try

        ' IncludeMailUsers defaults to False, so callers that omit it get no mail users; when
        ' included, only rows whose Status text is "1" are listed.
        If IncludeMailUsers Then
            Try
                DR = Exchange2007.Standalone.GetMailUser(OrganizationID, 0)
                While DR.Read
                    If DR("Status").ToString.Equals("1") Then
                        Dim nRow As DataRow
                        nRow = Dt.NewRow
                        nRow.Item("ItemText") = DR("DisplayName") & " - " & DR("ExternalEmailAddress") & " (MailUser)"
                        nRow.Item("ItemValue") = DR("MailUserId") & "↝" & "mailuser" & "↝" & DR("UserLDAPUrl")
                        Dt.Rows.Add(nRow)
                    End If
                End While
                DR.Close()
            Catch ex As Exception

            End Try
        End If

        If IncludeContacts Then
            Try
                DR = Exchange2007.Standalone.GetMailContacts(Exchange2007.Common.GetHostedOrgIDByExOrgID(OrganizationID), "", "", "", "", "1")
                While DR.Read
                    If DR("Disabled") = False Then
                        Dim nRow As DataRow
                        nRow = Dt.NewRow
                        nRow.Item("ItemText") = DR("MailContactDisplayName") & " - " & DR("ExternalEmailAddress") & " (Contact)"
                        nRow.Item("ItemValue") = DR("MailContactID") & "↝" & "contact" & "↝" & DR("ContactLDAPUrl")
                        Dt.Rows.Add(nRow)
                    End If
                End While
                DR.Close()
            Catch ex As Exception

            End Try
        End If
        Try
            DR = Exchange2007.Standalone.GetDistributionLists(OrganizationID, "", "", "")
            While DR.Read
                If DR("Disabled") = False Then
                    ' Any list type other than the three named, such as RoomList, never passes.
                    ' The And operators evaluate every operand, so the type column is read for
                    ' each enabled row even when IncludeDLs is False.
                    If Not DR("DistListID") = DistListID And IncludeDLs And ((DR("DistributionListType") = DistributionListType.DistributionGroup) Or (DR("DistributionListType") = DistributionListType.SecurityGroup) Or (IncludeDynamicDL And DR("DistributionListType") = DistributionListType.DynamicDL)) Then
                        Dim nRow As DataRow
                        nRow = Dt.NewRow
                        nRow.Item("ItemText") = DR("DistListName") & " - " & DR("EmailAddress") & " (Group)"
                        nRow.Item("ItemValue") = DR("DistListID") & "↝" & "distlist" & "↝" & DR("LDAPGroup")
                        Dt.Rows.Add(nRow)
                    End If
                End If
            End While
            DR.Close()
        Catch ex As Exception

        End Try
        Dt.AcceptChanges()
        Dt.DefaultView.Sort = "ItemText Asc"
        Dim collection As New List(Of System.Web.UI.WebControls.ListItem)()
        For Each DRow As DataRowView In Dt.DefaultView
            Dim item As New System.Web.UI.WebControls.ListItem
            item.Text = DRow("ItemText")
            item.Value = DRow("ItemValue")
            collection.Add(item)
        Next
        UCSelectableSelected.FillSelectable(collection)
    End Sub
    ''' <summary>
    ''' Lists every enabled list of the organization, of any type, in the same id↝distlist↝LDAP
    ''' format sorted by name, with no list left out.
    ''' </summary>
    Public Shared Sub PopulateDLs(ByRef UCListMember As SelectableUserControl, ByVal OrganizationID As String)
        Dim DR As SqlDataReader
        Dim Dt As New DataTable
        Dt.Columns.Add("ItemText", Type.GetType("System.String"))
        Dt.Columns.Add("ItemValue", Type.GetType("System.String"))
        Dt.AcceptChanges()
        Try
            DR = Exchange2007.Standalone.GetDistributionLists(OrganizationID, "", "", "")
            While DR.Read
                If DR("Disabled") = False Then
                    Dim nRow As DataRow
                    nRow = Dt.NewRow
                    nRow.Item("ItemText") = DR("DistListName") & " - " & DR("EmailAddress") & " (Group)"
                    nRow.Item("ItemValue") = DR("DistListID") & "↝" & "distlist" & "↝" & DR("LDAPGroup")
                    Dt.Rows.Add(nRow)
                End If
            End While
            DR.Close()
        Catch ex As Exception

        End Try
        Dt.AcceptChanges()
        Dt.DefaultView.Sort = "ItemText Asc"
        Dim collection As New List(Of System.Web.UI.WebControls.ListItem)()
        For Each DRow As DataRowView In Dt.DefaultView
            Dim item As New System.Web.UI.WebControls.ListItem
            item.Text = DRow("ItemText")
            item.Value = DRow("ItemValue")
            collection.Add(item)
        Next
        UCListMember.FillSelectable(collection)
    End Sub
    ''' <summary>
    ''' Binds room mailboxes from GetRoomMailboxesByOrganizationId with type "mailbox" in the value,
    ''' so AddDLMembers takes its mailbox path, where a RoomList target still checks each
    ''' MailboxType. No membership test is made.
    ''' </summary>
    Public Shared Sub PopulateRoomMailboxesNonMembers(ByRef List As ListControl, ByVal OrganizationID As String)
        Dim DR As SqlDataReader
        Dim Dt As New DataTable
        Dt.Columns.Add("ItemText", Type.GetType("System.String"))
        Dt.Columns.Add("ItemValue", Type.GetType("System.String"))
        Dt.AcceptChanges()
        List.Items.Clear()
        Try
            DR = Exchange2007.Standalone.GetRoomMailboxesByOrganizationId(OrganizationID)
            While DR.Read
                Dim nRow As DataRow
                nRow = Dt.NewRow
                nRow.Item("ItemText") = DR("MailboxDisplayName") & " - " & DR("EmailAddress") & " (Mailbox)"
                nRow.Item("ItemValue") = DR("MailboxID") & "↝" & "mailbox" & "↝" & DR("UserLDAPUrl")
                Dt.Rows.Add(nRow)
            End While
            DR.Close()
        Catch ex As Exception

        End Try
        Dt.AcceptChanges()
        Dt.DefaultView.Sort = "ItemText Asc"
        List.DataTextField = "ItemText"
        List.DataValueField = "ItemValue"
        List.DataSource = Dt.DefaultView
        List.DataBind()
    End Sub
    ''' <summary>
    ''' SelectableUserControl counterpart of the room-mailbox binding, sorted the same way.
    ''' </summary>
    Public Shared Sub PopulateRoomMailboxesNonMembers(ByRef UCListMember As SelectableUserControl, ByVal OrganizationID As String)
        Dim DR As SqlDataReader
        Dim Dt As New DataTable
        Dt.Columns.Add("ItemText", Type.GetType("System.String"))
        Dt.Columns.Add("ItemValue", Type.GetType("System.String"))
        Dt.AcceptChanges()
        Try
            DR = Exchange2007.Standalone.GetRoomMailboxesByOrganizationId(OrganizationID)
            While DR.Read
                Dim nRow As DataRow
                nRow = Dt.NewRow
                nRow.Item("ItemText") = DR("MailboxDisplayName") & " - " & DR("EmailAddress") & " (Mailbox)"
                nRow.Item("ItemValue") = DR("MailboxID") & "↝" & "mailbox" & "↝" & DR("UserLDAPUrl")
                Dt.Rows.Add(nRow)
            End While
            DR.Close()
        Catch ex As Exception

        End Try
        Dt.AcceptChanges()
        Dt.DefaultView.Sort = "ItemText Asc"
        Dim collection As New List(Of System.Web.UI.WebControls.ListItem)()
        For Each DRow As DataRowView In Dt.DefaultView
            Dim item As New System.Web.UI.WebControls.ListItem
            item.Text = DRow("ItemText")
            item.Value = DRow("ItemValue")
            collection.Add(item)
        Next
        UCListMember.FillSelectable(collection)
    End Sub
    ''' <summary>
    ''' Adds items straight to the control in reader order, with no sort; a failing read leaves the
    ''' items added before it.
    ''' </summary>
    Public Shared Sub PopulateMailboxes(ByRef List As ListControl, ByVal OrganizationID As String)
        List.Items.Clear()
        Dim DR As SqlDataReader
        Try
            DR = Exchange2007.Standalone.GetMailboxesByOrganizationID2(OrganizationID, "", "")
            While DR.Read
                Dim item As New System.Web.UI.WebControls.ListItem(DR("MailboxDisplayName") & " - " & DR("EmailAddress") & " (Mailbox)", DR("MailboxID") & "↝" & "mailbox" & "↝" & DR("UserLDAPUrl"))
                List.Items.Add(item)
            End While
            DR.Close()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Optionally leaves out mailboxes whose MailboxType is exactly "Shared Mailbox"; the match is
    ''' case-sensitive, and items keep reader order.
    ''' </summary>
    Public Shared Sub PopulateMailboxes(ByRef UCSendAS As SelectableUserControl, ByVal OrganizationID As String, Optional ByVal SkipSharedMailboxes As Boolean = False)
        Dim DR As SqlDataReader = Nothing
        Dim collection As New List(Of System.Web.UI.WebControls.ListItem)()
        Try
            DR = Exchange2007.Standalone.GetMailboxesByOrganizationID2(OrganizationID, "", "")
            While DR.Read
                If SkipSharedMailboxes AndAlso DR("MailboxType") = "Shared Mailbox" Then
                    Continue While
                Else
                    Dim item As New System.Web.UI.WebControls.ListItem(DR("MailboxDisplayName") & " - " & DR("EmailAddress") & " (Mailbox)", DR("MailboxID") & "↝" & "mailbox" & "↝" & DR("UserLDAPUrl"))
                    collection.Add(item)
                End If
            End While
            DR.Close()
        Catch ex As Exception

        End Try
        UCSendAS.FillSelectable(collection)
    End Sub
    ''' <summary>
    ''' Same as PopulateMailboxes for a SelectableUserControl, but values are only id↝mailbox
    ''' without the LDAP URL; splitting on ↝ still yields the id at index 0 and the type at index 1.
    ''' </summary>
    Public Shared Sub PopulateMailboxesForSignatures(ByRef UCSendAS As SelectableUserControl, ByVal OrganizationID As String, Optional ByVal SkipSharedMailboxes As Boolean = False)
        Dim DR As SqlDataReader = Nothing
        Dim collection As New List(Of System.Web.UI.WebControls.ListItem)()
        Try
            DR = Exchange2007.Standalone.GetMailboxesByOrganizationID2(OrganizationID, "", "")
            While DR.Read
                If SkipSharedMailboxes AndAlso DR("MailboxType") = "Shared Mailbox" Then
                    Continue While
                Else
                    Dim item As New System.Web.UI.WebControls.ListItem(DR("MailboxDisplayName") & " - " & DR("EmailAddress") & " (Mailbox)", DR("MailboxID") & "↝" & "mailbox")
                    collection.Add(item)
                End If
            End While
            DR.Close()
        Catch ex As Exception

        End Try
        UCSendAS.FillSelectable(collection)
    End Sub
    ''' <summary>
    ''' Builds "aliases↝forward↝flag" from user input, keeping only addresses whose domain is in
    ''' CommaSeparatedValidDomains and aliases that CheckAliasInUse reports as free. Example:
    ''' aliases "A@d1; b@d2", domains "d1", forward "F@d1" and "Yes" give " a@d1↝f@d1↝1": the d2
    ''' alias fails the domain test, kept values are lowercased, and the alias part keeps its
    ''' leading space.
    ''' </summary>
    Public Shared Function GetAliasAndFwd(ByVal ForwardingEmailAddress As String, ByVal StoreAndForward As String, ByVal SemiColonSeparatedEmailAliases As String, ByVal CommaSeparatedValidDomains As String, ByVal OrganizationId As String, ByVal Cmd As SqlCommand) As String
        ' Spaces are removed and the list is wrapped in commas, so ",d1,d2," is searched for
        ' ",<domain>," and only whole domains match; "sub.d1" does not match "d1".
        CommaSeparatedValidDomains = CommaSeparatedValidDomains.Replace(" ", "") : CommaSeparatedValidDomains = "," & CommaSeparatedValidDomains & ","
        Dim MailDetails As String = ""
        If SemiColonSeparatedEmailAliases IsNot Nothing AndAlso Not SemiColonSeparatedEmailAliases.Trim = "" Then
            Dim AddNewAliases() As String
            ' NewAliases starts as a single space, so the alias part always begins with a space,
            ' and when no alias passes it is just " ".
            Dim NewAliases As String = " "
            AddNewAliases = SemiColonSeparatedEmailAliases.Split(";")
            For Each Item As String In AddNewAliases
                Try
                    ' An alias without "@" makes index 1 throw and the empty Catch skips it. The
                    ' domain test lowercases, but CheckAliasInUse receives the alias untrimmed and
                    ' in its original case.
                    If CommaSeparatedValidDomains.ToLower.Contains("," & Item.Trim.ToLower.Split("@")(1) & ",") Then
                        Dim TempResult As String = Exchange2007.Common.CheckAliasInUse(OrganizationId, Item, False, Cmd)
                        If TempResult = "" Then
                            NewAliases += Item.Trim.ToLower & ";"
                        End If
                    End If
                Catch ex As Exception

                End Try
            Next Item
            ' The trailing ";" is removed, and the first ↝ is written even when no alias was
            ' accepted.
            NewAliases = NewAliases.TrimEnd(";")
            MailDetails = NewAliases & "↝"
        Else
            ' With no alias input the alias part is a single space, the same shape as when nothing
            ' passes above.
            MailDetails = " ↝"
        End If
        If ForwardingEmailAddress IsNot Nothing AndAlso ForwardingEmailAddress.Trim <> "" Then
            Try
                ' A forwarding address outside the valid domains, or without "@", appends nothing,
                ' so the result ends after the first ↝ with no flag part.
                If CommaSeparatedValidDomains.ToLower.Contains("," & ForwardingEmailAddress.Trim.ToLower.Split("@")(1) & ",") Then
                    MailDetails += ForwardingEmailAddress.Trim.ToLower

                    ' Only "yes", "true" or "1", trimmed and in any case, give flag 1; Nothing or
                    ' any other text gives 0.
                    If StoreAndForward IsNot Nothing AndAlso (StoreAndForward.Trim.ToLower = "yes" Or StoreAndForward.Trim.ToLower = "true" Or StoreAndForward.Trim.ToLower = "1") Then
                        MailDetails += "↝1"
                    Else
                        MailDetails += "↝0"
                    End If
                End If
            Catch ex As Exception

            End Try
        End If
        Return MailDetails
    End Function
    ''' <summary>
    ''' Generates a per-mailbox setup bundle and opens it for download. The mailbox name, server
    ''' alias, provider id and RPC and CAS array host names are read, a temp folder is prepared, the
    ''' Exchange2007.Common generators write the profile, readme and registry files into it, and the
    ''' folder is zipped. On success the zip path goes to the session and a script opens the
    ''' download handler; on failure the folder is deleted and the error is shown or rethrown.
    ''' </summary>
    Public Shared Sub OutLookProfile(ByVal MailBoxId As String, ByVal OutLookVersion As String, ByVal Page As Web.UI.Page, _
                                         ByVal CompanyId As String, ByVal SGMemberId As String, ByVal ADDomainId As String)
        Dim PATHName As String = ""
        Dim MailboxName As String = ""
        Dim DR As SqlDataReader
        Dim ServerAlias, ServerAliasFQDN As String
        Dim Succeeded As Boolean = True
        Dim rpcServerFQDN As String = ""
        ServerAlias = ""
        ServerAliasFQDN = ""
        Dim ProviderId As String = "1"
        Try
            DR = Exchange2007.Standalone.GetMBDetail(MailBoxId)
            DR.Read()


            MailboxName = DR("UserLDAPURL").ToString.Split(",")(0).Remove(0, 10)
            DR.Close()

            DR = Exchange2007.Standalone.GetExchangeServerGroupMember(SGMemberId)
            DR.Read()
            ServerAlias = DR("ServerAlias")
            ' The CASExternalFQDN value read here is always replaced below, by the CAS array FQDN
            ' or by the RPC server name.
            ServerAliasFQDN = DR("CASExternalFQDN")
            ProviderId = DR("ProviderId")
            DR.Close()

            Dim SGrecord As New RendaVik.MachPanel.DBCore.Exchange2007.Standalone.SGMember(SGMemberId, True)
            rpcServerFQDN = Exchange2007.Standalone.GetRPCVirtualDirectoryFQDN(SGrecord, ADDomainId)
            ' The RPC lookup returns "<server>↝<fqdn>": the part before ↝ becomes RPCServerName,
            ' and removing "<server>↝" leaves the FQDN. Without ↝ both hold the whole string.
            Dim RPCServerName = rpcServerFQDN.Split("↝")(0)
            rpcServerFQDN = rpcServerFQDN.Replace(RPCServerName & "↝", "")

            'Start : Patch To Fetch Array First
            Dim CASArrayFQDN = Exchange2007.Standalone.GetCASArrayFQDN(SGrecord, ADDomainId)
            ' A non-empty CAS array FQDN takes priority; otherwise the RPC server name is used as
            ' the server FQDN.
            If CASArrayFQDN <> "" Then
                ServerAliasFQDN = CASArrayFQDN

            Else
                ServerAliasFQDN = RPCServerName
            End If
            'End : Patch To Fetch Array First

            PATHName = Utility.GetBaseFolderPath() & "cache\temp\" & "Setup-" & MailboxName & "_" & MailBoxId

            ' The folder name holds both mailbox name and id, so each mailbox reuses its own
            ' folder; an existing one is emptied of files first so stale files do not enter the
            ' zip. Subfolders are left in place.
            If Not Directory.Exists(PATHName) Then
                Directory.CreateDirectory(PATHName)
            Else
                Dim filesArray As String() = Directory.GetFiles(PATHName)
                For Each filePath As String In filesArray
                    File.Delete(filePath)
                Next
            End If
            ' The generators write into the folder, and CreateZipFile runs last so the archive
            ' holds everything written before it.
            Exchange2007.Common.OutlookProfileGenerator(MailboxName, ServerAlias, ServerAliasFQDN, PATHName, ProviderId, rpcServerFQDN)
            Exchange2007.Common.ReadMeGenerator(PATHName, MailboxName)
            Exchange2007.Common.RegisteryFileGenerator((MailboxName & "_" & MailBoxId), PATHName, OutLookVersion)
            Exchange2007.Common.CreateZipFile(PATHName)
        Catch ex As Exception
            ' The folder is removed after a failure, ignoring errors from the delete. Without a
            ' page and master the exception is rethrown; with them it becomes a message and the
            ' download below is skipped.
            Succeeded = False
            Try
                System.IO.Directory.Delete(PATHName, True)
            Catch ex1 As Exception

            End Try
            If Page IsNot Nothing AndAlso Page.Master IsNot Nothing Then
                Helper.Msg_Error(Page.Master, ex.Message)
            Else
                Throw ex
            End If
        End Try
        If Succeeded Then
            ' The session URL names Setup-<name>_<id>.zip under Cache/Temp, beside the zipped
            ' folder, and is stored before the script that opens DownloadHandler.ashx in a new
            ' window is registered.
            HttpContext.Current.Session("fileUrl") = "~/Cache/Temp/Setup-" & MailboxName & "_" & MailBoxId & ".zip"
            Page.RegisterClientScriptBlock("downloader", "<script type='text/javascript' language='javascript'>window.open('" & Page.ResolveClientUrl("~/UserConfig/DownloadHandler.ashx") & "')</script>")
        End If
    End Sub
    ''' <summary>
    ''' Maps errors from adding an email address to a user message. An exception with an empty
    ''' message and an inner exception is judged by the inner one; otherwise the outer message is
    ''' checked. Duplicate-address messages, "already present in the collection" in any case or both
    ''' "EmailAddresses" and "already" with case kept, become the EN0012 text; anything else is
    ''' shown raw after EGN0000001.
    ''' </summary>
    Public Shared Sub HandleAddEmailAddressError(ByVal ex As Exception, ByVal Master As MasterPage)
        If ex.InnerException IsNot Nothing And ex.Message = String.Empty Then
            If ex.InnerException.Message.ToLower.Contains("is already present in the collection") Then
                Helper.Msg_Error(Master, Resources.Content.EGN0000001 & " " & Resources.Content.EN0012)
            Else
                ' In this case the inner exception's full ToString, with its type and stack trace,
                ' is shown rather than just its message.
                Helper.Msg_Error(Master, Resources.Content.EGN0000001 & " " & ex.InnerException.ToString)
            End If
        Else
            If ex.Message.ToLower.Contains("is already present in the collection") Then
                Helper.Msg_Error(Master, Resources.Content.EGN0000001 & " " & Resources.Content.EN0012)
            ElseIf ex.Message.Contains("EmailAddresses") And ex.Message.Contains("already") Then
                Helper.Msg_Error(Master, Resources.Content.EGN0000001 & " " & Resources.Content.EN0012)
            Else
                Helper.Msg_Error(Master, Resources.Content.EGN0000001 & " " & ex.Message)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Both tests lowercase the message and need both phrases; a match puts ExternalEmail before
    ''' the resource text, and any other message is shown raw.
    ''' </summary>
    Public Shared Sub HandleMailContactError(ByVal ex As Exception, ByVal master As MasterPage, ByVal ExternalEmail As String, ByVal PrimaryEmail As String)
        If ex.Message.ToLower.Contains("active directory operation failed") And ex.Message.ToLower.Contains("already exists") Then
            Helper.Msg_Error(master, Resources.Content.EGN0000001 & " " & ExternalEmail & " " & Resources.Content.Err123) 'Primary SMTP Email already in use.
        ElseIf ex.Message.ToLower.Contains("the proxy address") And ex.Message.ToLower.Contains("already being used by") Then
            Helper.Msg_Error(master, Resources.Content.EGN0000001 & " " & ExternalEmail & " " & Resources.Content.Err124) 'Primary SMTP Email already enabled for the same recipient.
        Else
            Helper.Msg_Error(master, Resources.Content.EGN0000001 & " " & ex.Message)
        End If
    End Sub

    ''' <summary>
    ''' Reads the reseller's TotalQuota for a resource, sets the quota checkbox, quantity textbox
    ''' and row visibility from it, and returns the quota text. With no textbox the resource is
    ''' on/off: a quota equal to 1 enables the checkbox and shows the row, anything else disables
    ''' and hides it. With a textbox, "-1" shows the row and, on add calls only, ticks the checkbox
    ''' and disables and clears the textbox; zero or less unticks and disables the checkbox, enables
    ''' the textbox with BlankQuantity and hides the row; a positive quota disables the checkbox and
    ''' shows the row.
    ''' </summary>
    Public Shared Function CheckResellerAllocation(ByVal CompanyId As String, ByVal IsAddCall As Boolean, ByVal ResourceInternalID As String, ByVal PackageTypeId As String, ByVal CB As CheckBox, ByVal TB As TextBox, ByVal TRowControl As HtmlGenericControl, ByVal TBLControl As HtmlGenericControl, ByVal BlankQuantity As String, ByVal ProviderID As String, ByVal MailboxResourceInternalId As String) As String
        Dim TotalQuota As String = "0"
        Try
            Dim DR As SqlDataReader = Subscriptions.GetResellerAllocation(CompanyId, ResourceInternalID, PackageTypeId, ProviderID, MailboxResourceInternalId)
            DR.Read()
            ' TotalQuota stays a string; the "-1" test compares text, while the tests against 1
            ' and 0 convert it to a number, so non-numeric text throws there. Example: "5" takes
            ' the positive branch and "0" the hiding one.
            TotalQuota = DR("TotalQuota")
            DR.Close()

            ' A missing checkbox is replaced by a new, unattached one so the assignments below
            ' need no null checks; nothing on the page changes through it.
            If CB Is Nothing Then
                CB = New CheckBox
            End If

            If TB Is Nothing Then
                If TotalQuota = 1 Then
                    CB.Enabled = True
                    If TRowControl Is Nothing Then
                        ' Visibility is set through the display style: "none" hides and the
                        ' literal "''" is written otherwise. TBLControl is used only when
                        ' TRowControl is Nothing, so at least one of them must be given.
                        TBLControl.Style.Add("display", "''")
                    Else
                        TRowControl.Style.Add("display", "''")
                    End If

                Else
                    CB.Enabled = False
                    If TRowControl Is Nothing Then
                        TBLControl.Style.Add("display", "none")
                    Else
                        TRowControl.Style.Add("display", "none")
                    End If
                End If
            Else
                If TotalQuota = "-1" Then

                    If IsAddCall Then
                        CB.Enabled = True
                        CB.Checked = True
                        TB.Enabled = False
                        TB.Text = ""
                    End If

                    If TRowControl Is Nothing Then
                        TBLControl.Style.Add("display", "''")
                    Else
                        TRowControl.Style.Add("display", "''")
                    End If
                ElseIf TotalQuota <= 0 Then

                    CB.Checked = False
                    CB.Enabled = False
                    TB.Enabled = True
                    TB.Text = BlankQuantity

                    If TRowControl Is Nothing Then
                        TBLControl.Style.Add("display", "none")
                    Else
                        TRowControl.Style.Add("display", "none")
                    End If
                Else
                    CB.Enabled = False
                    CB.Checked = False
                    TB.Enabled = True

                    If TRowControl Is Nothing Then
                        TBLControl.Style.Add("display", "''")
                    Else
                        TRowControl.Style.Add("display", "''")
                    End If

                End If
            End If
        Catch ex As Exception
            ' Errors, including a missing allocation row when TotalQuota is read, are rethrown
            ' unchanged.
            Throw
        End Try
        Return TotalQuota
    End Function

    ''' <summary>
    ''' Overload with an IsCCCResource switch. When it is set, only TRowControl is shown or hidden:
    ''' "-1" and positive quotas show it, zero or less hides it, and the checkbox and textbox are
    ''' untouched. Otherwise it behaves like the first overload, except that a "-1" quota only shows
    ''' the row and never changes the checkbox or textbox.
    ''' </summary>
    Public Shared Function CheckResellerAllocation(ByVal CompanyId As String, ByVal IsCCCResource As Boolean, ByVal ResourceInternalID As String, ByVal PackageTypeId As String, ByVal CB As CheckBox, ByVal TB As TextBox, ByVal TRowControl As HtmlGenericControl, ByVal TBLControl As HtmlGenericControl, ByVal BlankQuantity As String, ByVal DisplayRowControl As HtmlTableRow, ByVal ProviderID As String, ByVal MailboxResourceInternalId As String) As String
        Dim TotalQuota As String = "0"
        Try
            Dim DR As SqlDataReader = Subscriptions.GetResellerAllocation(CompanyId, ResourceInternalID, PackageTypeId, ProviderID, MailboxResourceInternalId)
            DR.Read()
            TotalQuota = DR("TotalQuota")
            DR.Close()

            If CB Is Nothing Then
                CB = New CheckBox
            End If

            If DisplayRowControl Is Nothing Then
                DisplayRowControl = New System.Web.UI.HtmlControls.HtmlTableRow
            End If

            If IsCCCResource Then
                If TotalQuota = "-1" Then
                    ' In this branch TRowControl is used with no TBLControl fallback, so it must
                    ' be given.
                    TRowControl.Style.Add("display", "''")
                ElseIf TotalQuota <= 0 Then
                    TRowControl.Style.Add("display", "none")
                Else
                    TRowControl.Style.Add("display", "''")
                End If
            Else
                If TB Is Nothing Then
                    If TotalQuota = 1 Then
                        CB.Enabled = True
                        If TRowControl Is Nothing Then
                            TBLControl.Style.Add("display", "''")
                        Else
                            TRowControl.Style.Add("display", "''")
                            TRowControl.Style.Add("display", "''")
                        End If
                    Else
                        CB.Enabled = False
                        If TRowControl Is Nothing Then
                            TBLControl.Style.Add("display", "none")
                        Else
                            TRowControl.Style.Add("display", "none")
                            TRowControl.Style.Add("display", "none")
                        End If
                    End If
                Else
                    If CB Is Nothing Then
                        CB = New CheckBox
                    End If

                    If TotalQuota = "-1" Then
                        If TRowControl Is Nothing Then
                            TBLControl.Style.Add("display", "''")
                        Else
                            TRowControl.Style.Add("display", "''")
                            TRowControl.Style.Add("display", "''")
                        End If
                    ElseIf TotalQuota <= 0 Then

                        CB.Checked = False
                        CB.Enabled = False
                        TB.Enabled = True
                        TB.Text = BlankQuantity

                        If TRowControl Is Nothing Then
                            TBLControl.Style.Add("display", "none")
                        Else
                            TRowControl.Style.Add("display", "none")
                            TRowControl.Style.Add("display", "none")
                        End If
                    Else
                        CB.Enabled = False
                        CB.Checked = False
                        TB.Enabled = True

                        If TRowControl Is Nothing Then
                            TBLControl.Style.Add("display", "''")
                        Else
                            TRowControl.Style.Add("display", "''")
                            TRowControl.Style.Add("display", "''")
                        End If

                    End If
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
        Return TotalQuota
    End Function
    ''' <summary>
    ''' Overload with an HtmlTable fallback and neither IsAddCall nor IsCCCResource. The on/off path
    ''' matches the first overload. With a textbox, "-1" only shows the row, zero or less enables
    ''' the textbox with "0" and hides the row, and a positive quota enables the textbox and shows
    ''' the row; the checkbox is not changed on the textbox path.
    ''' </summary>
    Public Shared Function CheckResellerAllocation(ByVal CompanyId As String, ByVal ResourceInternalID As String, ByVal PackageTypeId As String, ByVal CB As CheckBox, ByVal TB As TextBox, ByVal TRowControl As HtmlGenericControl, ByVal TBLControl As HtmlTable, ByVal BlankQuantity As String, ByVal ProviderID As String, ByVal MailboxResourceInternalId As String) As String
        Dim TotalQuota As String = "0"
        Try
            Dim DR As SqlDataReader = Subscriptions.GetResellerAllocation(CompanyId, ResourceInternalID, PackageTypeId, ProviderID, MailboxResourceInternalId)
            DR.Read()
            TotalQuota = DR("TotalQuota")
            DR.Close()

            If CB Is Nothing Then
                CB = New CheckBox
            End If

            If TB Is Nothing Then
                If TotalQuota = 1 Then
                    CB.Enabled = True
                    If TRowControl Is Nothing Then
                        TBLControl.Style.Add("display", "''")
                    Else
                        TRowControl.Style.Add("display", "''")
                    End If
                Else
                    CB.Enabled = False
                    If TRowControl Is Nothing Then
                        TBLControl.Style.Add("display", "none")
                    Else
                        TRowControl.Style.Add("display", "none")
                    End If
                End If
            Else
                If TotalQuota = "-1" Then
                    If TRowControl Is Nothing Then
                        TBLControl.Style.Add("display", "''")
                    Else
                        TRowControl.Style.Add("display", "''")
                    End If
                ElseIf TotalQuota <= 0 Then
                    TB.Enabled = True
                    ' The Integer 0 is converted to the text "0" on assignment.
                    TB.Text = 0
                    If TRowControl Is Nothing Then
                        TBLControl.Style.Add("display", "none")
                    Else
                        TRowControl.Style.Add("display", "none")
                    End If
                Else
                    TB.Enabled = True
                    If TRowControl Is Nothing Then
                        TBLControl.Style.Add("display", "''")
                    Else
                        TRowControl.Style.Add("display", "''")
                    End If
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
        Return TotalQuota
    End Function

    ''' <summary>
    ''' Combined overload: with IsCCCResource, only DisplayRowControl is shown or hidden by the
    ''' quota. Otherwise it follows the HtmlTable overload, and whenever TRowControl is given
    ''' DisplayRowControl gets the same display value, so the two rows stay in step; a "-1" quota
    ''' also enables the textbox.
    ''' </summary>
    Public Shared Function CheckResellerAllocation(ByVal CompanyId As String, ByVal IsCCCResource As Boolean, ByVal IsDummy As Boolean, ByVal ResourceInternalID As String, ByVal PackageTypeId As String, ByVal CB As CheckBox, ByVal TB As TextBox, ByVal TRowControl As HtmlGenericControl, ByVal TBLControl As HtmlTable, ByVal BlankQuantity As String, ByVal DisplayRowControl As HtmlTableRow, ByVal ProviderID As String, ByVal MailboxResourceInternalId As String) As String
        Dim TotalQuota As String = "0"
        Try
            Dim DR As SqlDataReader = Subscriptions.GetResellerAllocation(CompanyId, ResourceInternalID, PackageTypeId, ProviderID, MailboxResourceInternalId)
            DR.Read()
            TotalQuota = DR("TotalQuota")
            DR.Close()

            If CB Is Nothing Then
                CB = New CheckBox
            End If

            ' A missing DisplayRowControl is replaced by a new row so the style calls below need
            ' no null checks.
            If DisplayRowControl Is Nothing Then
                DisplayRowControl = New System.Web.UI.HtmlControls.HtmlTableRow
            End If

            If IsCCCResource Then
                If TotalQuota = "-1" Then
                    DisplayRowControl.Style.Add("display", "''")
                ElseIf TotalQuota <= 0 Then
                    DisplayRowControl.Style.Add("display", "none")
                Else
                    DisplayRowControl.Style.Add("display", "''")
                End If
            Else
                If TB Is Nothing Then
                    If TotalQuota = 1 Then
                        CB.Enabled = True
                        If TRowControl Is Nothing Then
                            TBLControl.Style.Add("display", "''")
                        Else
                            TRowControl.Style.Add("display", "''")
                            DisplayRowControl.Style.Add("display", "''")
                        End If
                    Else
                        CB.Enabled = False
                        If TRowControl Is Nothing Then
                            TBLControl.Style.Add("display", "none")
                        Else
                            TRowControl.Style.Add("display", "none")
                            DisplayRowControl.Style.Add("display", "none")
                        End If
                    End If
                Else
                    If TotalQuota = "-1" Then
                        TB.Enabled = True
                        If TRowControl Is Nothing Then
                            TBLControl.Style.Add("display", "''")
                        Else
                            TRowControl.Style.Add("display", "''")
                            DisplayRowControl.Style.Add("display", "''")
                        End If
                    ElseIf TotalQuota <= 0 Then
                        TB.Enabled = True
                        TB.Text = 0
                        If TRowControl Is Nothing Then
                            TBLControl.Style.Add("display", "none")
                        Else
                            TRowControl.Style.Add("display", "none")
                            DisplayRowControl.Style.Add("display", "none")
                        End If
                    Else
                        TB.Enabled = True
                        If TRowControl Is Nothing Then
                            TBLControl.Style.Add("display", "''")
                        Else
                            TRowControl.Style.Add("display", "''")
                            DisplayRowControl.Style.Add("display", "''")
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
        Return TotalQuota
    End Function
#Region "Update Package Indexes"
    ''' <summary>
    ''' Saves each grid row's display order in one transaction, so either all rows are written or,
    ''' on any exception, none. Each row's HF_PackageId and TxBx_ROrder are read, and a blank order
    ''' becomes "0". Add-ons are written with type 2 and other packages with type 1; when IsAddOn is
    ''' False and IsTLD is True every row is skipped and an empty transaction is committed.
    ''' </summary>
    Public Shared Sub UpdatePackageIndexes(ByVal Grid As GridView, ByVal IsAddOn As Boolean, ByVal IsTLD As Boolean)
        Dim Cn As SqlConnection
        Dim trans As SqlClient.SqlTransaction
        Try
            Cn = General.GetConnection
            Cn.Open()
            trans = Cn.BeginTransaction
            Dim Cmd As New SqlClient.SqlCommand
            Cmd.Connection = Cn
            Cmd.Transaction = trans
            For Each Row As GridViewRow In Grid.Rows
                Dim HFPackageId As System.Web.UI.WebControls.HiddenField = Row.FindControl("HF_PackageId")
                Dim tbOrder As System.Web.UI.WebControls.TextBox = Row.FindControl("TxBx_ROrder")
                ' Rows without the order textbox are skipped; a row that has the textbox but no
                ' HF_PackageId raises an error that rolls back the batch.
                If tbOrder IsNot Nothing Then
                    Dim txt As String = IIf(String.IsNullOrEmpty(tbOrder.Text.Trim), "0", tbOrder.Text.Trim)
                    If IsAddOn Then
                        Products.UpdatePackageDisplayIndex(Cmd, HFPackageId.Value, txt, 2)
                    Else
                        If IsTLD Then
                            Continue For
                        End If
                        Products.UpdatePackageDisplayIndex(Cmd, HFPackageId.Value, txt, 1)
                    End If
                End If
            Next
            ' The commit happens only after every row succeeds; the Finally closes the connection
            ' on both paths.
            trans.Commit()
        Catch ex As DBConcurrencyException
            trans.Rollback()
            Throw
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Throw
        Finally
            General.CloseConnection(Cn)
        End Try
    End Sub

    ''' <summary>
    ''' Same save from a string of "id|order" pairs separated by commas. Example: "12|3,15|" writes
    ''' order 3 for 12 and "0" for 15. A pair without "|" makes index 1 throw, which rolls back the
    ''' whole batch.
    ''' </summary>
    Public Shared Sub UpdatePackageIndexes(ByVal IDs As String, ByVal IsAddOn As Boolean, ByVal IsTLD As Boolean)
        Dim Cn As SqlConnection
        Dim trans As SqlClient.SqlTransaction
        Try
            Cn = General.GetConnection
            Cn.Open()
            trans = Cn.BeginTransaction
            Dim Cmd As New SqlClient.SqlCommand
            Cmd.Connection = Cn
            Cmd.Transaction = trans
            For Each Item As String In IDs.Split(",")
                Dim PCID As String = Item.Split("|")(0)
                Dim txt As String = Item.Split("|")(1)
                If txt IsNot Nothing Then
                    Dim value As String = IIf(String.IsNullOrEmpty(txt), "0", txt)
                    If IsAddOn Then
                        Products.UpdatePackageDisplayIndex(Cmd, PCID, value, 2)
                    Else
                        If IsTLD Then
                            Continue For
                        End If
                        Products.UpdatePackageDisplayIndex(Cmd, PCID, value, 1)
                    End If
                End If
            Next
            trans.Commit()
        Catch ex As DBConcurrencyException
            trans.Rollback()
            Throw
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Throw
        Finally
            General.CloseConnection(Cn)
        End Try
    End Sub


#End Region

    ''' <summary>
    ''' Throws one exception listing every item selected in both collections, compared by value
    ''' ignoring case. Each ON item found in OFF adds one strItemExistsInBoth line with %item%
    ''' replaced by the ON item's text and a "&lt;br/&gt;" break; Exit For stops at the first match,
    ''' so an ON item matching several OFF items is listed once. Empty collections or no overlap
    ''' return normally.
    ''' </summary>
    Public Shared Sub VerifyItemDuplicationForFullAccess(ByVal SelectedValuesAMAPON As ListItemCollection, ByVal SelectedValuesAMAPOFF As ListItemCollection)
        Try
            Dim strError As String = String.Empty
            For Each item As System.Web.UI.WebControls.ListItem In SelectedValuesAMAPON
                For Each offItem As System.Web.UI.WebControls.ListItem In SelectedValuesAMAPOFF
                    If item.Value.ToLower.Equals(offItem.Value.ToLower) Then
                        strError += Resources.Content.strItemExistsInBoth.Replace("%item%", item.Text) & "<br/>"
                        Exit For 'Move to next item
                    End If
                Next
            Next
            If Not String.IsNullOrEmpty(strError) Then
                Throw New Exception(strError)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Chooses between the add form and the status form for a mailbox export job. If an action 53
    ''' job exists for the mailbox, the stored job and its PST job status fill the status form. If
    ''' there is no job, or its group status is not Pending, Processing or Suspended, the add form
    ''' is shown with defaults.
    ''' </summary>
    Public Shared Sub ExportPST(ByVal mailboxId As String, ByVal Btn_ResumePSTJob As LinkButton, ByVal Btn_SuspendPSTJob As LinkButton, ByVal TxBx_EmailaddressforPSTdownloadlink As TextBox, ByVal Div_AddPST As HtmlControl, _
                                ByVal Div_UpdatePST As HtmlControl, ByVal Literal33 As Literal, ByVal Lbl_EmailaddressforPSTdownloadlink As Literal, ByVal HF_JobID As HiddenField, ByVal Btn_CancelPSTJob As LinkButton, _
                                ByVal Btn_SavePST As Button, ByVal Lbl_PSTJobStatus As Literal, ByVal Lbl_StatusDetail As Literal, ByVal Lbl_Mailbox As Literal, ByVal BulkExport As Boolean, ByVal TxBx_BadItemLimit As TextBox)
        Try
            Dim DisplayName As String = String.Empty
            Dim UPN As String = String.Empty
            Dim ADUserId As String = String.Empty
            ' The mailbox's display name and UPN fill the labels and the default download address
            ' in both forms.
            Using DR As SqlDataReader = Exchange2007.Standalone.GetMBDetail(mailboxId)
                DR.Read()
                DisplayName = DR("MailBoxDisplayName")
                UPN = DR("UPN")
                ADUserId = DR("ADUserId")
                DR.Close()
            End Using
            ' For bulk export the alternate email replaces the UPN, so labels and the default
            ' download address show that address instead.
            If BulkExport Then
                UPN = Exchange2007.Standalone.GetAlternateEmailofADUserByMBID(mailboxId).Trim
            End If
            Dim statusID As String = String.Empty
            Dim status As String = String.Empty
            Dim statusComments As String = String.Empty
            Dim logLastEntry As String = String.Empty
            Dim JobRunning As Boolean = False
            ' Both job buttons are hidden and the textbox cleared first, so only the branch below
            ' turns on what applies.
            Btn_ResumePSTJob.Visible = False
            Btn_SuspendPSTJob.Visible = False
            TxBx_EmailaddressforPSTdownloadlink.Text = ""
            Try
                ' A missing job surfaces as an exception whose text contains "No records found".
                ' The outer Catch swallows only that case, which leaves JobRunning False.
                Using DR As SqlDataReader = Common.GetJobByAccountIdAndActionType(mailboxId, 53)
                    ' Stored comments have the form "<bad item limit>↝<emails>", the layout
                    ' SaveExportPST writes: index 1 fills the email label and index 0 the limit
                    ' box, e.g. "5↝<emails>" gives limit "5".
                    DR.Read()
                    Div_AddPST.Style.Add("Display", "none")
                    Div_UpdatePST.Style.Add("Display", "''")
                    Literal33.Text = DisplayName & " -" & UPN
                    Lbl_EmailaddressforPSTdownloadlink.Text = DR("Comments").ToString.Split("↝")(1)
                    TxBx_BadItemLimit.Text = DR("Comments").ToString().Split("↝")(0)
                    HF_JobID.Value = DR("JobId").ToString
                    statusID = DR("StatusId")
                    logLastEntry = DR("LastLogEntry")
                    Btn_CancelPSTJob.Enabled = True
                    Btn_SavePST.Visible = False
                    DR.Close()
                End Using
                Dim JobExists As Boolean = False
                Try
                    ' The PST job row is looked up separately by the stored job id; no rows or a
                    ' "No records found" error leave JobExists False, and other errors go to the
                    ' outer Catch, which rethrows them.
                    Dim dt As DataTable = Exchange2007.Standalone.GetPSTJobByJobId(HF_JobID.Value)
                    If dt.Rows.Count > 0 Then
                        JobExists = True
                        status = dt.Rows(0)("Status")
                        statusComments = dt.Rows(0)("StatusComments")
                    End If
                Catch ex As Exception
                    If ex.ToString.Contains("No records found") Then
                        JobExists = False
                    Else
                        Throw ex
                    End If
                End Try
                If JobExists Then
                    ' The PST status chooses the button: Suspended or SuspendedSystem shows
                    ' Resume, every other status shows Suspend.
                    Dim jobstatus As MailboxPSTJobStatus = [Enum].Parse(GetType(MailboxPSTJobStatus), status)
                    Lbl_PSTJobStatus.Text = Resources.Content.ResourceManager.GetString(jobstatus.ToString)
                    Lbl_StatusDetail.Text = statusComments
                    If jobstatus = MailboxPSTJobStatus.Suspended Or jobstatus = MailboxPSTJobStatus.SuspendedSystem Then
                        Btn_ResumePSTJob.Visible = True
                    Else
                        Btn_SuspendPSTJob.Visible = True
                    End If
                End If
                ' The detail label ends with the log's last entry, replacing any status comments
                ' set above, and the status label is set again; without a PST job row it shows the
                ' group status name instead. Labels are looked up in the resources by enum name.
                Lbl_StatusDetail.Text = logLastEntry
                If JobExists Then
                    Lbl_PSTJobStatus.Text = Resources.Content.ResourceManager.GetString([Enum].Parse(GetType(MailboxPSTJobStatus), status).ToString)
                Else
                    Dim jobstatus As GroupOperationStatus = [Enum].Parse(GetType(GroupOperationStatus), statusID)
                    Lbl_PSTJobStatus.Text = Resources.Content.ResourceManager.GetString(jobstatus.ToString)
                End If
                ' Only the Suspended, Pending and Processing group statuses keep the status form.
                ' Any other status falls through to the add form below, which hides the status
                ' div again.
                If statusID = GroupOperationStatus.Suspended Or statusID = GroupOperationStatus.Pending Or statusID = GroupOperationStatus.Processing Then
                    JobRunning = True
                End If
            Catch ex As Exception
                If ex.ToString.Contains("No records found") Then
                Else
                    Throw ex
                End If
            End Try

            ' HF_JobID and the labels filled in the status branch keep their values when the add
            ' form replaces it.
            If Not JobRunning Then
                Div_AddPST.Style.Add("Display", "''")
                Div_UpdatePST.Style.Add("Display", "none")
                Btn_SavePST.Visible = True
                Lbl_Mailbox.Text = DisplayName & " -" & UPN
                TxBx_EmailaddressforPSTdownloadlink.Text = UPN
                TxBx_BadItemLimit.Text = "0"
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Queues an export job with code 53 for the mailbox and audit-logs the result; failures are
    ''' logged with level 2 and rethrown with their stack trace kept.
    ''' </summary>
    Public Shared Sub SaveExportPST(ByVal TxBx_BadItemLimitText As String, ByVal TxBx_EmailaddressforPSTdownloadlinkText As String, ByVal HF_MailboxID As String, ByVal CompanyId As String, ByVal CustomerId As String, ByVal ActionBy As String, ByVal Lbl_MailboxText As String, ByVal AuditAccount As String, ByVal ExchHostingId As String, Optional ByVal ActionData As String = "Normal")
        Try
            ' Comments are stored as "<limit>↝<emails>", the layout ExportPST splits again: the
            ' email list is trimmed, trailing commas dropped and every space removed, so "5" and
            ' "<e1>, <e2>," give "5↝<e1>,<e2>".
            Dim comments As String = TxBx_BadItemLimitText + "↝" + TxBx_EmailaddressforPSTdownloadlinkText.Trim.TrimEnd(",").Replace(" ", "")
            Dim DisplayName As String = String.Empty
            Dim UPN As String = String.Empty
            Dim OrganizationID As String = String.Empty
            Dim MailboxID As String = String.Empty
            Using DR As SqlDataReader = Exchange2007.Standalone.GetMBDetail(HF_MailboxID)
                DR.Read()
                DisplayName = DR("MailBoxDisplayName")
                UPN = DR("UPN")
                OrganizationID = DR("OrganizationID")
                MailboxID = DR("MailboxID")
                DR.Close()
            End Using
            Dim Description As String = "Export PST for mailbox [" & DisplayName & " - " & UPN & "]"
            ' The mailbox id passed is the one read from the database, and the comments string
            ' goes where the add-member jobs pass the list id.
            Dim JobID As String = Exchange2007.Standalone.Insert_ExchangeGroupJobs(Description, CompanyId, CustomerId, ExchHostingId, OrganizationID, MailboxID, 53, Date.Now, ActionBy, comments, ExchangeGroupActionsAccountType.Mailbox, "[" & DisplayName & " - " & UPN & "]")
            ' The returned JobID is needed at once to attach ActionData, "Normal" by default, so
            ' the insert must succeed before this call.
            Exchange2007.Standalone.UpdatExchangeGroupJobActionData(Nothing, JobID, ActionData)
            Try
                Dim LogMessage As String = "Export PST job for mailbox [" & DisplayName & " - " & UPN & "] added successfully. Parameters : Emails = " & TxBx_EmailaddressforPSTdownloadlinkText
                Dim LogDetailedMessage As String = "Export PST job for mailbox [" & DisplayName & " - " & UPN & "] added successfully. Parameters: Emails=" & TxBx_EmailaddressforPSTdownloadlinkText
                Call SystemSettings.InsertAuditLog(Now, 5, 26, LogMessage, LogDetailedMessage, 1, AuditAccount)
            Catch ex As Exception

            End Try
        Catch ex As Exception
            Try
                Dim LogMessage As String = "Error while adding Export PST job for mailbox " & Lbl_MailboxText & ". ExceptionDetails: " & ex.Message & " Parameters: Emails=" & TxBx_EmailaddressforPSTdownloadlinkText
                Dim LogDetailedMessage As String = "Error while adding Export PST job for mailbox " & Lbl_MailboxText & ". ExceptionDetails: " & ex.Message & " Parameters: Emails=" & TxBx_EmailaddressforPSTdownloadlinkText
                Call SystemSettings.InsertAuditLog(Now, 5, 26, LogMessage, LogDetailedMessage, 2, AuditAccount)
            Catch ex1 As Exception

            End Try
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Cancels a mailbox's export job by id after reading the mailbox for the log text and the UPN.
    ''' The success log quotes the label's email text and the error log the textbox's, and the error
    ''' is rethrown after logging.
    ''' </summary>
    Public Shared Sub CancelPSTJob(ByVal JobID As String, ByVal MailboxID As String, ByVal AuditAccount As String, ByVal Lbl_EmailaddressforPSTdownloadlinkText As String, ByVal TxBx_EmailaddressforPSTdownloadlinkText As String)
        Try
            Dim UPN As String = String.Empty
            Try
                Dim Description As String
                Using DR As SqlDataReader = Exchange2007.Standalone.GetMBDetail(MailboxID)
                    DR.Read()
                    Description = "Export PST job for mailbox [" & DR("MailBoxDisplayName") & " - " & DR("UPN") & "]"
                    UPN = DR("UPN")
                    DR.Close()
                End Using
                ' The fixed reason text and True are passed to CancelMailboxPstExportJob as they
                ' stand.
                Exchange2007.Standalone.CancelMailboxPstExportJob(JobID, UPN, AuditAccount, "Mailbox Export PST job is cancelled", True)
                Try
                    Dim LogMessage As String = Description & " cancelled successfully. Parameters: Emails=" & Lbl_EmailaddressforPSTdownloadlinkText
                    Dim LogDetailedMessage As String = Description & " cancelled successfully. Parameters: Emails=" & Lbl_EmailaddressforPSTdownloadlinkText
                    Call SystemSettings.InsertAuditLog(Now, 5, 18, LogMessage, LogDetailedMessage, 1, AuditAccount)
                Catch ex As Exception

                End Try
            Catch ex As Exception
                Try
                    Dim LogMessage As String = "Error while canceling Mailbox Export PST job. ExceptionDetails: " & ex.Message & " Parameters: Emails=" & TxBx_EmailaddressforPSTdownloadlinkText
                    Dim LogDetailedMessage As String = "Error while canceling Mailbox Export PST job. ExceptionDetails: " & ex.Message & " Parameters: Emails=" & TxBx_EmailaddressforPSTdownloadlinkText
                    Call SystemSettings.InsertAuditLog(Now, 5, 18, LogMessage, LogDetailedMessage, 2, AuditAccount)
                Catch ex1 As Exception

                End Try
                Throw ex
            End Try

        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Resumes a PST export or import. The job row gives the server group member and mailbox, the
    ''' mailbox gives the UPN, and ProcessJobs runs once so the status read next is current.
    ''' Removed, Completed or Processing jobs raise "Cannot resume job, job is &lt;status&gt;";
    ''' otherwise type 53 resumes an export request, 63 an import request, and ProcessJobs runs
    ''' again.
    ''' </summary>
    Public Shared Sub ResumePSTJob(ByVal JobID As String)
        Try
            Dim SGMemberId As String = String.Empty
            Dim MailboxId As String = String.Empty
            Dim dt As DataTable = Exchange2007.Standalone.GetPSTJobByJobId(JobID)
            ' An empty job table makes Rows(0) throw, and the error reaches the caller.
            SGMemberId = dt.Rows(0)("SGMemberId")
            MailboxId = dt.Rows(0)("MailboxId")
            Dim UPN As String = String.Empty
            Using DR As SqlDataReader = Exchange2007.Standalone.GetMBDetail(MailboxId)
                DR.Read()
                UPN = DR("UPN")
                DR.Close()
            End Using
            Call BusinessObjects.ExchangeJobHandler.ProcessJobs(JobID, True)
            Dim dt1 As DataTable = Exchange2007.Standalone.GetPSTJobByJobId(JobID)
            Dim jobstatus As MailboxPSTJobStatus = [Enum].Parse(GetType(MailboxPSTJobStatus), dt1.Rows(0)("Status"))
            If jobstatus <> MailboxPSTJobStatus.Removed And jobstatus <> MailboxPSTJobStatus.Completed And jobstatus <> MailboxPSTJobStatus.Processing Then
                If dt1.Rows(0)("JobType") = 53 Then
                    Exchange2007.Standalone.ResumeMailboxExportRequest(SGMemberId, JobID, UPN)
                ElseIf dt1.Rows(0)("JobType") = 63 Then
                    Exchange2007.Standalone.ResumeMailboxImportRequest(SGMemberId, JobID, UPN)
                End If
                ' ProcessJobs runs again after the request, even for a job type other than 53 or
                ' 63 that sent no request.
                Call BusinessObjects.ExchangeJobHandler.ProcessJobs(JobID, True)
            Else
                Throw New Exception("Cannot resume job, job is " & jobstatus.ToString)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Counterpart of ResumePSTJob: after the job is refreshed, one that is Suspended, Removed,
    ''' Completed or Processing raises "Cannot suspend job, job is &lt;status&gt;"; otherwise type
    ''' 53 suspends the export request and 63 the import request, then ProcessJobs runs again.
    ''' </summary>
    Public Shared Sub SuspendPSTJob(ByVal JobID As String)
        Try
            Dim SGMemberId As String = String.Empty
            Dim Status As String = String.Empty
            Dim UPN As String
            Dim RequestID As String = "J" + JobID.Replace("-", "")
            Dim MailboxId As String = String.Empty
            Dim dt As DataTable = Exchange2007.Standalone.GetPSTJobByJobId(JobID)
            SGMemberId = dt.Rows(0)("SGMemberId")
            Status = dt.Rows(0)("Status")
            MailboxId = dt.Rows(0)("MailboxId")
            Using DR As SqlDataReader = Exchange2007.Standalone.GetMBDetail(MailboxId)
                DR.Read()
                UPN = DR("UPN")
                DR.Close()
            End Using
            Call BusinessObjects.ExchangeJobHandler.ProcessJobs(JobID, True)
            Dim dt1 As DataTable = Exchange2007.Standalone.GetPSTJobByJobId(JobID)
            Dim jobstatus As MailboxPSTJobStatus = [Enum].Parse(GetType(MailboxPSTJobStatus), dt1.Rows(0)("Status"))
            If jobstatus <> MailboxPSTJobStatus.Suspended And jobstatus <> MailboxPSTJobStatus.Removed And jobstatus <> MailboxPSTJobStatus.Completed And jobstatus <> MailboxPSTJobStatus.Processing Then
                If dt1.Rows(0)("JobType") = 53 Then
                    Exchange2007.Standalone.SuspendMailboxExportRequest(SGMemberId, JobID, UPN)
                ElseIf dt1.Rows(0)("JobType") = 63 Then
                    RequestID = JobID.Replace("-", "")
                    Exchange2007.Standalone.SuspendMailboxImportRequest(SGMemberId, JobID, UPN)
                End If
                Call BusinessObjects.ExchangeJobHandler.ProcessJobs(JobID, True)
            Else
                Throw New Exception("Cannot suspend job, job is " & jobstatus.ToString)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Cancels a PST export or import by job id. A "no record" error means the job is already gone:
    ''' it is logged as cancelled and nothing else happens. Action type 53 reads the mailbox and
    ''' cancels the export, 63 cancels the import and takes the job text as description; the PST
    ''' quota usage record is then deleted and the cancel logged. Errors after the lookup are logged
    ''' and rethrown.
    ''' </summary>
    Public Shared Sub CancelPSTJob(JobID As String, ByVal AuditAccount As String)
        Dim UPN As String = String.Empty
        Dim Description As String = String.Empty
        Dim dt As DataTable = Nothing
        Try
            dt = Exchange2007.Standalone.GetJob(JobID)
        Catch ex As Exception
            If Not ex.Message.ToLower.Contains("no record") Then
                Throw
            Else
                Try
                    Dim LogMessage As String = JobID & " related to PST Import/Export cancelled successfully."
                    Call SystemSettings.InsertAuditLog(Now, 5, 18, LogMessage, LogMessage, 1, AuditAccount)
                Catch ex1 As Exception

                End Try
            End If
        End Try
        If dt IsNot Nothing Then
            Try
                ' AccountId from the job row is passed to GetMBDetail and
                ' Delete_PSTQuotaUsageRecord as the mailbox id.
                Dim login As String = dt.Rows(0)("AccountId")
                If dt.Rows(0)("ActionType") = 53 Then
                    Using DR As SqlDataReader = Exchange2007.Standalone.GetMBDetail(login)
                        DR.Read()
                        Description = "Export PST job for mailbox [" & DR("MailBoxDisplayName") & " - " & DR("UPN") & "]"
                        UPN = DR("UPN")
                        DR.Close()
                    End Using
                    Exchange2007.Standalone.CancelMailboxPstExportJob(JobID, UPN, AuditAccount, "Mailbox Export PST job is cancelled", True)
                ElseIf dt.Rows(0)("ActionType") = 63 Then
                    ' For import jobs UPN is still empty when passed, since the mailbox is not
                    ' read on this path.
                    Exchange2007.Standalone.CancelMailboxPstImportJob(JobID, UPN, AuditAccount, "Mailbox Import PST job is cancelled", True)
                    Description = dt.Rows(0)("JobText")
                End If
                Try
                    ' The quota record kind is 1 for action 53 and 2 for any other action type. An
                    ' action type other than 53 or 63 cancels nothing but still reaches this
                    ' delete and the log; failures here are ignored so the cancel still gets
                    ' logged.
                    Exchange2007.Standalone.Delete_PSTQuotaUsageRecord(login, IIf(dt.Rows(0)("ActionType") = 53, 1, 2))
                Catch
                End Try

                Try
                    Dim LogMessage As String = Description & " cancelled successfully."
                    Call SystemSettings.InsertAuditLog(Now, 5, 18, LogMessage, LogMessage, 1, AuditAccount)
                Catch ex As Exception

                End Try
            Catch ex As Exception
                Try
                    Dim LogMessage As String = "Error while canceling Mailbox PST job. ExceptionDetails: " & ex.Message & ". Job: " & Description
                    Dim LogDetailedMessage As String = "Error while canceling Mailbox PST job. ExceptionDetails: " & ex.Message & ". Job: " & Description
                    Call SystemSettings.InsertAuditLog(Now, 5, 18, LogMessage, LogDetailedMessage, 2, AuditAccount)
                Catch ex1 As Exception

                End Try
                Throw ex
            End Try
        End If

    End Sub
    ''' <summary>
    ''' The PST file is removed before the job row, so if the file removal throws the job row stays.
    ''' </summary>
    Public Shared Sub RemovePSTJob(ByVal JobId As String, ByVal AuditAccount As String)
        Exchange2007.Standalone.RemovePSTFile(JobId, AuditAccount, "Mailbox Export PST job is cancelled", True)
        Exchange2007.Standalone.RemovePSTJobById(JobId)
    End Sub

    ''' <summary>
    ''' Builds one table per permission kind for export, keyed Send_As, Send_On_Behalf, Full_Access
    ''' and Calendar_Permissions. Each query result gets a readable member-type column, localized
    ''' headers and only the owner columns the login may see; a query that throws "no record" adds
    ''' the empty template instead, and any other error is rethrown. If all four queries find
    ''' nothing, an empty dictionary is returned instead of four templates.
    ''' </summary>
    Public Shared Function GetDataToExportMailboxPermissions(ByVal OrganizationId As String, _
                                                             Optional ByVal CompanyId As String = "0", _
                                                             Optional ByVal CustomerName As String = "", _
                                                             Optional ByVal OrganizationName As String = "", _
                                                             Optional ByVal DomainName As String = "", _
                                                             Optional ByVal UPN As String = "", Optional ByVal CustomerId As Integer = 0) As Dictionary(Of String, DataTable)

        Dim MailboxPermission As New Dictionary(Of String, DataTable)
        Dim rd As SqlDataReader = Nothing
        Dim HasMailboxPermissions As Boolean = False
        ' The template has only the five localized headers; the same instance is stored under
        ' every key whose query found nothing, so a change to one changes them all.
        Dim templateTable As New DataTable
        templateTable.Columns.Add(Resources.Content.strMailbox)
        templateTable.Columns.Add(Resources.Content.DGN1110617)
        templateTable.Columns.Add(Resources.Content.GN0000622)
        templateTable.Columns.Add(Resources.Content.UserOrGroup)
        templateTable.Columns.Add(Resources.Content.UserOrGroupType)
        Dim dv As DataView
        Try
            Dim dt1 As DataTable = Exchange2007.HMC40.GetSendAsPermissionsToExport(Nothing, OrganizationId, CompanyId:=CompanyId, CustomerName:=CustomerName, OrganizationName:=OrganizationName, DomainName:=DomainName, UPN:=UPN)
            dv = dt1.DefaultView
            If Helper.IsLoggedInAsCustomer Then
                ' Customer logins with a positive CustomerId keep only rows with that id; the
                ' filter compares the column with the id as quoted text.
                If CustomerId > 0 Then
                    dv.RowFilter = "CustomerId = '" & CustomerId & "'"
                    dt1 = dv.ToTable
                End If
            End If
            ' MemberType numbers become ExchangeGroupActionsAccountType names in a new column,
            ' which then replaces the numeric one.
            dt1.Columns.Add("Member Type")
            For Each dRow As DataRow In dt1.Rows
                dRow("Member Type") = [Enum].GetName(GetType(ExchangeGroupActionsAccountType), dRow("MemberType"))
            Next
            dt1.Columns.Remove("MemberType")
            dt1.Columns("Mailbox").ColumnName = Resources.Content.strMailbox
            dt1.Columns("Member").ColumnName = Resources.Content.UserOrGroup
            dt1.Columns("Permissions").ColumnName = Resources.Content.GN0000622
            dt1.Columns("Member Type").ColumnName = Resources.Content.UserOrGroupType
            dt1.Columns("MailboxType").ColumnName = Resources.Content.DGN1110617
            ' For a single organization all owner columns are dropped; for all organizations ("0")
            ' customer and reseller logins lose the company columns and customers also lose the
            ' customer columns, while other logins keep them.
            If Not OrganizationId = "0" Then
                dt1.Columns.Remove("Company")
                dt1.Columns.Remove("Customer")
                dt1.Columns.Remove("Organization")
                dt1.Columns.Remove("CompanyId")
                dt1.Columns.Remove("OwnerName")
                dt1.Columns.Remove("CustomerId")
            Else
                If Helper.IsLoggedInAsCustomer() OrElse Helper.IsLoggedInAsReseller Then
                    dt1.Columns.Remove("Company")
                    dt1.Columns.Remove("CompanyId")
                    dt1.Columns.Remove("OwnerName")
                    If Helper.IsLoggedInAsCustomer Then
                        dt1.Columns.Remove("Customer")
                        dt1.Columns.Remove("CustomerId")
                    End If
                End If
            End If
            ' Set only once a table is built, so it stays False when every query reports no
            ' record.
            HasMailboxPermissions = True
            MailboxPermission.Add("Send_As", dt1)
        Catch ex As Exception
            If Not ex.Message.ToLower.Contains("no record") Then
                Throw ex
            Else
                MailboxPermission.Add("Send_As", templateTable)
            End If
        End Try
        Try
            Dim dt2 As DataTable = Exchange2007.HMC40.GetSendOnBehalfPermissionsToExport(Nothing, OrganizationId, CompanyId:=CompanyId, CustomerName:=CustomerName, OrganizationName:=OrganizationName, DomainName:=DomainName, UPN:=UPN)
            dv = dt2.DefaultView
            If Helper.IsLoggedInAsCustomer Then
                If CustomerId > 0 Then
                    dv.RowFilter = "CustomerId = '" & CustomerId & "'"
                    dt2 = dv.ToTable
                End If
            End If

            dt2.Columns.Add("Member Type")
            For Each dRow As DataRow In dt2.Rows
                dRow("Member Type") = [Enum].GetName(GetType(ExchangeGroupActionsAccountType), dRow("MemberType"))
            Next
            dt2.Columns.Remove("MemberType")
            dt2.Columns("Member").ColumnName = Resources.Content.UserOrGroup
            dt2.Columns("Mailbox").ColumnName = Resources.Content.strMailbox
            dt2.Columns("Permissions").ColumnName = Resources.Content.GN0000622
            dt2.Columns("Member Type").ColumnName = Resources.Content.UserOrGroupType
            dt2.Columns("MailboxType").ColumnName = Resources.Content.DGN1110617
            If Not OrganizationId = "0" Then
                dt2.Columns.Remove("Company")
                dt2.Columns.Remove("Customer")
                dt2.Columns.Remove("Organization")
                dt2.Columns.Remove("CompanyId")
                dt2.Columns.Remove("OwnerName")
                dt2.Columns.Remove("CustomerId")
            Else
                If Helper.IsLoggedInAsCustomer() OrElse Helper.IsLoggedInAsReseller Then
                    dt2.Columns.Remove("Company")
                    dt2.Columns.Remove("CompanyId")
                    dt2.Columns.Remove("OwnerName")
                    If Helper.IsLoggedInAsCustomer Then
                        dt2.Columns.Remove("Customer")
                        dt2.Columns.Remove("CustomerId")
                    End If
                End If
            End If
            HasMailboxPermissions = True
            MailboxPermission.Add("Send_On_Behalf", dt2)
        Catch ex As Exception
            If Not ex.Message.ToLower.Contains("no record") Then
                Throw ex
            Else
                MailboxPermission.Add("Send_On_Behalf", templateTable)
            End If
        End Try
        Try
            Dim dt3 As DataTable = Exchange2007.HMC40.GetFullAccessPermissionsToExport(Nothing, OrganizationId, CompanyId:=CompanyId, CustomerName:=CustomerName, OrganizationName:=OrganizationName, DomainName:=DomainName, UPN:=UPN)
            dv = dt3.DefaultView
            If Helper.IsLoggedInAsCustomer Then
                If CustomerId > 0 Then
                    dv.RowFilter = "CustomerId = '" & CustomerId & "'"
                    dt3 = dv.ToTable
                End If
            End If
            dt3.Columns.Add("Member Type")
            For Each dRow As DataRow In dt3.Rows
                dRow("Member Type") = [Enum].GetName(GetType(ExchangeGroupActionsAccountType), dRow("MemberType"))
            Next
            dt3.Columns.Remove("MemberType")
            dt3.Columns("Member").ColumnName = Resources.Content.UserOrGroup
            dt3.Columns("Mailbox").ColumnName = Resources.Content.strMailbox
            dt3.Columns("Permissions").ColumnName = Resources.Content.GN0000622
            dt3.Columns("Member Type").ColumnName = Resources.Content.UserOrGroupType
            dt3.Columns("MailboxType").ColumnName = Resources.Content.DGN1110617
            If Not OrganizationId = "0" Then
                dt3.Columns.Remove("Company")
                dt3.Columns.Remove("Customer")
                dt3.Columns.Remove("Organization")
                dt3.Columns.Remove("CustomerId")
                dt3.Columns.Remove("CompanyId")
                dt3.Columns.Remove("OwnerName")
            Else
                If Helper.IsLoggedInAsCustomer() OrElse Helper.IsLoggedInAsReseller Then
                    dt3.Columns.Remove("Company")
                    If Helper.IsLoggedInAsCustomer Then
                        dt3.Columns.Remove("Customer")
                        dt3.Columns.Remove("CustomerId")
                    End If
                End If
            End If
            HasMailboxPermissions = True
            MailboxPermission.Add("Full_Access", dt3)
        Catch ex As Exception
            If Not ex.Message.ToLower.Contains("no record") Then
                Throw ex
            Else
                MailboxPermission.Add("Full_Access", templateTable)
            End If
        End Try
        Try
            Dim dt4 As DataTable = Exchange2007.HMC40.GetCalendarPermissionsToExport(Nothing, OrganizationId, CompanyId:=CompanyId, CustomerName:=CustomerName, OrganizationName:=OrganizationName, DomainName:=DomainName, UPN:=UPN)
            dv = dt4.DefaultView
            If Helper.IsLoggedInAsCustomer Then
                If CustomerId > 0 Then
                    dv.RowFilter = "CustomerId = '" & CustomerId & "'"
                    dt4 = dv.ToTable
                End If
            End If
            dt4.Columns.Add("Member Type")
            For Each dRow As DataRow In dt4.Rows
                dRow("Member Type") = [Enum].GetName(GetType(ExchangeGroupActionsAccountType), dRow("MemberType"))
            Next
            dt4.Columns.Remove("MemberType")
            dt4.Columns("Member").ColumnName = Resources.Content.UserOrGroup
            dt4.Columns("Mailbox").ColumnName = Resources.Content.strMailbox
            dt4.Columns("Permissions").ColumnName = Resources.Content.GN0000622
            dt4.Columns("Member Type").ColumnName = Resources.Content.UserOrGroupType
            dt4.Columns("MailboxType").ColumnName = Resources.Content.DGN1110617
            If Not OrganizationId = "0" Then
                dt4.Columns.Remove("Company")
                dt4.Columns.Remove("Customer")
                dt4.Columns.Remove("Organization")
                dt4.Columns.Remove("CustomerId")
                dt4.Columns.Remove("CompanyId")
                dt4.Columns.Remove("OwnerName")
            Else
                If Helper.IsLoggedInAsCustomer() OrElse Helper.IsLoggedInAsReseller Then
                    dt4.Columns.Remove("Company")
                    dt4.Columns.Remove("CompanyId")
                    dt4.Columns.Remove("OwnerName")
                    If Helper.IsLoggedInAsCustomer Then
                        dt4.Columns.Remove("Customer")
                        dt4.Columns.Remove("CustomerId")
                    End If
                End If
            End If
            HasMailboxPermissions = True
            MailboxPermission.Add("Calendar_Permissions", dt4)
        Catch ex As Exception
            If Not ex.Message.ToLower.Contains("no record") Then
                Throw ex
            Else
                MailboxPermission.Add("Calendar_Permissions", templateTable)
            End If
        End Try
        ' With nothing found in any query the four templates are discarded, so the caller gets
        ' zero keys rather than four empty tables.
        If Not HasMailboxPermissions Then
            MailboxPermission.Clear()
            MailboxPermission = New Dictionary(Of String, DataTable)
        End If
        Return MailboxPermission
    End Function

    ''' <summary>
    ''' Builds one export row per mailbox forwarding record with readable Yes/No flags. Customer
    ''' logins keep only rows whose CustomerId text equals the CustomerId argument, so with the
    ''' default 0 only rows whose id is "0" remain. For a single hosting account the owner columns
    ''' are dropped; for all accounts ("0") they are renamed to localized headers and trimmed by
    ''' login role.
    ''' </summary>
    Public Shared Function GetDataToExportMailboxForwarding(ByVal ExchangeHostingId As String, _
                                                            Optional ByVal CompanyId As String = "0", _
                                                            Optional ByVal CustomerName As String = "", _
                                                            Optional ByVal OrganizationName As String = "", _
                                                            Optional ByVal DomainName As String = "", _
                                                            Optional ByVal UPN As String = "", Optional ByVal CustomerId As Integer = 0) As DataTable
        Dim dt As DataTable = New DataTable()
        dt.Columns.Add("Mailbox")
        dt.Columns.Add("MailboxType")
        dt.Columns.Add("ForwardingEnabled")
        dt.Columns.Add("ForwardTo")
        dt.Columns.Add("DeliverAndForward")
        dt.Columns.Add("Company")
        dt.Columns.Add("Customer")
        dt.Columns.Add("CompanyId")
        dt.Columns.Add("OwnerName")
        dt.Columns.Add("CustomerId")
        dt.Columns.Add("Organization")
        Try
            Dim rd As SqlDataReader = Exchange2007.Standalone.GetMailboxForwardingByExchHostingIdFromDB(ExchangeHostingId, CompanyId:=CompanyId, CustomerName:=CustomerName, OrganizationName:=OrganizationName, DomainName:=DomainName, UPN:=UPN)
            While rd.Read
                If Helper.IsLoggedInAsCustomer Then
                    If Not rd("CustomerId").ToString.Equals(CustomerId.ToString) Then
                        Continue While
                    End If
                End If
                Dim nRow As DataRow = dt.NewRow
                nRow("Mailbox") = rd("MailBoxDisplayName") & " - " & rd("UPN")
                nRow("MailboxType") = rd("MailboxType")
                ' Only the value "0" reads as No; anything else, including other numbers, reads as
                ' Yes.
                nRow("ForwardingEnabled") = IIf(rd("ForwardingEnabled") = "0", Resources.Content.No, Resources.Content.Yes)
                nRow("ForwardTo") = rd("ForwardTo")
                nRow("DeliverAndForward") = IIf(rd("DeliverAndForward") = "0", Resources.Content.No, Resources.Content.Yes)
                nRow("Company") = rd("Company")
                nRow("Customer") = rd("Customer")
                nRow("Organization") = rd("Organization")
                nRow("CompanyId") = rd("CompanyId")
                nRow("CustomerId") = rd("CustomerId")
                nRow("OwnerName") = rd("OwnerName")
                dt.Rows.Add(nRow)
            End While
            rd.Close()
            If Not ExchangeHostingId = "0" Then
                dt.Columns.Remove("Company")
                dt.Columns.Remove("Customer")
                dt.Columns.Remove("Organization")
                dt.Columns.Remove("CompanyId")
                dt.Columns.Remove("OwnerName")
                dt.Columns.Remove("CustomerId")
            Else
                dt.Columns("Company").ColumnName = Resources.Content.GN00001134
                dt.Columns("Customer").ColumnName = Resources.Content.GN0000850
                dt.Columns("Organization").ColumnName = Resources.Content.DGN1110357
                dt.Columns("CompanyId").ColumnName = Resources.Content.USM0184
                dt.Columns("OwnerName").ColumnName = Resources.Content.OwnerName
                dt.Columns("CustomerId").ColumnName = Resources.Content.strCustomerId
            End If
            dt.Columns("Mailbox").ColumnName = Resources.Content.strMailbox
            dt.Columns("MailboxType").ColumnName = Resources.Content.DGN1110617
            dt.Columns("ForwardingEnabled").ColumnName = Resources.Content.ForwardingEnabled
            dt.Columns("ForwardTo").ColumnName = Resources.Content.DGN1110366
            dt.Columns("DeliverAndForward").ColumnName = Resources.Content.DeliverAndForward
            ' These removals use the localized names, so they must come after the renames above.
            If ExchangeHostingId = "0" AndAlso (Helper.IsLoggedInAsCustomer() OrElse Helper.IsLoggedInAsReseller) Then
                dt.Columns.Remove(Resources.Content.GN00001134)
                If Helper.IsLoggedInAsCustomer Then
                    dt.Columns.Remove(Resources.Content.GN0000850)
                End If
            End If
        Catch ex As Exception
            ' If the reader call reports no record, the table comes back empty with its original
            ' English column names, since the renames were not reached.
            If Not ex.Message.ToLower.Contains("no record") Then
                Throw ex
            End If
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Exports an organization's mail contacts with a country name and a readable Disabled flag.
    ''' Unwanted columns are dropped, and the kept ones are copied into temporary columns, the
    ''' originals removed and the copies renamed; this places them at the end in the order Country,
    ''' DisplayName, InternalEmail, ExternalEmail, PhoneNumber, Disabled.
    ''' </summary>
    Public Shared Function GetDataToExportMailContacts(ByVal HostingId As String, ByVal ADDomainId As String, ByVal HostedOrgId As String, ByVal ContactName As String, _
                           ByVal PrimarySMTPEmail As String, ByVal TableName As String, ByVal SIPAddress As String, ByVal PhoneNumber As String, ByVal IsMailContact As String) As DataTable
        Dim dt As New DataTable
        Try
            Dim ds As DataSet = New DataSet()
            ' Contacts are fetched by HostedOrgId with the table name "MailContacts" and "-1" as
            ' the last argument; the other filters pass through.
            dt = Exchange2007.HMC40.GetMailContacts(ds, HostedOrgId, ContactName, PrimarySMTPEmail, "MailContacts", SIPAddress, PhoneNumber, "-1").Tables(0)
            dt.Columns.Remove("ADUserId")
            dt.Columns.Remove("PendingAction")
            dt.Columns.Remove("HostedOrgId")
            dt.Columns.Remove("IsMailContact")
            dt.Columns.Remove("IsSyncWithBackend")
            dt.Columns.Remove("SetExternalAsPrimary")
            dt.Columns.Add("Country", GetType(System.String))
            dt.Columns.Add("Name", GetType(System.String))
            dt.Columns.Add("MailContactDisplayName_TemporaryColumn", GetType(System.String))
            dt.Columns.Add("PrimarySMTPEmail_TemporaryColumn", GetType(System.String))
            dt.Columns.Add("ExternalEmailAddress_TemporaryColumn", GetType(System.String))
            dt.Columns.Add("ContactLDAPUrl_TemporaryColumn", GetType(System.String))
            dt.Columns.Add("PhoneNumber_TemporaryColumn", GetType(System.String))
            dt.Columns.Add("Disabled_TemporaryColumn", GetType(System.String))
            For Each dr As DataRow In dt.Rows
                ' Disabled False becomes the localized No and any other value Yes.
                dr("Disabled_TemporaryColumn") = IIf(dr("Disabled") = False, Resources.Content.No, Resources.Content.Yes)
                dr("MailContactDisplayName_TemporaryColumn") = dr("MailContactDisplayName")
                dr("ExternalEmailAddress_TemporaryColumn") = dr("ExternalEmailAddress")
                dr("ContactLDAPUrl_TemporaryColumn") = dr("ContactLDAPUrl")
                dr("PrimarySMTPEmail_TemporaryColumn") = dr("PrimarySMTPEmail")
                dr("PhoneNumber_TemporaryColumn") = dr("PhoneNumber")
                Dim mContactLDAPUrl As String = dr("ContactLDAPUrl")
                If (Not String.IsNullOrEmpty(mContactLDAPUrl)) Then
                    dr("Name") = mContactLDAPUrl.Split(",")(0).Remove(0, 10)
                End If
                ' Each row queries the country table once, so the export makes one lookup per
                ' contact; a missing country row makes the column read throw.
                Dim countryId As String = dr("CountryId")
                Using reader = SystemSettings.GetCountryById(countryId)
                    reader.Read()
                    dr("Country") = reader.Item("CountryName")
                    reader.Close()
                End Using
            Next
            dt.Columns.Remove("Disabled")
            dt.Columns.Remove("MailContactDisplayName")
            dt.Columns.Remove("ExternalEmailAddress")
            dt.Columns.Remove("ContactLDAPUrl")
            dt.Columns.Remove("PrimarySMTPEmail")
            dt.Columns.Remove("PhoneNumber")
            dt.Columns.Remove("MailContactID")
            dt.Columns.Remove("Name")
            dt.Columns.Remove("ContactLDAPUrl_TemporaryColumn")
            dt.Columns("MailContactDisplayName_TemporaryColumn").ColumnName = "DisplayName"
            dt.Columns("ExternalEmailAddress_TemporaryColumn").ColumnName = "ExternalEmail"
            dt.Columns("HideFromOtherALs").ColumnName = "HideFromAddressLists"
            dt.Columns("PrimarySMTPEmail_TemporaryColumn").ColumnName = "InternalEmail"
            dt.Columns("PhoneNumber_TemporaryColumn").ColumnName = "PhoneNumber"
            dt.Columns("Disabled_TemporaryColumn").ColumnName = "Disabled"
        Catch ex As Exception
            ' A "no record" error returns dt as it stands: a table with no columns when the fetch
            ' itself threw.
            If Not ex.Message.ToLower.Contains("no record") Then
                Throw ex
            End If
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Turns the list export rows into readable columns: display name, type, primary email, member
    ''' and manager emails joined with ";", aliases and the sender-authentication flag, then drops
    ''' the source columns.
    ''' </summary>
    Public Shared Function GetDataToExportDistributionList(ByVal OrganizationId As Integer) As DataTable
        Dim dt As New DataTable
        Try
            dt = Exchange2007.Standalone.GetDistributionListForExport(OrganizationId)
            dt.Columns.Add("DisplayName")
            dt.Columns.Add("Type")
            dt.Columns.Add("PrimaryEmail")
            dt.Columns.Add("MemberEmails")
            dt.Columns.Add("ManagerEmails")
            dt.Columns.Add("EmailAliases")
            dt.Columns.Add("Requireallsendersareauthenticated")
            For Each dr As DataRow In dt.Rows
                dr("DisplayName") = dr("DistListName")
                ' The type is the enum name with "DistributionGroup" removed, so a plain
                ' distribution group exports an empty Type while SecurityGroup or DynamicDL keep
                ' their names.
                dr("Type") = [Enum].Parse(GetType(DistributionListType), dr("DistributionListType")).ToString.Replace("DistributionGroup", "")
                dr("PrimaryEmail") = dr("PrimaryEmailAddress")
                dr("Requireallsendersareauthenticated") = dr("RequireSenderAuthentication")
                If Not IsDBNull(dr("ManagerUPN")) Then
                    If Not String.IsNullOrEmpty(dr("ManagerUPN")) Then
                        Dim ManagerEmails As String = ""
                        ' Manager entries are comma-separated "<x>×<email>" pairs and only the
                        ' part after × is kept: "7×<m1>,9×<m2>" becomes "<m1>;<m2>". An entry
                        ' without × makes index 1 throw, which ends the export with that error.
                        For Each ManagerUPN As String In dr("ManagerUPN").ToString.Split(",")
                            ManagerEmails &= ManagerUPN.Split("×")(1) & ","
                        Next
                        dr("ManagerEmails") = ManagerEmails.Trim(",").Replace(",", ";")
                    End If
                End If
                If Not String.IsNullOrEmpty(dr("EmailAddresses").ToString) Then
                    ' Aliases are stored comma-separated and exported with ";" instead.
                    dr("EmailAliases") = dr("EmailAddresses").ToString.Replace(",", ";")
                Else
                    dr("EmailAliases") = ""
                End If
                If IsDBNull(dr("GroupMembers")) OrElse String.IsNullOrEmpty(dr("GroupMembers").ToString) Then
                    dr("MemberEmails") = ""
                Else
                    If Not IsDBNull(dr("GroupMembers")) Then
                        Dim nMemberEmails As String = ""
                        For Each nMember As String In dr("GroupMembers").ToString.Split(",")
                            ' Empty entries, e.g. from a trailing comma, are skipped before the ×
                            ' split, which the manager loop does not do.
                            If Not nMember = "" Then
                                nMemberEmails &= nMember.Split("×")(1) & ";"
                            End If
                        Next
                        dr("MemberEmails") = nMemberEmails.Trim(";")
                    Else
                        dr("MemberEmails") = ""
                    End If
                End If
            Next
            dt.Columns.Remove("DistListName")
            dt.Columns.Remove("PrimaryEmailAddress")
            dt.Columns.Remove("GroupMembers")
            dt.Columns.Remove("ManagerUPN")
            dt.Columns.Remove("EmailAddresses")
            dt.Columns.Remove("DistributionListType")
            dt.Columns.Remove("RequireSenderAuthentication")
        Catch ex As Exception
            ' Only a "no record" error is absorbed; dt then holds whatever the fetch returned, or
            ' a new empty table if the fetch itself threw.
            If Not ex.Message.ToLower.Contains("no record") Then
                Throw ex
            End If
        End Try
        Return dt
    End Function

#End Region

End Class
