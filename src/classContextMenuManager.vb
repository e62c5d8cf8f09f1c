' Builds a context menu from a two-dimensional string table and reports which entry the user
' picked. Each row gives the item's text in column 0, its command in column 1, "OFF" in column 2
' to hide it and "DISABLED" in column 3 to disable it. initContextMenu must run before any other
' member, because it creates the strip, the callback and the lookup table. A click stores the
' item's command and then calls the parameterless callback, which reads the command through
' getMenuCommand. Each item's tag keeps its starting visibility and enabled state, so
' resetContextMenu can undo later changes made through getMenuItem.
Imports System.Drawing
Imports System.Windows.Forms

Class classContextMenuManager
    Private contextMenu As ContextMenuStrip
    Private contextMenuItems As String(,)
    Private callbackAction As Action
    Private menuCommand As String
    ''' <summary>
    ''' Keys are the command strings from column 1, so a repeated command makes Add throw while the
    ''' menu is only partly built.
    ''' </summary>
    Private itemDictionary As New Dictionary(Of String, ToolStripMenuItem)

    '========================================================================================================================================================================================================
    '========================================================================================================================================================================================================
    '========================================================================================================================================================================================================
    Friend Sub initContextMenu(callback As Action, _contextMenuItems As String(,))
        'initialize the context menu from a string array
        contextMenu = New ContextMenuStrip

        callbackAction = callback
        contextMenuItems = _contextMenuItems

        'clear all existing context menu items
        contextMenu.Items.Clear()

        'clear the item registry
        itemDictionary.Clear()

        'add items to the contextmenu from Me.contextMenuItems
        For i As Integer = 0 To contextMenuItems.GetLength(0) - 1
            Dim cmd = contextMenuItems(i, 1)
            ' The match is exact and case-sensitive, so "off", an empty string or any other value
            ' leaves the item visible.
            Dim visible = Not (contextMenuItems(i, 2) = "OFF")
            Dim enabled = Not (contextMenuItems(i, 3) = "DISABLED")

            ' The tag records the row's starting state, and resetContextMenu restores it from
            ' there rather than from the table.
            Dim addedItem = New ToolStripMenuItem(contextMenuItems(i, 0), Nothing, AddressOf contextMenuItem_click) With {
                .Tag = New menuItemTag(contextMenuItems(i, 0)) With {
                    .commandTag = cmd,
                    .visible = visible,
                    .enabled = enabled
                    }
            }
            contextMenu.Items.Add(addedItem)

            'register the item in the itemDictionary for later retrieval (property changes etc.)
            itemDictionary.Add(contextMenuItems(i, 1), addedItem)
        Next
        ' Applies each tag's visible and enabled values to the new items, which would otherwise
        ' all start visible and enabled.
        resetContextMenu()
    End Sub

    '========================================================================================================================================================================================================
    '========================================================================================================================================================================================================
    '========================================================================================================================================================================================================
    Friend Sub resetContextMenu()
        'reset the context menu to the items defined in Me.contextMenuItems
        For Each menuitem As ToolStripMenuItem In contextMenu.Items
            ' Every item must be a ToolStripMenuItem carrying a menuItemTag, since the typed loop
            ' variable and this assignment depend on it.
            Dim tag As menuItemTag = menuitem.Tag
            menuitem.Visible = tag.visible
            menuitem.Enabled = tag.enabled
        Next
    End Sub

    Friend Sub showContextMenu(mousePos As Point, Optional reset As Boolean = False)
        contextMenu.Show(mousePos)
        If reset Then
            resetContextMenu()
        End If

    End Sub

    '========================================================================================================================================================================================================
    '========================================================================================================================================================================================================
    '========================================================================================================================================================================================================
    Public Function getMenuItem(name As String) As ToolStripMenuItem
        'get the Menuitem from the menuitem registry
        Try
            ' Item throws for an unknown or Nothing name, and the Catch turns that into Nothing,
            ' so callers must check the result.
            Return itemDictionary.Item(name)
        Catch
            Return Nothing
        End Try

    End Function

    '========================================================================================================================================================================================================
    '========================================================================================================================================================================================================
    '========================================================================================================================================================================================================
    Public Sub contextMenuItem_click(sender As Object, e As EventArgs)
        ' The sender is the clicked item, because initContextMenu wires this handler to every item
        ' it creates.
        Dim menuItem = CType(sender, ToolStripMenuItem)
        ' The command is stored before the callback runs, so the callback can fetch it with
        ' getMenuCommand.
        menuCommand = CType(menuItem.Tag, menuItemTag).commandTag
        callbackAction.Invoke()
    End Sub

    '========================================================================================================================================================================================================
    '========================================================================================================================================================================================================
    '========================================================================================================================================================================================================
    Public Function getMenuCommand() As String
        Dim cmd = menuCommand
        ' Reading clears the command, so after a click on "save" the first call returns "save" and
        ' a second call returns "" until the next click.
        menuCommand = ""
        Return cmd
    End Function

End Class

''' <summary>
''' Carries one item's default state, which resetContextMenu applies to the item.
''' </summary>
Public Class menuItemTag
    Friend name As String
    Friend commandTag As String
    Friend visible As Boolean
    Friend checked As Boolean
    ''' <summary>
    ''' Items start enabled unless set otherwise, while visible starts False; initContextMenu sets
    ''' both from the table anyway.
    ''' </summary>
    Friend enabled As Boolean = True

    Public Sub New(_name As String)
        name = _name
    End Sub
End Class
