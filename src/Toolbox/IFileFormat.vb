' Declares a delegate type for handlers that take one file path string.
Namespace Toolbox
    Public Delegate Sub OpenNewSaveSaveAsEvent(ByVal filepath As String)
End Namespace
