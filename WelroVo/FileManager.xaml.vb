' Fills the window's tree view with a single drive node labelled X whose children are the
' top-level folders found under x:\. The drive and folder nodes come from two helper functions
' that only set the header text and look up a style by key in the window's own resources.
Imports System
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls



Public Class FileManager
    Public Property SelectedFolder As String
    Public Property SelectedFile As String

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        treeView.Items.Clear()
        Dim drive = addDrive("X", "CloudDrive")
        treeView.Items.Add(drive)
        ' Only the first level is listed. If x:\ is unavailable, the drive is shown without folders.
        Dim allfolders As String() = If(System.IO.Directory.Exists("x:\"), System.IO.Directory.GetDirectories("x:\"), {})
        For Each folder In allfolders
            ' GetFileName on a directory path yields its last segment, so x:\Docs becomes a node
            ' headed Docs.
            drive.Items.Add(addFolder(System.IO.Path.GetFileName(folder), "CloudFolder"))
        Next
    End Sub

    Public Function addDrive(letter As String, styleName As String) As TreeViewItem
        Dim drive As New TreeViewItem
        drive.Header = letter
        drive.Style = Resources(styleName)
        Return drive
    End Function
    Public Function addFolder(name As String, styleName As String) As TreeViewItem
        Dim fld As New TreeViewItem
        fld.Header = name
        fld.Style = Resources(styleName)
        Return fld
    End Function

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click

    End Sub
End Class
