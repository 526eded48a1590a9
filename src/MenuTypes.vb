''' <summary>
''' Two integer-backed menu layouts: a tree menu at zero, a collapsible sidebar menu at one.
''' </summary>
Public Enum MenuTypes As Integer
    TreeMenu = 0
    CollapsibleSidebarMenu = 1
End Enum
