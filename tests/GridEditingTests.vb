''' <summary>
''' Tests the editing side of datagridSpreadsheet on the GridHost grid: fill keys, delete, undo and
''' redo in groups, pasting, the custom copy and the context menu. Press fires key ups at the grid,
''' and Column reads one column of the five data rows as strings. Each fill, delete or paste is one
''' undo step, and a later change clears what could be redone. Without a filter row, grid rows 0 to
''' 4 are the data rows.
''' </summary>
Public Class GridEditingTests
    Inherits GridHost

    Private Sub Press(ByVal keys As Keys)
        Fire(grid, "OnKeyUp", New KeyEventArgs(keys))
    End Sub

    Private Function Column(ByVal index As Integer) As String()
        ' CStr turns a Nothing value into "", so empty and cleared cells compare alike.
        Return Enumerable.Range(0, 5).Select(Function(r) CStr(grid.Rows(r).Cells(index).Value)).ToArray()
    End Function

    <Fact>
    Public Sub FillsDeletesAndUndoesByGroups()
        Dim modified As Integer = 0
        AddHandler sheet.Modified, Sub() modified += 1
        Assert.False(sheet.IsModified())
        ' Ctrl+D copies the top selected cell, "AZ10", into rows 1 and 2 of column A.
        SelectCells(0, 0, 1, 0, 2, 0)
        Press(Keys.Control Or Keys.D)
        Assert.Equal({"AZ10", "AZ10", "AZ10", "", "c"}, Column(0))
        Assert.True(sheet.IsModified())
        SelectCells(3, 0, 3, 1)
        ' Ctrl+L fills row 3 leftward from "green", and Ctrl+R fills row 4 rightward from "c", so
        ' both empty cells get a value.
        Press(Keys.Control Or Keys.L)
        SelectCells(4, 0, 4, 1)
        Press(Keys.Control Or Keys.R)
        Assert.Equal({"AZ10", "AZ10", "AZ10", "green", "c"}, Column(0))
        Assert.Equal({"red", "Red", "blue", "green", "c"}, Column(1))
        SelectCells(0, 1, 1, 1)
        Press(Keys.Delete)
        Assert.Equal({"", "", "blue", "green", "c"}, Column(1))
        Assert.True(modified > 0)

        Dim cells As List(Of DataGridViewCell) = Nothing
        ' Two cells are reported, as many as the latest step (the delete) changed, not the six
        ' changed in all.
        sheet.UndoRedo_QueryModifiedCellsOnly(cells)
        Assert.Equal(2, cells.Count)
        ' Three undos take back the delete, the right fill and the left fill, newest first.
        Press(Keys.Control Or Keys.Z)
        Press(Keys.Control Or Keys.Z)
        Press(Keys.Control Or Keys.Z)
        Assert.Equal({"red", "Red", "blue", "green", ""}, Column(1))
        Assert.Equal({"AZ10", "AZ10", "AZ10", "", "c"}, Column(0))
        Press(Keys.Control Or Keys.Z)
        Assert.Equal({"AZ10", "AZ2", "b", "", "c"}, Column(0))
        ' With every step undone, the grid no longer counts as modified.
        Assert.False(sheet.IsModified())
        Press(Keys.Control Or Keys.Y)
        Assert.Equal({"AZ10", "AZ10", "AZ10", "", "c"}, Column(0))
        ' A new change after an undo drops what could be redone.
        Press(Keys.Control Or Keys.Z)
        ' A direct cell edit after an undo is a new change, so the Ctrl+Y that follows has nothing
        ' to redo.
        grid.Rows(4).Cells(0).Value = "new"
        Press(Keys.Control Or Keys.Y)
        Assert.Equal({"AZ10", "AZ2", "b", "", "new"}, Column(0))
        ' Once the add-on is disposed, the grid goes on without it.
        sheet.Dispose()
        ' Adding a column after Dispose must not fail, and the Delete below no longer clears the
        ' cell.
        grid.Columns.Add("C", "C")
        SelectCells(4, 0)
        Press(Keys.Delete)
        Assert.Equal("new", grid.Rows(4).Cells(0).Value)
    End Sub

    <Fact>
    Public Sub PastesOneValueEverywhereOrABlockPastHiddenRows()
        Clipboard.SetText("x")
        SelectCells(0, 0, 2, 1)
        ' One clipboard value goes into each selected cell, here (0,0) and (2,1), and (0,1) stays
        ' "red".
        sheet.CtrlV()
        Assert.Equal("x", grid.Rows(0).Cells(0).Value)
        Assert.Equal("x", grid.Rows(2).Cells(1).Value)
        grid.Rows(2).Visible = False
        ' A 2x2 block pasted at (1,0) skips the hidden row 2, so its second line lands on row 3
        ' and row 2 keeps "b" and "x".
        Clipboard.SetText("1" & vbTab & "2" & Environment.NewLine & "3" & vbTab & "4" & Environment.NewLine)
        SelectCells(1, 0)
        sheet.CtrlV()
        Assert.Equal({"x", "1", "b", "3", "c"}, Column(0))
        Assert.Equal({"red", "2", "x", "4", ""}, Column(1))
        ' The paste is one undo step.
        sheet.Undo()
        ' One undo takes back the whole block, but not the earlier single-value paste, so (0,0)
        ' stays "x".
        Assert.Equal({"x", "AZ2", "b", "", "c"}, Column(0))
    End Sub

    <Fact>
    Public Sub TheCustomCopyPastesTheCellsThemselves()
        sheet.CopyWithCustomMethod = True
        sheet.AddContextMenu(True)
        SelectCells(0, 0, 1, 0)
        ClickMenu("mnuCopy")
        SelectCells(2, 1)
        ClickMenu("mnuPaste")
        ' Copied cells keep their layout, so column A rows 0 and 1 paste into column B rows 2 and
        ' 3.
        Assert.Equal({"red", "Red", "AZ10", "AZ2", ""}, Column(1))
        ' The cells left out of a copy leave their targets as they are.
        SelectCells(0, 0, 1, 1)
        ClickMenu("mnuCopy")
        SelectCells(3, 0)
        ClickMenu("mnuPaste")
        ' The copy was (0,0) and (1,1), so pasting at (3,0) sets (3,0) and (4,1), while (3,1) and
        ' (4,0) keep their values.
        Assert.Equal({"AZ10", "AZ2", "b", "AZ10", "c"}, Column(0))
        Assert.Equal({"red", "Red", "AZ10", "AZ2", "Red"}, Column(1))
    End Sub

    Private Sub ClickMenu(ByVal name As String)
        ' The grid gets focus before the menu opens, so the menu's actions act on this grid.
        grid.Focus()
        sheet.cmenu.Show(grid, New Point(5, 5))
        ClickItem(sheet.cmenu.Items(name))
    End Sub

    <Fact>
    Public Sub TheContextMenuRunsTheGridsActions()
        ' With the filter row on, data rows shift down by one, so rows 1 and 2 are "AZ10" and
        ' "AZ2".
        sheet.SetFilter(True)
        sheet.AddContextMenu(True)
        Clipboard.SetText("p")
        SelectCells(1, 0, 2, 0)
        ClickMenu("mnuFillDown")
        Assert.Equal("AZ10", grid.Rows(2).Cells(0).Value)
        ClickMenu("mnuUndo")
        Assert.Equal("AZ2", grid.Rows(2).Cells(0).Value)
        ClickMenu("mnuRedo")
        Assert.Equal("AZ10", grid.Rows(2).Cells(0).Value)
        ClickMenu("mnuPaste")
        Assert.Equal("p", grid.Rows(1).Cells(0).Value)
        ClickMenu("mnuDelete")
        Assert.Equal("", grid.Rows(2).Cells(0).Value)
        SelectCells(3, 0, 3, 1)
        ClickMenu("mnuFillRight")
        Assert.Equal("b", grid.Rows(3).Cells(1).Value)
        SelectCells(4, 0, 4, 1)
        ClickMenu("mnuFillLeft")
        Assert.Equal("green", grid.Rows(4).Cells(0).Value)
        Driver.Answer(Sub() ClickMenu("mnuShowHideColumns"),
                      Sub(d)
                          ' The dialog lists the columns with the visible ones checked; unchecking
                          ' item 1 and pressing OK hides column B.
                          Dim list As ListView = CType(d, JTB.Ookii.Dialogs.SelectObjectsDialog).MyListView
                          Assert.True(list.Items(1).Checked)
                          list.Items(1).Checked = False
                          Click(d, "OK")
                      End Sub)
        Assert.False(grid.Columns(1).Visible)
        ' The hidden column appears at the end of the status text.
        Assert.EndsWith("5 rows1 hidden columns", sheet.FilterStatus(0, 0))
    End Sub
End Class
