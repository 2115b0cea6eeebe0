''' <summary>
''' Checks AutoFileListView against a fresh temporary folder holding a.txt, b.csv, c.doc and
''' sub/d.txt, which the constructor fills and Dispose deletes together with the host form. Because
''' Visual Basic runs field initialisers after the base constructor, Unlocked has set
''' Commons2.Unlocked before the list field is built. The tests drive the list by code, by its
''' buttons, by its tagged context menu and through its dialogs, which Driver.Answer answers in
''' order. Every FileChanged is recorded as one line of relative names and flags, so one assertion
''' per test checks the whole sequence of events and its order.
''' </summary>
Public Class AutoFileListViewTests
    Inherits Unlocked
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own random folder and a
    ''' fresh list.
    ''' </summary>
    Private ReadOnly top As String = NewFolder()
    Private ReadOnly lv As New ListView
    Private ReadOnly menu As New ContextMenuStrip
    Private ReadOnly btnAdd As New Button
    Private ReadOnly btnRemove As New Button
    Private ReadOnly btnReload As New Button
    Private ReadOnly btnOpen As New Button
    Private ReadOnly btnClear As New Button
    Private ReadOnly btnAddFolder As New Button
    ''' <summary>
    ''' Host shows the form before the list is built; as an already open form, it is in
    ''' Driver.Answer's starting set, so it is never answered or closed there.
    ''' </summary>
    Private ReadOnly form As Form = Host(lv, btnAdd, btnRemove, btnReload, btnOpen, btnClear, btnAddFolder)
    Private ReadOnly list As New AutoFileListView(lv, menu, btnAdd, btnRemove, btnReload, btnOpen, btnClear, btnAddFolder)
    ' Each FileChanged as "paths|removed,reload,clear", the paths' names joined by ';'.
    Private ReadOnly changes As New List(Of String)

    Public Sub New()
        For Each name As String In {"a.txt", "b.csv", "c.doc", "sub/d.txt"}
            ' Creates sub for sub/d.txt; for the other names this is the top folder, which already
            ' exists.
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FileIn(name)))
            IO.File.WriteAllText(FileIn(name), name)
        Next
        list.fileExtensionFilter = "txt;csv"
        ' This field is Shared, so it holds for every list. The folder dialog opens there and the
        ' tests accept it with OK, which makes top the folder that is added.
        AutoFileListView.cfolderPath = top
        AddHandler list.FileChanged,
            Sub(paths, removed, reload, clear)
                ' Substring drops top and the separator after it, so top/sub/d.txt is recorded as
                ' sub/d.txt; a path list of Nothing is written as "Nothing".
                changes.Add(If(paths Is Nothing, "Nothing", String.Join(";", paths.Select(Function(p) p.Substring(top.Length + 1)))) &
                            "|" & removed & "," & reload & "," & clear)
            End Sub
    End Sub

    Private Function FileIn(ByVal name As String) As String
        Return IO.Path.Combine(top, name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        IO.Directory.Delete(top, True)
    End Sub

    <Fact>
    Public Sub AddsAFolderWithOrWithoutItsSubfolders()
        Dim progress As Integer = 0
        Dim done As Integer = 0
        ' Progressing is raised once per folder scanned and ProgressingDone once per finished
        ' scan: No scans top (1), Yes scans top and sub (2) and Cancel scans nothing, which gives
        ' 3 and 2.
        AddHandler list.Progressing, Sub() progress += 1
        AddHandler list.ProgressingDone, Sub() done += 1
        ' The space after the ';' is dropped, so this acts like the constructor's "txt;csv".
        list.fileExtensionFilter = "txt; csv"
        Driver.Answer(Sub() btnAddFolder.PerformClick(), Sub(d) Click(d, "OK"), Sub(box) Click(box, "No"))
        ' c.doc is outside the filter, and answering No leaves sub/d.txt out.
        Assert.Equal({"a.txt", "b.csv"}, list.AllFiles(True))
        Assert.Equal(top, lv.Items(0).SubItems(2).Text)
        Driver.Answer(Sub() btnAddFolder.PerformClick(), Sub(d) Click(d, "OK"), Sub(box) Click(box, "Yes"))
        Driver.Answer(Sub() btnAddFolder.PerformClick(), Sub(d) Click(d, "OK"), Sub(box) Click(box, "Cancel"))
        ' The Yes pass reports only sub/d.txt, since a.txt and b.csv are already listed; Cancel
        ' raises no FileChanged at all.
        Assert.Equal({"a.txt;b.csv|False,False,False", "sub/d.txt|False,False,False"}, changes)
        Assert.Equal(3, progress)
        Assert.Equal(2, done)
    End Sub

    <Fact>
    Public Sub AFolderThatCannotBeReadIsReportedOnceTheScanEnds()
        Dim progress As Integer = 0
        ' The subfolder vanishes as the scan reaches it, so reading it fails.
        AddHandler list.Progressing, Sub()
                                         progress += 1
                                         ' The second Progressing comes as the scan reaches sub,
                                         ' so deleting it here makes that folder unreadable.
                                         If progress = 2 Then IO.Directory.Delete(FileIn("sub"), True)
                                     End Sub
        Dim message As String = Nothing
        ' The replies go in order: to the folder dialog, to the subfolder question, then to the
        ' one message box shown after the scan ends.
        Driver.Answer(Sub() btnAddFolder.PerformClick(), Sub(d) Click(d, "OK"), Sub(box) Click(box, "Yes"),
                      Sub(box)
                          message = MessageText(box)
                          Click(box, "OK")
                      End Sub)
        Assert.StartsWith("This folder can't be read:" & Environment.NewLine & FileIn("sub"), message)
        ' The top folder's files are still added; the failed subfolder adds nothing.
        Assert.Equal({"a.txt;b.csv|False,False,False"}, changes)
    End Sub

    <Fact>
    Public Sub AddsFilesThroughTheDialogByExtension()
        Dim types As String = Nothing
        ' A file with no extension: the filtered dialog leaves it out and the unfiltered one takes
        ' it.
        IO.File.WriteAllText(FileIn("e"), "")
        list.fileExtensionFilter = "txt; csv"
        Driver.Answer(Sub() btnAdd.PerformClick(),
                      Sub(d)
                          ' The drop-down list holds the file types, while ChooseFile types into
                          ' the editable file name box.
                          types = d.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDownList).Text
                          ChooseFile(d, """a.txt"" ""b.csv"" ""c.doc"" ""e""")
                      End Sub)
        Assert.Equal("Files (txt, csv)", types)
        ' With no filter, the dialog offers every file and each is taken.
        list.fileExtensionFilter = ""
        Driver.Answer(Sub() btnAdd.PerformClick(), Sub(d) ChooseFile(d, """c.doc"" ""e"""))
        Assert.Equal({"a.txt;b.csv|False,False,False", "c.doc;e|False,False,False"}, changes)
    End Sub

    <Fact>
    Public Sub AddsRemovesReloadsAndClearsByCodeAndButtons()
        ' Trace of the changes: three files are added; adding a.txt again gives an empty report;
        ' c.doc is removed; of x and b.csv only b.csv, which was listed, is reported; then b.csv
        ' is added back as item 1.
        list.Add(New List(Of String) From {FileIn("a.txt"), FileIn("b.csv"), FileIn("c.doc")})
        list.Add(FileIn("a.txt"))
        list.Remove(FileIn("c.doc"))
        list.Remove(New List(Of String) From {FileIn("x"), FileIn("b.csv")})
        list.Add(FileIn("b.csv"))
        ' The lookup ignores case: B.CSV finds the b.csv item.
        Assert.Same(lv.Items(1), list.ListViewItem(FileIn("B.CSV")))
        Assert.Equal(FileIn("b.csv"), list.GetFile(1))
        Assert.Equal("", list.SelectedFile())
        ' A reload with nothing selected raises no FileChanged; the second reload, after b.csv is
        ' selected, reports it with the reload flag.
        btnReload.PerformClick()
        lv.Items(1).Selected = True
        Assert.Equal("b.csv", list.SelectedFile(True))
        btnReload.PerformClick()
        btnRemove.PerformClick()
        Dim filesWhileClearing As Integer = -1
        ' This handler is added after the recording one and sees one file, a.txt, so the clear
        ' event is raised before the list is emptied.
        AddHandler list.FileChanged, Sub() filesWhileClearing = list.AllFiles().Count
        btnClear.PerformClick()
        Assert.Equal(1, filesWhileClearing)
        Assert.Empty(list.AllFiles())
        Assert.Equal({"a.txt;b.csv;c.doc|False,False,False", "|False,False,False", "c.doc|True,False,False",
                      "b.csv|True,False,False", "b.csv|False,False,False", "b.csv|False,True,False",
                      "b.csv|True,False,False", "Nothing|False,False,True"}, changes)
    End Sub

    <Fact>
    Public Sub TheContextMenuRunsItsItemsByTag()
        Dim opened As Integer = 0
        AddHandler btnOpen.Click, Sub() opened += 1
        ' The tags are in mixed case and run in this order with a.txt selected: reload a.txt,
        ' click the Open button, remove a.txt, clear the list.
        For Each word As String In {"Reload", "open", "REMOVE", "clear"}
            menu.Items.Add(New ToolStripMenuItem(word) With {.Tag = word})
        Next
        list.Add(New List(Of String) From {FileIn("a.txt"), FileIn("b.csv"), FileIn("c.doc")})
        lv.Items(0).Selected = True
        For Each item As ToolStripItem In menu.Items.Cast(Of ToolStripItem).ToList()
            ' The menu is shown again before each click, since a click closes it.
            menu.Show(lv, New Point(5, 5))
            ClickItem(item)
            If item.Text = "REMOVE" Then Assert.Equal({"b.csv", "c.doc"}, list.AllFiles(True))
        Next
        Assert.Equal(1, opened)
        ' Without an Open button, the Open item does nothing.
        Dim bare As New ContextMenuStrip
        bare.Items.Add(New ToolStripMenuItem("open") With {.Tag = "open"})
        ' This list gets only a view and a menu, so its open item has no button to click, and it
        ' leaves the first list untouched.
        Dim other As New AutoFileListView(New ListView, bare)
        bare.Show(lv, New Point(5, 5))
        ClickItem(bare.Items(0))
        Assert.Empty(list.AllFiles())
        Assert.Equal({"a.txt;b.csv;c.doc|False,False,False", "a.txt|False,True,False", "a.txt|True,False,False",
                      "Nothing|False,False,True"}, changes)
    End Sub
End Class
