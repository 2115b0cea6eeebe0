''' <summary>
''' Tests the drawing parts of datagridSpreadsheet on the GridHost grid: zebra shading,
''' highlighting, row numbers, the natural sort comparison, double buffering, and the keys that end
''' or cancel an edit. With the filter row on, grid row 0 is the filter row and data rows start at
''' 1. Zebra reads the shade of the first cell of each visible data row, so its index counts data
''' rows only.
''' </summary>
Public Class GridDisplayTests
    Inherits GridHost

    Private Function IsGrey(ByVal cell As DataGridViewCell) As Boolean
        ' A grey cell is one painted with GreyOutColor of the grid's default back colour at 25.
        Return cell.Style.BackColor = datagridSpreadsheet.GreyOutColor(grid.DefaultCellStyle.BackColor, 25)
    End Function

    Private Function Zebra() As Boolean()
        Return grid.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Visible AndAlso Not r.IsNewRow AndAlso r IsNot sheet.filterrow) _
                   .Select(Function(r) IsGrey(r.Cells(0))).ToArray()
    End Function

    <Fact>
    Public Sub ZebraShadesEverySecondVisibleRow()
        sheet.SetFilter(True)
        ' The handler cancels shading for the single cell at row 1, column 1, which the zebra
        ' would otherwise grey.
        AddHandler sheet.ZebraCell, Sub(s, e) e.Cancel = e.RowIndex = 1 AndAlso e.ColumnIndex = 1
        sheet.ZebraThis()
        Assert.Equal({True, False, True, False, True}, Zebra())
        Assert.False(IsGrey(grid.Rows(1).Cells(1)))
        sheet.filterrow.Cells(0).Value = "b;c"
        sheet.RunFilter()
        ' Filtering column A by "b;c" leaves two rows, and the shading restarts over them: grey,
        ' then white.
        Assert.Equal({True, False}, Zebra())
        Dim before As Color = grid.Rows(3).Cells(0).Style.BackColor
        sheet.HighlightThis(grid.Rows(3))
        ' Highlighting changes the row's colour, and passing False restores the exact colour it
        ' had before.
        Assert.NotEqual(before, grid.Rows(3).Cells(0).Style.BackColor)
        sheet.HighlightThis(grid.Rows(3), False)
        Assert.Equal(before, grid.Rows(3).Cells(0).Style.BackColor)
        sheet.ZebraThis(False)
        ' Switching zebra off clears the grey from every visible row.
        Assert.Equal({False, False}, Zebra())
        ' Without zebra, a highlight greys no row.
        sheet.HighlightThis(grid.Rows(3))
        sheet.HighlightThis(grid.Rows(5))
        Assert.Equal(grid.Rows(5).Cells(0).Style.BackColor, grid.Rows(3).Cells(0).Style.BackColor)
    End Sub

    ''' <summary>
    ''' Dark pixels drawn in the header of the first data row.
    ''' </summary>
    Private Function HeaderInk() As Integer
        Dim bmp As New Bitmap(grid.Width, grid.Height)
        grid.DrawToBitmap(bmp, New Rectangle(Point.Empty, grid.Size))
        Dim row As Rectangle = grid.GetRowDisplayRectangle(1, False)
        Dim ink As Integer = 0
        ' Scans only the row-header strip beside the first data row; pixels darker than 0.3
        ' brightness count as ink, so drawn row numbers raise the count.
        For x As Integer = 0 To grid.RowHeadersWidth - 1
            For y As Integer = row.Top To row.Bottom - 1
                If bmp.GetPixel(x, y).GetBrightness() < 0.3 Then ink += 1
            Next
        Next
        Return ink
    End Function

    Private Function Compared(ByVal row1 As Integer, ByVal row2 As Integer) As Integer
        ' Builds the arguments the grid would pass and raises the event; the add-on must mark it
        ' handled for SortResult to count.
        Dim e As New DataGridViewSortCompareEventArgs(grid.Columns(0), grid.Rows(row1).Cells(0).Value, grid.Rows(row2).Cells(0).Value, row1, row2)
        Fire(grid, "OnSortCompare", e)
        Assert.True(e.Handled)
        Return e.SortResult
    End Function

    <Fact>
    Public Sub RowNumbersNaturalSortAndDoubleBuffering()
        sheet.SetFilter(True)
        Dim plain As Integer = HeaderInk()
        sheet.EnableRowNumbers()
        Assert.True(HeaderInk() > plain)
        ' Mono's DataGridView.Sort raises no SortCompare, so the grid's comparison is asked directly.
        Assert.True(Compared(2, 1) < 0)
        Assert.True(Compared(1, 3) < 0)
        Assert.Equal(0, Compared(0, 1))
        ' Numbers are compared by value, whatever their type.
        grid.Rows(4).Cells(0).Value = 9.5
        grid.Rows(5).Cells(0).Value = 10
        ' 9.5 (a Double) against 10 (an Integer) compares as 9.5 < 10, whereas as text "10" would
        ' sort first.
        Assert.True(Compared(4, 5) < 0)
        sheet.DoubleBuffered(True)
        ' DoubleBuffered is a non-public Control property, so it is read by reflection.
        Assert.True(CBool(GetType(Control).GetProperty("DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(grid)))
    End Sub

    <Fact>
    Public Sub EscapeCancelsTheEditAndEnterEndsIt()
        ' After this call, key ups are caught on the form, which is why the keys below are fired
        ' there and not at the grid.
        sheet.FixDataGridView_HotKeyLost()
        grid.CurrentCell = grid.Rows(0).Cells(0)
        grid.BeginEdit(True)
        grid.EditingControl.Text = "typed"
        Fire(form, "OnKeyUp", New KeyEventArgs(Keys.Escape))
        Assert.False(grid.IsCurrentCellInEditMode)
        ' Escape throws the typed text away, and the cell keeps "AZ10".
        Assert.Equal("AZ10", grid.Rows(0).Cells(0).Value)
        grid.BeginEdit(True)
        grid.EditingControl.Text = "typed"
        Fire(form, "OnKeyUp", New KeyEventArgs(Keys.Enter))
        ' Enter ends the edit; the Tab it then sends through SendKeys does not arrive under Mono.
        Assert.Equal("typed", grid.Rows(0).Cells(0).Value)
    End Sub
End Class
