Imports Jint
Imports Jint.Native

''' <summary>
''' Runs the control panel's JavaScript (src\scripts\*.js, cloud documents) on Jint. The scripts
''' see the managers as serviceManager, owinManager, smartCardManager and notificationManager,
''' and the methods the program sets with SetMethod.
''' </summary>
Public Class DynamicScriptManager
    Implements IServiceManager

    ''' <summary>A page that scripts drive: its frame, its commands and its navigation.</summary>
    Public Interface IPageConnector(Of T)
        Property Host As System.Windows.Controls.Frame
        Function SendCommand(Of Z, R)(command As String, value As Z) As R
        Function SendCommand(Of Z, R)(command As String, ParamArray args As Z()) As R
        Function GoBack() As Object
        Function GoForward() As Object
    End Interface

    Public Event StatusChanged As IServiceManager.StatusChangedEventHandler Implements IServiceManager.StatusChanged

    Private _status As ServiceStatus = ServiceStatus.Stopped
    ''' <summary>Running while a script runs, Error after one failed.</summary>
    Public Property Status As ServiceStatus Implements IServiceManager.Status
        Get
            Return _status
        End Get
        Set(value As ServiceStatus)
            If value = _status Then Return
            _status = value
            RaiseEvent StatusChanged(Me, value)
        End Set
    End Property

    Private ReadOnly engine As New Engine()

    Public Sub New(sm As ServiceManager, om As OwinManager, scm As SmartCardManager, nm As NotificationManager)
        engine.SetValue("serviceManager", sm)
        engine.SetValue("owinManager", om)
        engine.SetValue("smartCardManager", scm)
        engine.SetValue("notificationManager", nm)
    End Sub

    ''' <summary>Makes method callable from scripts as name; Nothing takes it away.</summary>
    Public Sub SetMethod(name As String, method As [Delegate])
        SyncLock engine
            If method Is Nothing Then
                engine.SetValue(name, JsValue.Undefined)
            Else
                engine.SetValue(name, method)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' "script" runs the source given (alone or first in args); any other name calls that script
    ''' function with args. Returns the result as text ("null" for null), Nothing for undefined.
    ''' Script errors are thrown.
    ''' </summary>
    Public Function Execute(name As String, args As Object) As Object
        Dim values As Object() = If(args Is Nothing, New Object() {}, If(TypeOf args Is Object(), CType(args, Object()), {args}))
        SyncLock engine
            Status = ServiceStatus.Running
            Try
                Dim result As JsValue
                If name = "script" Then
                    result = engine.Evaluate(CStr(values(0)))
                Else
                    result = engine.Invoke(name, values)
                End If
                Status = ServiceStatus.Stopped
                Return If(result.IsUndefined(), Nothing, result.ToString())
            Catch ex As Exception
                CommonAPI.Debugger.Log("Script " & name & " failed: " & ex.Message)
                Status = ServiceStatus.Error
                Throw
            End Try
        End SyncLock
    End Function

End Class
