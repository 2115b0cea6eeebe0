Imports System.Windows.Forms

Namespace Toolbox
''' <summary>
''' Wires the buttons and an optional context menu to open, new, save and save-as flows. Reading and
''' writing are left to handlers of Open, New and Save, which receive the path. The host reports
''' edits through Changed.
''' </summary>
Public Class OpenNewSaveSaveAs

    ''' <summary>
    ''' An openfile dialog occurs
    ''' </summary>
    Public Event Open As OpenNewSaveSaveAsEvent

    ''' <summary>
    ''' A new file occurs
    ''' </summary>
    Public Event [New] As OpenNewSaveSaveAsEvent

    ''' <summary>
    ''' A save file occurs
    ''' </summary>
    Public Event Save As OpenNewSaveSaveAsEvent


    Public cmnuPopUp As ContextMenuStrip
    Public cmdOpen As Button
    Public cmdNew As Button
    Public cmdSave As Button
    Public cmdSaveAs As Button
    Public txFileName As TextBox


    Private mnuOpen, mnuNew, mnuSave, mnuSaveAs As ToolStripMenuItem

    Public InitialDirectory, FileDFilter, FileDTitle As String

    ''' <summary>
    ''' Constructor declares all values returning with sub
    ''' </summary>
    ''' <param name="icmdOpen">The <see cref="Button" /> instance to open file. It should control the current filepath and have click event</param>
    ''' <param name="icmdNew">The <see cref="Button" /> instance to create a new file</param>
    ''' <param name="icmdSave">The <see cref="Button" /> instance to save the current file</param>
    ''' <param name="icmdSaveAs">The <see cref="Button" /> instance to save the current file to another filepath</param>
    ''' <param name="iTxFilename">The <see cref="TextBox" /> instance to retrieve filepath. SafeFilename can be used to displayname</param>
    ''' <param name="iPopupMenu">The <see cref="ContextMenuStrip" /> pop-up menu available</param>
    Public Sub New(ByVal icmdOpen As Button, ByVal icmdNew As Button, ByVal icmdSave As Button,
                   ByVal icmdSaveAs As Button, ByVal iTxFilename As TextBox,
                   Optional ByVal iPopupMenu As ContextMenuStrip = Nothing)

        Me.cmdOpen = icmdOpen
        Me.cmdNew = icmdNew
        Me.cmdSave = icmdSave
        Me.cmdSaveAs = icmdSaveAs
        Me.txFileName = iTxFilename
        Me.cmnuPopUp = iPopupMenu

        ' A missing button is replaced by an unplaced Button, so handlers and the menu's
        ' PerformClick still have a target.
        If Me.cmdOpen Is Nothing Then Me.cmdOpen = New Button
        If Me.cmdNew Is Nothing Then Me.cmdNew = New Button
        If Me.cmdSave Is Nothing Then Me.cmdSave = New Button
        If Me.cmdSaveAs Is Nothing Then Me.cmdSaveAs = New Button
        If Me.txFileName Is Nothing Then Me.txFileName = New TextBox

        AddHandler cmdOpen.Click, New EventHandler(AddressOf cmdOpen_Click)
        AddHandler cmdNew.Click, New EventHandler(AddressOf cmdNew_Click)
        AddHandler cmdSave.Click, New EventHandler(AddressOf cmdSave_Click)
        AddHandler cmdSaveAs.Click, New EventHandler(AddressOf cmdSaveAs_Click)

        If Not Me.cmnuPopUp Is Nothing Then Me.InitializePopupMenu()

    End Sub

    ''' <summary>
    ''' Initializes pop-up menu addin. Constructor
    ''' </summary>
    Private Sub InitializePopupMenu()

        mnuOpen = New ToolStripMenuItem
        mnuNew = New ToolStripMenuItem
        mnuSave = New ToolStripMenuItem
        mnuSaveAs = New ToolStripMenuItem

        Me.cmnuPopUp.SuspendLayout()

        ' All four items are added first. The checks below can then remove the unwanted ones.
        Me.cmnuPopUp.Items.AddRange(New ToolStripItem() {mnuOpen, mnuNew, mnuSave, mnuSaveAs})
        '
        'mnuOpen
        '
        mnuOpen.Name = TextResources.StringTable.GetString71()
        mnuOpen.ShortcutKeys = Keys.Control Or Keys.O
        mnuOpen.Size = New System.Drawing.Size(186, 22)
        mnuOpen.Text = TextResources.StringTable.GetString72()
        AddHandler mnuOpen.Click, New EventHandler(AddressOf mnuOpen_Click)
        '
        'mnuNew
        '
        mnuNew.Name = TextResources.StringTable.GetString73()
        mnuNew.ShortcutKeys = Keys.Control Or Keys.N
        mnuNew.Size = New System.Drawing.Size(186, 22)
        mnuNew.Text = TextResources.StringTable.GetString74()
        AddHandler mnuNew.Click, New EventHandler(AddressOf mnuNew_Click)
        '
        'mnuSave
        '
        mnuSave.Name = TextResources.StringTable.GetString75()
        mnuSave.ShortcutKeys = Keys.Control Or Keys.S
        mnuSave.Size = New System.Drawing.Size(186, 22)
        mnuSave.Text = TextResources.StringTable.GetString76()
        AddHandler mnuSave.Click, New EventHandler(AddressOf mnuSave_Click)
        '
        'mnuSaveAs
        '
        mnuSaveAs.Name = TextResources.StringTable.GetString77()
        mnuSaveAs.ShortcutKeys = Keys.Control Or Keys.S Or Keys.Shift
        mnuSaveAs.Size = New System.Drawing.Size(186, 22)
        mnuSaveAs.Text = TextResources.StringTable.GetString78()
        AddHandler mnuSaveAs.Click, New EventHandler(AddressOf mnuSaveAs_Click)

        If cmdOpen Is Nothing Then Me.cmnuPopUp.Items.Remove(mnuOpen)
        If cmdNew Is Nothing Then Me.cmnuPopUp.Items.Remove(mnuNew)
        If cmdSave Is Nothing Then Me.cmnuPopUp.Items.Remove(mnuSave)
        If cmdSaveAs Is Nothing Then Me.cmnuPopUp.Items.Remove(mnuSaveAs)

        Me.cmnuPopUp.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Invokes OpenFile with the file selector
    ''' </summary>
    Private Sub cmdOpen_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Passing GetString0 makes OpenFile show the file dialog.
        Me.OpenFile(TextResources.StringTable.GetString0())
    End Sub


    Private hasChanged As Boolean

    ''' <summary>
    ''' Invokes Popup menu's New File
    ''' </summary>
    Private Sub cmdNew_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' OpenEvent, NewEvent and SaveEvent are the events' delegate fields. If no handler is
        ' attached, the field is Nothing and Invoke throws, which is not caught here.
        If Me.AskBeforeOpenFile Then
            Me.txFileName.Text = TextResources.StringTable.GetString0()
            Me.hasChanged = False
            NewEvent.Invoke(TextResources.StringTable.GetString0())
        End If
    End Sub

    ''' <summary>
    ''' Opens File with current directory and filter. Throw an event Open(Name) o catch.
    ''' </summary>
    ''' <param name="filepath">The filepath to open</param>
    Public Sub OpenFile(ByVal filepath As String)
        ' The unsaved-changes prompt runs before the dialog, so cancelling it leaves the current
        ' file untouched.
        If Not Me.AskBeforeOpenFile Then Exit Sub
        If filepath = TextResources.StringTable.GetString0() Then
            Dim opdg As New OpenFileDialog
            opdg.Filter = Me.FileDFilter
            opdg.Title = TextResources.StringTable.GetString79()
            If InitialDirectory <> TextResources.StringTable.GetString0() Then
                opdg.InitialDirectory = InitialDirectory
            End If
            opdg.RestoreDirectory = False
            opdg.Multiselect = False
            If opdg.ShowDialog = Windows.Forms.DialogResult.Cancel Then Exit Sub
            filepath = opdg.FileName
            ' The next open or save dialog starts in the folder of the chosen file.
            InitialDirectory = IO.Path.GetDirectoryName(filepath)
        End If
        Dim oldPath As String = Me.txFileName.Text
        Try
            ' The path is set before Invoke, so handlers can read it. If a handler throws, the
            ' text gets the old path back and hasChanged is still cleared.
            Me.txFileName.Text = filepath

            OpenEvent.Invoke(filepath)

            Me.hasChanged = False
        Catch
            Me.txFileName.Text = oldPath
            Me.hasChanged = False
            MessageBox.Show(TextResources.StringTable.GetString80() & filepath)
        End Try
    End Sub

    ''' <summary>
    ''' Asks user to save current file is he chose to
    ''' </summary>
    ''' <returns>True if user yes or no, False if cancelled</returns>
    Public Function AskBeforeOpenFile() As Boolean
        ' Returns True when nothing is unsaved, when the answer is No, or when the save succeeds.
        ' Returns False on Cancel or on a failed save.
        If Not hasChanged Then Return True
        Dim dr As DialogResult =
             MessageBox.Show(TextResources.StringTable.GetString81(),
                  TextResources.StringTable.GetString82(), MessageBoxButtons.YesNoCancel)
        If dr = Windows.Forms.DialogResult.Cancel Then
            Return False
        ElseIf dr = Windows.Forms.DialogResult.Yes Then
            If txFileName.Text = TextResources.StringTable.GetString0() Then
                ' A cancelled or failed Save As leaves txFileName at GetString0, so the caller
                ' stops.
                Me.cmdSaveAs_Click(Nothing, Nothing)
                Return (txFileName.Text <> TextResources.StringTable.GetString0())
            Else
                Try
                    SaveEvent.Invoke(txFileName.Text)
                Catch
                    MessageBox.Show(TextResources.StringTable.GetString83() & txFileName.Text)
                    Return False
                End Try
                Return True
            End If
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Saves current file to the current file path
    ''' </summary>
    Private Sub cmdSave_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' With no current path, saving falls back to Save As.
        If txFileName.Text = TextResources.StringTable.GetString0() Then
            Me.cmdSaveAs_Click(Nothing, Nothing)
        Else
            Try
                SaveEvent.Invoke(txFileName.Text)
                Me.hasChanged = False
            Catch
                MessageBox.Show(TextResources.StringTable.GetString83() & txFileName.Text & Environment.NewLine & TextResources.StringTable.GetString84())
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Save current file to choosen file
    ''' </summary>
    Private Sub cmdSaveAs_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim sfdg As New SaveFileDialog
        sfdg.Filter = Me.FileDFilter
        ' The first filter is used either way.
        sfdg.FilterIndex = 0
        sfdg.Title = TextResources.StringTable.GetString78()
        If Me.InitialDirectory <> TextResources.StringTable.GetString0() Then
            sfdg.InitialDirectory = InitialDirectory
        End If
        If sfdg.ShowDialog = Windows.Forms.DialogResult.Cancel Then Exit Sub
        Dim fp As String = sfdg.FileName
        InitialDirectory = IO.Path.GetDirectoryName(fp)
        Dim oldPath As String = Me.txFileName.Text
        Try
            Me.txFileName.Text = fp
            SaveEvent.Invoke(fp)
            Me.hasChanged = False
        Catch ex As Exception
            ' Nothing was saved: the current file and hasChanged stay as they were.
            Me.txFileName.Text = oldPath
            MessageBox.Show(TextResources.StringTable.GetString83() & fp & Environment.NewLine & TextResources.StringTable.GetString85() & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Flag to indicate that the current file has been changed and should be saved before open/new
    ''' </summary>
    ''' <value>The state of changes</value>
    Public Property Changed As Boolean
        Get
            Return Me.hasChanged
        End Get
        Set(ByVal value As Boolean)
            Me.hasChanged = value
        End Set
    End Property

    ''' <summary>
    ''' Menu items click the buttons, so both routes share one handler, including for substitute
    ''' buttons.
    ''' </summary>
    Private Sub mnuOpen_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.cmdOpen.PerformClick()
    End Sub

    Private Sub mnuNew_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.cmdNew.PerformClick()
    End Sub

    Private Sub mnuSave_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.cmdSave.PerformClick()
    End Sub

    Private Sub mnuSaveAs_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.cmdSaveAs.PerformClick()
    End Sub

End Class
End Namespace
