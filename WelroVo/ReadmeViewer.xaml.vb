''' <summary>
''' Declares an empty code-behind class with no members or logic of its own.
''' </summary>
Public Class ReadmeViewer

End Class
