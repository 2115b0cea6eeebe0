''' <summary>
''' Sorts texts with SortTexts as the List.Sort comparer: with natural on, digit runs inside texts
''' order by value; without it, whole-number texts still order by value while AZ10 stays before AZ2
''' as plain text.
''' </summary>
Public Class SortTextsTests
    Private Shared Function Sorted(ByVal natural As Boolean, ParamArray texts() As String) As String()
        Dim list As New List(Of String)(texts)
        list.Sort(New SortTexts(natural))
        Return list.ToArray()
    End Function

    <Fact>
    Public Sub NumbersInsideTextsSortByValue()
        Assert.Equal({"AZ1", "AZ2", "AZ10"}, Sorted(True, "AZ10", "AZ2", "AZ1"))
        Assert.Equal({"2.txt", "10.txt"}, Sorted(True, "10.txt", "2.txt"))
        Assert.Equal({"2a", "2b", "10a"}, Sorted(True, "10a", "2b", "2a"))
    End Sub

    <Fact>
    Public Sub WholeNumbersSortByValueEvenAsPlainText()
        Assert.Equal({"9", "10", "10.5"}, Sorted(False, "10.5", "10", "9"))
        Assert.Equal({"AZ10", "AZ2"}, Sorted(False, "AZ2", "AZ10"))
        ' The default constructor's comparer treats Nothing and an empty string as equal.
        Assert.Equal(0, New SortTexts().Compare(Nothing, ""))
    End Sub
End Class
