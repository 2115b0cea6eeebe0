''' <summary>
''' Tests Commons2.SaveToText and LoadFromText, which write a form's control states as name=value
''' lines and set them back, and getAllControls, which lists a form's controls. The controls are
''' fields, so each test can set and read them around MakeForm. MakeForm must run just once per test
''' because it adds tab pages and combo items to those same fields. The check box sits inside the
''' second tab page, so the save has to walk nested controls.
''' </summary>
Public Class FormStateTests
    Inherits Unlocked

    Private ReadOnly tabs As New TabControl With {.Name = "tabs"}
    Private ReadOnly check As New CheckBox With {.Name = "check"}
    Private ReadOnly text As New TextBox With {.Name = "text"}
    Private ReadOnly radio As New RadioButton With {.Name = "radio"}
    Private ReadOnly combo As New ComboBox With {.Name = "combo"}

    Private Function MakeForm() As Form
        tabs.TabPages.Add("one")
        tabs.TabPages.Add("two")
        tabs.TabPages(1).Controls.Add(check)
        combo.Items.AddRange({"a", "b"})
        ' The label has no state to save and yields no line.
        Return Host(tabs, text, radio, combo, New Label With {.Name = "label"})
    End Function

    <Fact>
    Public Sub EachControlTypeIsSavedAndLoadedBack()
        Using f As Form = MakeForm()
            check.Checked = True
            text.Text = "hello"
            tabs.SelectedIndex = 1
            radio.Checked = True
            combo.SelectedItem = "b"
            Dim saved As String = Commons2.SaveToText(f)
            Dim lines = saved.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
            ' Lines follow the control tree, so the tab control is followed by its nested check
            ' box, and the label is absent. Check and radio boxes save 1, the tab control saves
            ' its index, and the combo saves the item text.
            Assert.Equal({"tabs=1", "check=1", "text=hello", "radio=1", "combo=b"}, lines)

            check.Checked = False
            text.Text = "x"
            tabs.SelectedIndex = 0
            radio.Checked = False
            combo.SelectedItem = "a"
            Commons2.LoadFromText(f, saved)
            Assert.True(check.Checked)
            Assert.Equal("hello", text.Text)
            Assert.Equal(1, tabs.SelectedIndex)
            Assert.True(radio.Checked)
            Assert.Equal("b", combo.SelectedItem)
        End Using
    End Sub

    <Fact>
    Public Sub ExclusionsSpecificOneAndNewComboValues()
        Using f As Form = MakeForm()
            ' Controls in the exclusion list are left out of the saved text.
            Assert.DoesNotContain("text=", Commons2.SaveToText(f, New List(Of Control) From {text}))
            Dim NL As String = Environment.NewLine
            ' With specificOne, only that control is set, from the first line naming it.
            Commons2.LoadFromText(f, "COMBO=zz" & NL & "text=one" & NL & "text=two" & NL, text)
            Assert.Equal("one", text.Text)
            ' Because specificOne was given, the combo line is skipped and "zz" is not added.
            Assert.DoesNotContain("zz", combo.Items.Cast(Of String))
            ' A value the combo box lacks is added and chosen; names match in any case.
            Commons2.LoadFromText(f, "COMBO=zz" & NL & "tabs=x" & NL)
            Assert.Equal("zz", combo.SelectedItem)
            ' A tab value that is not a number leaves the index where it was, with no error.
            Assert.Equal(0, tabs.SelectedIndex)
        End Using
    End Sub

    <Fact>
    Public Sub AllControlsComeParentBeforeChildren()
        Using f As Form = MakeForm()
            Dim all As List(Of Control) = Nothing
            Commons2.getAllControls(f, all)
            ' 8 is tabs, its two pages, check, text, radio, combo and label; the form itself is
            ' not listed.
            Assert.Equal(8, all.Count)
            Assert.True(all.IndexOf(tabs) < all.IndexOf(tabs.TabPages(1)))
            ' The check box follows its page at once, so each control's children are listed right
            ' after it.
            Assert.Equal(all.IndexOf(tabs.TabPages(1)) + 1, all.IndexOf(check))
        End Using
    End Sub
End Class
