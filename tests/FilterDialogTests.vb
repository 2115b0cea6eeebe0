''' <summary>
''' Tests the filter dialog, both through Commons2.ShowFilterDialog and directly through
''' Filtering.FilterDialog. Driver.Answer makes the showing call and runs the reply against the
''' modal form while it is open. ShowAndAnswer always offers the values {"b10", "b2", "a"}, and it
''' passes the recent conditions as one newline-joined string that comes back updated. The tests
''' check the list layout, how selections fill the text, which result each button or key gives, and
''' when the recent conditions change.
''' </summary>
Public Class FilterDialogTests
    ''' <summary>
    ''' Separates the recent conditions in the string the dialog reads and writes back.
    ''' </summary>
    Private Shared ReadOnly NL As String = Environment.NewLine

    ''' <summary>
    ''' Shows the dialog through Commons2 and answers it with reply; returns what came back.
    ''' </summary>
    Private Shared Function ShowAndAnswer(ByRef recent As String, ByVal reply As Action(Of Form)) As String
        Dim values As New List(Of String) From {"b10", "b2", "a"}
        Dim result As String = Nothing
        ' A ByRef parameter cannot be used inside a lambda, so it goes through the local r and is
        ' copied back once the dialog has closed.
        Dim r As String = recent
        Driver.Answer(Sub() result = Commons2.ShowFilterDialog("", values, r, "Pick"), reply)
        recent = r
        Return result
    End Function

    <Fact>
    Public Sub OkReturnsTheTypedTextAndMakesItTheFirstRecentCondition()
        Dim recent As String = "old1" & NL & "old2"
        Dim listed As String() = Nothing
        Dim result As String = ShowAndAnswer(recent,
            Sub(f)
                Assert.Equal("Pick", f.Text)
                listed = Find(Of ListBox)(f, "lstItems").Items.Cast(Of String).ToArray()
                Find(Of TextBox)(f, "txFilter").Text = "new*"
                Find(Of Button)(f, "cmdOK").PerformClick()
            End Sub)
        ' The list holds "(All)", then the recent conditions, then the marker line, then the
        ' values sorted naturally, so "b2" comes before "b10".
        Assert.Equal({"(All)", "old1", "old2", "----------", "a", "b2", "b10"}, listed)
        Assert.Equal("new*", result)
        ' OK puts the typed text in front of the earlier conditions.
        Assert.Equal("new*" & NL & "old1" & NL & "old2", recent)
        ' Without sorting, Initialize takes no values at all.
        Dim dialog As New Filtering.FilterDialog
        dialog.Initialize("", Nothing, "", shallSort:=False)
        Driver.Answer(Sub() dialog.ShowDialog(),
                      Sub(f)
                          Find(Of TextBox)(f, "txFilter").Text = "z"
                          Find(Of Button)(f, "cmdOK").PerformClick()
                      End Sub)
        ' The empty recent string still adds an empty line after "z".
        Assert.Equal("z" & NL, dialog.ResultText)
    End Sub

    <Fact>
    Public Sub SelectingItemsFillsTheTextAndTheMarkerMovesOn()
        Dim recent As String = "old1"
        Dim texts As New List(Of String)
        Dim result As String = ShowAndAnswer(recent,
            Sub(f)
                Dim lst = Find(Of ListBox)(f, "lstItems")
                Dim tx = Find(Of TextBox)(f, "txFilter")
                lst.SelectedIndex = 2
                texts.Add(tx.Text)
                ' With the marker (2) and "b2" (4) selected, the marker gives way to "a", and the
                ' choices are joined with ";".
                lst.SetSelected(4, True)
                texts.Add(tx.Text)
                lst.ClearSelected()
                ' Once "(All)" is among the selected items, it alone becomes the text.
                lst.SetSelected(0, True)
                lst.SetSelected(4, True)
                texts.Add(tx.Text)
                Find(Of Button)(f, "cmdOK").PerformClick()
            End Sub)
        ' index 2 is the marker: the first value after it is taken.
        Assert.Equal({"a", "a;b2", "(All)"}, texts)
        Assert.Equal("(All)", result)
        ' A chosen value or the all-entry is not recorded as a recent condition.
        Assert.Equal("old1", recent)
    End Sub

    <Fact>
    Public Sub ResetReturnsTheAllEntryAndCancelReturnsNothing()
        Dim recent As String = "old1"
        ' Reset gives "(All)", while Cancel gives "" even after text was typed; neither changes
        ' the recent conditions.
        Assert.Equal("(All)", ShowAndAnswer(recent, Sub(f) Find(Of Button)(f, "cmdReset").PerformClick()))
        Assert.Equal("", ShowAndAnswer(recent,
            Sub(f)
                Find(Of TextBox)(f, "txFilter").Text = "typed"
                Find(Of Button)(f, "cmdCancel").PerformClick()
            End Sub))
        Assert.Equal("old1", recent)
    End Sub

    <Fact>
    Public Sub EnterIsOkEscapeIsCancelAndDoubleClickIsOk()
        Dim recent As String = ""
        Assert.Equal("x", ShowAndAnswer(recent,
            Sub(f)
                Find(Of TextBox)(f, "txFilter").Text = "x"
                ' Enter in the text box closes the dialog as OK does.
                Fire(Find(Of TextBox)(f, "txFilter"), "OnKeyDown", New KeyEventArgs(Keys.Enter))
            End Sub))
        ' The empty old list still counts as one (empty) line behind the new text.
        Assert.Equal("x" & NL, recent)
        Assert.Equal("", ShowAndAnswer(recent, Sub(f) Fire(Find(Of ListBox)(f, "lstItems"), "OnKeyDown", New KeyEventArgs(Keys.Escape))))
        Assert.Equal("b2", ShowAndAnswer(recent,
            Sub(f)
                Dim lst = Find(Of ListBox)(f, "lstItems")
                ' The recent string "x" & NL lists as "(All)", "x", marker, "a", "b2", so the
                ' empty line is not shown and index 4 is "b2".
                lst.SelectedIndex = 4
                Fire(lst, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 5, 5, 0))
            End Sub))
    End Sub
End Class
