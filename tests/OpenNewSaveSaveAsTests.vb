''' <summary>
''' Drives the OpenNewSaveSaveAs wiring through real buttons, a text box and a context menu hosted
''' on a form, with InitialDirectory set to a fresh folder that Dispose deletes. The constructor
''' subscribes to the Open, New and Save events, and each handler records its verb and path in
''' events, then throws an IOException while failing is set. Tests check that recorded sequence,
''' txFileName.Text as the current file name, and Changed, which makes the wiring ask before
''' dropping edits.
''' </summary>
Public Class OpenNewSaveSaveAsTests
    Implements IDisposable

    Private ReadOnly folder As String = NewFolder()
    Private ReadOnly cmdOpen As New Button With {.Text = "Open"}
    Private ReadOnly cmdNew As New Button With {.Text = "New"}
    Private ReadOnly cmdSave As New Button With {.Text = "Save"}
    Private ReadOnly cmdSaveAs As New Button With {.Text = "Save as"}
    Private ReadOnly txFileName As New TextBox
    Private ReadOnly menu As New ContextMenuStrip
    Private ReadOnly form As Form = Host(cmdOpen, cmdNew, cmdSave, cmdSaveAs, txFileName)
    Private ReadOnly wiring As New OpenNewSaveSaveAs(cmdOpen, cmdNew, cmdSave, cmdSaveAs, txFileName, menu)
    Private ReadOnly events As New List(Of String)
    Private failing As Boolean

    Public Sub New()
        wiring.InitialDirectory = folder
        AddHandler wiring.Open, Sub(path) Record("open " & path)
        AddHandler wiring.[New], Sub(path) Record("new " & path)
        AddHandler wiring.Save, Sub(path) Record("save " & path)
    End Sub

    Private Sub Record(ByVal e As String)
        events.Add(e)
        ' Throwing only after the event is recorded lets tests see that a handler ran even though
        ' it failed.
        If failing Then Throw New IO.IOException("disk")
    End Sub

    Private Function FileIn(ByVal name As String) As String
        Return IO.Path.Combine(folder, name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        IO.Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub ButtonsAndMenuRaiseTheEventsWithThePath()
        IO.File.WriteAllText(FileIn("a.txt"), "")
        Driver.Answer(Sub() cmdOpen.PerformClick(), Sub(d) ChooseFile(d, FileIn("a.txt")))
        cmdSave.PerformClick()
        Driver.Answer(Sub() cmdSaveAs.PerformClick(), Sub(d) ChooseFile(d, FileIn("b.txt")))
        Assert.Equal(FileIn("b.txt"), txFileName.Text)
        menu.Items(1).PerformClick()
        ' New reports an empty path, and the menu's second item is New, matching the shortcut
        ' order asserted below.
        Assert.Equal({"open " & FileIn("a.txt"), "save " & FileIn("a.txt"), "save " & FileIn("b.txt"), "new "}, events)
        Assert.Equal("", txFileName.Text)
        Assert.Equal(New Keys() {Keys.Control Or Keys.O, Keys.Control Or Keys.N, Keys.Control Or Keys.S, Keys.Control Or Keys.Shift Or Keys.S},
                     menu.Items.Cast(Of ToolStripMenuItem).Select(Function(i) i.ShortcutKeys).ToArray())
    End Sub

    <Fact>
    Public Sub UnsavedChangesAskFirst()
        txFileName.Text = FileIn("old.txt")
        wiring.Changed = True
        ' Cancel on the unsaved-changes question leaves everything as it was, so no event is
        ' raised.
        Driver.Answer(Sub() wiring.OpenFile(FileIn("a.txt")), Sub(box) Click(box, "Cancel"))
        Assert.Empty(events)
        Driver.Answer(Sub() wiring.OpenFile(FileIn("a.txt")), Sub(box) Click(box, "No"))
        Assert.Equal({"open " & FileIn("a.txt")}, events)
        Assert.False(wiring.Changed)
        wiring.Changed = True
        ' Yes first saves to the current file, which the open above set to a.txt, and then raises
        ' New.
        Driver.Answer(Sub() cmdNew.PerformClick(), Sub(box) Click(box, "Yes"))
        Assert.Equal({"open " & FileIn("a.txt"), "save " & FileIn("a.txt"), "new "}, events)
        ' With no file name yet, Yes saves through Save as.
        wiring.Changed = True
        Driver.Answer(Sub() wiring.OpenFile(FileIn("c.txt")), Sub(box) Click(box, "Yes"), Sub(d) ChooseFile(d, FileIn("d.txt")))
        ' The first three events come from earlier steps, and here the save to d.txt comes before
        ' the open of c.txt.
        Assert.Equal({"save " & FileIn("d.txt"), "open " & FileIn("c.txt")}, events.Skip(3))
    End Sub

    <Fact>
    Public Sub AHandlerThatThrowsGivesAMessage()
        failing = True
        Dim texts As New List(Of String)
        Dim read As Action(Of Form) = Sub(box)
                                          texts.Add(MessageText(box))
                                          Click(box, "OK")
                                      End Sub
        ' Open's handler fails, so the answer reads the error box text before clicking OK.
        Driver.Answer(Sub() wiring.OpenFile(FileIn("a.txt")), read)
        ' The file that failed to open does not become the current one.
        Assert.Equal("", txFileName.Text)
        txFileName.Text = FileIn("a.txt")
        wiring.Changed = True
        Driver.Answer(Sub() cmdSave.PerformClick(), read)
        Driver.Answer(Sub() cmdSaveAs.PerformClick(), Sub(d) ChooseFile(d, FileIn("e.txt")), read)
        Assert.StartsWith("This file can't be opened: " & FileIn("a.txt"), texts(0))
        Assert.StartsWith("This file can't be saved: " & FileIn("a.txt"), texts(1))
        Assert.EndsWith("Error: disk", texts(2))
        ' Nothing was saved: the changes and the current file stay.
        Assert.True(wiring.Changed)
        ' Save as to e.txt failed, so the current file stays a.txt rather than becoming the chosen
        ' name.
        Assert.Equal(FileIn("a.txt"), txFileName.Text)
        ' A failed Save as for a file with no name yet stops the open.
        txFileName.Text = ""
        Driver.Answer(Sub() wiring.OpenFile(FileIn("c.txt")), Sub(box) Click(box, "Yes"), Sub(d) ChooseFile(d, FileIn("f.txt")), read)
        ' The Save event for f.txt was raised, but because it failed, no open event for c.txt
        ' follows.
        Assert.Equal("save " & FileIn("f.txt"), events.Last())
        Assert.Equal("", txFileName.Text)
    End Sub
End Class
