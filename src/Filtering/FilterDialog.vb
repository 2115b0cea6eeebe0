Imports System.Windows.Forms

Namespace Filtering
''' <summary>
''' Dialog whose list holds the GetString19 entry first, then the recent conditions, then the
''' GetString54 marker followed by the available values. OK sets SelectedFilter and ResultText,
''' Cancel returns Cancel, and Reset returns Abort.
''' </summary>
Friend Class FilterDialog
    Public ResultText As String
    Private oldConditions() As String
    Public SelectedFilter As String
    Private availableValues As List(Of String)
    Private recentCount As Integer
    Private isUpdating As Boolean

    ''' <summary>
    ''' Initializes a new instance of the <see cref="FilterDialog" /> class.
    ''' Usage: customize fields and listeners, call showdialog
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Call Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' Requirement before showing dialog.
    ''' </summary>
    ''' <param name="currentWhere">The current where clause.</param>
    ''' <param name="values">Enum values list.</param>
    ''' <param name="oldWheres">The old where conditions.</param>
    ''' <param name="hideReset">if set to <c>true</c> the reset button is hidden.</param>
    ''' <param name="title">The dialog title.</param>
    ''' <param name="shallSort">if set to <c>true</c> [shall sort].</param>
    ''' <param name="multiSelect">if set to <c>true</c> several items can be selected.</param>
    ''' <param name="recentToSave">Number of recent to save.</param>
    ''' <param name="startWithNull">if set to <c>true</c> [start with null].</param>
    Public Sub Initialize(ByVal currentWhere As String, ByVal values As List(Of String), ByVal oldWheres As String,
                        Optional ByVal hideReset As Boolean = False,
                        Optional ByVal title As String = "",
                        Optional ByVal shallSort As Boolean = True,
                        Optional ByVal multiSelect As Boolean = True,
                        Optional ByVal recentToSave As Integer = 5,
                        Optional ByVal startWithNull As Boolean = True)

        ' Caps how many old conditions OK_Click keeps behind a newly entered one.
        Me.recentCount = recentToSave

        Me.cmdReset.Visible = Not hideReset

        ' The caption is replaced only when a title other than GetString0 is passed.
        If title <> TextResources.StringTable.GetString0() Then
            Me.Text = title
        End If

        ' Sorts the caller's list in place, so the caller sees the new order. values must not be
        ' Nothing when shallSort is True.
        If shallSort = True Then
            values.Sort(New Toolbox.SortTexts(startWithNull))
        End If

        Me.availableValues = values
        Me.ResultText = oldWheres
        ' Each line of oldWheres is one condition. StringSplitOptions.None keeps empty entries,
        ' and the loop below leaves those out of the list.
        oldConditions = oldWheres.Split(New String() {Environment.NewLine}, StringSplitOptions.None)
        Me.lstItems.Items.Add(TextResources.StringTable.GetString19())
        For Each str As String In oldConditions
            If str <> TextResources.StringTable.GetString0() Then Me.lstItems.Items.Add(str)
        Next
        ' The marker is only added when there are values to follow it.
        If Not values Is Nothing AndAlso values.Count > 0 Then
            Me.lstItems.Items.Add(TextResources.StringTable.GetString54())
            For Each value As String In values
                Me.lstItems.Items.Add(value)
            Next
        End If

        Me.lstItems.Text = currentWhere
        Me.txFilter.Text = currentWhere

        ' Call after the items are filled. SetMultiSelect changes the list height relative to its
        ' current size.
        Me.SetMultiSelect(multiSelect)

        ' Handlers are added on every call, so Initialize must run once per instance or each event
        ' fires more than once.
        AddHandler txFilter.MouseDoubleClick, New System.Windows.Forms.MouseEventHandler(AddressOf Filter_MouseDoubleClick)
        AddHandler lstItems.MouseDoubleClick, New System.Windows.Forms.MouseEventHandler(AddressOf Filter_MouseDoubleClick)
        AddHandler txFilter.KeyDown, New KeyEventHandler(AddressOf Filter_KeyDown)
        AddHandler lstItems.KeyDown, New KeyEventHandler(AddressOf Filter_KeyDown)
        AddHandler lstItems.SelectedIndexChanged, New EventHandler(AddressOf lstItems_SelectedIndexChanged)

    End Sub

    ''' <summary>
    ''' Allow to select one or multiselect items in list
    ''' </summary>
    Public Sub SetMultiSelect(ByVal multiSelect As Boolean)
        ' Early exit keeps a repeated call from growing or shrinking the list again.
        If multiSelect = (lstItems.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended) Then Exit Sub
        If multiSelect Then
            lstItems.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Else
            lstItems.SelectionMode = System.Windows.Forms.SelectionMode.One
        End If
        ' Height changes are relative to the designer's MultiExtended layout. For example, False
        ' shrinks 277 to 243.
        If multiSelect Then
            lstItems.Height += 34
        Else
            lstItems.Height -= 34
        End If
        lblKeys.Visible = multiSelect
    End Sub

    ''' <summary>
    ''' Handles the Click event of the Cancel control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="EventArgs" /> instance containing the event data.</param>
    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Handles the Click event of the OK control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="EventArgs" /> instance containing the event data.</param>
    Private Sub OK_Click(ByVal sender As Object, ByVal e As EventArgs)

        ' The recent list is rebuilt only when the typed text matches no old condition and no
        ' available value (case-insensitive). Otherwise ResultText stays as the oldWheres passed
        ' in.
        Dim found As Boolean = False
        Dim count As Integer = 0

        Dim text As String = Me.txFilter.Text.Trim()

        ' The GetString19 entry is never recorded as a recent condition.
        If text <> TextResources.StringTable.GetString19() Then
            For Each oldCondition As String In Me.oldConditions
                If oldCondition.ToUpper() = text.ToUpper() Then
                    found = True
                    Exit For
                End If
            Next
            If Not found AndAlso Me.availableValues IsNot Nothing Then
                For Each value As String In Me.availableValues
                    If value.ToUpper() = text.ToUpper() Then
                        found = True
                        Exit For
                    End If
                Next
            End If
            If Not found Then
                Me.ResultText = text
                ' The new text comes first. count starts at 1, so at most recentCount old lines
                ' follow: with recentCount 5 and 8 old lines, the result has 6 lines. Empty old
                ' lines count too.
                count = 1
                For Each condition As String In Me.oldConditions
                    If count > Me.recentCount Then Exit For
                    Me.ResultText &= Environment.NewLine & condition
                    count += 1
                Next
            End If
        End If


        ' Stored untrimmed, although the comparison above used the trimmed text.
        Me.SelectedFilter = Me.txFilter.Text
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' handle special click event in area
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="EventArgs" /> instance containing the event data.</param>
    Private Sub lstItems_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)

        ' Changing SelectedIndex or SetSelected below raises this event again. The flag stops that
        ' re-entry.
        If isUpdating Then Exit Sub
        Me.isUpdating = True

        Try
            Dim item As String = CStr(Me.lstItems.SelectedItem)
            ' Choosing the marker moves the selection to the first value after it.
            If item = TextResources.StringTable.GetString54() Then
                Me.lstItems.SelectedIndex += 1
            End If
            Dim index As Integer = Me.lstItems.SelectedIndex

            Me.txFilter.Text = TextResources.StringTable.GetString0()

            ' Marker indices are collected and deselected after the loop, because SelectedIndices
            ' cannot change while it is being enumerated.
            Dim toUnselect As New List(Of Integer)

            For Each i As Integer In Me.lstItems.SelectedIndices
                item = CStr(Me.lstItems.Items(i))
                If item = TextResources.StringTable.GetString54() Then
                    toUnselect.Add(i)
                Else
                    If Me.txFilter.Text <> TextResources.StringTable.GetString55() Then
                        Me.txFilter.Text &= item & TextResources.StringTable.GetString56()
                    End If
                End If
            Next

            For Each unselectIndex As Integer In toUnselect
                Me.lstItems.SetSelected(unselectIndex, False)
            Next

            ' When only the marker was selected, nothing remains selected. The item after it is
            ' then selected and used as the text. Otherwise one trailing character is trimmed from
            ' the joined text.
            If Me.lstItems.SelectedIndex < 0 Then
                Me.lstItems.SelectedIndex = index + 1
                Me.txFilter.Text = CStr(Me.lstItems.SelectedItem)
            Else
                Me.txFilter.Text = Me.txFilter.Text.Substring(0, Me.txFilter.Text.Length - 1)
            End If
        Catch
        End Try

        ' Also reached after an error, because the Catch swallows every exception.
        Me.isUpdating = False
    End Sub

    Private Sub Reset_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' ShowFilterDialog maps Abort to GetString19.
        Me.DialogResult = DialogResult.Abort
        Me.Close()
    End Sub

    ''' <summary>
    ''' Keys go through the buttons so the results are set exactly as by a click.
    ''' </summary>
    Private Sub Filter_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            Me.cmdOK.PerformClick()
        End If
        If e.KeyCode = Keys.Escape Then
            Me.cmdCancel.PerformClick()
        End If
    End Sub

    Private Sub Filter_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        Me.cmdOK.PerformClick()
    End Sub
End Class
End Namespace
