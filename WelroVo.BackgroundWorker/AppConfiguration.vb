' Keeps the worker's settings in one shared instance, read on first use from the JSON file
' backgroundworker.config in the application's base directory, or built with defaults when the
' file is absent.
Imports Newtonsoft.Json

Class AppConfiguration

  Property StartOnBoot As Boolean = True

  Private Shared Property Instance() As AppConfiguration

  Shared Function GetInstance() As AppConfiguration
    ' Once cached, the file is not read again.
    If Instance IsNot Nothing Then
      Return Instance
    End If
    If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "\backgroundworker.config") Then
      Dim rawData As String = IO.File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory & "\backgroundworker.config")
      Instance = JsonConvert.DeserializeObject(Of AppConfiguration)(rawData)
      Return Instance
    End If
    ' With no file, defaults apply: StartOnBoot is True and the locations are empty.
    Instance = New AppConfiguration
    Return Instance
  End Function

  Sub Save()
    ' Writes the shared instance, not the object Save is called on.
    IO.File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory & "\backgroundworker.config", JsonConvert.SerializeObject(Instance, Formatting.Indented))
  End Sub

  Sub Load()
    If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "\backgroundworker.config") Then
      Dim rawData As String = IO.File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory & "\backgroundworker.config")
      ' Replaces the shared instance; objects obtained earlier keep their old values.
      Instance = JsonConvert.DeserializeObject(Of AppConfiguration)(rawData)
    End If
  End Sub
  Property WelroVoControlPanelLocation As String = ""
  Property WelroVoAuditServiceLocation As String = ""
  Property WelroVoWebServiceLocation As String = ""
  Property EnableSmartProcessRestart As Boolean = False
End Class
