''' <summary>
''' A public class declared with no members, fields or methods.
''' </summary>
Public Class UpdateHelper

End Class
