Imports System.ServiceProcess

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class AuditServiceMain
    Inherits System.ServiceProcess.ServiceBase
    ''' <summary>
    ''' Shared so that every callback in the process reaches the same worker object.
    ''' </summary>
    Public Shared Property AuditServiceInstance As AuditService
    Public Sub New()
        MyBase.New()
        '  This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Public Sub Initialize()

        NetworkWorker.LogToFile("Initializing windows service...")
        AuditServiceInstance = New AuditService(Me)


    End Sub

    ''' <summary>
    ''' Each start builds a new worker and replaces any earlier one.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. This method should set things
        ' in motion so your service can do its work.
        AuditServiceInstance = New AuditService(Me)

    End Sub

    ''' <summary>
    ''' The timer is stopped before the base pause completes, so no work starts while paused.
    ''' </summary>
    Protected Overrides Sub OnPause()
        AuditServiceInstance.DisableTimer()
        MyBase.OnPause()
    End Sub

    Protected Overrides Sub OnContinue()
        AuditServiceInstance.EnableTimer()

        MyBase.OnContinue()

    End Sub
    ''' <summary>
    ''' A custom command can arrive when no worker exists yet, so one is created on demand before
    ''' the command is passed on.
    ''' </summary>
    Protected Overrides Sub OnCustomCommand(command As Integer)
        MyBase.OnCustomCommand(command)
        If AuditServiceInstance Is Nothing Then
            Initialize()
        End If
        AuditServiceInstance.OnCustomCommand(command)
    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        AuditServiceInstance.DisableTimer()
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer


    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' This process hosts only this one service.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New AuditServiceMain()}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)


    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "WelroVo.AuditService"
        Me.CanPauseAndContinue = True
    End Sub

End Class
