''' <summary>
''' Tests FieldTextBox, which highlights bracketed fields in a RichTextBox and adds a context menu
''' for copying, pasting, inserting fields and keeping saved texts. The box shares the wildcards and
''' saved lists with the test, so assertions read those lists directly to see what the box added or
''' removed. Each test gets fresh fields, so the lists always start as {"Name", "Date*"} and {"saved
''' one"}. Menu items are reached by showing the menu over the text box and finding them by name.
''' Dispose frees the hosting form, and the controls on it go with it.
''' </summary>
Public Class FieldTextBoxTests
    Implements IDisposable

    Private ReadOnly rtx As New RichTextBox With {.Size = New Size(400, 200)}
    Private ReadOnly menu As New ContextMenuStrip
    Private ReadOnly form As Form = Host(rtx)
    Private ReadOnly wildcards As New List(Of String) From {"Name", "Date*"}
    Private ReadOnly saved As New List(Of String) From {"saved one"}
    ''' <summary>
    ''' The box gets the very list instances held above, so it must be built after them, and the
    ''' form must already host rtx.
    ''' </summary>
    Private ReadOnly box As New FieldTextBox(rtx, menu, wildcards, saved)

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub

    Private Function Highlighted(ByVal start As Integer) As Boolean
        rtx.Select(start, 1)
        ' Compares ARGB values because Color equality also looks at whether a colour is named, not
        ' only at its channels.
        Return rtx.SelectionFont.Bold AndAlso rtx.SelectionColor.ToArgb() = Color.ForestGreen.ToArgb()
    End Function

    ''' <summary>
    ''' The text without line breaks: Mono's RichTextBox adds one at the end each time its Rtf is
    ''' set back, as the highlighting does.
    ''' </summary>
    Private Function Shown() As String
        Return rtx.Text.Replace(vbLf, "")
    End Function

    Private Function Item(ByVal name As String) As ToolStripMenuItem
        menu.Show(rtx, New Point(5, 5))
        ' Single fails the test if the name is missing or found more than once anywhere in the
        ' menu tree.
        Return CType(menu.Items.Find(name, True).Single(), ToolStripMenuItem)
    End Function

    <Fact>
    Public Sub FieldsThatMatchAWildcardAreBoldAndGreen()
        rtx.Text = "Hi [Name], [Other] [date1]"
        ' SplitText cuts the text into plain runs and bracketed fields in order; Take(6) ignores
        ' anything that follows.
        Assert.Equal({"Hi ", "[Name]", ", ", "[Other]", " ", "[date1]"}, box.SplitText().Take(6))
        ' Offsets in "Hi [Name], [Other] [date1]": 3 is the "[" of [Name], 8 its "]", 20 the "d"
        ' of [date1] (matched by Date* in any case), 11 the "[" of [Other] (no wildcard yet), and
        ' 0 is plain text.
        Assert.True(Highlighted(3))
        Assert.True(Highlighted(8))
        Assert.True(Highlighted(20))
        Assert.False(Highlighted(0))
        Assert.False(Highlighted(11))
        ' The two calls differ only in case, so just one entry is added and the count goes from 2
        ' to 3.
        box.AddFieldWildcardIfNotExist("other")
        box.AddFieldWildcardIfNotExist("OTHER")
        Assert.Equal(3, wildcards.Count)
        ' Adding a wildcard does not rehighlight by itself; UpdateTextChanged does, and [Other]
        ' then turns green.
        box.UpdateTextChanged()
        Assert.True(Highlighted(11))
        ' Without a closing bracket, the text is not a field.
        Assert.False(box.checkTextIsField("[Name"))
    End Sub

    <Fact>
    Public Sub TheMenuCopiesPastesAndSelectsAll()
        rtx.Text = "abc"
        ClickItem(Item("mnuMarkAll"))
        Assert.Equal("abc", rtx.SelectedText.Replace(vbLf, ""))
        ClickItem(Item("mnuCopyText"))
        ' Collapsing the selection to the start makes the paste insert before the text instead of
        ' replacing it.
        rtx.Select(0, 0)
        ClickItem(Item("mnuPasteText"))
        Assert.Equal("abcabc", Shown())
    End Sub

    <Fact>
    Public Sub TheFieldsSubmenuInsertsAField()
        rtx.Text = "ab"
        rtx.Select(1, 0)
        Dim fields As ToolStripMenuItem = Item("mnuFields")
        ClickItem(fields)
        ' The first submenu entry is the first wildcard, inserted at the caret (1) as "[Name]",
        ' and the caret ends after it at 1 + 6 = 7.
        ClickItem(fields.DropDownItems(0))
        Assert.Equal("a[Name]b", Shown())
        Assert.Equal(7, rtx.SelectionStart)
    End Sub

    <Fact>
    Public Sub SavedTextsAreChosenAddedAndDeleted()
        ' The second call differs only in case, so it adds nothing.
        box.AddSaveText("new text")
        box.AddSaveText("NEW TEXT")
        Assert.Equal({"saved one", "new text"}, saved)
        ' Saved-text items are numbered from 1, so item 2 is "new text".
        ClickItem(Item("mnuSavedText2"))
        Assert.Equal("new text", Shown())
        For Each name As String In {"mnuSavedText1", "mnuSavedText2"}
            Dim chosen As ToolStripMenuItem = Item(name)
            ' Moving the mouse over the item makes it the menu's current item, so the Delete that
            ' follows removes that saved text.
            Fire(menu, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, chosen.Bounds.X + 5, chosen.Bounds.Y + 5, 0))
            Fire(menu, "OnKeyDown", New KeyEventArgs(Keys.Delete))
        Next
        Assert.Empty(saved)
        ' The saved texts' separator goes with the last one.
        Assert.Equal(5, menu.Items.Count)
    End Sub
End Class
