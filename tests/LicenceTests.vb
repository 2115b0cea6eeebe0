''' <summary>
''' Clears Commons2.Unlocked and checks that two activation attempts, one empty and one from the
''' string table, leave it false. It then checks that the locked parts refuse their work:
''' AutoFileListView throws, datagridSpreadsheet holds no grid, SaveToText returns "" and
''' LoadFromText leaves the text unchanged.
''' </summary>
Public Class LicenceTests
    <Fact>
    Public Sub LockedPartsRefuse()
        Commons2.Unlocked = False
        Commons2.Activate("")
        Commons2.Activate(TextResources.StringTable.GetString86())
        Assert.False(Commons2.Unlocked)
        Dim grid As New DataGridView
        Using f As Form = Host(grid, New TextBox With {.Name = "text", .Text = "kept"})
            Assert.ThrowsAny(Of Exception)(Function() New AutoFileListView(New ListView, Nothing))
            Assert.Null(New datagridSpreadsheet(grid).DataGridView)
            Assert.Equal("", Commons2.SaveToText(f))
            Commons2.LoadFromText(f, "text=changed" & Environment.NewLine)
            Assert.Equal("kept", f.Controls("text").Text)
        End Using
    End Sub
End Class
