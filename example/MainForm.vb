''' <summary>
''' The example host: one form that joins every part of the library as a host program does. The
''' licence password is the first command-line argument.
''' </summary>
Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' The controls are created with the form's fields, before the constructor body runs, so the
    ''' constructor can wire them up; each one gets a fixed Name.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.Name = "grid", .Dock = DockStyle.Fill}
    Private ReadOnly files As New ListView With {.Name = "files", .Dock = DockStyle.Fill, .View = View.Details}
    Private ReadOnly rtx As New RichTextBox With {.Name = "rtx", .Dock = DockStyle.Fill}
    Private ReadOnly txFileName As New TextBox With {.Name = "txFileName", .Width = 250}
    Private ReadOnly lblStatus As New Label With {.Name = "lblStatus", .AutoSize = True}
    Private ReadOnly lblResult As New Label With {.Name = "lblResult", .AutoSize = True}
    Private ReadOnly lblLicence As New Label With {.Name = "lblLicence", .AutoSize = True, .Text = "Activated."}
    ''' <summary>
    ''' The constructor assigns these four library parts. The file list and the spreadsheet stay
    ''' Nothing when their licensed constructors throw, and the Catch then disables btnExport so
    ''' that its handler is never reached.
    ''' </summary>
    Private spreadsheet As datagridSpreadsheet
    Private fileList As AutoFileListView
    Private fields As FieldTextBox
    Private fileButtons As OpenNewSaveSaveAs
    Private recentFilters As String = ""
    ''' <summary>
    ''' Holds the text that Keep state takes from SaveToText until Restore state hands it back to
    ''' LoadFromText; each Keep replaces the previous text.
    ''' </summary>
    Private savedState As String = ""

    Public Sub New(ByVal password As String)
        Text = "Toolbox example"
        Size = New Size(1100, 750)

        ' The grid, with some rows made here.
        grid.Columns.Add("Item", "Item")
        grid.Columns.Add("Size", "Size")
        grid.Columns.Add("Colour", "Colour")
        Dim colours() As String = {"red", "green", "blue"}
        For i As Integer = 1 To 12
            ' Size is (i*7) Mod 20, since * binds tighter than Mod, and the colour cycles with i
            ' Mod 3: i = 3 gives Size 1 and red, i = 4 gives 8 and green, and i = 12 gives 4 and
            ' red.
            grid.Rows.Add("Item " & i, (i * 7 Mod 20).ToString(), colours(i Mod 3))
        Next
        ' The lambda reads the spreadsheet field when the button is clicked, not now, so it
        ' reaches the object made later in the Try.
        Dim btnExport As Button = MakeButton("Export CSV...", Sub() spreadsheet.Export2CSV(withHeaders:=True))

        ' The file list, with its buttons and a context menu run by Tag.
        files.Columns.Add("File", 150)
        ' An empty, narrow middle column; the file list puts the folder in the third column,
        ' SubItems(2), as its tests check.
        files.Columns.Add("", 20)
        files.Columns.Add("Folder", 250)
        Dim filesMenu As New ContextMenuStrip
        ' Each item's Tag is the word the file list runs it by; the file list's tests show that
        ' the word matches whatever its case.
        For Each word As String In {"Add", "AddFolder", "Remove", "Reload", "Open", "Clear"}
            filesMenu.Items.Add(New ToolStripMenuItem(word) With {.Tag = word})
        Next
        ' These buttons get no handler here: AutoFileListView receives them below and wires their
        ' clicks itself.
        Dim btnAdd As Button = MakeButton("Add")
        Dim btnAddFolder As Button = MakeButton("Add folder")
        Dim btnRemove As Button = MakeButton("Remove")
        Dim btnReload As Button = MakeButton("Reload")
        ' SelectedFile returns an empty string when nothing is selected, so the guard keeps
        ' OpenFile from being asked for an empty path.
        Dim btnOpen As Button = MakeButton("Open", Sub() If fileList.SelectedFile() <> "" Then fileButtons.OpenFile(fileList.SelectedFile()))
        Dim btnClear As Button = MakeButton("Clear")

        ' The text box with fields and a saved text, and the file buttons that read and write it.
        fields = New FieldTextBox(rtx, New ContextMenuStrip, New List(Of String) From {"Name", "Date*", "Customer?"},
                                  New List(Of String) From {"Dear [Name], your order of [Date1] is on its way."})
        Dim btnOpenFile As Button = MakeButton("Open...")
        Dim btnNewFile As Button = MakeButton("New")
        Dim btnSave As Button = MakeButton("Save")
        Dim btnSaveAs As Button = MakeButton("Save as...")
        txFileName.ContextMenuStrip = New ContextMenuStrip
        fileButtons = New OpenNewSaveSaveAs(btnOpenFile, btnNewFile, btnSave, btnSaveAs, txFileName, txFileName.ContextMenuStrip)
        fileButtons.FileDFilter = "Text files (*.txt)|*.txt|All files (*.*)|*.*"
        AddHandler fileButtons.Open, Sub(path) rtx.Text = IO.File.ReadAllText(path)
        AddHandler fileButtons.[New], Sub(path)
                                        ' Clearing raises TextChanged, which sets Changed, so
                                        ' Changed is reset after it and a new, empty document
                                        ' starts unchanged.
                                        rtx.Clear()
                                        fileButtons.Changed = False
                                    End Sub
        AddHandler fileButtons.Save, Sub(path) IO.File.WriteAllText(path, rtx.Text)
        AddHandler rtx.TextChanged, Sub() fileButtons.Changed = True
        ' The first text is set once the box has its window, so that its fields show highlighted.
        AddHandler Shown, Sub()
                              ' Same order as for New: setting the text marks it changed through
                              ' TextChanged, and the next line clears the mark.
                              rtx.Text = "Dear [Name], see [Other] and [Date2]."
                              fileButtons.Changed = False
                          End Sub

        ' Controls added without a cell fill the 2 by 2 table row by row: the grid and the file
        ' list on top, the text box and the last part below, split 50/50 across and 60/40 down.
        Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 2}
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 60))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 40))
        layout.Controls.Add(Part(grid, lblStatus, btnExport))
        layout.Controls.Add(Part(files, btnAdd, btnAddFolder, btnRemove, btnReload, btnOpen, btnClear))
        layout.Controls.Add(Part(rtx, btnOpenFile, btnNewFile, btnSave, btnSaveAs, txFileName))
        layout.Controls.Add(Part(New Label With {.Text = "A natural sort, form states and the licence:", .Dock = DockStyle.Top},
            MakeButton("Filter dialog...", Sub() lblResult.Text = Commons2.ShowFilterDialog("",
                New List(Of String) From {"AZ10", "AZ2", "10.txt", "2.txt"}, recentFilters)),
            lblResult,
            MakeButton("Keep state", Sub() savedState = Commons2.SaveToText(Me)),
            MakeButton("Restore state", Sub() Commons2.LoadFromText(Me, savedState)),
            lblLicence))
        Controls.Add(layout)

        ' The licensed parts refuse while the library is locked; the rest keeps working.
        Commons2.Activate(password)
        Try
            ' All six buttons and the tagged menu go to the file list, which then runs both the
            ' clicks and the menu items.
            fileList = New AutoFileListView(files, filesMenu, btnAdd, btnRemove, btnReload, btnOpen, btnClear, btnAddFolder)
            ' Extensions are separated by ';'; the file list's tests show that spaces around them
            ' are dropped.
            fileList.fileExtensionFilter = "txt;csv"
            spreadsheet = New datagridSpreadsheet(grid)
            ' After each filtering, the status label is rebuilt from FilterStatus's text.
            AddHandler spreadsheet.Filtered, Sub()
                                                 Dim visible, hidden As Integer
                                                 lblStatus.Text = spreadsheet.FilterStatus(visible, hidden)
                                             End Sub
            spreadsheet.SetFilter(True)
            spreadsheet.ZebraThis()
            spreadsheet.EnableRowNumbers()
            spreadsheet.AddContextMenu(True)
        Catch
            lblLicence.Text = "The library is not activated: the file list, the grid's add-on and the form states are locked."
            btnExport.Enabled = False
        End Try
    End Sub

    Private Shared Function MakeButton(ByVal text As String, Optional ByVal click As Action = Nothing) As Button
        ' The Name is "btn" plus the text without spaces or dots: "Export CSV..." gives
        ' btnExportCSV and "Add folder" gives btnAddfolder.
        Dim b As New Button With {.Text = text, .Name = "btn" & text.Replace(" ", "").Replace(".", ""), .AutoSize = True}
        ' The wrapping lambda drops the Click event's sender and arguments; with no action given,
        ' the button stays unwired so that a library part can hook it up.
        If click IsNot Nothing Then AddHandler b.Click, Sub() click()
        Return b
    End Function

    ''' <summary>
    ''' One part of the window: the main control above a row of the others.
    ''' </summary>
    Private Shared Function Part(ByVal main As Control, ParamArray below() As Control) As Control
        Dim row As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
        row.Controls.AddRange(below)
        Dim p As New Panel With {.Dock = DockStyle.Fill}
        ' main is added first, so it sits at the front of the z-order; docking lays out the
        ' back-most control first, so the bottom row takes its height and main fills what is left.
        p.Controls.AddRange(New Control() {main, row})
        Return p
    End Function

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment on its UI thread for its dialogs and the
    ''' clipboard.
    ''' </summary>
    <STAThread>
    Public Shared Sub Main(ByVal args() As String)
        Application.Run(New MainForm(If(args.Length > 0, args(0), "")))
    End Sub
End Class
