' Gets the Win32 handle of a WPF window and passes it to FileSystemHelper.GetFolder, together with
' an optional starting path, so the folder picker has an owner.
Imports System.Windows
Imports WelroVo.Core
Friend Class DialogHelper

    Public Shared Function ShowOpenFolderDialogAndReturn(Owner As Window, Optional selectedPath As String = "") As String
        Dim helper As System.Windows.Interop.WindowInteropHelper = New System.Windows.Interop.WindowInteropHelper(Owner)
        Dim hWnd As IntPtr = helper.Handle

        Return FileSystemHelper.GetFolder(hWnd, selectedPath)
    End Function

End Class
