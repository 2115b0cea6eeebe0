' Commons2 holds shared helpers for Windows Forms: a recursive collector of nested controls, the
' product title, a wrapper that runs FilterDialog and maps its result, and a pair that writes and
' restores control values as text. SaveToText and LoadFromText share one format: one line per
' control, holding its name, ParamSeparator and a value, with lines joined by LineSeparator. Both
' do nothing unless Activate has first set the shared Unlocked flag. LoadFromText matches names
' without regard to case, so text saved from one form can be loaded into another form whose
' controls have the same names.
Imports System.Windows.Forms

Namespace Toolbox
Public Class Commons2
    ''' <summary>
    ''' Starts False and is set only by Activate when the text matches; the shown code never clears
    ''' it. While it is False, SaveToText returns the GetString0 text and LoadFromText exits at
    ''' once.
    ''' </summary>
    Friend Shared Unlocked As Boolean
    Public Shared Sub Activate(ByVal Password As String)
        If Password = TextResources.StringTable.GetString86() Then
            Commons2.Unlocked = True
        End If
    End Sub

    ''' <summary>
    ''' Gets all controls.
    ''' </summary>
    ''' <param name="frm">The FRM.</param>
    ''' <param name="listCtrls">The list CTRLS.</param>
    Public Shared Sub getAllControls(ByVal frm As Control, ByRef listCtrls As List(Of Control))
        ' ByRef lets a caller pass Nothing and get a new list back; each recursive call then fills
        ' that same list.
        If listCtrls Is Nothing Then listCtrls = New List(Of Control)
        ' Depth-first, with each parent before its children: a GroupBox holding two TextBoxes
        ' gives GroupBox, TextBox1, TextBox2.
        For Each Ctrl As Control In frm.Controls
            listCtrls.Add(Ctrl)
            getAllControls(Ctrl, listCtrls)
        Next
    End Sub

    Public Shared MessageBoxTitle As String = TextResources.StringTable.GetString3()

    ''' <summary>
    ''' Names the calling product.
    ''' </summary>
    ''' <returns>Name of currently running program or Toolbox 2 by default.</returns>
    Public Shared Function CallingProductName() As String
        ' Sets the title back if a caller cleared the public field.
        If String.IsNullOrEmpty(Commons2.MessageBoxTitle) Then
            Commons2.MessageBoxTitle = TextResources.StringTable.GetString3()
        End If
        Return Commons2.MessageBoxTitle
    End Function


    ''' <summary>
    ''' Select and retrieve where condition or distinct value using old values
    ''' </summary>
    ''' <param name="currentwc">The original where clause</param>
    ''' <param name="available_values">enumerated enum values list</param>
    ''' <param name="oldwcs">The old where list</param>
    ''' <param name="Title">the dialog title</param>
    ''' <param name="hideReset">hide reset button</param>
    ''' <returns>the new where clause or the name of a distinct value</returns>
    Public Shared Function ShowFilterDialog(ByVal currentwc As String,
                                            ByVal available_values As List(Of String),
                                            ByRef oldwcs As String,
                                            Optional ByVal Title As String = "",
                                            Optional ByVal hideReset As Boolean = False) As String


        Dim frm As New Filtering.FilterDialog
        ' Only hideReset and Title are passed on, so sorting, multi-select, five recent entries
        ' and startWithNull keep their defaults.
        frm.Initialize(currentwc, available_values, oldwcs, hideReset, Title)

        Dim dr As DialogResult = frm.ShowDialog
        ' ResultText and SelectedFilter are plain fields, so they are still read after Dispose.
        frm.Dispose()

        ' OK writes the updated history back into oldwcs and returns the dialog's filter text.
        ' Abort comes from the Reset button. Cancel or any other result returns the GetString0
        ' text and leaves oldwcs unchanged.
        If dr = Windows.Forms.DialogResult.OK Then

            oldwcs = frm.ResultText
            Return frm.SelectedFilter

        ElseIf dr = Windows.Forms.DialogResult.Abort Then
            Return TextResources.StringTable.GetString19()
        End If

        Return TextResources.StringTable.GetString0()
    End Function

    ''' <summary>
    ''' Both separators are used when saving and when loading; values are written as they are, with
    ''' no escaping.
    ''' </summary>
    Private Shared ParamSeparator As String = TextResources.StringTable.GetString88()
    Private Shared LineSeparator As String = TextResources.StringTable.GetString89()

    ''' <summary>
    ''' Save a form configuration for checkboxes, textbox, combobox and radio buttons
    ''' </summary>
    ''' <param name="frm">The FRM.</param>
    ''' <param name="excludings">The Control to exclude from setting backup.</param>
    Public Shared Function SaveToText(ByVal frm As Form, Optional ByVal excludings As List(Of Control) = Nothing) As String
        If Commons2.Unlocked Then
            Dim txt As String = TextResources.StringTable.GetString0()
            Dim txtline As String = TextResources.StringTable.GetString0()
            Dim found As Boolean
            Dim listctrl As List(Of Control) = Nothing
            Commons2.getAllControls(frm, listctrl)
            For Each ck As Control In listctrl
                found = False
                ' Exclusion compares references, so a control with the same name but a different
                ' instance is still saved.
                If Not excludings Is Nothing Then
                    For Each Ckd As Control In excludings
                        If ck Is Ckd Then
                            found = True
                        End If
                    Next
                End If
                If Not found Then
                    txtline = TextResources.StringTable.GetString0()
                    ' A checked CheckBox or RadioButton gets the GetString87 text after the
                    ' separator; an unchecked one gets nothing after it.
                    If TypeOf ck Is CheckBox Then
                        Dim tck As CheckBox = CType(ck, CheckBox)
                        txtline = ck.Name & Commons2.ParamSeparator
                        If tck.Checked Then
                            txtline &= TextResources.StringTable.GetString87()
                        End If
                    ElseIf TypeOf ck Is TextBox Then
                        Dim tbx As TextBox = CType(ck, TextBox)
                        txtline = ck.Name & Commons2.ParamSeparator
                        txtline &= tbx.Text
                    ElseIf TypeOf ck Is TabControl Then
                        Dim ttk As TabControl = CType(ck, TabControl)
                        txtline = ck.Name & Commons2.ParamSeparator
                        txtline &= ttk.SelectedIndex.ToString
                    ElseIf TypeOf ck Is RadioButton Then
                        Dim trb As RadioButton = CType(ck, RadioButton)
                        txtline = ck.Name & Commons2.ParamSeparator
                        If trb.Checked Then
                            txtline &= TextResources.StringTable.GetString87()
                        End If
                    End If
                    ' This test sits outside the ElseIf chain. A ComboBox is still written with
                    ' its name and separator when nothing is selected.
                    If TypeOf ck Is ComboBox Then
                        Dim tcb As ComboBox = CType(ck, ComboBox)
                        txtline = ck.Name & Commons2.ParamSeparator
                        If Not tcb.SelectedItem Is Nothing Then
                            txtline &= tcb.SelectedItem.ToString
                        End If
                    End If

                    ' Controls of any other type leave txtline unchanged and are skipped. Each
                    ' kept line ends with LineSeparator, so splitting the result on load gives one
                    ' extra empty piece at the end.
                    If txtline <> TextResources.StringTable.GetString0() Then txt = txt & txtline & Commons2.LineSeparator
                End If
            Next
            Return txt
        End If
        Return TextResources.StringTable.GetString0()
    End Function


    ''' <summary>
    ''' Loads from text the save made with SaveToText()
    ''' </summary>
    ''' <param name="frm">The original <see cref="Form" /></param>
    ''' <param name="text">The text</param>
    ''' <param name="specificOne">Set only one control</param>
    Public Shared Sub LoadFromText(ByVal frm As Form, ByVal text As String, Optional ByVal specificOne As Control = Nothing)
        If Commons2.Unlocked = False Then Exit Sub
        ' StringSplitOptions.None keeps empty pieces; the test below skips them.
        Dim lines() As String = text.Split(New String() {Commons2.LineSeparator}, StringSplitOptions.None)
        Dim listctrl As List(Of Control) = Nothing
        Commons2.getAllControls(frm, listctrl)
        For Each line As String In lines
            If line <> TextResources.StringTable.GetString0() Then
                ' Every non-empty line must contain ParamSeparator, or store(1) throws. If a value
                ' itself contains the separator, only the part before it is restored.
                Dim store() As String = line.Split(New String() {Commons2.ParamSeparator}, StringSplitOptions.None)
                Dim ctrlname As String = store(0).ToUpper
                Dim value As String = store(1)
                ' With specificOne given, only lines whose name matches it are applied.
                If specificOne Is Nothing OrElse specificOne.Name.ToUpper = ctrlname Then
                    For Each ctrl As Control In listctrl
                        ' Every control with the matching name is set, so duplicate names in
                        ' different containers all get the value.
                        If ctrl.Name.ToUpper = ctrlname Then
                            If TypeOf ctrl Is CheckBox Then
                                CType(ctrl, CheckBox).Checked = (value = TextResources.StringTable.GetString87())
                            ElseIf TypeOf ctrl Is TextBox Then
                                CType(ctrl, TextBox).Text = value
                            ElseIf TypeOf ctrl Is TabControl Then
                                Dim ttk As TabControl = CType(ctrl, TabControl)
                                ' A value that fails to parse, or that the control rejects, is
                                ' ignored and the current tab stays.
                                Try
                                    ttk.SelectedIndex = Integer.Parse(value)
                                Catch
                                End Try
                            ElseIf TypeOf ctrl Is RadioButton Then
                                CType(ctrl, RadioButton).Checked = (value = TextResources.StringTable.GetString87())
                            End If
                            If TypeOf ctrl Is ComboBox Then
                                Dim tcb As ComboBox = CType(ctrl, ComboBox)
                                ' A saved item missing from the list is appended and then
                                ' selected: a saved "Blue" not among the items becomes a new last
                                ' item, selected.
                                If Not tcb.Items.Contains(value) Then
                                    tcb.Items.Add(value)
                                End If
                                tcb.SelectedItem = value
                            End If
                        End If
                    Next
                End If
                ' The first line matching specificOne ends the load, so later lines for that
                ' control are ignored.
                If Not specificOne Is Nothing AndAlso specificOne.Name.ToUpper = ctrlname Then Exit For
            End If
        Next
    End Sub

End Class
End Namespace
