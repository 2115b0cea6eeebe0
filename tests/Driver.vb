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
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                ticks += 1
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                    ' A form nobody answers is closed after ten seconds, and the test fails below.
                    If ticks > 200 AndAlso Not before.Contains(f) Then f.Close()
                    If waiting.Count > 0 AndAlso f.Visible AndAlso seen.Add(f) Then waiting.Dequeue()(f)
                Next
            End Sub
        timer.Start()
        Try
            body()
        Finally
            timer.Dispose()
        End Try
        Assert.Empty(waiting)
        Assert.True(ticks <= 200, "a form was left open")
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
    ''' The control of that name on the form, at any depth.
    ''' </summary>
    Friend Function Find(Of T As Control)(ByVal parent As Control, ByVal name As String) As T
        Return CType(parent.Controls.Find(name, True).Single(), T)
    End Function
End Module
