Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

''' <summary>Mailbox quotas of hosting 7, reseller allocations of company 1 and package order.</summary>
Public Class QuotaTests
    ''' <summary>
    ''' Checks three things: whether a mailbox of a given type may be added under hosting 7's
    ''' quotas, how CheckResellerAllocation sets up the allocation controls, and how package display
    ''' order is saved. The constructor rebuilds HostingResources as three rows for hosting 7 and
    ''' sets every Packages.DisplayIndex to 0, so each test starts from the same limits and order.
    ''' CB, TB, Row and Table are the controls that CheckResellerAllocation enables, checks, fills
    ''' or hides, and State prints all of them as one line. UpdatePackageIndexes is driven both
    ''' through a GridView built from OrderTemplate and through a comma-joined "id|index" string.
    ''' </summary>
    Private ReadOnly CB As New CheckBox, TB As New TextBox, Row As New HtmlGenericControl("tr"), Table As New HtmlGenericControl("table")

    Public Sub New()
        TestDb.Execute("DELETE FROM HostingResources; INSERT INTO HostingResources VALUES (7, 285, 2, 0); INSERT INTO HostingResources VALUES (7, 326, 1, 1); INSERT INTO HostingResources VALUES (7, 282, -1, 0); UPDATE Packages SET DisplayIndex = 0")
    End Sub

    <Fact>
    Public Sub AddMailboxAllowed_RefusesAFullQuotaWithAPurchaseLink()
        ' With the seeded rows, user mailboxes are at their limit, so the page refuses and adds a
        ' purchase link for customer 10 and hosting 7.
        Dim Page As String = PageHost.Render("job=Quota&type=User%20Mailbox")
        Assert.Contains("[result=False]", Page)
        Assert.Contains("Mailbox: User Mailboxes quota has been reached. <a href=""/Admin/PurchaseMore.aspx?CustomerId=10&amp;HostingId=7&amp;ProductTypeId=16"">Purchase more</a>", Page)
        ' Shared mailboxes are still allowed under the same rows.
        Assert.Contains("[result=True]", PageHost.Render("job=Quota&type=Shared%20Mailbox"))
    End Sub

    <Theory>
    <InlineData("UPDATE HostingResources SET AddonQuota = 0 WHERE ResourceInternalId = 326", "Shared Mailbox", "0", "[result=False]", "Shared Mailboxes quota has been reached. <a href=""/Admin/")>
    <InlineData("UPDATE HostingResources SET Quota = 1 WHERE ResourceInternalId = 282", "Room Mailbox", "1", "[result=False]", "Mailbox: Resource Mailboxes quota has been reached. <a href=""/Client/")>
    <InlineData("UPDATE HostingResources SET AddonQuota = -1 WHERE ResourceInternalId = 285", "Linked Mailbox", "0", "[result=True]", "<span id=""ctl00_Lbl_Message""></span>")>
    <InlineData("DELETE FROM HostingResources", "Room Mailbox", "0", "[result=False]", "Resource Mailboxes quota has been reached.")>
    Public Sub AddMailboxAllowed_Rules(ByVal Change As String, ByVal MailboxType As String, ByVal ClientMode As String, ByVal Result As String, ByVal Message As String)
        TestDb.Execute(Change)
        ' Client mode 1 points the purchase link at the client area instead of the admin area.
        ' With every resource row deleted, room mailboxes are refused, and an addon quota of -1
        ' lets linked mailboxes through with an empty message label.
        Dim Page As String = PageHost.Render("job=Quota&type=" & Uri.EscapeDataString(MailboxType) & "&client=" & ClientMode)
        Assert.Contains(Result, Page)
        Assert.Contains(Message, Page)
    End Sub

    Private Function State() As String
        ' The line gives the box's enabled and checked state, the text box's enabled state and
        ' quoted text, then the row and table display styles. A style that was never set prints as
        ' nothing.
        Return CB.Enabled & " " & CB.Checked & " " & TB.Enabled & " '" & TB.Text & "' " & Row.Style("display") & " " & Table.Style("display")
    End Function

    <Fact>
    Public Sub CheckResellerAllocation_UnlimitedTotalChecksTheBoxOnAdd()
        TB.Text = "3"
        ' Resource 500 on an add call returns "-1". The box ends up checked, and the text box is
        ' disabled and emptied.
        Assert.Equal("-1", ExchangeHelper.CheckResellerAllocation("1", True, "500", "1", CB, TB, Row, Table, "", "1", "0"))
        Assert.Equal("True True False '' '' ", State())
    End Sub

    <Theory>
    <InlineData("500", False, True, "False False True '3' '' ")>
    <InlineData("501", False, True, "False False True 'n/a' none ")>
    <InlineData("502", True, True, "False False True '3' '' ")>
    <InlineData("503", True, False, "True False True '3'  ''")>
    <InlineData("502", True, False, "False False True '3'  none")>
    Public Sub CheckResellerAllocation_Rules(ByVal Resource As String, ByVal IsAddCall As Boolean, ByVal WithTextBox As Boolean, ByVal Expected As String)
        TB.Text = "3" : CB.Enabled = False
        If Not WithTextBox Then Row.Style.Clear()
        ' Resource 501 hides the row and writes the "n/a" default into the text box. Without a
        ' text box or row, resource 503 enables the box and shows the table, while 502 hides the
        ' table.
        ExchangeHelper.CheckResellerAllocation("1", IsAddCall, Resource, "1", CB, If(WithTextBox, TB, Nothing), If(WithTextBox, Row, Nothing), Table, "n/a", "1", "0")
        Assert.Equal(Expected, State())
    End Sub

    <Fact>
    Public Sub CheckResellerAllocation_OtherOverloads()
        Dim DisplayRow As New HtmlTableRow, Grid As New HtmlTable
        ' The overload with an extra Nothing argument hides the row for 501 and shows it for 502.
        ExchangeHelper.CheckResellerAllocation("1", True, "501", "1", CB, TB, Row, Table, "", Nothing, "1", "0")
        Assert.Equal("none", Row.Style("display"))
        ExchangeHelper.CheckResellerAllocation("1", True, "502", "1", CB, TB, Row, Table, "", Nothing, "1", "0")
        Assert.Equal("''", Row.Style("display"))
        ' The overload without the add flag returns "0", writes 0 into the text box and hides the
        ' grid.
        Assert.Equal("0", ExchangeHelper.CheckResellerAllocation("1", "501", "1", CB, TB, Nothing, Grid, "", "1", "0"))
        Assert.Equal("0 none", TB.Text & " " & Grid.Style("display"))
        ' The overload with a separate display row hides that row for 501. For 503 without a text
        ' box it shows both rows and enables the box.
        ExchangeHelper.CheckResellerAllocation("1", True, False, "501", "1", CB, TB, Row, Grid, "", DisplayRow, "1", "0")
        Assert.Equal("none", DisplayRow.Style("display"))
        ExchangeHelper.CheckResellerAllocation("1", False, False, "503", "1", CB, Nothing, Row, Grid, "", DisplayRow, "1", "0")
        Assert.Equal("'' '' True", Row.Style("display") & " " & DisplayRow.Style("display") & " " & CB.Enabled)
    End Sub

    Private Class OrderTemplate
        Implements ITemplate

        Public Sub InstantiateIn(ByVal Container As Control) Implements ITemplate.InstantiateIn
            ' These ids must match the controls UpdatePackageIndexes looks up in each grid row.
            Container.Controls.Add(New HiddenField With {.ID = "HF_PackageId"})
            Container.Controls.Add(New TextBox With {.ID = "TxBx_ROrder"})
        End Sub
    End Class

    Private Shared Function Order() As String
        Return String.Join(",", TestDb.Query("SELECT DisplayIndex FROM Packages ORDER BY PackageId").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
    End Function

    <Fact>
    Public Sub UpdatePackageIndexes_SavesEveryRowsOrder()
        Dim Grid As New GridView With {.AutoGenerateColumns = False}
        Grid.Columns.Add(New TemplateField With {.ItemTemplate = New OrderTemplate})
        ' Each item is "packageId|order", and the second package's order is blank.
        Grid.DataSource = {"1|4", "2| ", "3|7"}
        Grid.DataBind()
        For Each GridRow As GridViewRow In Grid.Rows
            Dim Pair As String() = CStr(GridRow.DataItem).Split("|"c)
            CType(GridRow.FindControl("HF_PackageId"), HiddenField).Value = Pair(0)
            CType(GridRow.FindControl("TxBx_ROrder"), TextBox).Text = Pair(1)
        Next
        ' With the flags (False, True) nothing is written.
        ExchangeHelper.UpdatePackageIndexes(Grid, False, True)
        Assert.Equal("0,0,0", Order())
        ' With (False, False) only package 1 gets its order of 4.
        ExchangeHelper.UpdatePackageIndexes(Grid, False, False)
        Assert.Equal("4,0,0", Order())
        ' This removes the order text box from the first row.
        Grid.Rows(0).Cells(0).Controls.RemoveAt(1)
        ' With (True, True) package 3 gets 7, and package 1 keeps the 4 it already had.
        ExchangeHelper.UpdatePackageIndexes(Grid, True, True)
        Assert.Equal("4,0,7", Order())
    End Sub

    <Fact>
    Public Sub UpdatePackageIndexes_RollsBackAllOnABadPair()
        ' Package 2's empty order leaves its index at 0.
        ExchangeHelper.UpdatePackageIndexes("1|3,2|", False, False)
        Assert.Equal("3,0,0", Order())
        ' The pair "1" has no pipe, so indexing its second part throws. Package 2's 5 from the
        ' same call is not kept either, so the whole call is rolled back.
        Assert.Throws(Of IndexOutOfRangeException)(Sub() ExchangeHelper.UpdatePackageIndexes("2|5,1", False, False))
        Assert.Equal("3,0,0", Order())
        ' With the first flag True, package 3 gets 2, while package 1 keeps 3 instead of taking 9.
        ExchangeHelper.UpdatePackageIndexes("3|2,1|9", True, False)
        Assert.Equal("3,0,2", Order())
    End Sub
End Class
