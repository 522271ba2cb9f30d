Namespace My

  Partial Friend Class MyApplication

    ''' <summary>
    ''' Keeps the application running after any unhandled exception; the Debug output appears only
    ''' in builds with DEBUG defined.
    ''' </summary>
    Private Sub MyApplication_UnhandledException(sender As Object, e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
      ' Do not automatically exit on unhandled exception
      e.ExitApplication = False
      ' Send message to the debug window
      Debug.WriteLine("*** Fatal error of type: " & e.Exception.GetType.ToString)
      Debug.WriteLine(e.Exception.Message)
    End Sub

    Private Sub MyApplication_NetworkAvailabilityChanged(sender As Object, e As Microsoft.VisualBasic.Devices.NetworkAvailableEventArgs) Handles Me.NetworkAvailabilityChanged

    End Sub
  End Class
End Namespace
