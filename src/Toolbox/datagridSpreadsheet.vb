' Attaches spreadsheet behaviour to an existing DataGridView without subclassing it. The
' constructor subscribes to grid events, and from then on each cell edit flows through
' mDataGridView_CellValueChanged into a flat list of undo records (utox), grouped by end indexes
' (utolist) with a cursor (utoc). An optional frozen filter row at index 0 holds a button cell per
' column; clicking one opens a FilterDialog, and RunFilter then hides rows that do not match,
' reapplies zebra shading and raises Filtered. Zebra and highlight styling swap a cell's Style
' between a base style and derived styles cached in parallel lists, so a derived style can always
' be traced back to its base. Keyboard and context-menu actions wrap their cell writes in
' StartGroupActions/EndGroupActions so each action undoes as one step, and Option Compare Text
' makes the =, <> and Like comparisons in this file ignore case.
Option Compare Text

Imports System.Windows.Forms
Imports System.Drawing
Imports System.Collections.Generic
Imports System.Reflection
Imports JTB.Ookii.Dialogs
Imports Filtering
Imports TextResources


Namespace Toolbox
''' <summary>
''' Implements IDisposable so Dispose can unhook the grid and form events; as long as those
''' subscriptions exist, the grid's event lists hold a reference to this object.
''' </summary>
Public Class datagridSpreadsheet
    Implements IDisposable


    ' This class attaches spreadsheet-like behaviour (filtering, zebra shading,
    ' clipboard handling and undo/redo) to an existing DataGridView.

    Public Event BeforeSetUpFilterRow As DataGridViewCellCancelEventHandler

    ' Usecase: className.Filtered, events triggered when filters have been applied and
    ' (hidden rows have been removed from display, or reinstated)
    Public Event Filtered As EventHandler

    ' Show a custom Selection Dialog box with full membership filter options
    Public Delegate Sub FilterDialogStartDelegate(ByVal cell As DataGridViewCell, ByRef dialoghandled As Boolean, ByRef valueshandled As Boolean, ByRef values As List(Of String))
    ''' <summary>
    ''' Raised from mDataGridView_CellClick before the built-in dialog. A handler that sets
    ''' dialoghandled replaces the dialog entirely, and the grid is refiltered only if the cell text
    ''' changed. A handler that sets valueshandled keeps the dialog but supplies its value list
    ''' through values, so the column is not scanned.
    ''' </summary>
    Public Event FilterDialogStart As FilterDialogStartDelegate

    ' This event is triggered for every cell that is being filtered.
    ' Use: The Cell variable is the cell object of the row being filtered.
    '
    '      Handled must be set to True if the match has been calculated by the
    '      handler, otherwise leave Handled False.
    '      Matched must be specified in case Handled is set to True.
    '
    Public Delegate Sub FilterMatchingDelegate(ByVal cell As DataGridViewCell, ByRef matched As Boolean, ByRef handled As Boolean)
    ''' <summary>
    ''' Raised in RunFilter for each active filter column of each data row, before the built-in text
    ''' match; when a handler sets handled, the value it leaves in matched is that column's result.
    ''' </summary>
    Public Event FilterMatching As FilterMatchingDelegate

    ' Allows validating the columns offered in the Show or Hide columns dialog
    Public Delegate Sub ShowHideColumnsEvent(ByVal colDict As Dictionary(Of DataGridViewColumn, String))
    ''' <summary>
    ''' Raised by GetColumnDictionary, which feeds both ShowHideColumns and FilterStatus; a handler
    ''' may remove or rename entries, and a removed column is neither offered in the dialog nor
    ''' counted as hidden.
    ''' </summary>
    Public Event ValidateShowHideColumns As ShowHideColumnsEvent

    ''' <summary>
    ''' When raised from RecordCellChange or EndGroupActions, writing is set during the call, so
    ''' cell values that a handler changes are not recorded as undo steps.
    ''' </summary>
    Public Event Modified As EventHandler

    ' This event occurs while applying Zebra shading. 
    ' Setting Cancel excludes the cell from zebra coloring.
    Public Event ZebraCell As DataGridViewCellCancelEventHandler
    Private mDataGridView As DataGridView
    ''' <summary>
    ''' True while zebra shading is on; set by ZebraThis(Boolean) and checked after filtering,
    ''' sorting and highlighting to decide whether shading must be reapplied.
    ''' </summary>
    Private mZebra As Boolean
    ''' <summary>
    ''' RunFilter returns at once while this is False.
    ''' </summary>
    Private mFilter As Boolean ' This property turns the filtering on with a filter at the top of the grid
    ''' <summary>
    ''' Holds the utoc value captured by StartUndoList; IsModified compares the current utoc against
    ''' it, and -1 means the snapshot recorded no cells.
    ''' </summary>
    Private utosnapChkSum As Integer
    ''' <summary>
    ''' The frozen, read-only row that SetFilter inserts at index 0. Once that row is removed from
    ''' the grid its Index is negative, and SetFilter uses this to drop the reference.
    ''' </summary>
    Public filterrow As DataGridViewRow
    ''' <summary>
    ''' Tracks whether mDataGridView_KeyUp is currently subscribed, so EnableKeyUpReactor never adds
    ''' it twice and never removes it when it is absent.
    ''' </summary>
    Private softkey As Boolean
    Public ReadOnly Property DataGridView() As DataGridView
        Get
            Return mDataGridView
        End Get
    End Property


    '-------------------------------------------------------------------------------------------
    '
    ' Some preset datagrid cellstyle constants, set this class or use them.
    '
    '-------------------------------------------------------------------------------------------
    Public cellstyleZebraGrey As New DataGridViewCellStyle
    ''' <summary>
    ''' Replaced in the constructor by the grid's DefaultCellStyle.
    ''' </summary>
    Public cellstyleZebraWhite As New DataGridViewCellStyle
    Public cellstyleLocked As New DataGridViewCellStyle
    ''' <summary>
    ''' Assigned to every filter button cell that ReSetFilter creates, so changing it after setup
    ''' affects all of them.
    ''' </summary>
    Public cellstyleFilter As New DataGridViewCellStyle
    '-------------------------------------------------------------------------------------------

    ' Will sort number strings based on their sorting order, so that '5' < '15'.
    Public NaturalSort As Boolean = True

    ''' <summary>
    ''' Parallel lists: CellstyleFrom_Greyer(i) is a base style and CellstyleTo_Greyer(i) is its
    ''' darkened zebra copy. Lookups compare references, so a cell's Style maps back to its base
    ''' whichever of the two it currently holds.
    ''' </summary>
    Private CellstyleFrom_Greyer As New List(Of DataGridViewCellStyle)
    Private CellstyleTo_Greyer As New List(Of DataGridViewCellStyle)
    ''' <summary>
    ''' The same index pairing, for the highlight styles built by HighlightThis.
    ''' </summary>
    Private CellstyleFrom_Higher As New List(Of DataGridViewCellStyle)
    Private CellstyleTo_Higher As New List(Of DataGridViewCellStyle)

    ''' <summary>
    ''' Read by cell_copy_to_cell, so fills and custom pastes copy the Tag as well.
    ''' </summary>
    Public CopyTagAsWellAsValue As Boolean
    ''' <summary>
    ''' When True, menu Copy fills mCopyCustomClipboard and CtrlV pastes from it instead of from the
    ''' system clipboard.
    ''' </summary>
    Public CopyWithCustomMethod As Boolean

    ''' <summary>
    ''' Set by AddContextMenu; Dispose detaches it from the grid if the grid still uses it.
    ''' </summary>
    Public cmenu As ContextMenuStrip
    Private mnuCopy As ToolStripMenuItem
    Private mnuFillDown As ToolStripMenuItem
    Private mnuPaste As ToolStripMenuItem
    Private mnuDelete As ToolStripMenuItem
    Private mnuUndo As ToolStripMenuItem
    Private mnuRedo As ToolStripMenuItem
    Private mnuFillRight As ToolStripMenuItem
    Private mnuFillLeft As ToolStripMenuItem
    Private mnuShowHideColumns As ToolStripMenuItem
    ''' <summary>
    ''' The last item clicked in cmenu, stored by cmenu_ItemClicked.
    ''' </summary>
    Private clickedItem As Object
    ''' <summary>
    ''' The form's CancelButton, saved while a cell is in edit mode and put back on CellEndEdit.
    ''' </summary>
    Private savedCancelButton As IButtonControl

    ''' <summary>
    ''' Hooks the grid events, sets the filter and locked styles, fixes the header height,
    ''' subscribes no-op defaults to the events and takes the first undo snapshot, so the grid's
    ''' contents at this moment become the baseline for IsModified and Undo.
    ''' </summary>
    Public Sub New(ByVal dgv As DataGridView)

        ' When Commons2.Unlocked is False the constructor returns before any hook is set, and
        ' mDataGridView stays Nothing.
        If Not Commons2.Unlocked Then Return

        mDataGridView = dgv

        AddHandler mDataGridView.ColumnAdded, AddressOf mDataGridView_ColumnAdded
        ' Delete and Ctrl-key handling starts on; AddContextMenu later turns it off in favour of
        ' the menu shortcuts.
        EnableKeyUpReactor(True)

        AddHandler mDataGridView.Sorted, AddressOf mDataGridView_Sorted
        AddHandler mDataGridView.SortCompare, AddressOf mDataGridView_SortCompare
        AddHandler mDataGridView.CellBeginEdit, AddressOf mDataGridView_CellBeginEdit
        AddHandler mDataGridView.CellEndEdit, AddressOf mDataGridView_CellEndEdit

        cellstyleZebraWhite = mDataGridView.DefaultCellStyle
        cellstyleLocked.BackColor = Color.Beige
        cellstyleLocked.ForeColor = Color.Green
        cellstyleFilter.BackColor = Color.PaleGreen
        cellstyleFilter.Alignment = DataGridViewContentAlignment.MiddleRight

        ' With EnableResizing the user can drag the header height; the auto-resized height is then
        ' replaced by a fixed 36 pixels.
        mDataGridView.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.EnableResizing
        mDataGridView.AutoResizeColumnHeadersHeight()
        mDataGridView.ColumnHeadersHeight = 36

        AddHandler Filtered, AddressOf NoOpEventHandler
        AddHandler BeforeSetUpFilterRow, AddressOf NoOpCellCancelHandler
        AddHandler ZebraCell, AddressOf NoOpCellCancelHandler
        AddHandler FilterDialogStart, AddressOf NoOpFilterDialogStart
        AddHandler Modified, AddressOf NoOpEventHandler

        AddHandler FilterMatching, AddressOf NoOpFilterMatching
        AddHandler ValidateShowHideColumns, AddressOf NoOpShowHideColumns
        ' Must come after the hooks above: StartUndoList records every current cell value as group
        ' 0 and subscribes CellValueChanged, through which later edits are recorded.
        StartUndoList()

    End Sub

    ' Prevent the horizontal scrollbar from expanding the datagidview causing the last column not to be shown fully
    Private Sub mDataGridView_ColumnAdded(sender As Object, e As DataGridViewColumnEventArgs)
        ' Sums the FillWeight of all columns. The grid rejects a total above 65535, so once the
        ' sum passes 50000 the columns weighted over 5 are cut to 5, in column order, until the
        ' sum drops below 50000. Example: 501 columns at the default weight of 100 sum to 50100;
        ' the first cut gives 50005, the second gives 49910, and the loop stops.
        Dim totalfill As Double = 0
        Dim fillcolumns As New List(Of DataGridViewColumn)

        For Each c As DataGridViewColumn In mDataGridView.Columns
            totalfill += c.FillWeight
            If c.FillWeight > 5 Then
                fillcolumns.Add(c)
            End If
        Next
        If totalfill > 50000 Then
            For Each c As DataGridViewColumn In fillcolumns
                totalfill = totalfill - c.FillWeight + 5
                c.FillWeight = 5
                If totalfill < 50000 Then
                    Exit For
                End If
            Next

        End If

    End Sub
    ''' <summary>
    ''' Adds or removes the KeyUp handler that runs the Delete, undo, redo and fill keys; a call
    ''' that matches the current state does nothing.
    ''' </summary>
    Public Sub EnableKeyUpReactor(flag As Boolean)

        If flag = softkey Then Return

        If flag Then
            AddHandler mDataGridView.KeyUp, AddressOf mDataGridView_KeyUp
        Else
            RemoveHandler mDataGridView.KeyUp, AddressOf mDataGridView_KeyUp
        End If
        softkey = flag

    End Sub

    ''' <summary>
    ''' Sets KeyPreview so the form sees key events before its controls, and hooks HotKey_KeyUp so
    ''' Enter and Escape still work when the grid's own key handling is lost. The grid must already
    ''' sit on a form, because FindForm is used directly.
    ''' </summary>
    Public Sub FixDataGridView_HotKeyLost()

        EnableKeyUpReactor(True)

        Dim frm As Form
        frm = DataGridView.FindForm
        frm.KeyPreview = True
        AddHandler frm.KeyUp, AddressOf HotKey_KeyUp

    End Sub

    ''' <summary>
    ''' Acts only while the grid has focus or a cell is being edited. Enter without Shift commits
    ''' the edit and sends the key sequence from StringTable.GetString17. Escape cancels the edit
    ''' before ending it, so the cell keeps its old value.
    ''' </summary>
    Private Sub HotKey_KeyUp(sender As Object, e As KeyEventArgs)

        ' Support Enter like a Tab keystroke
        If DataGridView.Focused OrElse DataGridView.IsCurrentCellInEditMode Then

            If e.KeyCode = Keys.Enter AndAlso Not e.Shift Then
                DataGridView.EndEdit()
                ' Next tab
                SendKeys.SendWait(StringTable.GetString17())
            ElseIf e.KeyCode = Keys.Escape Then
                If DataGridView.IsCurrentCellInEditMode Then
                    DataGridView.CancelEdit()
                    DataGridView.EndEdit()
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Numbers are drawn in RowPostPaint, after the grid has painted the row header.
    ''' </summary>
    Public Sub EnableRowNumbers()
        ' Adds a number to each row header of the datagridview
        AddHandler mDataGridView.RowPostPaint, AddressOf mEnumerateRows
    End Sub

    Private Sub mEnumerateRows(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowPostPaintEventArgs)

        ' Lines are numbered based on their index, skipping the filterrow
        Dim dgv As DataGridView = DirectCast(sender, DataGridView)
        ' Without a filter row the label is RowIndex+1; with one, the filter row takes index 0, so
        ' a data row's own index already counts from 1.
        Dim text As String = (e.RowIndex + 1).ToString()

        ' filterrow
        Dim row As DataGridViewRow = dgv.Rows(e.RowIndex)
        ' The filter row and the new-row placeholder get no number.
        If row Is filterrow OrElse row.IsNewRow Then Exit Sub
        If filterrow IsNot Nothing Then
            text = e.RowIndex.ToString
        End If

        ' Indent normal numbers
        Do While text.Length < dgv.RowCount.ToString().Length
            ' Pads with StringTable.GetString18 until the label is as long as the digit count of
            ' RowCount; with 120 rows, the label for row 5 is padded twice to reach three
            ' characters.
            text = StringTable.GetString18() & text
        Loop

        ' Measured with the form's font but drawn with the grid's font; the header widens to the
        ' text width plus 20 and is never narrowed here.
        Dim size As SizeF = e.Graphics.MeasureString(text, mDataGridView.FindForm.Font)
        If dgv.RowHeadersWidth < CInt(Fix(size.Width + 20)) Then
            dgv.RowHeadersWidth = CInt(Fix(size.Width + 20))
        End If

        Dim brush As System.Drawing.Brush
        brush = SystemBrushes.ControlText

        ' Drawn 15 pixels from the row's left edge and centred vertically within the row bounds.
        e.Graphics.DrawString(text, dgv.Font, brush, e.RowBounds.Location.X + 15, _
         e.RowBounds.Location.Y + ((e.RowBounds.Height - size.Height) / 2))

    End Sub
    ''' <summary>
    ''' Removing a handler that was never added does nothing in Visual Basic, so these hooks are
    ''' removed without tracking which ones were set.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose

        ' The grid's and its form's events let go of this object, so the grid goes on without it.
        If mDataGridView IsNot Nothing Then
            EnableKeyUpReactor(False)
            RemoveHandler mDataGridView.ColumnAdded, AddressOf mDataGridView_ColumnAdded
            RemoveHandler mDataGridView.Sorted, AddressOf mDataGridView_Sorted
            RemoveHandler mDataGridView.SortCompare, AddressOf mDataGridView_SortCompare
            RemoveHandler mDataGridView.CellBeginEdit, AddressOf mDataGridView_CellBeginEdit
            RemoveHandler mDataGridView.CellEndEdit, AddressOf mDataGridView_CellEndEdit
            RemoveHandler mDataGridView.RowPostPaint, AddressOf mEnumerateRows
            RemoveHandler mDataGridView.CellClick, AddressOf mDataGridView_CellClick
            RemoveHandler mDataGridView.CellPainting, AddressOf mDataGridView_CellPainting
            RemoveHandler mDataGridView.CellValueChanged, AddressOf mDataGridView_CellValueChanged
            If mDataGridView.FindForm() IsNot Nothing Then RemoveHandler mDataGridView.FindForm().KeyUp, AddressOf HotKey_KeyUp
            If cmenu IsNot Nothing AndAlso mDataGridView.ContextMenuStrip Is cmenu Then mDataGridView.ContextMenuStrip = Nothing
        End If
        ' Methods that reach mDataGridView cannot run after this point.
        mDataGridView = Nothing

    End Sub

    ' Default handlers, so that the events always have a subscriber.
    Private Sub NoOpFilterMatching(ByVal cell As DataGridViewCell, ByRef matched As Boolean, ByRef handled As Boolean)
    End Sub

    Private Sub NoOpEventHandler(sender As Object, e As EventArgs)
    End Sub

    Private Sub NoOpCellCancelHandler(sender As Object, e As DataGridViewCellCancelEventArgs)
    End Sub

    Private Sub NoOpFilterDialogStart(cell As DataGridViewCell, ByRef dialoghandled As Boolean, ByRef valueshandled As Boolean, ByRef values As List(Of String))
    End Sub

    Private Sub NoOpShowHideColumns(Dict As Dictionary(Of DataGridViewColumn, String))
    End Sub

    '-------------------------------------------------------------------------------------------
    Public Sub SetFilter(value As Boolean)

        ' Remove all click handlers
        If mFilter AndAlso filterrow IsNot Nothing Then
            ' Unhooked first so the AddHandler calls at the end of this method never leave two
            ' subscriptions.
            RemoveHandler mDataGridView.CellClick, AddressOf mDataGridView_CellClick
            RemoveHandler mDataGridView.CellPainting, AddressOf mDataGridView_CellPainting
        End If

        If filterrow IsNot Nothing Then
            ' A filter row removed from the grid, by Rows.Clear or by turning filtering off, has
            ' an Index of -1; the stale reference is dropped so that a new row is inserted the
            ' next time filtering is turned on.
            If filterrow.Index < 0 Then filterrow = Nothing
        End If
        ' With no columns or no rows nothing changes, not even mFilter.
        If mDataGridView.Columns.Count = 0 Then Exit Sub
        If mDataGridView.Rows.Count = 0 Then Exit Sub
        ' When the filter row is the only row left, the grid is emptied and mFilter keeps its
        ' previous value.
        If mDataGridView.Rows.Count = 1 AndAlso filterrow IsNot Nothing Then
            mDataGridView.Rows.Clear()
            Exit Sub
        End If

        mFilter = value
        If value = False AndAlso filterrow IsNot Nothing Then
            ' The row object stays in filterrow until a later SetFilter call notices its negative
            ' Index.
            mDataGridView.Rows.Remove(filterrow)

            ' Ensure the entire grid gets to show again!
            For Each row In mDataGridView.Rows
                CType(row, DataGridViewRow).Visible = True
            Next

        ElseIf value = True AndAlso filterrow Is Nothing Then

            ' Inserts one blank row at index 0; mDataGridView_CellPainting and the column scan in
            ' mDataGridView_CellClick rely on the filter row sitting at that index.
            mDataGridView.Rows.Insert(0, 1)
            filterrow = mDataGridView.Rows(0)
            ' Frozen keeps the row at the top while scrolling, and mDataGridView_SortCompare
            ' reports frozen rows as equal to any other row.
            filterrow.Frozen = True
            filterrow.ReadOnly = True

            ' Create a popupbutton on each column
            ReSetFilter()

        End If

        ' Add handler to create a popup menu or filtercriteria
        If mFilter = True Then
            ' CellClick opens the filter dialog, and CellPainting draws the bitmap on the row-0
            ' cells.
            AddHandler mDataGridView.CellClick, AddressOf mDataGridView_CellClick
            AddHandler mDataGridView.CellPainting, AddressOf mDataGridView_CellPainting
        End If

    End Sub


    ' ''''''''''''''''''
    ' Filter Functionality
    ' ''''''''''''''''''''''
    ' Gets invoked to show a list of values popup from the filter row.

    Private Sub mDataGridView_CellClick(sender As Object, e As DataGridViewCellEventArgs)

        ' Create a custom dialog box to select values from and return these values to the filter
        If e.RowIndex <> filterrow.Index Then Exit Sub
        ' Clicks on the row header column (index -1) are ignored.
        If e.ColumnIndex < 0 Then Exit Sub


        Dim cell As DataGridViewCell
        cell = mDataGridView.Rows(e.RowIndex).Cells(e.ColumnIndex)
        ' The Try blocks below catch the exception raised when Value is Nothing, and the
        ' StringTable.GetString0 value is kept instead.
        Dim initialvalue As String = StringTable.GetString0()
        Try
            initialvalue = cell.Value.ToString
        Catch
        End Try
        Dim items As New List(Of String)
        Dim tags As New List(Of String)

        ' Run any dialog overrides.
        Dim handled As Boolean = False
        Dim valueshandled As Boolean = False
        ' tags is passed ByRef; a handler that sets valueshandled supplies the dialog's value list
        ' through it.
        RaiseEvent FilterDialogStart(cell, handled, valueshandled, tags)
        If handled Then
            ' An event handler handled the filter dialog; refilter only if the value changed.
            Dim currentvalue As String = StringTable.GetString0()
            Try
                currentvalue = cell.Value.ToString
            Catch
            End Try
            If initialvalue <> currentvalue Then
                RunFilter()
            End If
            Exit Sub
        End If
        If Not valueshandled Then

            ' Create a list of values from the current column
            For Each row As DataGridViewRow In mDataGridView.Rows
                ' Only visible data rows are offered, so values already hidden by filters on other
                ' columns do not appear.
                If Not row.Visible = True Then Continue For
                ' Index 0 is the filter row.
                If row.Index <= 0 Then Continue For
                If row.IsNewRow Then Continue For
                cell = row.Cells(e.ColumnIndex)
                Dim cellvalue As String = StringTable.GetString0()
                If cell.Value IsNot Nothing Then
                    cellvalue = cell.Value.ToString.Trim
                End If
                ' Duplicates are detected without regard to case through the uppercased items
                ' list, while tags keeps the trimmed text of the first occurrence. Example: 'abc
                ' ', 'ABC' and 'Abc' produce the single entry 'abc'.
                If items.Contains(cellvalue.ToUpper) Then Continue For
                items.Add(cellvalue.ToUpper)
                tags.Add(cellvalue)
            Next
        End If

        ' Row 0 is the filter row; cell is read again because the loop above reused the variable.
        cell = mDataGridView.Rows(0).Cells(e.ColumnIndex)

        ' Uses a specific dialog to create a filter on the values available in a column.
        Dim value = StringTable.GetString0()
        If cell.Value IsNot Nothing Then
            value = cell.Value.ToString
        End If

        Dim tag = StringTable.GetString0()
        If cell.Tag IsNot Nothing Then
            tag = cell.Tag.ToString
        End If

        Dim sd = New FilterDialog
        sd.Initialize(value, tags, tag, False, StringTable.GetString0(), True, True, 5, NaturalSort)
        Dim sdres = sd.ShowDialog
        sd.Dispose()

        If sdres = DialogResult.OK Then
            ' The filter text is stored uppercased; RunFilter lowercases both sides before
            ' comparing.
            cell.Value = sd.SelectedFilter.ToUpper
            ' The Tag keeps the dialog's ResultText, and it is passed back to
            ' FilterDialog.Initialize on the next click in this column.
            cell.Tag = sd.ResultText

            ' Update the row height with the newlines the popup would add
            mDataGridView.AutoResizeRow(cell.RowIndex, DataGridViewAutoSizeRowMode.AllCells)

            RunFilter()
        ElseIf sdres = DialogResult.Abort Then
            ' Abort clears the filters of all columns, not just this one, and shows every row
            ' again.
            ReSetFilter()
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the filter row as button cells showing StringTable.GetString19, which RunFilter
    ''' treats as matching everything, then shows all rows, reapplies zebra shading and raises
    ''' Filtered. A BeforeSetUpFilterRow handler that sets Cancel keeps the existing filter cells,
    ''' but the rows are still made visible.
    ''' </summary>
    Public Sub ReSetFilter()

        If filterrow IsNot Nothing Then
            Dim sen As New DataGridViewCellCancelEventArgs(0, 0)
            RaiseEvent BeforeSetUpFilterRow(Me, sen)

            If Not sen.Cancel Then

                For column As Integer = 0 To mDataGridView.ColumnCount - 1

                    ' Replacing the cell object swaps whatever cell type the column created for a
                    ' button cell; setting UseColumnTextForButtonValue to False lets the button
                    ' show its own Value.
                    filterrow.Cells(column) = New DataGridViewButtonCell
                    Dim cell As DataGridViewButtonCell
                    cell = filterrow.Cells(column)
                    cell.UseColumnTextForButtonValue = False

                    cell.Value = StringTable.GetString19()
                    cell.ToolTipText = StringTable.GetString20()
                    cell.Style = cellstyleFilter
                Next

            End If

        End If

        For Each row In mDataGridView.Rows
            CType(row, DataGridViewRow).Visible = True
        Next

        If mZebra = True Then
            ZebraThis(mZebra)
        End If

        RaiseEvent Filtered(Nothing, Nothing)

    End Sub
    ''' <summary>
    ''' Raised once per data row during a full RunFilter pass, that is, when no rows argument is
    ''' given.
    ''' </summary>
    Public Event RunFilterProgressing As EventHandler

    ''' <summary>
    ''' The optional rows argument limits the pass to those rows, and all other rows keep their
    ''' visibility. A row is shown only when all active columns match, and the column loop stops at
    ''' the first mismatch.
    ''' </summary>
    Public Sub RunFilter(Optional rows As List(Of DataGridViewRow) = Nothing)

        If Not mFilter Then Exit Sub

        Dim stdrows As Boolean = False
        If rows Is Nothing Then
            stdrows = True
            rows = New List(Of DataGridViewRow)
            For Each row As DataGridViewRow In mDataGridView.Rows
                rows.Add(row)
            Next
        End If

        mDataGridView.SuspendLayout()

        ' Collect the columns that hold a filter value.
        ' Filter values are separated by ";" and may contain Like wildcards.
        Dim activecolumns As New List(Of DataGridViewColumn)
        ' A column is active when its filter cell has a Value; the Try absorbs a missing filter
        ' row or cell, and such a column is then treated as inactive.
        For Each column As DataGridViewColumn In mDataGridView.Columns
            Dim filtval As String = Nothing
            Try
                If filterrow.Cells(column.Index).Value IsNot Nothing Then
                    filtval = filterrow.Cells(column.Index).Value.ToString
                End If
                If filtval IsNot Nothing Then
                    activecolumns.Add(column)
                End If
            Catch
            End Try
        Next
        For Each row As DataGridViewRow In rows
            If row Is filterrow Then Continue For
            If row.IsNewRow() Then Continue For
            If RunFilterProgressingEvent IsNot Nothing And stdrows Then RunFilterProgressingEvent.Invoke(Me, Nothing)
            ' success starts False, so a row with no active column stays hidden; the result for
            ' each column overwrites it.
            Dim success As Boolean = False

            For Each column As DataGridViewColumn In activecolumns

                Dim skiprowcolumns As Boolean = False
                Dim mcell As DataGridViewCell = row.Cells(column.Index)

                ' A handler that sets skiprowcolumns supplies success itself; when the handler is
                ' called, success still holds the previous column's result.
                RaiseEvent FilterMatching(mcell, success, skiprowcolumns)
                If Not skiprowcolumns Then
                    Dim val = StringTable.GetString0()
                    If mcell.Value IsNot Nothing Then
                        val = mcell.Value.ToString
                    End If

                    ' The cell text is lowercased here and the filter text below, so the match
                    ' ignores case; under Option Compare Text, = and Like would ignore it anyway.
                    val = val.ToLower

                    ' Handle filter values taken from the FilterRow
                    Dim filterString As String = Nothing
                    If filterrow.Cells(column.Index).Value IsNot Nothing Then
                        filterString = filterrow.Cells(column.Index).Value.ToString
                    End If

                    If filterString Is Nothing OrElse filterString = StringTable.GetString19() Then

                        ' Do not filter on the "all" filter value
                        success = True

                    ElseIf filterString = StringTable.GetString0() Then

                        ' This field must be empty to be considered a match to filterstring
                        success = (val = StringTable.GetString0())

                    Else

                        ' Filter on String or Wildcard LIKE expression
                        filterString = filterString.ToLower

                        ' Handle filterstrings as individual elements.
                        Dim filterStrings = filterString.Split(";"c)
                        ' Each ';' element is tried first for exact equality and then as a Like
                        ' pattern (*, ?, #, [list]), and a single matching element is enough.
                        ' Example: filter 'A*;B' becomes 'a*;b'; 'Apple' matches 'a*' through
                        ' Like, 'b' matches 'b' exactly, and 'cherry' fails both, so its row is
                        ' hidden.
                        For Each element In filterStrings

                            If element = val Then
                                success = True
                            Else
                                ' Handle the Like comparison, that includes wildcards.
                                ' https://msdn.microsoft.com/en-us/library/swf8kaxw.aspx
                                success = val Like element.Trim
                            End If
                            If success Then Exit For
                        Next

                    End If

                End If

                ' Do not check other columns in case this check failed.
                If Not success Then
                    Exit For

                End If

            Next

            ' Hide rows that do not match the filters
            row.Visible = success

        Next

        ' Shading is recomputed because the set of visible rows, which decides the alternation,
        ' has changed.
        If mZebra Then ZebraThis(True)

        RaiseEvent Filtered(Nothing, Nothing)
        mDataGridView.ResumeLayout()

    End Sub

    ''' <summary>
    ''' Builds a status text from the counts and also returns visiblerows and hiddens ByRef. The
    ''' total excludes the filter row and the new-row placeholder, and the hidden count includes any
    ''' invisible row except the new row. Example: 10 grid rows including a filter row and a new
    ''' row, with 3 hidden, give a total of 8 and 5 visible.
    ''' </summary>
    Public Function FilterStatus(ByRef visiblerows As Integer, ByRef hiddens As Integer) As String

        Dim hiddenrows As Integer = 0
        For Each row As DataGridViewRow In mDataGridView.Rows
            If row.IsNewRow OrElse row.Visible Then Continue For
            hiddenrows += 1
        Next
        Dim totalrows = mDataGridView.Rows.Count
        If filterrow IsNot Nothing Then
            If filterrow.Index >= 0 Then
                totalrows -= 1
            End If
        End If

        ' When present, the new-row placeholder is the last row.
        If mDataGridView.Rows.Count > 0 AndAlso mDataGridView.Rows(mDataGridView.Rows.Count - 1).IsNewRow Then
            totalrows -= 1
        End If

        hiddens = hiddenrows
        visiblerows = totalrows - hiddenrows

        Dim hiddencolumns As Integer = 0
        Dim Dict As Dictionary(Of DataGridViewColumn, String) = Nothing
        ' Columns are counted through GetColumnDictionary, so ValidateShowHideColumns handlers
        ' decide which columns are included.
        GetColumnDictionary(Dict)
        For Each col In Dict.Keys
            If Not col.Visible Then
                hiddencolumns += 1
            End If
        Next
        Dim filterstats As String = visiblerows.ToString + StringTable.GetString21() + hiddenrows.ToString + StringTable.GetString22() + totalrows.ToString + StringTable.GetString23()
        If hiddencolumns > 0 Then filterstats += hiddencolumns.ToString() + StringTable.GetString24()
        Return filterstats

    End Function

    ''' <summary>
    ''' Sorts the column contents as text, keeping the filterrow
    ''' and frozen rows in place.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mDataGridView_SortCompare(ByVal sender As Object,
         ByVal e As DataGridViewSortCompareEventArgs)

        Dim row1 As DataGridViewRow = mDataGridView.Rows(e.RowIndex1)
        Dim row2 As DataGridViewRow = mDataGridView.Rows(e.RowIndex2)

        ' Dont sort rows that are frozen!
        If row1 Is filterrow OrElse row2 Is filterrow OrElse row1.Frozen OrElse row2.Frozen Then
            e.SortResult = 0
            ' Handled = True makes the grid use SortResult instead of its own comparison.
            e.Handled = True
            Return
        End If

        ' Cell values of any type are read as their text for the text comparison.
        Dim a As String = Convert.ToString(row1.Cells(e.Column.Index).Value)
        ' Convert.ToString turns Nothing and DBNull into an empty string, so empty cells compare
        ' as empty text.
        Dim b As String = Convert.ToString(row2.Cells(e.Column.Index).Value)

        ' This method compares based on natural sort order of text
        Dim SortingObject As New SortTexts(NaturalSort)
        ' A new SortTexts object is built for every comparison with the current NaturalSort flag,
        ' so a change to NaturalSort takes effect on the next sort.
        e.SortResult = SortingObject.Compare(a, b)

        e.Handled = True

    End Sub

    ' ''''''''''''''''''
    ' Zebra functionality
    ' ''''''''''''''''''''''
    Private Sub mDataGridView_CellPainting(ByVal sender As Object, e As System.Windows.Forms.DataGridViewCellPaintingEventArgs)

        ' Paint a magnifier image on the cells of the filterrow

        If mFilter AndAlso e.RowIndex = 0 AndAlso e.ColumnIndex >= 0 Then
            ' Paints the button normally, draws the bitmap 3 pixels in from the top-left corner,
            ' and sets Handled so the grid's default painting does not cover it. The test checks
            ' RowIndex 0 rather than filterrow, and so depends on the filter row's position.
            e.Paint(e.CellBounds, DataGridViewPaintParts.All)
            Dim bm As Bitmap = Resources2.GetBitmap()
            e.Graphics.DrawImage(bm, e.CellBounds.Left + 3, e.CellBounds.Top + 3)
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Sets a non-public instance property of the grid, whose name comes from
    ''' StringTable.GetString25, through reflection, because the BindingFlags show it is not public
    ''' and cannot be set from outside the control.
    ''' </summary>
    Public Sub DoubleBuffered(setting As Boolean)

        'Taken from
        'stackoverflow.com/questions/76993/how-to-double-buffer-net-controls-on-a-form
        Dim dgv As DataGridView = DataGridView
        Dim dgvType As Type = dgv.GetType()
        Dim pi As PropertyInfo = dgvType.GetProperty(StringTable.GetString25(), BindingFlags.Instance Or BindingFlags.NonPublic)
        pi.SetValue(dgv, setting, Nothing)

    End Sub

    ''' <summary>
    ''' Sorting reorders the rows, so the alternation must be recomputed.
    ''' </summary>
    Private Sub mDataGridView_Sorted(ByVal sender As Object, ByVal e As EventArgs)
        If mZebra = True Then
            ZebraThis(mZebra)
        End If
    End Sub
    ''' <summary>
    ''' Walks the visible rows, skipping the filter row, and shades every other one, starting with
    ''' grey on the first visible data row; zebra=False restores each cell's base style. Example:
    ''' with visible rows 1, 2 and 4 (row 3 hidden), row 1 is grey, row 2 normal and row 4 grey.
    ''' </summary>
    Public Sub ZebraThis(Optional ByVal zebra As Boolean = True)

        ' Do some Zebra shading on each second visible row
        Dim isfirst As Boolean = True
        mZebra = zebra

        For Each row As DataGridViewRow In mDataGridView.Rows
            If Not row.Visible Then Continue For
            If row Is filterrow Then Continue For

            For Each c As DataGridViewCell In row.Cells
                Dim ecea As New DataGridViewCellCancelEventArgs(c.ColumnIndex, c.RowIndex)
                ' The cell is passed as the sender, and the event arguments carry its column and
                ' row index.
                RaiseEvent ZebraCell(c, ecea)

                ' A handler of the ZebraCell event may cancel the shading of this cell.
                If Not ecea.Cancel Then
                    If mZebra = False Then
                        Greycell(c, False)
                    Else
                        Greycell(c, isfirst)
                    End If
                End If

            Next

            ' Toggled once per shown row rather than by row index, so hidden rows do not break the
            ' stripes.
            isfirst = Not isfirst

        Next

    End Sub

    ' Highlight a whole row, or a cell, also with zebra support
    Public Sub HighlightThis(ByVal row As DataGridViewRow, Optional ByVal flag As Boolean = True)

        For Each c As DataGridViewCell In row.Cells
            HighlightThis(c, flag)
        Next

    End Sub
    ''' <summary>
    ''' Finds the cell's base style and its cached highlight through CellStyleFromTo_for, and
    ''' creates the highlight only once per base style; flag=False restores the base style. Example:
    ''' a white base (255,255,255) highlights to (255,225,255). With zebra on, the cell's shading is
    ''' reapplied afterwards, which for a grey row creates a darkened copy of the highlight style.
    ''' </summary>
    Public Sub HighlightThis(ByVal cell As DataGridViewCell, Optional ByVal flag As Boolean = True)

        Dim cellstyle As DataGridViewCellStyle = Nothing
        Dim cellstylehighlight As DataGridViewCellStyle = Nothing

        CellStyleFromTo_for(cell, cellstyle, cellstylehighlight)

        If flag Then

            ' Create a highlight style in case none exists yet
            If cellstylehighlight Is Nothing Then

                cellstylehighlight = cellstyle.Clone
                Dim newcolor As Color = HighlightColor(cellstyle.BackColor, 30)
                cellstylehighlight.BackColor = newcolor

                ' Registering the pair lets later calls from any cell sharing this base reuse the
                ' same highlight object, and lets a highlighted cell be traced back to its base.
                CellstyleFrom_Higher.Add(cellstyle)
                CellstyleTo_Higher.Add(cellstylehighlight)

            End If

            cell.Style = cellstylehighlight
        Else

            cell.Style = cellstyle

        End If

        ' In case of zebra stylings, rewrite them for this cell
        If mZebra Then ZebraThis(cell)

    End Sub

    ''' <summary>
    ''' Counts the visible non-filter rows down to the cell's row to find out whether that row is
    ''' grey, then restyles only this cell. The count must agree with ZebraThis(Boolean), which also
    ''' starts with grey.
    ''' </summary>
    Public Sub ZebraThis(ByVal cell As DataGridViewCell)

        ' Apply the zebra shading of the row of this cell
        Dim isfirst As Boolean = True

        For Each row As DataGridViewRow In mDataGridView.Rows
            If Not row.Visible Then Continue For
            If row Is filterrow Then Continue For

            If cell.OwningRow Is row Then

                Greycell(cell, isfirst)
                Exit For

            Else

                isfirst = Not isfirst

            End If

        Next

    End Sub

#Region "zebralightercolor"

    ''' <summary>
    ''' Shifts a colour toward blue: green drops and blue rises by the given amount, clamped to
    ''' 0..255, while red and alpha stay the same. Example with 50: (200,200,200) becomes
    ''' (200,150,250); with 30, white becomes (255,225,255).
    ''' </summary>
    Public Shared Function HighlightColor(ByVal inputColor As Color, Optional ByVal blue As Byte = 50) As Color

        Dim r = inputColor.R
        Dim g = inputColor.G
        Dim b = inputColor.B
        ' Widening to Integer keeps the arithmetic from overflowing a Byte before the clamp is
        ' applied.
        g = CByte(Math.Max(0, CInt(g) - blue))
        b = CByte(Math.Min(255, CInt(b) + blue))
        Return Color.FromArgb(inputColor.A, r, g, b)

    End Function

    ''' <summary>
    ''' Example with 50: (20,100,240) becomes (0,50,190). Greycell uses 25, which turns white into
    ''' (230,230,230).
    ''' </summary>
    Public Shared Function GreyOutColor(ByVal inputColor As Color, Optional ByVal darken As Byte = 50) As Color

        ' Creates a darker variant of color, not going below 0 values.
        Dim r = inputColor.R
        Dim g = inputColor.G
        Dim b = inputColor.B
        r = CByte(Math.Max(0, CInt(r) - darken))
        g = CByte(Math.Max(0, CInt(g) - darken))
        b = CByte(Math.Max(0, CInt(b) - darken))
        Return Color.FromArgb(inputColor.A, r, g, b)

    End Function

    ''' <summary>
    ''' First maps the cell's style to its zebra base through CellstyleFrom_To, then looks that base
    ''' up in the highlight pairs. If the style is a registered highlight or its base, cellstyle
    ''' returns the base and cellstyletoo the highlight; otherwise cellstyletoo stays Nothing and
    ''' cellstyle is the zebra base.
    ''' </summary>
    Private Sub CellStyleFromTo_for(cell As DataGridViewCell, ByRef cellstyle As DataGridViewCellStyle, ByRef cellstyletoo As DataGridViewCellStyle)

        cellstyletoo = Nothing
        Dim nousedCellstyleto As DataGridViewCellStyle = Nothing

        CellstyleFrom_To(cell, cellstyle, nousedCellstyleto)

        Dim cc As Integer = 0
        For Each item In CellstyleFrom_Higher
            Dim target = CellstyleTo_Higher(cc)
            If item Is cellstyle OrElse target Is cellstyle Then
                ' Item has already been added to the higher list
                cellstyletoo = target
                cellstyle = item
                Exit Sub
            End If

            cc += 1

        Next

    End Sub

    ''' <summary>
    ''' Resolves the effective style: the cell's own style, otherwise its column's default,
    ''' otherwise the grid's default, moving on whenever BackColor is empty. If that style is a
    ''' registered base or grey copy, cellstyle returns the base and cellstyletoo the grey copy; an
    ''' unregistered style returns itself with cellstyletoo Nothing.
    ''' </summary>
    Private Sub CellstyleFrom_To(cell As DataGridViewCell, ByRef cellstyle As DataGridViewCellStyle, ByRef cellstyletoo As DataGridViewCellStyle)

        cellstyle = cell.Style
        cellstyletoo = Nothing

        ' cell.Style is tested here, not cellstyle, so the next line falls back to the grid
        ' default only when the column default is empty as well.
        If cell.Style.BackColor.IsEmpty Then cellstyle = cell.OwningColumn.DefaultCellStyle
        If cellstyle.BackColor.IsEmpty Then cellstyle = mDataGridView.DefaultCellStyle

        Dim c As Integer = 0
        For Each item In CellstyleFrom_Greyer
            Dim target = CellstyleTo_Greyer(c)
            If item Is cellstyle OrElse target Is cellstyle Then
                ' Item has already been added to the greyer list
                cellstyletoo = target
                cellstyle = item
                Exit Sub
            End If

            c += 1

        Next

    End Sub

    ''' <summary>
    ''' A grey copy is created once per base style and cached; flag selects which of the pair is
    ''' assigned, so calling with False on a grey cell restores its base.
    ''' </summary>
    Private Sub Greycell(ByVal row_or_cell As DataGridViewCell, ByVal flag As Boolean)

        ' Apply the grey style to the cell when flag is set, else its normal style
        Dim cellstyleFrom As DataGridViewCellStyle = Nothing
        Dim cellstyleTo As DataGridViewCellStyle = Nothing
        CellstyleFrom_To(row_or_cell, cellstyleFrom, cellstyleTo)

        If cellstyleTo Is Nothing Then
            cellstyleTo = cellstyleFrom.Clone
            ' Avoid black cells
            Dim newcolor As Color = GreyOutColor(cellstyleFrom.BackColor, 25)
            cellstyleTo.BackColor = newcolor
            CellstyleFrom_Greyer.Add(cellstyleFrom)
            CellstyleTo_Greyer.Add(cellstyleTo)

        End If

        ' Use the format to gray the equivalent cell.
        If flag Then
            row_or_cell.Style = cellstyleTo
        Else
            row_or_cell.Style = cellstyleFrom
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Returns the distinct rows that hold selected cells, without the filter row, sorted by Index.
    ''' If selectedCols is given, it is cleared and filled with the distinct columns of the
    ''' selection, filter-row cells included; mCopyCustomClipboard_SetData learns the column span
    ''' from that list.
    ''' </summary>
    Public Function SelectedRows(Optional selectedCols As List(Of DataGridViewColumn) = Nothing) As List(Of DataGridViewRow)

        ' Selected rows, ordered from top to bottom.
        ' Optionally fills a list with the selected columns, ordered from left to right.
        If selectedCols Is Nothing Then
            selectedCols = New List(Of DataGridViewColumn)
        Else
            selectedCols.Clear()
        End If

        Dim rowList As New List(Of DataGridViewRow)
        If mDataGridView.SelectedCells Is Nothing Then Return Nothing
        For Each cell As DataGridViewCell In mDataGridView.SelectedCells
            Dim selectedrow As DataGridViewRow = mDataGridView.Rows(cell.RowIndex)
            If selectedrow IsNot filterrow Then
                If Not rowList.Contains(selectedrow) Then
                    rowList.Add(selectedrow)
                End If
            End If

            Dim selectedcol As DataGridViewColumn = mDataGridView.Columns(cell.ColumnIndex)
            If Not selectedCols.Contains(selectedcol) Then
                selectedCols.Add(selectedcol)
            End If

        Next

        ' Sorting orders rows from top to bottom and columns from left to right, whatever order
        ' SelectedCells yields them in.
        rowList.Sort(Function(x, y) x.Index.CompareTo(y.Index))
        selectedCols.Sort(Function(x, y) x.Index.CompareTo(y.Index))
        Return rowList

    End Function

    ''' <summary>
    ''' A rectangle of source cell references, one inner list per row from the first to the last
    ''' selected row; Nothing marks positions that were not selected. The values are read from these
    ''' cells at paste time.
    ''' </summary>
    Protected mCopyCustomClipboard As List(Of List(Of DataGridViewCell))
    ''' <summary>
    ''' Overridable hook, called with True after the custom clipboard is filled and with False when
    ''' RecordCellChange or CellBeginEdit discards it.
    ''' </summary>
    Protected Overridable Sub mCopyCustomClipboard_Highlight(flag As Boolean)

    End Sub
    ''' <summary>
    ''' Example: selected cells (2,1), (2,3) and (4,1) span rows 2..4 and columns 1..3, giving three
    ''' rows of three entries, with Nothing wherever a cell in that rectangle is not selected.
    ''' </summary>
    Private Sub mCopyCustomClipboard_SetData()

        ' Stores the selected cells in the custom clipboard for a following paste
        Dim selectedcolumns As New List(Of DataGridViewColumn)
        Dim lines As List(Of DataGridViewRow) = SelectedRows(selectedcolumns)
        If lines.Count > 0 Then
            mCopyCustomClipboard = New List(Of List(Of DataGridViewCell))
            For l = lines(0).Index To lines.Last.Index
                Dim linelist As New List(Of DataGridViewCell)
                mCopyCustomClipboard.Add(linelist)
                For c = selectedcolumns(0).Index To selectedcolumns.Last.Index
                    Dim cell As DataGridViewCell = DataGridView.Rows(l).Cells(c)
                    If cell.Selected Then
                        linelist.Add(cell)
                    Else
                        linelist.Add(Nothing)
                    End If
                Next
            Next
            mCopyCustomClipboard_Highlight(True)
        End If
    End Sub
    ''' <summary>
    ''' Copies the visible data rows with all columns, hidden ones included, one line per row, with
    ''' each cell followed by the StringTable.GetString26 separator. Trailing tab characters are
    ''' trimmed from each line and trailing white space from the whole text before it is placed on
    ''' the clipboard; when there are no rows the clipboard is cleared.
    ''' </summary>
    Public Function Copy2Clipboard() As String
        Dim result As String = StringTable.GetString0()

        For Each row As DataGridViewRow In mDataGridView.Rows
            If row Is filterrow Then Continue For
            If row.IsNewRow Then Continue For
            If Not row.Visible Then Continue For

            Dim line As String = StringTable.GetString0()

            For Each column As DataGridViewColumn In mDataGridView.Columns
                Dim mcell As DataGridViewCell = row.Cells(column.Index)
                ' Write Value of *current* line
                If mcell.Value Is Nothing Then
                    line += StringTable.GetString26()
                Else
                    line += mcell.Value.ToString + StringTable.GetString26()
                End If
            Next
            result += line.TrimEnd(Chr(Keys.Tab)) + Environment.NewLine
        Next

        If result <> StringTable.GetString0() Then
            result = result.TrimEnd
            Clipboard.SetText(result)
        Else
            Clipboard.Clear()
        End If

        Return result

    End Function

    ''' <summary>
    ''' Writes startlines, an optional header, the visible non-filter rows restricted to visible
    ''' columns, and endlines, joining the cells with comma. Each line is cut with TrimEnd on the
    ''' characters of comma, so trailing empty cells disappear: with ',' the cells 'a', Nothing,
    ''' Nothing give 'a,,,' and then 'a'. On success the file is handed to a process and its path
    ''' returned; on failure a message is shown and the StringTable.GetString0 value is returned.
    ''' </summary>
    Public Function Export2CSV(Optional startAtDir As String = "",
                               Optional comma As String = ",",
                               Optional withHeaders As Boolean = False,
                               Optional startlines As String = "",
                               Optional endlines As String = "",
                               Optional fileD As SaveFileDialog = Nothing) As String

        If fileD Is Nothing Then
            fileD = New SaveFileDialog
            If startAtDir <> StringTable.GetString0() Then
                Try
                    fileD.InitialDirectory = startAtDir
                Catch
                End Try
            End If
        End If

        fileD.RestoreDirectory = True
        fileD.Filter = StringTable.GetString27()
        ' With OverwritePrompt False an existing file is chosen without a prompt, and
        ' FileMode.Create truncates it.
        fileD.OverwritePrompt = False

        If (fileD.ShowDialog = DialogResult.OK) Then
            Dim filePath As String = fileD.FileName
            Try

                'exportcode
                Dim f As New IO.FileStream(filePath, IO.FileMode.Create)
                Dim w As New IO.StreamWriter(f)

                If startlines <> StringTable.GetString0() Then w.WriteLine(startlines)
                'Optionally write header line
                If withHeaders Then
                    Dim line As String = StringTable.GetString0()
                    For Each column As DataGridViewColumn In mDataGridView.Columns
                        'only export headertext of shown datacolumns to CSV.
                        If Not column.Visible Then Continue For

                        ' Line breaks inside a header are replaced so each header stays on the
                        ' single header line.
                        line += column.HeaderText.Replace(Environment.NewLine, StringTable.GetString28()) + comma
                    Next
                    w.WriteLine(line.TrimEnd(comma.ToCharArray()))
                End If

                ' Loop all data
                For Each row As DataGridViewRow In mDataGridView.Rows

                    If Not row.Visible Then Continue For
                    If row Is filterrow Then Continue For
                    Dim line As String = StringTable.GetString0()

                    For Each column As DataGridViewColumn In mDataGridView.Columns
                        If Not column.Visible Then Continue For
                        Dim mcell As DataGridViewCell = row.Cells(column.Index)
                        ' Write Value of *current* line
                        If mcell.Value Is Nothing Then
                            line += comma
                        Else
                            line += mcell.Value.ToString + comma
                        End If
                    Next
                    w.WriteLine(line.TrimEnd(comma.ToCharArray()))
                Next

                'add an endmark at close of csv
                If endlines <> StringTable.GetString0() Then
                    w.WriteLine(endlines)
                End If

                ' The writer is closed before its stream so that its buffered text is flushed to
                ' the file.
                w.Close()
                f.Close()

                ' Starts the program named by StringTable.GetString29, with the file path wrapped
                ' between the StringTable.GetString30 and StringTable.GetString31 strings as its
                ' arguments.
                Process.Start(New ProcessStartInfo With {.FileName = StringTable.GetString29(),
                    .Arguments = StringTable.GetString30() + filePath + StringTable.GetString31()})
                Return filePath
            Catch
                ' Operation failed
                MessageBox.Show(StringTable.GetString32() + filePath + StringTable.GetString33(), Commons2.CallingProductName())
            End Try
        End If

        Return StringTable.GetString0()

    End Function

    ''' <summary>
    ''' CtrlD, CtrlR and CtrlL replay the fill keys through mDataGridView_KeyUp with a synthetic
    ''' KeyEventArgs, so menu and keyboard share one code path; they work even while the KeyUp hook
    ''' is off.
    ''' </summary>
    Public Sub CtrlD()
        Dim ev As KeyEventArgs
        ev = New KeyEventArgs(Keys.D Or Keys.Control)
        mDataGridView_KeyUp(Nothing, ev)
    End Sub
    Public Sub CtrlR()
        Dim ev As KeyEventArgs
        ev = New KeyEventArgs(Keys.R Or Keys.Control)
        mDataGridView_KeyUp(Nothing, ev)
    End Sub
    Public Sub CtrlL()
        Dim ev As KeyEventArgs
        ev = New KeyEventArgs(Keys.L Or Keys.Control)
        mDataGridView_KeyUp(Nothing, ev)
    End Sub
    Public Sub CtrlV()
        ' Brings paste value into selection
        ' It will paste from the system clipboard or from
        ' mCopyCustomClipboard.
        StartGroupActions()
        ' The surrounding group makes all pasted cells a single undo step; the custom clipboard is
        ' used only when it holds cells and CopyWithCustomMethod is on.
        If mCopyCustomClipboard IsNot Nothing AndAlso CopyWithCustomMethod Then
            mCopyCustomClipboard_PasteData()

        Else
            mCopySystemClipboard_PasteData()
        End If
        EndGroupActions()
    End Sub
    ''' <summary>
    ''' Overridable so derived classes can change what a fill or custom paste copies; pastes from
    ''' the system clipboard do not pass through here.
    ''' </summary>
    Protected Overridable Sub cell_copy_to_cell(sourcecell As DataGridViewCell, targetcell As DataGridViewCell)
        targetcell.Value = sourcecell.Value
        If CopyTagAsWellAsValue Then targetcell.Tag = sourcecell.Tag

    End Sub
    ' ''''''''''''''''''''''''''''''''
    ' Clipboard - undo/redo functionality
    ' ''''''''''''''''''''''''''''''''''''
    Private Sub mDataGridView_KeyUp(sender As Object, e As KeyEventArgs)

        ' Capture KeyUp event for delete, undo, redo and the fill actions.
        Dim fromcell As DataGridViewCell = Nothing

        ' Delete writes the StringTable.GetString0 value into each writable selected cell, grouped
        ' as one undo step.
        If e.KeyCode = Keys.Delete Then
            ' delete values
            StartGroupActions()
            For Each cell As DataGridViewCell In mDataGridView.SelectedCells
                If cell.ReadOnly Then Continue For
                cell.Value = StringTable.GetString0()
            Next
            EndGroupActions()
            Exit Sub
        ElseIf Not e.Control Then
            ' Apart from Delete, only Ctrl combinations are acted on.
            Exit Sub
        ElseIf e.KeyCode = Keys.Z Then
            ' undo
            Undo()
            Exit Sub
        ElseIf e.KeyCode = Keys.Y Then
            ' redo
            Redo()
            Exit Sub

        ElseIf Not (e.KeyCode = Keys.D OrElse e.KeyCode = Keys.R OrElse e.KeyCode = Keys.L OrElse e.KeyCode = Keys.V) Then

            Exit Sub
        End If

        ' Ctrl-D :: Down copies topmost selected cell of each column
        ' Ctrl-R :: Right copies leftmost selected cell of each row
        ' Ctrl-L :: Left copies rightmost selected cell of each row

        StartGroupActions()

        ' Get column indexes
        Dim AllSelectedColumns As New List(Of Integer)
        ' Distinct selected column indexes, sorted in descending order: for selected columns 2, 4
        ' and 5 the list is [5, 4, 2].
        For Each cell As DataGridViewCell In mDataGridView.SelectedCells
            If AllSelectedColumns.Contains(cell.ColumnIndex) Then Continue For
            AllSelectedColumns.Add(cell.ColumnIndex)
        Next
        AllSelectedColumns.Sort()
        AllSelectedColumns.Reverse()


        If (e.KeyCode = Keys.R OrElse e.KeyCode = Keys.L) Then

            For Each selectedColumn As Integer In AllSelectedColumns

                For Each selectedCell As DataGridViewCell In mDataGridView.SelectedCells

                    Dim selectedRow As DataGridViewRow = selectedCell.OwningRow

                    fromcell = Nothing

                    ' Hidden rows and the new row get no source, so their cells are skipped.
                    If selectedRow.Visible AndAlso Not selectedRow.IsNewRow Then

                        If e.KeyCode = Keys.R Then
                            ' Search from the end of the (reversed) column list, i.e. leftmost first
                            Dim c As Integer = AllSelectedColumns.Count
                            ' Ctrl-R scans from the end of the list, which holds the smallest
                            ' index, and takes the first selected cell in this row; with [5, 4, 2]
                            ' and all three selected in the row, column 2 is copied into columns 4
                            ' and 5.
                            Do While True
                                c -= 1
                                If c = -1 Then Exit Do

                                fromcell = mDataGridView.Rows(selectedCell.RowIndex).Cells(AllSelectedColumns(c))
                                If mDataGridView.SelectedCells.Contains(fromcell) Then
                                    Exit Do
                                End If
                                fromcell = Nothing
                            Loop

                        Else
                            ' Search from the start of the (reversed) column list, i.e. rightmost first
                            Dim c = -1
                            ' Ctrl-L scans from the start of the list, which holds the largest
                            ' index; with [5, 4, 2], column 5 is copied into columns 4 and 2.
                            Do While True
                                c += 1
                                If c = AllSelectedColumns.Count Then Exit Do

                                fromcell = mDataGridView.Rows(selectedCell.RowIndex).Cells(AllSelectedColumns(c))
                                If mDataGridView.SelectedCells.Contains(fromcell) Then
                                    Exit Do
                                End If
                                fromcell = Nothing
                            Loop

                        End If
                    End If

                    ' Rows with no selected source, read-only targets and the source cell itself
                    ' are left unchanged.
                    If fromcell Is Nothing Then Continue For
                    If selectedCell.ReadOnly Then Continue For
                    If selectedCell Is fromcell Then Continue For

                    cell_copy_to_cell(fromcell, selectedCell)

                Next

            Next

        ElseIf e.KeyCode = Keys.D Then

            ' Copy the first row value from a column to all other cells in that column.
            For Each selectedColumn As Integer In AllSelectedColumns

                ' Point to the top selected cell in the selected column and use that value
                fromcell = Nothing
                ' The source is the selected cell with the lowest RowIndex in this column; its
                ' row's visibility is not checked.
                For Each selectedCell As DataGridViewCell In mDataGridView.SelectedCells
                    If selectedCell.ColumnIndex = selectedColumn Then
                        If fromcell Is Nothing Then
                            fromcell = selectedCell
                        Else
                            If selectedCell.RowIndex < fromcell.RowIndex Then fromcell = selectedCell
                        End If
                    End If
                Next

                For Each selectedCell As DataGridViewCell In mDataGridView.SelectedCells
                    Dim vrow As DataGridViewRow = selectedCell.OwningRow
                    If selectedCell.ReadOnly Then Continue For

                    ' A target must be in the same column, in a visible row, outside the new row,
                    ' and must not be the source itself.
                    If (vrow.Visible AndAlso Not vrow.IsNewRow) AndAlso selectedCell IsNot fromcell _
                        AndAlso selectedCell.ColumnIndex = fromcell.ColumnIndex Then
                        cell_copy_to_cell(fromcell, selectedCell)
                    End If
                Next
            Next
        End If

        EndGroupActions()

    End Sub


    ' Insert system clipboard values into the selection.
    Private Sub mCopySystemClipboard_PasteData()

        ' Paste clipboard value into the entire selection,
        ' avoiding readonly cells
        ' The last newline is stripped from the clipboard text.
        Dim vv = Clipboard.GetText
        If vv.EndsWith(Environment.NewLine) Then
            vv = vv.Substring(0, vv.Length - Environment.NewLine.Length)
        End If

        ' Lines are split on Environment.NewLine and cells on tab characters, so each line becomes
        ' its own array, and lines may differ in length.
        Dim acol As String() = vv.Split({Environment.NewLine}, StringSplitOptions.None)
        Dim als As New List(Of String())
        For Each s2 As String In acol
            Dim a As String() = s2.Split(Chr(Keys.Tab))
            als.Add(a)
        Next

        ' Single-value case: one line with no StringTable.GetString26 separator; that text goes
        ' into each writable selected cell outside the new row and the filter row.
        If als.Count = 1 AndAlso vv.IndexOf(StringTable.GetString26()) < 0 Then

            ' Single cell paste
            For Each c As DataGridViewCell In mDataGridView.SelectedCells
                If c.ReadOnly Then Continue For
                If c.OwningRow.IsNewRow Then Continue For
                If c.OwningRow Is filterrow Then Continue For
                c.Value = vv
            Next

        Else
            ' Multicell pasting, starting at the top left selected cell
            Dim iv As Integer = -1, ic As Integer = -1
            Dim VCell As DataGridViewCell = Nothing

            ' The corner uses the smallest selected row index and the smallest selected column
            ' index, found separately, so it need not be a selected cell.
            FindTopLeftSelectedCell(iv, ic)

            Dim ivs As Integer = 0
            Dim ics As Integer = 0
            ' The selection is cleared so that afterwards it marks the cells that received values.
            mDataGridView.ClearSelection()

            Try

                For Each ar In als

                    ' find next visible row
                    Dim r As DataGridViewRow
                    Do
                        ' Each clipboard line goes to the next visible row, skipping hidden rows,
                        ' while columns are filled consecutively, hidden ones included. Example:
                        ' lines '1<tab>2' and '3<tab>4' at corner (5,1), with row 6 hidden, fill
                        ' (5,1), (5,2), (7,1) and (7,2).
                        r = mDataGridView.Rows(iv + ivs)
                        ivs += 1
                    Loop Until r.Visible

                    ' The inner Try makes an index past the last column end only this line; the
                    ' outer Try makes running past the last row end the paste.
                    Try
                        ics = 0
                        For Each c As String In ar

                            ' iv + ivs - 1 is the visible row just found, because ivs was already
                            ' advanced past it.
                            VCell = mDataGridView.Rows(iv + ivs - 1).Cells(ic + ics)
                            If VCell.ReadOnly OrElse VCell.OwningRow.IsNewRow Then
                                ' Ignore and continue
                            ElseIf VCell.OwningRow Is filterrow Then
                                ' Ignore and continue
                            Else
                                ' Insert value
                                VCell.Value = c
                                VCell.Selected = True
                            End If
                            ' A skipped read-only cell still consumes its clipboard value, keeping
                            ' the columns aligned.
                            ics += 1
                        Next
                    Catch 'skip any abnormalcases
                    End Try

                Next

            Catch 'skip any abnormalcases
            End Try

        End If

    End Sub
    ''' <summary>
    ''' Both indexes stay -1 when nothing is selected.
    ''' </summary>
    Private Sub FindTopLeftSelectedCell(ByRef iv As Integer, ByRef ic As Integer)
        ' Find top left index selection corner cell...
        iv = -1
        ic = -1
        For Each sc As DataGridViewCell In mDataGridView.SelectedCells
            If iv = -1 OrElse sc.RowIndex < iv Then iv = sc.RowIndex
            If ic = -1 OrElse sc.ColumnIndex < ic Then ic = sc.ColumnIndex
        Next
    End Sub

    ' Copy the mCopyCustomClipboard cells into the selection, relative to the top left selected cell.
    Private mis_pasting As Boolean
    ''' <summary>
    ''' mis_pasting stays True for the whole paste, so RecordCellChange does not discard
    ''' mCopyCustomClipboard while it is being read.
    ''' </summary>
    Private Sub mCopyCustomClipboard_PasteData()

        Dim VCell As DataGridViewCell, iv As Integer, ic As Integer
        mis_pasting = True
        Try
            ' A single copied cell is copied into each writable selected cell outside the new row
            ' and the filter row.
            If mCopyCustomClipboard.Count = 1 AndAlso mCopyCustomClipboard(0).Count = 1 Then
                VCell = mCopyCustomClipboard(0)(0)
                For Each cell As DataGridViewCell In mDataGridView.SelectedCells
                    If cell.ReadOnly OrElse cell.OwningRow.IsNewRow Then
                        ' Skip cell, is read only
                    ElseIf cell.OwningRow Is filterrow Then
                    Else
                        cell_copy_to_cell(VCell, cell)
                    End If
                Next
                ' Exit Try jumps past the block paste below.
                Exit Try
            End If

            iv = -1
            ic = -1
            ' Find top left index selection corner cell...
            FindTopLeftSelectedCell(iv, ic)

            ' Start pasting there, downwards and to the right, skipping invisible rows.
            Dim ivs As Integer = 0
            Dim ics As Integer = 0
            mDataGridView.ClearSelection()

            Try

                For Each linelist In mCopyCustomClipboard

                    ' find next visible row
                    Dim r As DataGridViewRow
                    ' Same walk as the system paste: one visible row per stored line and
                    ' consecutive columns, with exceptions ending either the line or the whole
                    ' paste.
                    Do
                        r = mDataGridView.Rows(iv + ivs)
                        ivs += 1
                    Loop Until r.Visible

                    Try
                        ics = 0
                        For Each c As DataGridViewCell In linelist

                            VCell = mDataGridView.Rows(iv + ivs - 1).Cells(ic + ics)
                            If VCell.ReadOnly OrElse VCell.OwningRow.IsNewRow Then
                                ' Ignore and continue
                            ElseIf VCell.OwningRow Is filterrow Then
                                ' Ignore and continue
                            ElseIf c Is Nothing Then
                                ' A cell left out of the copy leaves its target as it is
                            Else
                                ' Insert value
                                cell_copy_to_cell(c, VCell)
                                VCell.Selected = True
                            End If
                            ' Gaps and skipped targets still advance the column, so the copied
                            ' shape is kept.
                            ics += 1
                        Next
                    Catch 'skip any abnormalcases
                    End Try

                Next

            Catch 'skip any abnormalcases
            End Try
        Catch
        End Try
        mis_pasting = False

    End Sub


    ' Setup undoRedoList
    Private utox As List(Of Object)
    ' Each entry of utolist holds the index in utox of the last record of a group.
    Private utolist As List(Of Integer)
    ''' <summary>
    ''' utox holds records of the form {row, column, value}; the row and column objects are stored
    ''' rather than indexes, so records still point at the same cells after sorting. utoc is the
    ''' index into utolist of the group that matches the grid's current state, or -1 when there are
    ''' none.
    ''' </summary>
    Private utoc As Integer = -1

    ''' <summary>
    ''' Resets the history and records each cell's current value as group 0. Example: 2 rows by 3
    ''' columns give records 0..5, utolist [5], utoc 0 and utosnapChkSum 0. With no rows or no
    ''' columns no group is made, and utoc and utosnapChkSum stay -1.
    ''' </summary>
    Public Sub StartUndoList()
        EndUndoList()
        BuildDataGridViewSnapshot()
        utosnapChkSum = utoc

        ' EndUndoList has just removed this handler, so adding it here never doubles it.
        AddHandler mDataGridView.CellValueChanged, AddressOf mDataGridView_CellValueChanged

        RaiseEvent Modified(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Clears the records, groups and flags, and edits go unrecorded until StartUndoList runs
    ''' again.
    ''' </summary>
    Public Sub EndUndoList()
        RemoveHandler mDataGridView.CellValueChanged, AddressOf mDataGridView_CellValueChanged

        ' lines
        utox = New List(Of Object)
        ' Each line is the last record of each group!
        utolist = New List(Of Integer)
        utoc = -1
        grouping = False
        writing = False

    End Sub

    Private Sub SnapshotBeforeEdit(sender As Object, e As EventArgs)
        StartGroupActions()
        BuildDataGridViewSnapshot()
    End Sub
    ''' <summary>
    ''' Records the value the cell holds now; when called from CellValueChanged, that is the value
    ''' after the edit.
    ''' </summary>
    Private Sub AppendLineUndoList(row As Integer, column As Integer)
        Dim c = mDataGridView.Rows(row).Cells(column)
        Dim ro = mDataGridView.Rows(row)
        Dim co = mDataGridView.Columns(column)
        Dim ll As List(Of Object) = New List(Of Object)({ro, co, c.Value})
        utox.Add(ll)

    End Sub
    ''' <summary>
    ''' Walks all rows and columns, so the filter row and the new-row placeholder are included;
    ''' EndGroupActions then closes these records as one group.
    ''' </summary>
    Private Sub BuildDataGridViewSnapshot()
        ' SnapShot the entire datagridview
        TrimRedoableActions()
        For iv = 0 To mDataGridView.Rows.Count - 1
            For ic = 0 To mDataGridView.Columns.Count - 1
                AppendLineUndoList(iv, ic)
            Next
        Next
        EndGroupActions()
    End Sub
    Private IsRedoing As Boolean
    ''' <summary>
    ''' Drops the groups after utoc and the records after the last record of group utoc, so a new
    ''' action replaces the redo branch. Example: utolist [5, 6, 8] with utoc 1 after an undo
    ''' becomes [5, 6], and utox keeps records 0..6.
    ''' </summary>
    Private Sub TrimRedoableActions()
        ' Trim away any redoable lines
        IsRedoing = False

        ' remove any redo-able groups
        Dim cz As Integer
        Do While utolist.Count - 1 > utoc
            utolist.RemoveAt(utolist.Count - 1)
        Loop

        ' remove any redo-able records
        If utolist.Count > 0 Then
            cz = utolist(utoc)
            Do While utox.Count - 1 > cz
                utox.RemoveAt(utox.Count - 1)
            Loop
        End If

    End Sub

    Private grouping As Boolean
    ''' <summary>
    ''' Changes recorded until EndGroupActions are appended without group entries and become a
    ''' single group there.
    ''' </summary>
    Public Sub StartGroupActions()
        ' Set groupstatus
        grouping = True
        TrimRedoableActions()

    End Sub

    Private Sub mDataGridView_CellValueChanged(ByVal sender As Object, e As DataGridViewCellEventArgs)
        ' Header cells (index -1) are not recorded.
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Exit Sub
        RecordCellChange(e.RowIndex, e.ColumnIndex)

    End Sub

    Private writing As Boolean
    ''' <summary>
    ''' writing is True while Undo and Redo write cells and while Modified is raised, so those
    ''' writes are not recorded. Outside a group each change becomes its own group: with utolist [5]
    ''' and utoc 0, a change appends record 6, giving utolist [5, 6] and utoc 1.
    ''' </summary>
    Private Sub RecordCellChange(row As Integer, column As Integer)
        If writing Then Exit Sub
        If Not grouping Then
            ' Add this line in own group
            TrimRedoableActions()

        End If

        AppendLineUndoList(row, column)
        If Not grouping Then
            ' Add a group of a single line to the grouplist.
            utoc += 1
            utolist.Add(utox.Count - 1)

            ' Mark writing as true, so no reentry will lead to mistakes.
            writing = True

            ' Raise event on Modified datagridview
            RaiseEvent Modified(Nothing, Nothing)
            writing = False

        End If
        ' A change outside of a custom paste invalidates the custom clipboard
        If Not mis_pasting Then
            mCopyCustomClipboard = Nothing
            mCopyCustomClipboard_Highlight(False)
        End If

    End Sub
    ''' <summary>
    ''' Closes the open group by adding the last record index to utolist, but only if records were
    ''' added since the last group; an empty group adds nothing, though Modified is still raised. On
    ''' a fresh history the first records form group 0.
    ''' </summary>
    Public Sub EndGroupActions()
        grouping = False
        If utolist.Count = 0 Then
            If utox.Count = 0 Then
                ' ignore endgroup action when there are no records
            Else
                ' add a refpoint to signify the first line.
                utolist.Add(utox.Count - 1)
                utoc += 1
            End If
        ElseIf Not utolist(utolist.Count - 1) = utox.Count - 1 Then
            utolist.Add(utox.Count - 1)
            utoc += 1
        End If

        writing = True

        ' Avoid recording changes while firing the Modified event
        RaiseEvent Modified(Nothing, Nothing)
        writing = False

    End Sub

    ''' <summary>
    ''' Compares the current group cursor with the one saved by StartUndoList: undoing back to the
    ''' snapshot counts as unmodified, and redoing past it counts as modified. utoc 0 is the
    ''' snapshot group itself, and a snapshot without cells (-1) always reports modified.
    ''' </summary>
    Public Overridable Function IsModified() As Boolean

        If utosnapChkSum = -1 Then
            Return True
        Else
            If utoc = 0 Then
                Return False
            End If
            If utolist Is Nothing OrElse utolist.Count = 0 Then
                ' No groups, so no modification.
                Return False
            Else
                Return Not utosnapChkSum = utoc
            End If
        End If

    End Function
    ' Returns the cells that would be updated by the next undo/redo action,
    ' without changing them.
    Public Sub UndoRedo_QueryModifiedCellsOnly(ByRef cells As List(Of DataGridViewCell))
        ' Passing a list puts Undo0 or Redo0 in query mode, where they collect cells and skip
        ' writes and cursor moves. Redo is chosen when the last real action was an undo and redo
        ' groups remain.
        cells = New List(Of DataGridViewCell)
        If IsRedoing AndAlso utoc < utolist.Count - 1 Then
            Redo0(cells)
        Else
            Undo0(cells)
        End If

    End Sub

#Region "Undo_Redo"
    Public Sub Undo()
        Undo0(Nothing)
    End Sub
    ''' <summary>
    ''' Undoes group utoc. Taking that group's records from last to first, it searches the earlier
    ''' records, from the end of group utoc-1 down to index 0, for the same row and column objects
    ''' and restores the value found there. Example: with utolist [5, 6], record 6 is compared with
    ''' records 5 down to 0.
    ''' </summary>
    Public Sub Undo0(ByRef cells As List(Of DataGridViewCell))

        Dim firstaction As Boolean = False
        ' Group 0 is the snapshot, so there is nothing before it to undo.
        If utoc = 0 Then
            Exit Sub
        End If

        If utolist.Count = 0 Then Exit Sub
        ' Stops RecordCellChange from logging the values being restored.
        writing = True

        ' Get the record bounds of the current group.
        Dim lastlinecount = utolist(utoc)
        Dim lastlinepreviouscount As Integer = utolist(utoc - 1)
        ' Step through records of the group in reverse.
        For ii = lastlinecount To lastlinepreviouscount + 1 Step -1

            Dim avarval As List(Of Object) = utox(ii)
            Dim initialrow As DataGridViewRow = avarval(0)
            Dim initialcolumn As DataGridViewColumn = avarval(1)
            Dim initialcell As DataGridViewCell = initialrow.Cells(initialcolumn.Index)

            ' Find the previous record of this cell
            Dim continuerloop As Boolean = True
            Dim jj = lastlinepreviouscount
            Do While continuerloop
                Dim avarval1 As List(Of Object) = utox(jj)
                Dim row As DataGridViewRow = avarval1(0)
                Dim column As DataGridViewColumn = avarval1(1)

                If row Is initialrow And column Is initialcolumn Then
                    continuerloop = False
                    If cells Is Nothing Then
                        initialcell.Value = avarval1(2)
                    Else
                        ' Add this cell for inspection to the listofcells
                        If Not cells.Contains(initialcell) Then cells.Add(initialcell)
                    End If

                ElseIf jj = 0 Then
                    ' No previous record found, stop this loop
                    continuerloop = False
                    ' A cell with no earlier record, such as one in a row added after the
                    ' snapshot, sets firstaction; a real undo then restarts the history from the
                    ' current grid.
                    firstaction = True
                End If
                jj -= 1
            Loop

        Next

        ' refresh DGV only during a real undo action
        If cells Is Nothing Then
            mCopyCustomClipboard = Nothing
            ' The cursor moves only in a real undo; query mode leaves the history unchanged.
            utoc -= 1

            IsRedoing = True
            ' Raise event on Modified datagridview
            RaiseEvent Modified(Nothing, Nothing)

            If firstaction Then
                StartUndoList()
            Else
                ' RunFilter reapplies the filters to the restored values and raises Filtered.
                RunFilter()
            End If
        End If
        writing = False

    End Sub


    Public Sub Redo()
        Dim cells As List(Of DataGridViewCell) = Nothing
        Redo0(cells)

    End Sub

    ''' <summary>
    ''' Reapplies group utoc+1. Records hold post-change values, so they are written back directly
    ''' in record order; query mode collects the cells instead.
    ''' </summary>
    Public Sub Redo0(ByRef cells As List(Of DataGridViewCell))

        IsRedoing = False
        ' There is nothing to redo when the cursor is already on the last group.
        If utoc = utolist.Count - 1 Then Exit Sub
        If utolist.Count = 0 Then Exit Sub
        writing = True

        ' Get the record bounds of the next group.
        Dim lastlinecount = utolist(utoc)
        Dim nextlinecount As Integer = utolist(utoc + 1)

        mCopyCustomClipboard = Nothing

        For ii = lastlinecount + 1 To nextlinecount

            Dim avarval As List(Of Object) = utox(ii)
            Dim initialrow As DataGridViewRow = avarval(0)
            Dim initialcolumn As DataGridViewColumn = avarval(1)
            Dim initialcell As DataGridViewCell = initialrow.Cells(initialcolumn.Index)
            If cells Is Nothing Then
                initialcell.Value = avarval(2)
            Else
                ' Add this cell for inspection to the listofcells
                If Not cells.Contains(initialcell) Then cells.Add(initialcell)
            End If

        Next

        writing = False
        ' refresh DGV only during a real redo action
        If cells Is Nothing Then
            utoc += 1
            RunFilter()


        End If
    End Sub

#End Region

#Region "ContextMenu"
    ''' <summary>
    ''' When called without an argument, Visual Basic picks this parameterless overload over the one
    ''' with the optional parameter.
    ''' </summary>
    Public Sub AddContextMenu()
        AddContextMenu(False)
    End Sub

    ''' <summary>
    ''' Builds the context menu, assigns it to the grid and routes ItemClicked to cmenu_ItemClicked;
    ''' showhidecolumns appends the column dialog item after a separator.
    ''' </summary>
    Public Sub AddContextMenu(Optional showhidecolumns As Boolean = False)
        cmenu = New ContextMenuStrip
        cmenu.SuspendLayout()
        DataGridView.ContextMenuStrip = cmenu
        cmenu.ImageScalingSize = New Size(20, 20)
        ' Reading Handle forces the grid's window handle to be created if it does not exist yet.
        cmenu.Name = DataGridView.Handle.ToString
        cmenu.Size = New Size(133, 48)
        AddHandler cmenu.ItemClicked, AddressOf cmenu_ItemClicked

        mnuCopy = New ToolStripMenuItem
        mnuFillDown = New ToolStripMenuItem
        mnuPaste = New ToolStripMenuItem
        mnuDelete = New ToolStripMenuItem
        mnuUndo = New ToolStripMenuItem
        mnuRedo = New ToolStripMenuItem
        mnuFillRight = New ToolStripMenuItem
        mnuFillLeft = New ToolStripMenuItem

        mnuCopy.Name = StringTable.GetString34()
        mnuCopy.Size = New Size(132, 22)
        mnuCopy.Text = StringTable.GetString35()
        mnuFillDown.Name = StringTable.GetString36()
        mnuFillDown.Size = New Size(132, 22)
        mnuFillDown.Text = StringTable.GetString37()
        mnuFillRight.Name = StringTable.GetString38()
        mnuFillRight.Size = New Size(132, 22)
        mnuFillRight.Text = StringTable.GetString39()
        mnuFillLeft.Name = StringTable.GetString40()
        mnuFillLeft.Size = New Size(132, 22)
        mnuFillLeft.Text = StringTable.GetString41()
        mnuPaste.Name = StringTable.GetString42()
        mnuPaste.Size = New Size(132, 22)
        mnuPaste.Text = StringTable.GetString43()
        mnuDelete.Name = StringTable.GetString44()
        mnuDelete.Size = New Size(132, 22)
        mnuDelete.Text = StringTable.GetString45()
        mnuUndo.Name = StringTable.GetString46()
        mnuUndo.Size = New Size(132, 22)
        mnuUndo.Text = StringTable.GetString47()
        mnuRedo.Name = StringTable.GetString48()
        mnuRedo.Size = New Size(132, 22)
        mnuRedo.Text = StringTable.GetString49()
        mnuUndo.ShortcutKeys = Keys.Z Or Keys.Control
        mnuRedo.ShortcutKeys = Keys.Y Or Keys.Control

        Dim separator1 As New ToolStripSeparator
        Dim separator2 As New ToolStripSeparator
        cmenu.Items.AddRange(New ToolStripItem() {mnuCopy, mnuPaste, mnuDelete, separator1, mnuFillDown, mnuFillRight, mnuFillLeft, separator2, mnuUndo, mnuRedo})

        ' The menu shortcuts take over the key handling
        EnableKeyUpReactor(False)
        ' SetShortcutKeys gives the menu items the key combinations that mDataGridView_KeyUp
        ' reacts to.
        SetShortcutKeys()

        If showhidecolumns Then
            Dim separator3 As New ToolStripSeparator
            mnuShowHideColumns = New ToolStripMenuItem
            mnuShowHideColumns.Name = StringTable.GetString50()
            mnuShowHideColumns.Size = New Size(132, 22)
            mnuShowHideColumns.Text = StringTable.GetString51()
            cmenu.Items.Add(separator3)
            cmenu.Items.Add(mnuShowHideColumns)
        End If

        cmenu.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Runs once per subscription: it removes itself so the next Copy click subscribes again. It
    ''' fills the custom clipboard when CopyWithCustomMethod is on, then sends the key sequence from
    ''' StringTable.GetString52.
    ''' </summary>
    Private Sub cmenu_Closed(sender As Object, e As ToolStripDropDownClosedEventArgs)
        RemoveHandler cmenu.Closed, AddressOf cmenu_Closed
        If CopyWithCustomMethod Then
            mCopyCustomClipboard_SetData()
        End If
        SendKeys.SendWait(StringTable.GetString52())
    End Sub

    ''' <summary>
    ''' Dispatches the menu items to the same routines the keys use; Delete builds a synthetic
    ''' KeyEventArgs for mDataGridView_KeyUp.
    ''' </summary>
    Private Sub cmenu_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs)
        clickedItem = e.ClickedItem
        If clickedItem Is mnuShowHideColumns Then
            ShowHideColumns()
        ElseIf clickedItem Is mnuCopy Then
            ' Copy once the menu has closed, so the grid has the focus again
            If cmenu.Visible Then
                AddHandler cmenu.Closed, AddressOf cmenu_Closed
                Return
            End If
            cmenu_Closed(Nothing, Nothing)
        ElseIf clickedItem Is mnuFillDown Then
            CtrlD()
        ElseIf clickedItem Is mnuPaste Then
            CtrlV()
        ElseIf clickedItem Is mnuDelete Then
            Dim ev As New KeyEventArgs(Keys.Delete)
            mDataGridView_KeyUp(sender, ev)
        ElseIf clickedItem Is mnuUndo Then
            Undo()
        ElseIf clickedItem Is mnuRedo Then
            Redo()
        ElseIf clickedItem Is mnuFillRight Then
            CtrlR()
        ElseIf clickedItem Is mnuFillLeft Then
            CtrlL()
        End If
    End Sub

    ''' <summary>
    ''' Maps each grid column to its header text, then lets ValidateShowHideColumns handlers prune
    ''' or relabel entries before the caller uses them.
    ''' </summary>
    Private Sub GetColumnDictionary(ByRef dict As Dictionary(Of DataGridViewColumn, String))
        dict = New Dictionary(Of DataGridViewColumn, String)
        For Each col As DataGridViewColumn In DataGridView.Columns
            dict.Add(col, col.HeaderText)
        Next
        RaiseEvent ValidateShowHideColumns(dict)
    End Sub

    ''' <summary>
    ''' Offers the dictionary's texts in a checkbox list, with the visible columns preselected. On
    ''' OK a column becomes visible when its text is among the selected items; because matching is
    ''' by text, columns sharing a header text switch together, and Option Compare Text makes the
    ''' match ignore case. Columns that a handler removed from the dictionary keep their visibility.
    ''' </summary>
    Private Sub ShowHideColumns()
        Dim dict As Dictionary(Of DataGridViewColumn, String) = Nothing
        GetColumnDictionary(dict)

        Dim dialog As New SelectObjectsDialog
        dialog.PopulateItems(dict.Values, Nothing, Nothing, 0.9)

        Dim selection As New Microsoft.VisualBasic.Collection
        For Each col As DataGridViewColumn In dict.Keys
            If col.Visible Then
                selection.Add(dict(col))
            End If
        Next
        dialog.MultiSelect = True
        dialog.MyListView.CheckBoxes = True
        dialog.SelectItems = selection
        dialog.Title = StringTable.GetString53()

        If dialog.ShowDialog = DialogResult.OK Then
            selection = dialog.SelectItems
            For Each col As DataGridViewColumn In dict.Keys
                Dim header As String = dict(col)
                col.Visible = False
                For Each item As Object In selection
                    If TryCast(item, String) = header Then
                        col.Visible = True
                        Exit For
                    End If
                Next
            Next
            RaiseEvent Modified(Nothing, Nothing)
            RaiseEvent Filtered(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Assigns the key combinations that mDataGridView_KeyUp also handles, so the menu can take
    ''' over that handling.
    ''' </summary>
    Private Sub SetShortcutKeys()
        mnuCopy.ShortcutKeys = Keys.C Or Keys.Control
        mnuUndo.ShortcutKeys = Keys.Z Or Keys.Control
        mnuRedo.ShortcutKeys = Keys.Y Or Keys.Control
        mnuDelete.ShortcutKeys = Keys.Delete
        mnuCopy.ShowShortcutKeys = True
        mnuUndo.ShowShortcutKeys = True
        mnuRedo.ShowShortcutKeys = True
        mnuFillDown.ShortcutKeys = Keys.D Or Keys.Control
        mnuFillRight.ShortcutKeys = Keys.R Or Keys.Control
        mnuFillLeft.ShortcutKeys = Keys.L Or Keys.Control
        mnuPaste.ShortcutKeys = Keys.V Or Keys.Control
        mnuFillDown.ShowShortcutKeys = True
        mnuPaste.ShowShortcutKeys = True
        mnuFillRight.ShowShortcutKeys = True
        mnuFillLeft.ShowShortcutKeys = True
        cmenu.Width += 8
    End Sub

    ''' <summary>
    ''' Counterpart of mDataGridView_CellBeginEdit: it re-enables the menu and restores the form's
    ''' CancelButton saved there.
    ''' </summary>
    Private Sub mDataGridView_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs)
        If cmenu IsNot Nothing Then
            cmenu.Enabled = True
        End If
        DataGridView.FindForm.CancelButton = savedCancelButton
    End Sub

    ''' <summary>
    ''' Skipped when an earlier handler cancelled the edit, because then no CellEndEdit follows to
    ''' reverse these changes.
    ''' </summary>
    Private Sub mDataGridView_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs)
        If e.Cancel Then Return
        If cmenu IsNot Nothing Then
            ' Disabling the menu also disables its items, so their shortcut keys do not act on the
            ' grid while the editing control has the keyboard.
            cmenu.Enabled = False
        End If
        ' Let Escape reach the cell editor instead of the form's cancel button
        savedCancelButton = mDataGridView.FindForm.CancelButton
        DataGridView.FindForm.CancelButton = Nothing
        ' Starting an edit discards the custom clipboard, as a recorded change would.
        mCopyCustomClipboard = Nothing
        mCopyCustomClipboard_Highlight(False)
    End Sub
#End Region


End Class
End Namespace
