' Stand-in for the SelectObjectsDialog of JTB.Ookii.Dialogs, a library that no package registry
' serves: a dialog with OK and Cancel around a list of items that can be checked.
Namespace JTB.Ookii.Dialogs
Public Class SelectObjectsDialog
    Inherits Form

    Public ReadOnly MyListView As New ListView

    Public Sub New()
        Dim cmdOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Right}
        Dim cmdCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Right}
        Dim buttons As New Panel With {.Height = 30, .Dock = DockStyle.Bottom}
        buttons.Controls.AddRange(New Control() {cmdOK, cmdCancel})
        MyListView.Dock = DockStyle.Fill
        MyListView.View = View.Details
        MyListView.HeaderStyle = ColumnHeaderStyle.None
        Controls.AddRange(New Control() {MyListView, buttons})
        AcceptButton = cmdOK
        CancelButton = cmdCancel
        StartPosition = FormStartPosition.CenterParent
    End Sub

    ''' <summary>
    ''' Lists each item's text in one column that takes columnWidth of the list's width. The
    ''' caller passes Nothing for the two middle arguments, which change nothing here.
    ''' </summary>
    Public Sub PopulateItems(ByVal items As IEnumerable, ByVal tags As IList, ByVal images As ImageList, ByVal columnWidth As Double)
        MyListView.Columns.Add(String.Empty, CInt(MyListView.ClientSize.Width * columnWidth))
        For Each item As Object In items
            MyListView.Items.Add(item.ToString())
        Next
    End Sub

    Public Property MultiSelect As Boolean
        Get
            Return MyListView.MultiSelect
        End Get
        Set(ByVal value As Boolean)
            MyListView.MultiSelect = value
        End Set
    End Property

    Public Property Title As String
        Get
            Return Text
        End Get
        Set(ByVal value As String)
            Text = value
        End Set
    End Property

    ''' <summary>
    ''' The texts of the checked items; setting it checks the items with those texts.
    ''' </summary>
    Public Property SelectItems As Collection
        Get
            Dim texts As New Collection
            For Each lvi As ListViewItem In MyListView.CheckedItems
                texts.Add(lvi.Text)
            Next
            Return texts
        End Get
        Set(ByVal value As Collection)
            For Each lvi As ListViewItem In MyListView.Items
                lvi.Checked = value.Cast(Of Object).Contains(lvi.Text)
            Next
        End Set
    End Property
End Class
End Namespace
