''' <summary>
''' Holds the report being printed, separately for each thread. SetSessionContext creates the
''' calling thread's PrintingContext on first use and then replaces its report; GetSessionContext
''' returns Nothing on a thread that never set one.
''' </summary>
Public Class PrintingContext
	Public Property CurrentReport As ReportsConfiguration.Report
End Class
Public Module PrintingSessionManager
	Private ReadOnly sessionContext As New Threading.ThreadLocal(Of PrintingContext)
	Public Sub SetSessionContext(currentReport As ReportsConfiguration.Report)
		Dim ctx = sessionContext.Value
		If ctx Is Nothing Then
			ctx = New PrintingContext()
			sessionContext.Value = ctx
		End If
		ctx.CurrentReport = currentReport
	End Sub
	Public Function GetSessionContext() As PrintingContext
		Return sessionContext.Value
	End Function
End Module
