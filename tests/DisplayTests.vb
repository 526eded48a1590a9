Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

''' <summary>The quota cells, the duplicate check and the error messages shown on the master page.</summary>
Public Class DisplayTests
    ''' <summary>
    ''' These four cells receive each call's output. xUnit builds a new instance for each test, so
    ''' the cells start empty every time.
    ''' </summary>
    Private ReadOnly Quota As New HtmlTableCell, Net As New HtmlTableCell, Used As New HtmlTableCell, Remain As New HtmlTableCell

    Public Sub New()
        ' Mono's default encoder starts System.Web's configuration in this domain, which then no
        ' longer reads this assembly's settings (PanelDB): a plain encoder keeps them.
        Util.HttpEncoder.Current = New Util.HttpEncoder()
    End Sub

    ''' <summary>
    ''' The four cells are joined with "|", so that one assertion checks them all in the order
    ''' quota, net, used, remain.
    ''' </summary>
    Private Function Cells() As String
        Return Quota.InnerText & "|" & Net.InnerText & "|" & Used.InnerText & "|" & Remain.InnerText
    End Function

    <Fact>
    Public Sub ShowResourceValue_FillsNetWithAddonAndRemain()
        ' The expected row reads as follows: net 10 is the total 5 times the parent 2, the add-on
        ' 3 is shown beside it, and the remain 9 is 10 + 3 − 4 used.
        ExchangeHelper.ShowResourceValue(5, 3, 4, Quota, Net, Used, Remain, 2)
        Assert.Equal("5|10 + 3 Add-on|4|9", Cells())
    End Sub

    ''' <summary>
    ''' In these rows, a total of -1 makes all four cells read Unlimited, and a parent of -1 makes
    ''' net and remain Unlimited. A total of 0 with a parent of -1 still shows 0. An add-on of -1
    ''' leaves remain Unlimited. Using 5 of 1 floors remain at 0, with the suffix appended to every
    ''' number.
    ''' </summary>
    <Theory>
    <InlineData(-1, 0, -2, 2, "", "Unlimited|Unlimited|Unlimited|Unlimited")>
    <InlineData(5, 0, 1, -1, "", "5|Unlimited|1|Unlimited")>
    <InlineData(0, 0, 1, -1, "", "0|0|1|0")>
    <InlineData(5, -1, 1, 1, "", "5|5 + Unlimited Add-on|1|Unlimited")>
    <InlineData(1, 0, 5, 1, " MB", "1 MB|1 MB|5 MB|0 MB")>
    Public Sub ShowResourceValue_Rules(ByVal Total As Double, ByVal Addon As Double, ByVal UsedCount As Integer, ByVal Parent As Double, ByVal Suffix As String, ByVal Expected As String)
        ExchangeHelper.ShowResourceValue(Total, Addon, UsedCount, Quota, Net, Used, Remain, Parent, Suffix)
        Assert.Equal(Expected, Cells())
    End Sub

    <Fact>
    Public Sub ShowBooleanResourceValue_MultipliesParents()
        Dim Icon As New Image
        ' Net 6 is the total 1 times both parents 2 and 3. Remain is 6 − 2 used = 4, and a usable
        ' total gives the yes icon.
        ExchangeHelper.ShowBooleanResourceValue(1, 0, 2, Icon, Net, Used, Remain, 2, 3)
        Assert.Equal("~/App_Themes/Default/Images/icons/yes.png", Icon.ImageUrl)
        Assert.Equal("6|2|4", Net.InnerText & "|" & Used.InnerText & "|" & Remain.InnerText)
    End Sub

    ''' <summary>
    ''' A total of 0 with no add-on gives the error icon, and 0 with an add-on of 1 still counts as
    ''' allowed. A parent of -1 makes net and remain Unlimited while the used count -2 is shown as
    ''' it stands.
    ''' </summary>
    <Theory>
    <InlineData(0, 0, 1, 1, 1, "error.png", "0|1|0")>
    <InlineData(0, 1, 0, 1, 1, "yes.png", "0 + 1 Add-on|0|1")>
    <InlineData(1, 0, -1, -1, 2, "yes.png", "Unlimited|Unlimited|Unlimited")>
    <InlineData(1, 0, -2, 1, -1, "yes.png", "Unlimited|-2|Unlimited")>
    <InlineData(1, -1, 0, 1, 1, "yes.png", "1 + Unlimited Add-on|0|Unlimited")>
    Public Sub ShowBooleanResourceValue_Rules(ByVal Total As Double, ByVal Addon As Double, ByVal UsedCount As Integer, ByVal Parent As Double, ByVal Parent2 As Double, ByVal IconFile As String, ByVal Expected As String)
        Dim Icon As New Image
        ExchangeHelper.ShowBooleanResourceValue(Total, Addon, UsedCount, Icon, Net, Used, Remain, Parent, Parent2)
        Assert.EndsWith(IconFile, Icon.ImageUrl)
        Assert.Equal(Expected, Net.InnerText & "|" & Used.InnerText & "|" & Remain.InnerText)
    End Sub

    <Fact>
    Public Sub VerifyItemDuplicationForFullAccess_ListsEachItemInBoth()
        ' The values pair an id with a type, split by "↝". "1↝MAILBOX" on the other list must
        ' match "1↝mailbox" regardless of case, and the message names the item by its text on the
        ' first list.
        Dim OnList As New ListItemCollection From {New ListItem("Alice", "1↝mailbox"), New ListItem("Bob", "2↝mailbox")}
        Dim OffList As New ListItemCollection From {New ListItem("alice again", "1↝MAILBOX"), New ListItem("Carl", "3↝contact")}
        Dim Failure As Exception = Assert.Throws(Of Exception)(Sub() ExchangeHelper.VerifyItemDuplicationForFullAccess(OnList, OffList))
        Assert.Equal("Alice is selected in both lists.<br/>", Failure.Message)
        ' Once the duplicate is gone, the same call must return without throwing.
        OffList.RemoveAt(0)
        ExchangeHelper.VerifyItemDuplicationForFullAccess(OnList, OffList)
    End Sub

    ''' <summary>
    ''' The test renders the hosted page and extracts the message label's CSS class and its decoded
    ''' text. When the label is missing, the whole page becomes the failure message.
    ''' </summary>
    Private Shared Function Message(ByVal Query As String) As String
        Dim Page As String = PageHost.Render(Query)
        Dim Label As Match = Regex.Match(Page, "<span id=""[^""]*Lbl_Message"" class=""(msg-\w+)"">(.*?)</span>", RegexOptions.Singleline)
        Assert.True(Label.Success, Page)
        Return Label.Groups(1).Value & ": " & HttpUtility.HtmlDecode(Label.Groups(2).Value)
    End Function

    <Fact>
    Public Sub HandleAddEmailAddressError_ShowsDuplicateMessage()
        ' A failure message about an address "already present in the collection" is replaced by
        ' the fixed duplicate-address text.
        Assert.Equal("msg-error: Error The e-mail address is already in use.", Message("job=AddressError&msg=" & HttpUtility.UrlEncode("Address x is already present in the collection.")))
    End Sub

    ''' <summary>
    ''' The duplicate text is recognised in the outer message or in the inner exception, regardless
    ''' of case. An inner exception that does not match is shown in its ToString form,
    ''' "System.Exception: …", after "Error".
    ''' </summary>
    <Theory>
    <InlineData("msg", "EmailAddresses: x@acme.test is already used", "msg-error: Error The e-mail address is already in use.")>
    <InlineData("msg", "Server unreachable", "msg-error: Error Server unreachable")>
    <InlineData("inner", "It Is Already Present In The Collection", "msg-error: Error The e-mail address is already in use.")>
    <InlineData("inner", "Quota exceeded", "msg-error: Error System.Exception: Quota exceeded")>
    Public Sub HandleAddEmailAddressError_Cases(ByVal Field As String, ByVal Text As String, ByVal Expected As String)
        Assert.Equal(Expected, Message("job=AddressError&" & Field & "=" & HttpUtility.UrlEncode(Text)))
    End Sub

    <Fact>
    Public Sub HandleMailContactError_NamesTheExternalAddress()
        ' An "object already exists" failure is reported with the external address passed by
        ' TestPage, not the primary one.
        Assert.Equal("msg-error: Error ext@partner.test Primary SMTP Email already in use.", Message("job=ContactError&msg=" & HttpUtility.UrlEncode("Active Directory operation failed: the object already exists.")))
    End Sub

    <Theory>
    <InlineData("The proxy address SMTP:x is already being used by y.", "msg-error: Error ext@partner.test Primary SMTP Email already enabled for the same recipient.")>
    <InlineData("Active Directory operation failed.", "msg-error: Error Active Directory operation failed.")>
    Public Sub HandleMailContactError_Cases(ByVal Text As String, ByVal Expected As String)
        ' A proxy address already in use gets the "already enabled for the same recipient" text.
        ' Any other failure shows its own message after "Error".
        Assert.Equal(Expected, Message("job=ContactError&msg=" & HttpUtility.UrlEncode(Text)))
    End Sub
End Class
