Imports System.Reflection

''' <summary>
''' Runs a test's body while answering the modal forms it opens, as a person would: each reply
''' runs, in turn, on the next form that is shown. Tests run one at a time, since the forms share
''' the one display.
''' </summary>
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
Friend Module Driver
    Friend Sub Answer(ByVal body As Action, ParamArray replies() As Action(Of Form))
        Dim waiting As New Queue(Of Action(Of Form))(replies)
        Dim before As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form))
        Dim seen As New HashSet(Of Form)(before)
        Dim ticks As Integer = 0
        Dim failure As Exception = Nothing
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                ticks += 1
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                    ' A form nobody answers is closed after ten seconds, and the test fails below.
                    If ticks > 200 AndAlso Not before.Contains(f) Then
                        failure = New Exception("left open: " & f.Text & " " & If(f.GetType().Name = "MessageBoxForm", MessageText(f), ""), failure)
                        f.Close()
                    End If
                    If waiting.Count > 0 AndAlso f.Visible AndAlso seen.Add(f) Then
                        ' Posted, so that a form the reply opens is answered in turn.
                        Dim reply As Action(Of Form) = waiting.Dequeue()
                        f.BeginInvoke(Sub()
                                          Try
                                              reply(f)
                                          Catch ex As Exception
                                              failure = If(failure, ex)
                                              f.Close()
                                          End Try
                                      End Sub)
                    End If
                Next
            End Sub
        timer.Start()
        Try
            body()
        Finally
            timer.Dispose()
        End Try
        If failure IsNot Nothing Then Throw New Exception("a reply failed", failure)
        Assert.Empty(waiting)
    End Sub

    ''' <summary>
    ''' Raises a control's input event as the control does when a person uses it, e.g.
    ''' Fire(box, "OnKeyDown", New KeyEventArgs(Keys.Enter)).
    ''' </summary>
    Friend Sub Fire(ByVal target As Control, ByVal onEvent As String, ByVal e As EventArgs)
        target.GetType().GetMethod(onEvent, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public,
                                   Nothing, {e.GetType()}, Nothing).Invoke(target, {e})
    End Sub

    ''' <summary>
    ''' A shown form that holds the controls, as a host's window does.
    ''' </summary>
    Friend Function Host(ParamArray controls() As Control) As Form
        Dim f As New Form With {.Size = New Size(700, 500)}
        f.Controls.AddRange(controls)
        f.Show()
        Return f
    End Function

    ''' <summary>
    ''' Clicks the button with that text on the form, at any depth.
    ''' </summary>
    Friend Sub Click(ByVal f As Control, ByVal text As String)
        For Each c As Control In f.Controls
            If TypeOf c Is Button AndAlso c.Text = text Then
                CType(c, Button).PerformClick()
                Exit Sub
            End If
            Click(c, text)
        Next
    End Sub

    ''' <summary>
    ''' The text of a message box (Mono draws it and keeps it in a field of the box).
    ''' </summary>
    Friend Function MessageText(ByVal box As Form) As String
        Return CStr(box.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(box))
    End Function

    ''' <summary>
    ''' Types into a file dialog's file name box and accepts it.
    ''' </summary>
    Friend Sub ChooseFile(ByVal dialog As Form, ByVal fileName As String)
        dialog.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
        CType(dialog.AcceptButton, Button).PerformClick()
    End Sub

    ''' <summary>
    ''' Points at an item of a shown menu and clicks it with the mouse.
    ''' </summary>
    Friend Sub ClickItem(ByVal item As ToolStripItem)
        Dim x As Integer = item.Bounds.X + 5
        Dim y As Integer = item.Bounds.Y + 5
        Fire(item.Owner, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, x, y, 0))
        Fire(item.Owner, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
        Fire(item.Owner, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
    End Sub

    ''' <summary>
    ''' A new empty folder of the test's own.
    ''' </summary>
    Friend Function NewFolder() As String
        Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
    End Function

    ''' <summary>
    ''' The control of that name on the form, at any depth.
    ''' </summary>
    Friend Function Find(Of T As Control)(ByVal parent As Control, ByVal name As String) As T
        Return CType(parent.Controls.Find(name, True).Single(), T)
    End Function
End Module

''' <summary>
''' Tests of the licensed parts begin behind the licence: they set Commons2.Unlocked themselves.
''' </summary>
Public MustInherit Class Unlocked
    Protected Sub New()
        Commons2.Unlocked = True
    End Sub
End Class
