Imports System.Web.UI.WebControls

''' <summary>The pickers over the organization Acme (100) of tests/Data.sql.</summary>
Public Class PickerTests
    ''' <summary>
    ''' Fills DropDownList, ListBox and SelectableUserControl pickers through ExchangeHelper's
    ''' populate methods for organization 100 of the shared test data, then compares the item texts,
    ''' counts and values they offer. Texts joins the item texts of a list with "; " in list order,
    ''' and its SelectableUserControl overload reads the picker's ListBox, so every check compares
    ''' plain strings. Several tests reuse one picker across calls and expect exact results each
    ''' time, which shows that a later populate call replaces the earlier items. The last tests call
    ''' GetAliasAndFwd directly and compare the string it builds from forward address, store flag
    ''' and aliases.
    ''' </summary>
    Private Shared Function Texts(ByVal List As ListControl) As String
        Return String.Join("; ", List.Items.Cast(Of ListItem).Select(Function(i) i.Text))
    End Function

    Private Shared Function Texts(ByVal Picker As SelectableUserControl) As String
        ' Reads the picker's inner ListBox, so pickers and plain lists are compared the same way.
        Return Texts(Picker.ListBox)
    End Function

    <Fact>
    Public Sub PopulateMailboxesAndDLForMBPermissions_OffersOtherMailboxesAndGroups()
        Dim DDL As New DropDownList
        ' Mailbox "1" is passed last and is left out of the result. The DropDownList keeps source
        ' order: the other mailboxes come first, then every group.
        ExchangeHelper.PopulateMailboxesAndDLForMBPermissions(DDL, False, "100", False, "1")
        Assert.Equal("Bob Jones; Room Orion; Admins; All Staff; Dynamic Sales; Old List; Rooms", Texts(DDL))
        ' Each value joins id, type and LDAP path with the arrow separator, the same form the
        ' membership page splits on.
        Assert.Equal("2↝mailbox↝LDAP://CN=Bob Jones,OU=Acme,DC=example,DC=test", DDL.Items(0).Value)
    End Sub

    <Fact>
    Public Sub PopulateMailboxesAndDLForMBPermissions_Filters()
        Dim Picker As New SelectableUserControl, List As New ListBox, DDL As New DropDownList
        ' With the second argument True the picker offers only three entries, with groups and
        ' mailboxes sorted together by name.
        ExchangeHelper.PopulateMailboxesAndDLForMBPermissions(Picker, True, "100", False, "1")
        Assert.Equal("Admins; Bob Jones; Room Orion", Texts(Picker))
        ' Passing "2" instead of "1" swaps which personal mailbox is left out. The trailing True
        ' and "40" leave a single group, Old List.
        ExchangeHelper.PopulateMailboxesAndDLForMBPermissions(List, False, "100", False, "2", True, "40")
        Assert.Equal("Alice Smith; Room Orion; Old List", Texts(List))
        ' On the reused picker the earlier three items are gone, so this call replaces the list
        ' instead of adding to it.
        ExchangeHelper.PopulateMailboxesAndDLForMBPermissions(Picker, False, "100", True, "2", False, "0")
        Assert.Equal("Alice Smith; Room Orion", Texts(Picker))
        ExchangeHelper.PopulateMailboxesAndDLForMBPermissions(Picker, True, "100", False, "1", True)
        ' The extra trailing True appends " - " and the primary address to every text.
        Assert.Equal("Admins - admins@acme.test; Bob Jones - bob@acme.test; Room Orion - orion@acme.test", Texts(Picker))
        ' The shared-mailbox variant adds Shared Desk to the mailboxes and here lists no groups.
        ExchangeHelper.PopulateMailboxesAndDLForMBPermissionsAndSharedMailboxes(DDL, False, "100", True, "1")
        Assert.Equal("Bob Jones; Room Orion; Shared Desk", Texts(DDL))
        ExchangeHelper.PopulateMailboxesAndDLForMBPermissionsAndSharedMailboxes(Picker, True, "100", False, "4")
        Assert.Equal("Admins; Alice Smith; Bob Jones; Shared Desk", Texts(Picker))
    End Sub

    <Fact>
    Public Sub PopulateMailboxesAndContactsNonMembers_OffersEnabledPlainEntries()
        Dim List As New ListBox
        ExchangeHelper.PopulateMailboxesAndContactsNonMembers(List, "100", "40")
        ' For list 40 only mailboxes and contacts appear, each as name, address and a type in
        ' brackets. With list id "0" groups such as All Staff are offered too.
        Assert.Equal("Alice Smith - alice@acme.test (Mailbox); Bob Jones - bob@acme.test (Mailbox); Carl Contact - carl@partner.test (Contact); Room Orion - orion@acme.test (Mailbox); Shared Desk - desk@acme.test (Mailbox)", Texts(List))
        ExchangeHelper.PopulateMailboxesAndContactsNonMembers(List, "100", "0")
        Assert.Contains("All Staff - staff@acme.test (Group)", Texts(List))
    End Sub

    <Fact>
    Public Sub PopulateMailboxesAndContactsNonMembers_PickerTakesActiveMailUsersAndGroupTypes()
        Dim Picker As New SelectableUserControl
        ' The picker overload also offers active mail users and groups, including the dynamic one.
        ' It skips inactive and disabled entries, list 40 itself and the Rooms list, and the final
        ' True argument removes groups altogether.
        ExchangeHelper.PopulateMailboxesAndContactsNonMembers(Picker, "100", "40", False)
        Dim Offered As String = Texts(Picker)
        Assert.Contains("Mia User - mia@ext.test (MailUser)", Offered)
        Assert.DoesNotContain("Ian Inactive", Offered)
        Assert.DoesNotContain("Dora Disabled", Offered)
        Assert.Contains("Admins - admins@acme.test (Group)", Offered)
        Assert.Contains("Dynamic Sales - sales@acme.test (Group)", Offered)
        Assert.DoesNotContain("Rooms", Offered)
        Assert.DoesNotContain("All Staff", Offered)
        ExchangeHelper.PopulateMailboxesAndContactsNonMembers(Picker, "100", "40", True)
        Assert.DoesNotContain("Admins", Texts(Picker))
    End Sub

    <Fact>
    Public Sub PopulateDynamicDLExceptIf_OffersEveryEntityButTheList()
        Dim Picker As New SelectableUserControl
        ExchangeHelper.PopulateDynamicDLExceptIf(Picker, "100", "42")
        ' Only list 42 is left out of the twelve entities. Texts use a lowercase type, and values
        ' use a caret separator instead of the arrow.
        Assert.Equal(12, Picker.ListBox.Items.Count)
        Assert.DoesNotContain("Dynamic Sales", Texts(Picker))
        Assert.Contains(Picker.ListBox.Items.Cast(Of ListItem), Function(i) i.Text = "Carl Contact - carl@partner.test (contact)" AndAlso i.Value = "20^contact^LDAP://CN=Carl Contact,OU=Acme,DC=example,DC=test")
        ' An unknown organization leaves the picker empty, which also shows that earlier items are
        ' cleared.
        ExchangeHelper.PopulateDynamicDLExceptIf(Picker, "999", "42")
        Assert.Equal(0, Picker.ListBox.Items.Count)
    End Sub

    <Fact>
    Public Sub PopulateMailboxesAndContacts_OffersEnabledEntries()
        Dim DDL As New DropDownList, List As New ListBox, Picker As New SelectableUserControl
        ExchangeHelper.PopulateMailboxesAndContacts(DDL, "100")
        Assert.Equal(9, DDL.Items.Count)
        ExchangeHelper.PopulateMailboxesAndContacts(List, "100", "40")
        ' Passing list 40 drops one entry compared with the nine offered without a list, and All
        ' Staff is not among those offered.
        Assert.Equal(8, List.Items.Count)
        Assert.DoesNotContain("All Staff", Texts(List))
        ' These three flags give groups and mailboxes only, sorted by name, with no contacts or
        ' mail users.
        ExchangeHelper.PopulateMailboxesAndContacts(Picker, "100", "40", False, True, False)
        Assert.Equal("Admins - admins@acme.test (Group); Alice Smith - alice@acme.test (Mailbox); Bob Jones - bob@acme.test (Mailbox); Room Orion - orion@acme.test (Mailbox); Shared Desk - desk@acme.test (Mailbox)", Texts(Picker))
        ' With all four flags set, the dynamic list and the mail user are offered as well, for
        ' eight entries in total.
        ExchangeHelper.PopulateMailboxesAndContacts(Picker, "100", "40", True, True, True, True)
        Assert.Equal(8, Picker.ListBox.Items.Count)
        Assert.Contains("Dynamic Sales", Texts(Picker))
        Assert.Contains("Mia User", Texts(Picker))
    End Sub

    <Fact>
    Public Sub PopulateDLs_OffersEnabledListsOfAnyType()
        Dim Picker As New SelectableUserControl
        ExchangeHelper.PopulateDLs(Picker, "100")
        ' Every list is offered whatever its kind: security, dynamic and room lists, sorted by
        ' name.
        Assert.Equal("Admins - admins@acme.test (Group); All Staff - staff@acme.test (Group); Dynamic Sales - sales@acme.test (Group); Rooms - rooms@acme.test (Group)", Texts(Picker))
    End Sub

    <Fact>
    Public Sub PopulateRoomMailboxesNonMembers_OffersRoomMailboxesOnly()
        Dim List As New ListBox, Picker As New SelectableUserControl
        ExchangeHelper.PopulateRoomMailboxesNonMembers(List, "100")
        ExchangeHelper.PopulateRoomMailboxesNonMembers(Picker, "100")
        Assert.Equal("Room Orion - orion@acme.test (Mailbox)", Texts(List))
        ' Both overloads offer the same single room mailbox with the same text.
        Assert.Equal(Texts(List), Texts(Picker))
    End Sub

    <Fact>
    Public Sub PopulateMailboxes_OffersMailboxesAndSkipsShared()
        Dim List As New ListBox, Picker As New SelectableUserControl
        ExchangeHelper.PopulateMailboxes(List, "100")
        Assert.Equal(4, List.Items.Count)
        ' With True, shared mailboxes are skipped, leaving three of the four.
        ExchangeHelper.PopulateMailboxes(Picker, "100", True)
        Assert.DoesNotContain("Shared Desk", Texts(Picker))
        Assert.Equal(3, Picker.ListBox.Items.Count)
        ExchangeHelper.PopulateMailboxesForSignatures(Picker, "100")
        Assert.Equal(4, Picker.ListBox.Items.Count)
        ' The signature variant brings the shared mailbox back, and its values hold only id and
        ' type, with no LDAP path.
        Assert.Equal("1↝mailbox", Picker.ListBox.Items(0).Value)
    End Sub

    <Fact>
    Public Sub GetAliasAndFwd_KeepsFreeAliasesOfValidDomains()
        Assert.Equal(" new1@acme.test↝bob@acme.test↝1", ExchangeHelper.GetAliasAndFwd("Bob@Acme.test ", "Yes", "New1@acme.test; alice@acme.test;x@other.test;noat;carl@acme.test", "acme.test, example.test", "100", Nothing))
    End Sub

    <Theory>
    <InlineData(Nothing, Nothing, "", " ↝")>
    <InlineData("bob@other.test", "yes", "a@cme.test", " ↝")>
    <InlineData("bob@acme.test", "no", Nothing, " ↝bob@acme.test↝0")>
    <InlineData("bob@acme.test", Nothing, "a@ACME.TEST", " a@acme.test↝bob@acme.test↝0")>
    <InlineData("bob@acme.test", " TRUE ", "", " ↝bob@acme.test↝1")>
    Public Sub GetAliasAndFwd_Rules(ByVal Forward As String, ByVal StoreAndForward As String, ByVal Aliases As String, ByVal Expected As String)
        ' With no forward address, or one outside the domain list, the result is just " ↝".
        ' Otherwise any value other than a true/yes spelling (trimmed, any case) gives flag 0, and
        ' aliases are lowercased.
        Assert.Equal(Expected, ExchangeHelper.GetAliasAndFwd(Forward, StoreAndForward, Aliases, "acme.test", "100", Nothing))
    End Sub
End Class
