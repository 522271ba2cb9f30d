' Describes an application pool by name, along with its runtime, pipeline, recycling and limit
' settings. Each action is passed to WebManager.ApplicationPool, keyed by Name. Configure does
' nothing when the pool does not exist, so it never creates one. It passes only the bitness,
' restart and limit values. The runtime version, pipeline mode, queue length, idle timeout and
' AutoStart are not sent from here.
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports Newtonsoft.Json


Public Class JaltavelAppPool

    Enum PipelineMode
        ''' <summary>
        ''' The numbers are set explicitly, Classic 1 and Integrated 0, so they stay fixed even if
        ''' the members are reordered.
        ''' </summary>
        Classic = 1
        Integrated = 0
    End Enum

    Public Property Name As String
    Public Property ManagedRuntimeVersion As String = "v4.0"
    Public Property ManagedPipelineMode As PipelineMode = PipelineMode.Integrated

    Public Property QueueLength As Integer = 1000
    Public Property IdleTimeout As TimeSpan = TimeSpan.FromMinutes(1000)

    Public Property AutoStart As Boolean = True
    Public Property Is32Bit As Boolean = True

    ''' <summary>
    ''' A new TimeSpan is zero. This default, the zero limits below and the Nothing schedule are all
    ''' passed to Configure unchanged.
    ''' </summary>
    Public Property PeriodicRestartTime As New TimeSpan

    Public Property MemoryLimit As Long = 0
    Public Property PrivateMemory As Long = 0
    Public Property RequestsLimit As Long = 0
    Public Property RestartAfterInterval As New TimeSpan
    Public Property ScheduledRestart As List(Of TimeSpan) = Nothing

    Sub Recycle()
        CommonAPI.Management.WebManager.ApplicationPool.Recycle(Name, True)
    End Sub
    Sub Start()
        CommonAPI.Management.WebManager.ApplicationPool.Start(Name)
    End Sub
    Sub [Stop]()
        CommonAPI.Management.WebManager.ApplicationPool.Stop(Name)
    End Sub
    Sub Configure()
        If CommonAPI.Management.WebManager.ApplicationPool.DoesAppPoolExists(Name) Then
            CommonAPI.Management.WebManager.ApplicationPool.Configure(Name,
                                                                      Is32Bit,
                                                                      PeriodicRestartTime,
                                                                      MemoryLimit, PrivateMemory, RequestsLimit, RestartAfterInterval, ScheduledRestart)
        End If
    End Sub

End Class
