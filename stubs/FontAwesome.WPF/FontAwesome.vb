' Stand-in for the FontAwesome.WPF package, which is not served: the two controls and the icon
' property that the control panel's XAML and code set. No icon font ships with it, so each control
' shows the name of its icon as text.
<Assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.fontawesome.io/icons/", "FontAwesome.WPF")>

Public Enum FontAwesomeIcon
    None
    Close
    Cog
    FileArchiveOutline
    FileTextOutline
    Save
    Trash
    Upload
End Enum

''' <summary>An icon shown inline as text.</summary>
Public Class FontAwesome
    Inherits TextBlock

    Public Shared ReadOnly IconProperty As DependencyProperty = DependencyProperty.Register("Icon", GetType(FontAwesomeIcon), GetType(FontAwesome),
        New PropertyMetadata(FontAwesomeIcon.None, Sub(d, e) CType(d, TextBlock).Text = If(CType(e.NewValue, FontAwesomeIcon) = FontAwesomeIcon.None, "", e.NewValue.ToString())))

    Public Property Icon As FontAwesomeIcon
        Get
            Return GetValue(IconProperty)
        End Get
        Set(value As FontAwesomeIcon)
            SetValue(IconProperty, value)
        End Set
    End Property
End Class

''' <summary>An icon that fills its place, as on a button.</summary>
Public Class ImageAwesome
    Inherits FontAwesome
End Class
