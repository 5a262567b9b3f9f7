Imports System.Web.UI.WebControls

Namespace Appfunc
''' <summary>
''' A HyperLinkColumn that gives the selected row its link too: Mono's HyperLinkColumn leaves the
''' cell of a SelectedItem empty.
''' </summary>
Public Class selLinkColumn
    Inherits HyperLinkColumn

    Public Overrides Sub InitializeCell(ByVal cell As TableCell, ByVal columnIndex As Integer, ByVal itemType As ListItemType)
        MyBase.InitializeCell(cell, columnIndex, If(itemType = ListItemType.SelectedItem, ListItemType.Item, itemType))
    End Sub
End Class
End Namespace
