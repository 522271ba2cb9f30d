''' <summary>
''' A list entry for an hour or a minute; its content is the number and DateTime the time it
''' belongs to.
''' </summary>
Public Class ListBoxTimeItem
    Inherits ListBoxItem

    Public Property DateTime As Date?
End Class
