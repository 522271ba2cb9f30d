''' <summary>
''' Code-behind for the XAML view; its full name must match x:Class.
''' </summary>
Public Class ReportSettingsViewer
End Class
