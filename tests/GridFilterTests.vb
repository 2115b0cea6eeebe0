''' <summary>
''' A grid joined to datagridSpreadsheet as a host joins it, with rows (A, B):
''' (AZ10, red) (AZ2, Red) (b, blue) ("", green) (c, "").
''' </summary>
Public MustInherit Class GridHost
    Inherits Unlocked
    Implements IDisposable

    ''' <summary>
    ''' The grid stays on a form for the whole test, and Dispose frees it.
    ''' </summary>
    Protected ReadOnly grid As New DataGridView With {.Size = New Size(500, 400)}
    Protected ReadOnly form As Form = Host(grid)
    Protected ReadOnly sheet As datagridSpreadsheet

    Protected Sub New()
        grid.Columns.Add("A", "A")
        grid.Columns.Add("B", "B")
        For Each row As String() In {({"AZ10", "red"}), ({"AZ2", "Red"}), ({"b", "blue"}), ({"", "green"}), ({"c", ""})}
            grid.Rows.Add(row)
        Next
        ' The add-on is attached only after the rows exist, so each test starts from the same five
        ' rows.
        sheet = New datagridSpreadsheet(grid)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub

    ''' <summary>
    ''' Column A of the visible data rows.
    ''' </summary>
    Protected Function Shown() As String()
        ' Leaves out the new-row line and the filter row, so only data rows are counted.
        Return grid.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Visible AndAlso Not r.IsNewRow AndAlso r IsNot sheet.filterrow) _
                   .Select(Function(r) CStr(r.Cells(0).Value)).ToArray()
    End Function

    ''' <summary>
    ''' Takes (row, column) pairs and clears the old selection first, so only the listed cells end
    ''' up selected.
    ''' </summary>
    Protected Sub SelectCells(ParamArray rowColumn() As Integer)
        grid.ClearSelection()
        For i As Integer = 0 To rowColumn.Length - 1 Step 2
            grid.Rows(rowColumn(i)).Cells(rowColumn(i + 1)).Selected = True
        Next
    End Sub
End Class

''' <summary>
''' Tests the filter row of datagridSpreadsheet. A click on a row-0 filter cell opens the filter
''' dialog, and the condition chosen there hides the data rows that do not match. Conditions in
''' different columns combine with "and". The hooks can supply the dialog's values, replace the
''' dialog, decide matches, or cancel setting up the filter row.
''' </summary>
Public Class GridFilterTests
    Inherits GridHost

    ''' <summary>
    ''' Clicks the column's filter cell and answers the filter dialog: the text typed, then OK.
    ''' </summary>
    Private Function FilterBy(ByVal column As Integer, ByVal text As String) As String()
        ' Clicks row 0, the filter row, in the given column; Nothing answers with Reset, other
        ' text is typed and confirmed with OK.
        Dim offered As String() = Nothing
        Driver.Answer(Sub() Fire(grid, "OnCellClick", New DataGridViewCellEventArgs(column, 0)),
                      Sub(d)
                          offered = Find(Of ListBox)(d, "lstItems").Items.Cast(Of String).ToArray()
                          If text Is Nothing Then
                              Click(d, "Reset")
                          Else
                              Find(Of TextBox)(d, "txFilter").Text = text
                              Click(d, "OK")
                          End If
                      End Sub)
        Return offered
    End Function

    <Fact>
    Public Sub TheFilterRowHidesTheRowsThatDoNotMatch()
        sheet.SetFilter(True)
        ' Column B's values are listed sorted and without case duplicates ("red" and "Red" give
        ' one entry), and the empty cell is included.
        Assert.Equal({"(All)", "----------", "", "blue", "green", "red"}, FilterBy(1, "red"))
        ' The condition is stored in upper case, and matching ignores case, so both "red" and
        ' "Red" rows stay.
        Assert.Equal("RED", sheet.filterrow.Cells(1).Value)
        Assert.Equal({"AZ10", "AZ2"}, Shown())
        ' ";" separates alternatives and "*" is a wildcard, so "blu*" adds the "blue" row.
        FilterBy(1, "red;blu*")
        Assert.Equal({"AZ10", "AZ2", "b"}, Shown())
        ' Only the visible rows' values are offered, and columns combine with and.
        Assert.Equal({"(All)", "----------", "AZ2", "AZ10", "b"}, FilterBy(0, "a*"))
        Assert.Equal({"AZ10", "AZ2"}, Shown())
        ' The status gives visible rows, hidden rows and the total: 2 + 3 = 5.
        Assert.Equal("2 visible, 3 hidden, 5 rows", sheet.FilterStatus(0, 0))
        FilterBy(0, Nothing)
        ' Reset from column A sets every filter cell back to "(All)", column B's condition
        ' included.
        Assert.Equal({"(All)", "(All)"}, {sheet.filterrow.Cells(0).Value, sheet.filterrow.Cells(1).Value})
        Assert.Equal(5, Shown().Length)
        ' An empty filter matches the empty cells.
        FilterBy(1, "")
        Assert.Equal({"c"}, Shown())
        ' Switching the filter off removes the filter row, so row 0 holds data again and every row
        ' shows.
        sheet.SetFilter(False)
        Assert.Equal("AZ10", grid.Rows(0).Cells(0).Value)
        Assert.Equal(5, Shown().Length)
    End Sub

    <Fact>
    Public Sub HooksDecideValuesMatchesAndTheFilterRow()
        Dim cancelSetUp As Boolean = True
        AddHandler sheet.BeforeSetUpFilterRow, Sub(s, e) e.Cancel = cancelSetUp
        sheet.SetFilter(True)
        ' With set-up cancelled, the filter row exists but its cells stay empty.
        Assert.Null(sheet.filterrow.Cells(0).Value)
        cancelSetUp = False
        sheet.ReSetFilter()
        AddHandler sheet.FilterDialogStart,
            Sub(cell As DataGridViewCell, ByRef handled As Boolean, ByRef valueshandled As Boolean, ByRef values As List(Of String))
                If cell.ColumnIndex = 0 Then
                    values.Add("mine")
                    valueshandled = True
                Else
                    cell.Value = "BLUE"
                    handled = True
                End If
            End Sub
        AddHandler sheet.FilterMatching,
            Sub(cell As DataGridViewCell, ByRef matched As Boolean, ByRef handled As Boolean)
                If cell.ColumnIndex = 0 AndAlso CStr(cell.Value) = "c" Then
                    matched = True
                    handled = True
                End If
            End Sub
        Assert.Equal({"(All)", "----------", "mine"}, FilterBy(0, "zz"))
        Assert.Equal({"c"}, Shown())
        ' A handler that shows its own dialog sets the value; no dialog is shown here.
        sheet.ReSetFilter()
        Fire(grid, "OnCellClick", New DataGridViewCellEventArgs(1, 0))
        ' ReSetFilter clears column A's condition, and the click sets column B to "BLUE", which
        ' leaves only the "b" row.
        Assert.Equal({"b"}, Shown())
    End Sub

    <Fact>
    Public Sub TheMagnifierIsPaintedOnEveryFilterCell()
        sheet.SetFilter(True)
        Dim handled As New List(Of String)
        ' A filter cell counts when painting reports it handled; Distinct drops the repeats from
        ' cells painted more than once.
        AddHandler grid.CellPainting, Sub(s, e) If e.Handled Then handled.Add(e.RowIndex & "," & e.ColumnIndex)
        grid.DrawToBitmap(New Bitmap(grid.Width, grid.Height), New Rectangle(Point.Empty, grid.Size))
        Assert.Equal({"0,0", "0,1"}, handled.Distinct())
    End Sub
End Class
