Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' A user control holding one multi-select list box. The helpers offer items through
''' FillSelectable and read the user's choice back through GetSelectedListItems.
''' </summary>
Public Class SelectableUserControl
    Inherits UserControl

    ''' <summary>
    ''' The list box is created with the control and added to Controls in the constructor, so it
    ''' exists before the page's later stages handle posted data.
    ''' </summary>
    Public ReadOnly Property ListBox As New ListBox With {.ID = "LBX_Selectable", .SelectionMode = ListSelectionMode.Multiple}

    Public Sub New()
        Controls.Add(ListBox)
    End Sub

    Public Sub FillSelectable(ByVal Items As IEnumerable(Of ListItem), Optional ByVal SelectedItems As IEnumerable(Of ListItem) = Nothing, Optional ByVal SortByText As Boolean = False)
        Dim Offered As IEnumerable(Of ListItem) = Items
        If SortByText Then
            ' OrderBy keeps the original order of equal keys. Case is ignored, so "b", "A", "a"
            ' become "A", "a", "b".
            Offered = Items.OrderBy(Function(i) i.Text, StringComparer.CurrentCultureIgnoreCase)
        End If
        ListBox.Items.Clear()
        For Each Item As ListItem In Offered
            ' Copies are added rather than the caller's items, so those items keep their own
            ' Selected flags. Selection is matched by Value only, so every item sharing a selected
            ' value is selected.
            Dim NewItem As New ListItem(Item.Text, Item.Value)
            If SelectedItems IsNot Nothing Then
                NewItem.Selected = SelectedItems.Any(Function(s) s.Value = Item.Value)
            End If
            ListBox.Items.Add(NewItem)
        Next
    End Sub

    Public Function GetSelectedListItems() As ListItemCollection
        ' The returned collection holds the list box's own selected items in list order, and is
        ' empty when nothing is selected.
        Dim Selected As New ListItemCollection
        For Each Item As ListItem In ListBox.Items
            If Item.Selected Then
                Selected.Add(Item)
            End If
        Next
        Return Selected
    End Function
End Class
