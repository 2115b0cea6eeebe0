' Wraps a RichTextBox so that text segments written between fieldStart and fieldEnd whose inner
' name matches one of the field wildcards are shown bold and green. It also fills the given
' context menu with copy, paste and select-all commands, a submenu of the known fields, and a list
' of saved texts. On every text change SplitText cuts the text into plain and field segments,
' checkTextIsField tests each one, and the formatted result is copied back into the box. The
' wildcard and saved-text lists are the caller's own list objects, and this class adds to and
' removes from them directly. Option Compare Text makes every =, <> and Like comparison here
' case-insensitive.
Option Compare Text
Imports System.Drawing.Text
Imports System.Windows.Forms
Imports Toolbox
Imports TextResources

Namespace Toolbox
Public Class FieldTextBox
    Implements IDisposable

#Region " ...::: DISPOSE :::..."
    ''' <summary>
    ''' The wrapped box whose TextChanged event drives the field highlighting.
    ''' </summary>
    Private mTxt As RichTextBox
    Private mPopup As ContextMenuStrip
    ''' <summary>
    ''' Patterns for the Like operator. A segment counts as a field only if its inner text matches
    ''' one of them, and each entry also becomes a clickable item in the fields submenu.
    ''' </summary>
    Private mFieldWildcards As List(Of String)
    ''' <summary>
    ''' Same list object that the caller passed in, so additions and Delete-key removals are visible
    ''' to the caller.
    ''' </summary>
    Public mSavedTexts As List(Of String)
    ''' <summary>
    ''' Separator placed before the first saved-text item. It is created with the first saved text
    ''' and removed with the last one.
    ''' </summary>
    Private mSaveTextSeparator As ToolStripSeparator
    Private mForm As Form
    ''' <summary>
    ''' When True, the Delete key does not remove saved texts and their items get no tooltip.
    ''' </summary>
    Private mNoRemove As Boolean
    ''' <summary>
    ''' Only ever counts up, so item names stay unique even after items are removed.
    ''' </summary>
    Private mSaveTextCounter As Integer
    ''' <summary>
    ''' Reentrancy guard: mTxt_TextChanged assigns mTxt.Rtf, which raises TextChanged again.
    ''' </summary>
    Private mIsRtxChange As Boolean

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Detaches the handlers that the constructor attached, using the same mPopup and mNoRemove
    ''' conditions so that only handlers that were actually added are removed.
    ''' </summary>
    Protected Sub Dispose(disposing As Boolean)
        If disposing Then
            RemoveHandler mTxt.TextChanged, AddressOf mTxt_TextChanged
            If mPopup IsNot Nothing Then
                RemoveHandler mPopup.ItemClicked, AddressOf mPopup_Clicked
                If mNoRemove = False Then
                    RemoveHandler mPopup.KeyDown, AddressOf mPopup_KeyDown
                End If
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Compared one character at a time in SplitText and counted as one character in
    ''' InsertFieldToTextBox, so both markers are expected to be single characters.
    ''' </summary>
    Public fieldStart As String = StringTable.GetString90()
    Public fieldEnd As String = StringTable.GetString91()

    Public Sub New(rTx As RichTextBox, Popup As ContextMenuStrip, listFieldWildCards As List(Of String),
                   Optional savedTexts As List(Of String) = Nothing, Optional NoDelToRemove As Boolean = False)
        mTxt = rTx
        ' The form is looked up once here. If the box is not yet on a form, this is Nothing.
        mForm = rTx.FindForm
        AddHandler mTxt.TextChanged, AddressOf mTxt_TextChanged
        mFieldWildcards = listFieldWildCards
        mSavedTexts = savedTexts
        mNoRemove = NoDelToRemove
        mPopup = Popup
        If mPopup IsNot Nothing Then
            ' The menu is built before the handlers are attached and before it is assigned to the
            ' box.
            mPopup_Load()
            AddHandler mPopup.ItemClicked, AddressOf mPopup_Clicked
            If mNoRemove = False Then
                AddHandler mPopup.KeyDown, AddressOf mPopup_KeyDown
            End If
            mTxt.ContextMenuStrip = mPopup
        End If
    End Sub

#Region " ...::: mPopup :::..."

    ''' <summary>
    ''' Clears the menu and rebuilds it in a fixed order: three commands, a separator, the fields
    ''' submenu, and then the saved texts if any exist. The item counts 5 and 6 checked in
    ''' AddSaveText and mPopup_KeyDown depend on this order.
    ''' </summary>
    Private Sub mPopup_Load()
        mPopup.Items.Clear()
        Dim Items As New List(Of ToolStripItem)
        Dim iTem As ToolStripMenuItem

        ' Copy
        iTem = New ToolStripMenuItem
        iTem.Name = StringTable.GetString92()
        iTem.ShortcutKeys = Keys.C Or Keys.Control
        iTem.Size = New System.Drawing.Size(186, 22)
        iTem.Text = StringTable.GetString35()
        Items.Add(iTem)

        ' Paste
        iTem = New ToolStripMenuItem
        iTem.Name = StringTable.GetString93()
        iTem.ShortcutKeys = Keys.V Or Keys.Control
        iTem.Size = New System.Drawing.Size(186, 22)
        iTem.Text = StringTable.GetString43()
        Items.Add(iTem)

        ' Markieren
        iTem = New ToolStripMenuItem
        iTem.Name = StringTable.GetString94()
        iTem.ShortcutKeys = Keys.A Or Keys.Control
        iTem.Size = New System.Drawing.Size(186, 22)
        iTem.Text = StringTable.GetString95()
        Items.Add(iTem)

        Dim itemSep As New ToolStripSeparator
        itemSep.Name = StringTable.GetString96()
        Items.Add(itemSep)


        ' FIELDS
        Dim take As Integer = 0

        iTem = New ToolStripMenuItem
        iTem.Name = StringTable.GetString97()
        iTem.Text = StringTable.GetString98()
        Items.Add(iTem)
        ' Classic
        Dim ItemFields As New List(Of ToolStripItem)
        Dim ItemField As ToolStripMenuItem
        ' take counts every wildcard, including blank ones that are skipped, so item name suffixes
        ' follow the wildcard's position in the list.
        For Each fld As String In mFieldWildcards
            take += 1
            If fld.Trim <> StringTable.GetString0() Then
                ItemField = New ToolStripMenuItem
                ItemField.Name = StringTable.GetString99() & take.ToString
                ItemField.Size = New System.Drawing.Size(186, 22)
                ItemField.Text = fld.Trim
                ItemFields.Add(ItemField)
            End If
        Next
        iTem.DropDownItems.AddRange(ItemFields.ToArray)
        ' Clicks inside the submenu arrive with the submenu item as sender, which is how
        ' mPopup_Clicked tells them apart from top-level clicks.
        AddHandler iTem.DropDownItemClicked, AddressOf mPopup_Clicked

        ' SAVED TEXTS SUBMENU 
        If mSavedTexts IsNot Nothing AndAlso mSavedTexts.Count > 0 Then

            itemSep = New ToolStripSeparator
            itemSep.Name = StringTable.GetString96()
            Items.Add(itemSep)

            ' Remembered so that mPopup_KeyDown can remove it again once the last saved text is
            ' gone.
            mSaveTextSeparator = itemSep

            For Each txt As String In mSavedTexts
                mSaveTextCounter += 1
                ItemField = New ToolStripMenuItem
                ItemField.Name = StringTable.GetString100() & mSaveTextCounter.ToString
                ItemField.Text = txt
                Items.Add(ItemField)
                If mNoRemove = False Then
                    ItemField.ToolTipText = StringTable.GetString101()
                End If
            Next
        End If
        ' All items are added in one batch while layout is suspended.
        mPopup.SuspendLayout()
        mPopup.Items.AddRange(Items.ToArray)
        mPopup.ResumeLayout()
    End Sub


    ''' <summary>
    ''' Adds a saved text to both the list and the menu, ignoring it when it matches an existing
    ''' entry without regard to case. A new item is appended at the end of the menu.
    ''' </summary>
    Public Sub AddSaveText(text As String)
        If text = StringTable.GetString0() Then
            Exit Sub
        End If
        Dim upper As String = text.ToUpper
        For Each t As String In mSavedTexts
            If upper = t.ToUpper Then
                ' bereits vorhanden
                Exit Sub
            End If
        Next
        mPopup.SuspendLayout()
        ' Five items means only the base entries exist (three commands, separator, fields
        ' submenu), so this is the first saved text and it needs its own separator.
        If mPopup.Items.Count = 5 Then
            mSaveTextSeparator = New ToolStripSeparator
            mPopup.Items.Add(mSaveTextSeparator)
        End If
        Dim ItemField As ToolStripMenuItem
        ItemField = New ToolStripMenuItem
        mSaveTextCounter += 1
        ItemField.Name = StringTable.GetString100() & mSaveTextCounter.ToString
        ItemField.Text = text
        mSavedTexts.Add(text)
        If mNoRemove = False Then
            ItemField.ToolTipText = StringTable.GetString101()
        End If
        mPopup.Items.Add(ItemField)
        mPopup.ResumeLayout()
    End Sub
#End Region

#Region " ...::: TEXT CHANGE :::..."

    ''' <summary>
    ''' Highlights fields. It walks the SplitText segments in a scratch RichTextBox, advancing pos
    ''' by each segment's length, formats field segments bold and ForestGreen and resets the font of
    ''' the others, then copies the scratch box's Rtf into mTxt. Assigning Rtf resets the caret, so
    ''' the selection is saved beforehand and restored afterwards.
    ''' </summary>
    Private Sub mTxt_TextChanged(sender As Object, e As EventArgs)
        If mIsRtxChange = True Then
            Exit Sub
        End If
        mIsRtxChange = True

        Dim list As List(Of String) = SplitText()

        Dim saveSelectionStart As Integer = mTxt.SelectionStart
        Dim saveSelectionLength As Integer = mTxt.SelectionLength

        Dim pos As Integer = 0
        ' Formatting is done off-screen so that mTxt itself is changed in one assignment.
        Dim t2 As New RichTextBox
        t2.Text = mTxt.Text

        Dim posFont As New Font(mTxt.Font.FontFamily, mTxt.Font.Size, FontStyle.Bold)

        For Each field As String In list
            t2.SelectionStart = pos
            t2.SelectionLength = field.Length
            If checkTextIsField(field) = True Then
                t2.SelectionFont = posFont
                t2.SelectionColor = Color.ForestGreen
            Else
                t2.SelectionFont = t2.Font
            End If
            pos += field.Length
        Next
        mTxt.Rtf = t2.Rtf
        t2.Dispose()
        posFont.Dispose()
        mTxt.SelectionStart = saveSelectionStart
        mTxt.SelectionLength = saveSelectionLength

        mIsRtxChange = False
    End Sub

    Private Sub mTxt_KeyPress(sender As Object, e As KeyPressEventArgs)

    End Sub


    ''' <summary>
    ''' With the Delete key pressed, the selected menu item is removed if its name marks it as a
    ''' saved text. The first entry with equal text is dropped from mSavedTexts.
    ''' </summary>
    Private Sub mPopup_KeyDown(sender As Object, e As KeyEventArgs)
        Dim actualItem As ToolStripItem = Nothing
        actualItem = getActualPopupItem()
        If e.KeyCode = Keys.Delete Then
            If actualItem IsNot Nothing Then
                If actualItem.Name.Contains(StringTable.GetString102()) Then
                    For Each t As String In mSavedTexts
                        If t = actualItem.Text Then
                            mSavedTexts.Remove(t)
                            Exit For
                        End If
                    Next
                    mPopup.Items.Remove(actualItem)
                    ' Six items left means the separator is the only thing after the fields
                    ' submenu, so the separator is removed as well.
                    If mPopup.Items.Count = 6 Then
                        mPopup.Items.Remove(mSaveTextSeparator)
                        mSaveTextSeparator = Nothing
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the first top-level menu item whose Selected flag is set, or Nothing. Items inside
    ''' the fields submenu are not searched.
    ''' </summary>
    Private Function getActualPopupItem() As ToolStripItem
        For Each item As ToolStripItem In mPopup.Items
            If item.Selected = True Then
                Return item
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Sorts the segments relative to the caret. A segment that ends strictly before the caret goes
    ''' to txtBefore, one that starts after it goes to txtBehind, and one that touches it becomes
    ''' markedText if it is a field; otherwise it is appended to txtBefore and markedText is reset.
    ''' Example: for segments "ab" (0–2) and a three-character field (2–5) with the caret at 2, both
    ''' segments touch it, "ab" goes to txtBefore, and the field becomes markedText with cursorPos
    ''' 0.
    ''' </summary>
    Private Sub getActualMarkedText(ByRef markedText As String,
                                           ByRef cursorPos As Integer,
                                           ByRef txtBefore As String,
                                           ByRef txtBehind As String)

        Dim selStart As Integer = mTxt.SelectionStart
        Dim list As List(Of String) = SplitText()
        Dim takenChars As Integer = 0

        For Each o As String In list

            ' liegt das Feld vor dem Cursor?
            If selStart > takenChars + o.Length Then
                txtBefore &= o
            Else

                ' liegt das Feld hinter dem Cursor?
                If selStart < takenChars Then
                    txtBehind &= o
                Else
                    ' trifft der CursorBereich in das Feld?
                    markedText = o
                    ' Offset of the caret within the touched segment.
                    cursorPos = selStart - takenChars
                    If checkTextIsField(o) = True Then
                        If selStart = o.Length Then
                            selStart = 2
                        Else
                            selStart = 1
                        End If
                    Else
                        markedText = StringTable.GetString0()
                        txtBefore &= o
                    End If
                End If
            End If
            takenChars += o.Length
        Next
    End Sub

    ''' <summary>
    ''' Checks whether the first and last characters are the markers, strips them, and tests the
    ''' upper-cased inner text against each upper-cased wildcard with Like. For example, the
    ''' wildcard "NAME*" accepts an inner text of "Name1".
    ''' </summary>
    Public Function checkTextIsField(text As String) As Boolean
        ' hat die Klammern Anfang/Ende
        If text.Substring(0, 1) <> fieldStart Then
            Return False
        End If
        If text.Substring(text.Length - 1, 1) <> fieldEnd Then
            Return False
        End If

        ' kommt Klammernfeld dranne (identifier)
        text = text.ToUpper
        text = text.Substring(1, text.Length - 2)
        For Each fld As String In mFieldWildcards
            ' Like-Operator (mit Wildcards)
            If text Like fld.ToUpper Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Scans the text one character at a time. A fieldStart outside a field ends the pending plain
    ''' text and starts a field, and a fieldEnd inside a field closes it as its own segment.
    ''' Example: "ab" + fieldStart + "x" + fieldEnd + "c" gives three segments. Concatenated, the
    ''' segments always reproduce the full text, which the position arithmetic in mTxt_TextChanged
    ''' relies on.
    ''' </summary>
    Public Function SplitText() As List(Of String)

        Dim isBmField = False
        Dim z As String = StringTable.GetString0()
        Dim str As String = StringTable.GetString0()
        Dim RetList As New List(Of String)
        For i As Integer = 0 To mTxt.TextLength - 1
            z = mTxt.Text.Substring(i, 1)

            If isBmField = False And z = fieldStart Then
                ' Feldbeginn
                isBmField = True
                ' Wenn davor was war, dann das in die Liste einfügen
                If str <> StringTable.GetString0() Then
                    RetList.Add(str)
                End If
                str = z
            Else
                ' A fieldStart that appears while already inside a field is kept as an ordinary
                ' character.
                If isBmField = True And z = fieldEnd Then
                    ' Feldende   
                    str = str & z
                    ' Feld in Liste einfügen
                    RetList.Add(str)
                    ' neues Feld beginnt (es könnte aber auch ein ganz normaler String folgen)
                    str = StringTable.GetString0()
                    isBmField = False
                Else
                    str = str & z
                End If
            End If
        Next

        ' Rest (Text) aufnehmen
        If str <> StringTable.GetString0() Then
            ' The trailing remainder can also be a field that was never closed. It stays one
            ' segment, and checkTextIsField rejects it.
            RetList.Add(str)
        End If

        Return RetList

    End Function

    ''' <summary>
    ''' Handles both the top-level menu and the fields submenu. The item is found through its
    ''' Selected flag and its name, not through e.ClickedItem.
    ''' </summary>
    Private Sub mPopup_Clicked(sender As Object, e As ToolStripItemClickedEventArgs)
        If sender Is mPopup Then
            Dim itemClicked As ToolStripMenuItem = getActualPopupItem()
            If itemClicked Is Nothing Then
                Exit Sub
            End If
            If itemClicked.Name.Contains(StringTable.GetString35()) Then
                ' Copy
                mTxt.Copy()
            ElseIf itemClicked.Name.Contains(StringTable.GetString43()) Then
                ' Paste 
                mTxt.Paste()
            ElseIf itemClicked.Name.Contains(StringTable.GetString103()) Then
                ' Mark
                mTxt.SelectionStart = 0
                mTxt.SelectionLength = mTxt.Text.Length
            ElseIf itemClicked.Name.Contains(StringTable.GetString100()) Then
                mTxt.Text = itemClicked.Text
            End If
        Else
            ' Here the sender is the fields submenu item. The selected entry inside it is inserted
            ' as a field.
            Dim Field As ToolStripMenuItem = sender
            Dim Value As ToolStripMenuItem = Nothing
            ' Rückmeldung über angeklicktes Menüelement
            For Each iItemTop As ToolStripItem In Field.DropDownItems
                If iItemTop.Selected = True Then
                    Value = CType(iItemTop, ToolStripMenuItem)
                End If
            Next
            If Value IsNot Nothing AndAlso Value.Name.Contains(StringTable.GetString104()) Then
                ' ANWENDUNG als FIELD
                InsertFieldToTextBox(Value.Text)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lets callers reapply the highlighting, for example after the wildcard list has changed.
    ''' </summary>
    Public Sub UpdateTextChanged()
        mTxt_TextChanged(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Appends the name unless an entry equal to it without regard to case already exists. The
    ''' fields submenu is not rebuilt.
    ''' </summary>
    Public Sub AddFieldWildcardIfNotExist(fieldname As String)
        For Each field As String In mFieldWildcards
            If field.ToUpper = fieldname.ToUpper Then
                Exit Sub
            End If
        Next
        mFieldWildcards.Add(fieldname)
    End Sub

    ''' <summary>
    ''' Replaces the current selection with fieldStart, the name and fieldEnd. Setting Text raises
    ''' TextChanged, which highlights the result.
    ''' </summary>
    Public Sub InsertFieldToTextBox(fieldname As String, Optional addfield As Boolean = False)

        If addfield = True Then
            AddFieldWildcardIfNotExist(fieldname)
        End If
        Dim x As Integer = mTxt.SelectionStart
        Dim a As String = mTxt.Text.Substring(0, mTxt.SelectionStart)
        Dim b As String = mTxt.Text.Substring(mTxt.SelectionStart + mTxt.SelectionLength)
        mTxt.Text = a & fieldStart & fieldname & fieldEnd & b
        ' The +2 skips both markers, so the caret lands right after the inserted field.
        mTxt.SelectionStart = x + fieldname.Length + 2

    End Sub
#End Region

End Class
End Namespace
