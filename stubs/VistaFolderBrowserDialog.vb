' Stand-in for Ookii.Dialogs' VistaFolderBrowserDialog, which no package registry serves here: it
' hands on to the Windows Forms FolderBrowserDialog.
Namespace Ookii.Dialogs
Public Class VistaFolderBrowserDialog
    Private ReadOnly dialog As New FolderBrowserDialog

    Public Property SelectedPath As String
        Get
            Return dialog.SelectedPath
        End Get
        Set(ByVal value As String)
            dialog.SelectedPath = value
        End Set
    End Property

    Public Property Description As String
        Get
            Return dialog.Description
        End Get
        Set(ByVal value As String)
            dialog.Description = value
        End Set
    End Property

    ''' <summary>
    ''' Kept for the callers; FolderBrowserDialog always shows the description inside the dialog.
    ''' </summary>
    Public Property UseDescriptionForTitle As Boolean

    Public Function ShowDialog() As DialogResult
        Return dialog.ShowDialog()
    End Function
End Class
End Namespace
