''' <summary>
''' Tests the grid's text output: Copy2Clipboard for the visible rows, and Export2CSV through a save
''' dialog, after which the written file is opened with another program. Each test gets its own
''' folder from NewFolder for the exported file.
''' </summary>
Public Class GridOutputTests
    Inherits GridHost

    Private ReadOnly folder As String = NewFolder()

    <Fact>
    Public Sub CopiesTheVisibleRowsTabSeparated()
        grid.Rows(2).Visible = False
        grid.Rows(0).Cells(0).Value = Nothing
        ' Hidden row 2 is skipped, a Nothing cell gives an empty field, and the empty last cell of
        ' the "c" row adds no trailing tab.
        Dim expected As String = String.Join(Environment.NewLine, {vbTab & "red", "AZ2" & vbTab & "Red", vbTab & "green", "c"})
        Assert.Equal(expected, sheet.Copy2Clipboard())
        Assert.Equal(expected, Clipboard.GetText())
    End Sub

    ''' <summary>
    ''' Exports through the save dialog, answered with the path, then the other replies.
    ''' </summary>
    Private Function Export(ByVal path As String, ParamArray replies() As Action(Of Form)) As String
        Dim result As String = Nothing
        ' The first reply always picks the file in the save dialog, and the caller's replies
        ' follow in order.
        Driver.Answer(Sub() result = sheet.Export2CSV(comma:=";", withHeaders:=True, startlines:="start", endlines:="end",
                                                      fileD:=New SaveFileDialog With {.InitialDirectory = folder}),
                      {CType(Sub(d) ChooseFile(d, path), Action(Of Form))}.Concat(replies).ToArray())
        Return result
    End Function

    <Fact>
    Public Sub ExportsTheVisibleCellsToCsvAndShowsTheFile()
        Dim path As String = IO.Path.Combine(folder, "out.csv")
        sheet.SetFilter(True)
        ' The line break in the header text is written as a space.
        grid.Columns(0).HeaderText = "A" & Environment.NewLine & "x"
        grid.Rows(3).Visible = False
        grid.AllowUserToAddRows = False
        ' Puts the stubs folder first on PATH so the program that shows the file is found there;
        ' Finally restores the old PATH even if the export fails.
        Dim stubs As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs"))
        Dim searchPath As String = Environment.GetEnvironmentVariable("PATH")
        Try
            Environment.SetEnvironmentVariable("PATH", stubs & IO.Path.PathSeparator & searchPath)
            Assert.Equal(path, Export(path))
        Finally
            Environment.SetEnvironmentVariable("PATH", searchPath)
        End Try
        ' The file has the start line, the headers, the visible data rows without the filter row
        ' or hidden row 3, and the end line, with ";" between fields.
        Assert.Equal({"start", "A x;B", "AZ10;red", "AZ2;Red", ";green", "c", "end"}, IO.File.ReadAllLines(path))
        ' Without a program to show the file, the export reports it.
        Dim message As String = Nothing
        ' With PATH restored, showing the file fails, so the export returns "" after a message
        ' that the reply reads and closes.
        Assert.Equal("", Export(path, Sub(box)
                                          message = MessageText(box)
                                          Click(box, "OK")
                                      End Sub))
        Assert.Equal("The file " & path & " could not be written or shown.", message)
    End Sub
End Class
