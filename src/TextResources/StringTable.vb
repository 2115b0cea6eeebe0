Namespace TextResources
''' <summary>
''' The library's texts, one Shared function an entry. GetString86 is the licence password: a new
''' Guid's text on every call, so no caller can know it.
''' </summary>
Friend Class StringTable
    Public Shared Function GetString0() As String
        Return ""
    End Function
    ''' <summary>
    ''' The texts for adding files and a folder, matching the file list's Add and AddFolder actions
    ''' that the host form and the tests drive.
    ''' </summary>
    Public Shared Function GetString1() As String
        Return "Add files"
    End Function
    Public Shared Function GetString2() As String
        Return "Add a folder"
    End Function
    Public Shared Function GetString3() As String
        Return "Toolbox 2"
    End Function
    Public Shared Function GetString4() As String
        Return "Add the files of the subfolders too?"
    End Function
    Public Shared Function GetString5() As String
        Return "*."
    End Function
    ''' <summary>
    ''' When a folder can't be read, the report starts with this text, then a newline, then the
    ''' folder's path, as the file list's tests assert.
    ''' </summary>
    Public Shared Function GetString6() As String
        Return "This folder can't be read:"
    End Function
    ''' <summary>
    ''' Joins the extensions in the file type caption: the filter "txt; csv" becomes "txt, csv"
    ''' inside the caption.
    ''' </summary>
    Public Shared Function GetString7() As String
        Return ", "
    End Function
    ''' <summary>
    ''' Together with GetString5 this builds the patterns: "*." + "txt" for the first extension,
    ''' then ";*." + "csv" for each later one, giving "*.txt;*.csv".
    ''' </summary>
    Public Shared Function GetString8() As String
        Return ";*."
    End Function
    ''' <summary>
    ''' "Files (" + "txt, csv" + ")|" + "*.txt;*.csv" gives "Files (txt, csv)|*.txt;*.csv". The bar
    ''' splits the caption from the patterns, as a file dialog's Filter needs, and the tests see
    ''' "Files (txt, csv)" as the type shown.
    ''' </summary>
    Public Shared Function GetString9() As String
        Return "Files ("
    End Function
    Public Shared Function GetString10() As String
        Return ")|"
    End Function
    ''' <summary>
    ''' The tag words in capitals. The tests' menu items tagged "open", "REMOVE" and "clear" all run
    ''' their actions, so tags are matched regardless of case.
    ''' </summary>
    Public Shared Function GetString11() As String
        Return "ADDFOLDER"
    End Function
    Public Shared Function GetString12() As String
        Return "ADD"
    End Function
    Public Shared Function GetString13() As String
        Return "REMOVE"
    End Function
    Public Shared Function GetString14() As String
        Return "RELOAD"
    End Function
    Public Shared Function GetString15() As String
        Return "OPEN"
    End Function
    Public Shared Function GetString16() As String
        Return "CLEAR"
    End Function
    ''' <summary>
    ''' SendKeys notation for the Tab key.
    ''' </summary>
    Public Shared Function GetString17() As String
        Return "{TAB}"
    End Function
    Public Shared Function GetString18() As String
        Return " "
    End Function
    ''' <summary>
    ''' The entry standing for every value in a filter list.
    ''' </summary>
    Public Shared Function GetString19() As String
        Return "(All)"
    End Function
    Public Shared Function GetString20() As String
        Return "Filter"
    End Function
    ''' <summary>
    ''' Pieces with leading and trailing spaces, to be joined with counts placed between them.
    ''' </summary>
    Public Shared Function GetString21() As String
        Return " visible, "
    End Function
    Public Shared Function GetString22() As String
        Return " hidden, "
    End Function
    Public Shared Function GetString23() As String
        Return " rows"
    End Function
    Public Shared Function GetString24() As String
        Return " hidden columns"
    End Function
    ''' <summary>
    ''' DoubleBuffered is a protected member of Control, so its name as text is what reflection
    ''' needs to set it from outside the control.
    ''' </summary>
    Public Shared Function GetString25() As String
        Return "DoubleBuffered"
    End Function
    Public Shared Function GetString26() As String
        Return vbTab
    End Function
    ''' <summary>
    ''' In a file dialog's Filter format: the caption, a bar, then the pattern.
    ''' </summary>
    Public Shared Function GetString27() As String
        Return "CSV files (*.csv)|*.csv"
    End Function
    Public Shared Function GetString28() As String
        Return " "
    End Function
    ''' <summary>
    ''' explorer.exe with /select," followed by a path and the closing quote opens the path's folder
    ''' with that item highlighted; the quotes keep a path with spaces whole.
    ''' </summary>
    Public Shared Function GetString29() As String
        Return "explorer.exe"
    End Function
    Public Shared Function GetString30() As String
        Return "/select,"""
    End Function
    Public Shared Function GetString31() As String
        Return """"
    End Function
    ''' <summary>
    ''' These two texts are wrapped around a file name in one message.
    ''' </summary>
    Public Shared Function GetString32() As String
        Return "The file "
    End Function
    Public Shared Function GetString33() As String
        Return " could not be written or shown."
    End Function
    ''' <summary>
    ''' From here to GetString51, each even-numbered function gives a menu item's control name and
    ''' the next one gives its caption: mnuCopy with Copy, mnuFillDown with Fill down, and so on.
    ''' </summary>
    Public Shared Function GetString34() As String
        Return "mnuCopy"
    End Function
    Public Shared Function GetString35() As String
        Return "Copy"
    End Function
    Public Shared Function GetString36() As String
        Return "mnuFillDown"
    End Function
    Public Shared Function GetString37() As String
        Return "Fill down"
    End Function
    Public Shared Function GetString38() As String
        Return "mnuFillRight"
    End Function
    Public Shared Function GetString39() As String
        Return "Fill right"
    End Function
    Public Shared Function GetString40() As String
        Return "mnuFillLeft"
    End Function
    Public Shared Function GetString41() As String
        Return "Fill left"
    End Function
    Public Shared Function GetString42() As String
        Return "mnuPaste"
    End Function
    Public Shared Function GetString43() As String
        Return "Paste"
    End Function
    Public Shared Function GetString44() As String
        Return "mnuDelete"
    End Function
    Public Shared Function GetString45() As String
        Return "Delete"
    End Function
    Public Shared Function GetString46() As String
        Return "mnuUndo"
    End Function
    Public Shared Function GetString47() As String
        Return "Undo"
    End Function
    Public Shared Function GetString48() As String
        Return "mnuRedo"
    End Function
    Public Shared Function GetString49() As String
        Return "Redo"
    End Function
    Public Shared Function GetString50() As String
        Return "mnuShowHideColumns"
    End Function
    Public Shared Function GetString51() As String
        Return "Show/hide columns"
    End Function
    ''' <summary>
    ''' SendKeys notation for Ctrl+C: ^ stands for the Ctrl key.
    ''' </summary>
    Public Shared Function GetString52() As String
        Return "^c"
    End Function
    Public Shared Function GetString53() As String
        Return "Show or hide columns"
    End Function
    Public Shared Function GetString54() As String
        Return "----------"
    End Function
    ''' <summary>
    ''' "(All)" followed by the ';' separator of GetString56.
    ''' </summary>
    Public Shared Function GetString55() As String
        Return "(All);"
    End Function
    Public Shared Function GetString56() As String
        Return ";"
    End Function
    ''' <summary>
    ''' From here to GetString70 come the names and texts of the filter form's controls, paired as
    ''' above: cmdOK with OK, cmdCancel with Cancel, cmdReset with Reset and its tip.
    ''' </summary>
    Public Shared Function GetString57() As String
        Return "cmdOK"
    End Function
    Public Shared Function GetString58() As String
        Return "OK"
    End Function
    Public Shared Function GetString59() As String
        Return "cmdCancel"
    End Function
    Public Shared Function GetString60() As String
        Return "Cancel"
    End Function
    Public Shared Function GetString61() As String
        Return "cmdReset"
    End Function
    Public Shared Function GetString62() As String
        Return "Reset"
    End Function
    Public Shared Function GetString63() As String
        Return "Show all values again"
    End Function
    Public Shared Function GetString64() As String
        Return "lblKeys"
    End Function
    Public Shared Function GetString65() As String
        Return "Ctrl or Shift + click picks several values"
    End Function
    Public Shared Function GetString66() As String
        Return "lstItems"
    End Function
    Public Shared Function GetString67() As String
        Return "Pick a value or a recent condition"
    End Function
    ''' <summary>
    ''' A font family name, the classic default of Windows Forms controls.
    ''' </summary>
    Public Shared Function GetString68() As String
        Return "Microsoft Sans Serif"
    End Function
    Public Shared Function GetString69() As String
        Return "txFilter"
    End Function
    Public Shared Function GetString70() As String
        Return "frmFilter"
    End Function
    ''' <summary>
    ''' Menu item names and captions for the file buttons, paired as for the grid's menu: mnuOpen
    ''' with Open, mnuNew with New, mnuSave with Save, mnuSaveAs with Save as.
    ''' </summary>
    Public Shared Function GetString71() As String
        Return "mnuOpen"
    End Function
    Public Shared Function GetString72() As String
        Return "Open"
    End Function
    Public Shared Function GetString73() As String
        Return "mnuNew"
    End Function
    Public Shared Function GetString74() As String
        Return "New"
    End Function
    Public Shared Function GetString75() As String
        Return "mnuSave"
    End Function
    Public Shared Function GetString76() As String
        Return "Save"
    End Function
    Public Shared Function GetString77() As String
        Return "mnuSaveAs"
    End Function
    Public Shared Function GetString78() As String
        Return "Save as"
    End Function
    ''' <summary>
    ''' Texts of the file buttons' dialogs and messages; the two ending in ": " are followed by a
    ''' file name or an error text.
    ''' </summary>
    Public Shared Function GetString79() As String
        Return "Open a file"
    End Function
    Public Shared Function GetString80() As String
        Return "This file can't be opened: "
    End Function
    Public Shared Function GetString81() As String
        Return "Save the changes to the current file?"
    End Function
    Public Shared Function GetString82() As String
        Return "Unsaved changes"
    End Function
    Public Shared Function GetString83() As String
        Return "This file can't be saved: "
    End Function
    Public Shared Function GetString84() As String
        Return "Check that the folder can be written to."
    End Function
    Public Shared Function GetString85() As String
        Return "Error: "
    End Function
    ''' <summary>
    ''' The text is in the Guid's default format: 32 hexadecimal digits in five hyphen-separated
    ''' groups, 36 characters in all.
    ''' </summary>
    Public Shared Function GetString86() As String
        Return Guid.NewGuid().ToString()
    End Function
    Public Shared Function GetString87() As String
        Return "1"
    End Function
    Public Shared Function GetString88() As String
        Return "="
    End Function
    Public Shared Function GetString89() As String
        Return Environment.NewLine
    End Function
    ''' <summary>
    ''' The brackets that enclose a field in the text box, as in "[Name]" and "[Date1]" in the
    ''' example host's texts.
    ''' </summary>
    Public Shared Function GetString90() As String
        Return "["
    End Function
    Public Shared Function GetString91() As String
        Return "]"
    End Function
    ''' <summary>
    ''' Control names of the text box's menu items, with the captions Select all and Fields and the
    ''' tip for removing a saved text.
    ''' </summary>
    Public Shared Function GetString92() As String
        Return "mnuCopyText"
    End Function
    Public Shared Function GetString93() As String
        Return "mnuPasteText"
    End Function
    Public Shared Function GetString94() As String
        Return "mnuMarkAll"
    End Function
    Public Shared Function GetString95() As String
        Return "Select all"
    End Function
    Public Shared Function GetString96() As String
        Return "mnuSeparator"
    End Function
    Public Shared Function GetString97() As String
        Return "mnuFields"
    End Function
    Public Shared Function GetString98() As String
        Return "Fields"
    End Function
    Public Shared Function GetString99() As String
        Return "mnuFieldItem"
    End Function
    Public Shared Function GetString100() As String
        Return "mnuSavedText"
    End Function
    Public Shared Function GetString101() As String
        Return "Press Delete to remove this text"
    End Function
    Public Shared Function GetString102() As String
        Return "SavedText"
    End Function
    Public Shared Function GetString103() As String
        Return "Mark"
    End Function
    Public Shared Function GetString104() As String
        Return "FieldItem"
    End Function
    Public Shared Function GetString105() As String
        Return "."
    End Function
    Public Shared Function GetString106() As String
        Return ","
    End Function
End Class
End Namespace
