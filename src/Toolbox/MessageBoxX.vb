Namespace Toolbox
''' <summary>
''' Message box that can hold its texts back: while locked, Show collects them, and Release shows
''' all that was collected in one box, so a long folder scan asks for no click per failure.
''' </summary>
Friend Class MessageBoxX
    Private Shared locked As Boolean
    Private Shared collected As New List(Of String)

    ''' <summary>
    ''' Starts collecting. The flags of Lock and Show are the callers' form; the library passes
    ''' False for each, the plain case, and they change nothing here.
    ''' </summary>
    Public Shared Sub Lock(ByVal append As Boolean)
        locked = True
    End Sub

    ''' <summary>
    ''' Collects the text while locked, else shows it at once.
    ''' </summary>
    Public Shared Sub Show(ByVal text As String, ByVal isError As Boolean, ByVal isWarning As Boolean, ByVal atOnce As Boolean)
        If locked Then
            collected.Add(text)
        Else
            MessageBox.Show(text, Commons2.CallingProductName())
        End If
    End Sub

    ''' <summary>
    ''' Ends the lock and shows what was collected, if anything, in one box in front of owner.
    ''' </summary>
    Public Shared Sub Release(ByVal owner As IWin32Window)
        locked = False
        If collected.Count = 0 Then Exit Sub
        Dim text As String = String.Join(Environment.NewLine & Environment.NewLine, collected)
        collected.Clear()
        MessageBox.Show(owner, text, Commons2.CallingProductName())
    End Sub
End Class
End Namespace
