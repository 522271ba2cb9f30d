Public Class StatusHelper
    ''' <summary>
    ''' The placeholder has no secure element behind it, so its status carries no tax rates.
    ''' </summary>
    Public Shared Function GetStatus() As StatusESDC
        Return New StatusESDC
    End Function
End Class
