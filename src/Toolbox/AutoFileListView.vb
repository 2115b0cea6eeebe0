' Keeps a WinForms ListView as a list of files, one row per path, with the full path in each
' item's Tag, and wires optional buttons and a context menu to add, add-folder, remove, reload and
' clear actions. Every change goes through the private helpers, which edit the rows and then raise
' FileChanged with the affected paths and flags saying whether they were removed, reloaded or
' cleared. Adding a folder walks it recursively, raising Progressing per folder and honouring a -1
' cancel value in ProgressingFolderFound. The shared cfolderPath carries the last chosen folder
' across every instance.
Imports System.IO
Imports System.Windows.Forms
Imports Ookii.Dialogs
Namespace Toolbox
Public Class AutoFileListView
    ''' <summary>
    ''' Handlers get the affected paths plus one flag per kind of change: removed for removals,
    ''' reload for a reload request, clear for a clear (with Nothing as the list); all three False
    ''' means the paths were just added.
    ''' </summary>
    Public Delegate Sub FilesChanged(ByVal filepaths As List(Of String), ByVal removed As Boolean, ByVal reload As Boolean, ByVal clear As Boolean)
    Public Event FileChanged As FilesChanged
    Public Event Progressing As EventHandler
    Public Event ProgressingDone As EventHandler
    ''' <summary>
    ''' Shared, so a folder picked in any instance becomes the starting folder of the next file or
    ''' folder dialog in all of them.
    ''' </summary>
    Public Shared cfolderPath As String = TextResources.StringTable.GetString0()
    ''' <summary>
    ''' Counts subdirectories found during a folder walk and is reset to 0 before and after it;
    ''' setting it to -1 from outside stops the walk at its next check.
    ''' </summary>
    Public ProgressingFolderFound As Integer
    Dim lv As ListView
    Dim lvcms As ContextMenuStrip
    Dim btnAdd, btnRemove, btnReload, btnOpen, btnClear, btnAddFolder As Button
    Dim lastToolStripMenuItem As ToolStripItem
    Public ReadOnly Property ListView As ListView
        Get
            Return lv
        End Get
    End Property
    Public fileExtensionFilter As String = TextResources.StringTable.GetString0()
    Public fileBrowserTitle As String = TextResources.StringTable.GetString1()
    Public folderBrowserTitle As String = TextResources.StringTable.GetString2()
    Public MessageBoxTitle As String = TextResources.StringTable.GetString3()
    ''' <summary>
    ''' Only the ListView is required; each control passed in gets its handler attached here, and a
    ''' control left as Nothing simply has no wiring. The context menu is also assigned to the
    ''' ListView so right-clicks show it.
    ''' </summary>
    Public Sub New(ByVal ini_lv As ListView,
                   ByVal ini_cmenu As ContextMenuStrip,
                   Optional ByVal ini_Add As Button = Nothing,
                   Optional ByVal ini_Remove As Button = Nothing,
                   Optional ByVal ini_Reload As Button = Nothing,
                   Optional ByVal ini_Open As Button = Nothing,
                   Optional ByVal ini_Clear As Button = Nothing,
                   Optional ByVal ini_AddFolder As Button = Nothing)
        ' Construction fails with a plain Exception unless Commons2.Unlocked is true.
        If Not Commons2.Unlocked Then
            Throw New Exception
        Else
            lv = ini_lv
            lv.FullRowSelect = True
            lvcms = ini_cmenu
            btnAdd = ini_Add
            btnRemove = ini_Remove
            btnReload = ini_Reload
            btnOpen = ini_Open
            btnClear = ini_Clear
            btnAddFolder = ini_AddFolder
            If btnAdd IsNot Nothing Then
                AddHandler btnAdd.Click, AddressOf Add_Click
            End If
            If btnAddFolder IsNot Nothing Then
                AddHandler btnAddFolder.Click, AddressOf AddFolder_Click
            End If
            If btnRemove IsNot Nothing Then
                AddHandler btnRemove.Click, AddressOf Remove_Click
            End If
            If btnReload IsNot Nothing Then
                AddHandler btnReload.Click, AddressOf Reload_Click
            End If
            If btnOpen IsNot Nothing Then
                AddHandler btnOpen.Click, AddressOf Open_Click
            End If
            If lvcms IsNot Nothing Then
                AddHandler lvcms.ItemClicked, AddressOf lvcms_ItemClicked
                AddHandler lvcms.Closed, AddressOf lvcms_Closed
                lv.ContextMenuStrip = lvcms
            End If
            If btnClear IsNot Nothing Then
                AddHandler btnClear.Click, AddressOf Clear_Click
            End If
        End If
    End Sub
    Public Sub AddClick()
        Add_Click(Nothing, Nothing)
    End Sub
    Public Sub ClearClick()
        Clear_Click(Nothing, Nothing)
    End Sub
    Public Sub RemoveClick()
        Remove_Click(Nothing, Nothing)
    End Sub
    Public Sub ReloadClick()
        Reload_Click(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' If the folder dialog is not confirmed, FileChanged is still raised, with an empty list.
    ''' Cancel on the follow-up question returns without raising anything.
    ''' </summary>
    Private Sub AddFolder_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim IncludeSubdirectory As Boolean = False
        Dim FolderDlg As New VistaFolderBrowserDialog
        Try
            ' Any failure while presetting the starting folder is swallowed, so the dialog just
            ' opens at its default.
            If cfolderPath <> TextResources.StringTable.GetString0() Then
                FolderDlg.SelectedPath = cfolderPath
            End If
        Catch

        End Try


        FolderDlg.Description = folderBrowserTitle
        FolderDlg.UseDescriptionForTitle = True
        Dim FilePaths As New List(Of String)
        If FolderDlg.ShowDialog = DialogResult.OK Then
            Dim DRR As DialogResult = MessageBox.Show(TextResources.StringTable.GetString4(),
                                Commons2.CallingProductName(), MessageBoxButtons.YesNoCancel)
            If DRR = DialogResult.Cancel Then
                Exit Sub
            End If
            ' Yes walks all subfolders; No reads only the chosen folder.
            IncludeSubdirectory = DRR = DialogResult.Yes
            cfolderPath = FolderDlg.SelectedPath
            MessageBoxX.Lock(False)
            ' The counter is zeroed before the walk so a -1 left from an earlier cancel does not
            ' stop this one at once.
            ProgressingFolderFound = 0
            recAddFolder(FolderDlg.SelectedPath, IncludeSubdirectory, FilePaths)

            RaiseEvent ProgressingDone(Me, Nothing)
            ProgressingFolderFound = 0
            MessageBoxX.Release(Nothing)
        End If
        ' FilePaths holds only paths that were newly added, so a folder whose files are all listed
        ' already yields an empty list.
        RaiseEvent FileChanged(FilePaths, False, False, False)
    End Sub
    ''' <summary>
    ''' Depth-first walk that collects matching files of folderpath and, when includesubdirectory is
    ''' set, recurses into each subfolder after adding its count to ProgressingFolderFound. For
    ''' example, a root with 3 subfolders that each hold 2 more ends with the counter at 3 + 2 + 2 +
    ''' 2 = 9.
    ''' </summary>
    Private Sub recAddFolder(ByVal folderpath As String, ByVal includesubdirectory As Boolean, ByVal FilePaths As List(Of String))
        RaiseEvent Progressing(Me, Nothing)
        ' The filter is split on ';' and each piece is trimmed and searched as a separate pattern,
        ' so a file matching two patterns is offered twice but added once because recAddFile skips
        ' paths already listed.
        Dim filters() = Me.fileExtensionFilter.Split(";")
        Try
            For Each filter As String In filters
                For Each filepath In Directory.GetFiles(folderpath, TextResources.StringTable.GetString5() & filter.Trim())
                    ' Cancellation is checked before every file and again after listing
                    ' subfolders, so the walk stops within one file of ProgressingFolderFound
                    ' being set to -1.
                    If ProgressingFolderFound = -1 Then
                        Exit Sub
                    End If
                    recAddFile(filepath, FilePaths)
                Next
            Next
            If Not includesubdirectory Then
                Exit Sub
            End If
            Dim DirectoryPaths = Directory.GetDirectories(folderpath)
            If ProgressingFolderFound = -1 Then
                Exit Sub
            End If
            Me.ProgressingFolderFound += DirectoryPaths.Length
            For Each dirpath In DirectoryPaths
                recAddFolder(dirpath, includesubdirectory, FilePaths)
            Next
        Catch ex As Exception
            MessageBoxX.Show(TextResources.StringTable.GetString6() & Environment.NewLine & folderpath & Environment.NewLine & ex.Message, False, False, False)
        End Try
    End Sub
    Private Sub Add_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim ofd As New OpenFileDialog
        Dim filters() As String = {}
        ' The dialog filter is built only when an extension list is set; otherwise filters stays
        ' empty and every chosen file is accepted below.
        If Me.fileExtensionFilter <> TextResources.StringTable.GetString0() Then

            filters = Me.fileExtensionFilter.Split(";")
            Dim filter1 As String = TextResources.StringTable.GetString0()
            Dim filter2 As String = TextResources.StringTable.GetString0()
            ' Two strings are built in one pass: filter1 joins the bare extensions for the
            ' description part, and filter2 joins them each with the pattern prefix for the match
            ' part of OpenFileDialog.Filter.
            For Each filter As String In filters
                If filter1 = TextResources.StringTable.GetString0() Then
                    filter1 = filter.Trim()
                Else
                    filter1 = filter1 & TextResources.StringTable.GetString7() & filter.Trim()
                End If
                If filter2 = TextResources.StringTable.GetString0() Then
                    filter2 = TextResources.StringTable.GetString5() & filter.Trim()
                Else
                    filter2 = filter2 & TextResources.StringTable.GetString8() & filter.Trim()
                End If
            Next
            ofd.Filter = TextResources.StringTable.GetString9() & filter1 & TextResources.StringTable.GetString10() &
                filter2
        End If
        ' The dialog counts filter indexes from 1.
        ofd.FilterIndex = 0
        ofd.Title = Me.fileBrowserTitle
        ofd.RestoreDirectory = False
        ofd.Multiselect = True
        If cfolderPath <> TextResources.StringTable.GetString0() Then
            Try
                ofd.InitialDirectory = cfolderPath
            Catch
            End Try
        End If
        If ofd.ShowDialog <> DialogResult.Cancel Then
            Dim FilePaths As New List(Of String)
            For Each selectedfilepath In ofd.FileNames
                Dim extension As String = Path.GetExtension(selectedfilepath)
                ' With no filter, the dialog offers every file, and every file is taken.
                Dim validextension As Boolean = filters.Length = 0
                extension = extension.ToUpper()
                ' Drops the leading dot, if any, and upper-cases, so "C:\a\b.Txt" becomes "TXT" and
                ' is compared with each filter trimmed and upper-cased.
                If extension.Length > 0 Then extension = extension.Substring(1)
                For Each filter As String In filters
                    If filter.Trim().ToUpper() = extension Then
                        validextension = True
                        Exit For
                    End If
                Next
                If validextension Then
                    recAddFile(selectedfilepath, FilePaths)
                End If
            Next
            RaiseEvent FileChanged(FilePaths, False, False, False)
        End If
    End Sub
    ''' <summary>
    ''' Paths already in the list are skipped, so the event reports only the paths actually added;
    ''' an empty list is still raised when none are new.
    ''' </summary>
    Public Sub Add(ByVal filepaths As List(Of String))
        Dim fpaths As New List(Of String)
        For Each filepath In filepaths
            recAddFile(filepath, fpaths)
        Next
        RaiseEvent FileChanged(fpaths, False, False, False)
    End Sub
    Public Sub Add(ByVal filepath As String)
        Dim fpaths As New List(Of String)
        recAddFile(filepath, fpaths)
        RaiseEvent FileChanged(fpaths, False, False, False)
    End Sub
    Public Sub Remove(ByVal filepath As String)
        Dim lvi As ListViewItem = Nothing
        ' Matching is by exact Tag string, so a path that differs only in case is not found and no
        ' event is raised.
        For Each item As ListViewItem In lv.Items
            If item.Tag.ToString() = filepath Then
                lvi = item
                Exit For
            End If
        Next
        If lvi IsNot Nothing Then
            Dim FilePaths As New List(Of String)
            FilePaths.Add(filepath)
            lv.Items.Remove(lvi)
            RaiseEvent FileChanged(FilePaths, True, False, False)
        End If
    End Sub
    ''' <summary>
    ''' Each path is searched separately and the event is raised only when at least one was found;
    ''' paths not in the list are left out of the reported list.
    ''' </summary>
    Public Sub Remove(ByVal filepaths As List(Of String))
        Dim removedPaths As New List(Of String)
        Dim lvi As ListViewItem = Nothing
        For Each filepath In filepaths
            lvi = Nothing
            For Each item As ListViewItem In lv.Items
                If item.Tag.ToString() = filepath Then
                    lvi = item
                    Exit For
                End If
            Next
            If lvi IsNot Nothing Then
                removedPaths.Add(filepath)
                lv.Items.Remove(lvi)
            End If
        Next
        If removedPaths.Count > 0 Then
            RaiseEvent FileChanged(removedPaths, True, False, False)
        End If
    End Sub
    ''' <summary>
    ''' Adds one row for filepath unless a row with the same Tag already exists, in which case
    ''' nothing happens and filepaths is left unchanged. The comparison is case-sensitive, unlike
    ''' the lookup in ListViewItem.
    ''' </summary>
    Private Sub recAddFile(ByVal filepath As String, ByVal filepaths As List(Of String))
        Dim sitem As ListViewItem
        Dim contained As Boolean = False
        For Each item In lv.Items
            If CType(item, ListViewItem).Tag.ToString() = filepath Then
                contained = True
                Exit For
            End If
        Next
        If Not contained Then

            Dim fn As String = Path.GetFileName(filepath)
            ' The row shows only the file name; the full path goes into Tag, which every lookup in
            ' this class reads, and into the tooltip.
            sitem = lv.Items.Add(fn)
            sitem.Tag = filepath
            sitem.ToolTipText = filepath
            filepaths.Add(filepath)
            Try
                ' Pads the row with empty subitems up to three columns so index 2 exists, then
                ' puts the folder there; any failure here is ignored and leaves the row without
                ' its folder column.
                While sitem.SubItems.Count < 3
                    sitem.SubItems.Add(TextResources.StringTable.GetString0())
                End While
                sitem.SubItems(2).Text = Path.GetDirectoryName(filepath)
            Catch

            End Try

        End If

    End Sub
    Private Sub Remove_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim filepaths As New List(Of String)
        ' Always takes the first selected item, because removing it shifts the selection; the
        ' event is raised even if nothing was selected, with an empty list.
        While lv.SelectedItems.Count > 0
            filepaths.Add(lv.SelectedItems(0).Tag.ToString())
            lv.Items.Remove(lv.SelectedItems(0))
        End While
        RaiseEvent FileChanged(filepaths, True, False, False)
    End Sub
    Private Sub Clear_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Raised before the rows are cleared, so handlers can still read the old items; the
        ' context-menu clear below clears first and raises afterwards.
        RaiseEvent FileChanged(Nothing, False, False, True)
        lv.Items.Clear()
    End Sub
    Private Sub Reload_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' SelectedFiles returns Nothing on an empty selection, so reload with nothing selected
        ' raises no event.
        Dim filepaths As List(Of String) = SelectedFiles(False)
        If filepaths IsNot Nothing Then
            RaiseEvent FileChanged(filepaths, False, True, False)
        End If
    End Sub
    Private Sub Open_Click(ByVal sender As Object, ByVal e As EventArgs)
    End Sub
    ''' <summary>
    ''' The click is only recorded here; the action runs in lvcms_Closed after the menu has closed,
    ''' so dialogs opened by the action do not appear over an open menu.
    ''' </summary>
    Private Sub lvcms_ItemClicked(ByVal sender As Object, ByVal e As ToolStripItemClickedEventArgs)
        lastToolStripMenuItem = e.ClickedItem
    End Sub
    Private Sub lvcms_Closed(ByVal sender As Object, ByVal e As ToolStripDropDownClosedEventArgs)
        ' Items are identified by their Tag, upper-cased and compared with fixed strings; an item
        ' without a Tag, or with an unmatched one, does nothing. The record is cleared at the end
        ' so closing the menu without a click repeats nothing.
        If lastToolStripMenuItem IsNot Nothing AndAlso lastToolStripMenuItem.Tag IsNot Nothing Then
            If lastToolStripMenuItem.Tag.ToString().ToUpper() = TextResources.StringTable.GetString11() Then
                AddFolder_Click(Nothing, Nothing)
            ElseIf lastToolStripMenuItem.Tag.ToString().ToUpper() = TextResources.StringTable.GetString12() Then
                Add_Click(Nothing, Nothing)
            ElseIf lastToolStripMenuItem.Tag.ToString().ToUpper() = TextResources.StringTable.GetString13() Then
                Remove_Click(Nothing, Nothing)
            ElseIf lastToolStripMenuItem.Tag.ToString().ToUpper() = TextResources.StringTable.GetString14() Then
                Reload_Click(Nothing, Nothing)
            ElseIf lastToolStripMenuItem.Tag.ToString().ToUpper() = TextResources.StringTable.GetString15() Then
                If btnOpen IsNot Nothing Then btnOpen.PerformClick()
            ElseIf lastToolStripMenuItem.Tag.ToString().ToUpper() = TextResources.StringTable.GetString16() Then
                lv.Items.Clear()
                RaiseEvent FileChanged(Nothing, False, False, True)
            End If
        End If
        lastToolStripMenuItem = Nothing
    End Sub
    ''' <summary>
    ''' Returns the first selected path, or the file name alone when asked; with nothing selected it
    ''' returns the same fixed string used elsewhere as the unset value, not Nothing.
    ''' </summary>
    Public Function SelectedFile(Optional ByVal getfilenameonly As Boolean = False) As String
        If lv.SelectedItems.Count = 0 Then
            Return TextResources.StringTable.GetString0()
        Else
            If getfilenameonly Then
                Return Path.GetFileName(lv.SelectedItems(0).Tag.ToString())
            Else
                Return lv.SelectedItems(0).Tag.ToString()
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns Nothing, not an empty list, when no row is selected, so callers must check before
    ''' using the result.
    ''' </summary>
    Public Function SelectedFiles(Optional ByVal getfilenameonly As Boolean = False) As List(Of String)
        If lv.SelectedItems.Count = 0 Then
            Return Nothing
        Else
            Dim filepaths As New List(Of String)
            For Each lvi As ListViewItem In lv.SelectedItems
                If getfilenameonly Then
                    filepaths.Add(Path.GetFileName(lvi.Tag.ToString()))
                Else
                    filepaths.Add(lvi.Tag.ToString())
                End If
            Next
            Return filepaths
        End If
    End Function
    ''' <summary>
    ''' Returns a list in row order, empty when the view has no rows.
    ''' </summary>
    Public Function AllFiles(Optional ByVal getfilenameonly As Boolean = False) As List(Of String)
        Dim filepaths As New List(Of String)
        For Each lvi As ListViewItem In lv.Items
            If getfilenameonly Then
                filepaths.Add(Path.GetFileName(lvi.Tag.ToString()))
            Else
                filepaths.Add(lvi.Tag.ToString())
            End If
        Next
        Return filepaths
    End Function
    ''' <summary>
    ''' Index is passed straight to the Items collection, so a value outside 0 to Count-1 throws
    ''' from ListView.
    ''' </summary>
    Public Function GetFile(ByVal index As Integer, Optional ByVal getfilenameonly As Boolean = False) As String
        Dim lvi As ListViewItem = lv.Items(index)

        If getfilenameonly Then
            Return Path.GetFileName(lvi.Tag.ToString())
        Else
            Return lvi.Tag.ToString()
        End If
    End Function
    ''' <summary>
    ''' Case-insensitive lookup by full path: both sides are upper-cased, so "C:\A.txt" finds a row
    ''' tagged "c:\a.TXT". Returns Nothing when no row matches.
    ''' </summary>
    Public Function ListViewItem(ByVal filepath As String) As ListViewItem
        filepath = filepath.ToUpper()
        For Each lvi As ListViewItem In lv.Items
            If lvi.Tag.ToString().ToUpper() = filepath Then
                Return lvi
            End If
        Next
        Return Nothing
    End Function
End Class
End Namespace
