' Stand-in for IIS (Microsoft.Web.Administration), which is not served and has no host here.
' It holds only the members CommonAPI's WebManager calls. Sites, applications, virtual
' directories and application pools live in memory for the life of the process, shared by
' every ServerManager, and are seen both as objects (Sites, ApplicationPools) and as the
' applicationHost configuration's elements (GetApplicationHostConfiguration), as in IIS.
' There are no worker processes and no requests: WorkerProcesses is always empty.
Namespace Microsoft.Web.Administration

    Public Enum ServerState
        Starting
        Started
        Stopping
        Stopped
        Unknown
    End Enum

    Public Enum WorkerProcessState
        Starting
        Running
        Stopping
        Unknown
    End Enum

    Public Enum ManagedPipelineMode
        Integrated = 0
        Classic = 1
    End Enum

    Public Class ServerManager
        Private Shared ReadOnly _sites As New SiteCollection
        Private Shared ReadOnly _pools As New ApplicationPoolCollection
        Private Shared ReadOnly _sections As New Dictionary(Of String, ConfigurationSection)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property Sites As SiteCollection
            Get
                Return _sites
            End Get
        End Property

        Public ReadOnly Property ApplicationPools As ApplicationPoolCollection
            Get
                Return _pools
            End Get
        End Property

        Public ReadOnly Property WorkerProcesses As New List(Of WorkerProcess)

        ''' <summary>
        ''' Each call returns a new Configuration with no state of its own, and every one of them
        ''' reads the same shared sections. A change made through one shows at once in every other,
        ''' without CommitChanges, whereas IIS writes configuration changes only when CommitChanges
        ''' runs.
        ''' </summary>
        Public Function GetApplicationHostConfiguration() As Configuration
            Return New Configuration
        End Function

        ''' <summary>Changes are kept in memory as they are made, so there is nothing left to write.</summary>
        Public Sub CommitChanges()
        End Sub

        Friend Shared Function GetWebSection(siteName As String, path As String, sectionPath As String) As ConfigurationSection
            Dim key = siteName & "|" & path & "|" & sectionPath
            SyncLock _sections
                If Not _sections.ContainsKey(key) Then _sections(key) = New ConfigurationSection(sectionPath)
                Return _sections(key)
            End SyncLock
        End Function
    End Class

    Public Class WebConfigurationManager
        Public Shared Function GetSection(siteName As String, path As String, sectionPath As String) As ConfigurationSection
            Return ServerManager.GetWebSection(siteName, path, sectionPath)
        End Function
    End Class

    ''' <summary>The applicationHost configuration: its sites section is the server's site list.</summary>
    Public Class Configuration
        Public Function GetSection(sectionPath As String) As ConfigurationSection
            If String.Equals(sectionPath, "system.applicationHost/sites", StringComparison.OrdinalIgnoreCase) Then
                Return New ConfigurationSection(sectionPath, New ServerManager().Sites)
            End If
            ' Any other section starts with no attributes, so reading one gives Nothing where IIS
            ' would give the default that its schema defines.
            Return ServerManager.GetWebSection("", "", sectionPath)
        End Function
    End Class

    Public Class ConfigurationAttribute
        Public Property Name As String
        Public Property Value As Object
    End Class

    Public Class ConfigurationElement
        Private ReadOnly _attributes As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private _children As ConfigurationElementCollection

        Public Sub New(tagName As String)
            ElementTagName = tagName
        End Sub

        Public ReadOnly Property ElementTagName As String

        Default Public Property Item(attributeName As String) As Object
            Get
                Return GetAttributeValue(attributeName)
            End Get
            Set(value As Object)
                ' Any attribute name is accepted here; IIS refuses a name that the element's
                ' schema does not define.
                _attributes(attributeName) = value
            End Set
        End Property

        Public Function GetAttributeValue(attributeName As String) As Object
            Dim value As Object = Nothing
            _attributes.TryGetValue(attributeName, value)
            Return value
        End Function

        Public ReadOnly Property Attributes As IEnumerable(Of ConfigurationAttribute)
            Get
                Return _attributes.Select(Function(a) New ConfigurationAttribute With {.Name = a.Key, .Value = a.Value}).ToList
            End Get
        End Property

        ''' <summary>The element's child elements (a site's applications, an application's virtual directories).</summary>
        Public Function GetCollection() As ConfigurationElementCollection
            If _children Is Nothing Then _children = CreateChildren()
            Return _children
        End Function

        Protected Overridable Function CreateChildren() As ConfigurationElementCollection
            Return New ConfigurationElementCollection
        End Function
    End Class

    Public Class ConfigurationSection
        Inherits ConfigurationElement
        Private ReadOnly _collection As ConfigurationElementCollection

        Friend Sub New(sectionPath As String, Optional collection As ConfigurationElementCollection = Nothing)
            MyBase.New(sectionPath)
            _collection = collection
        End Sub

        Protected Overrides Function CreateChildren() As ConfigurationElementCollection
            Return If(_collection, New ConfigurationElementCollection)
        End Function
    End Class

    Public Class ConfigurationElementCollection
        Implements IEnumerable
        Protected ReadOnly Items As New List(Of ConfigurationElement)

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Overridable Function CreateElement(tagName As String) As ConfigurationElement
            Return New ConfigurationElement(tagName)
        End Function

        Public Sub Add(element As ConfigurationElement)
            Items.Add(element)
        End Sub

        Public Sub Remove(element As ConfigurationElement)
            Items.Remove(element)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class ConfigurationElementCollection(Of T As ConfigurationElement)
        Inherits ConfigurationElementCollection
        Implements IEnumerable(Of T)

        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                Return DirectCast(Items(index), T)
            End Get
        End Property

        Public Function IndexOf(element As T) As Integer
            Return Items.IndexOf(element)
        End Function

        Public Sub RemoveAt(index As Integer)
            Items.RemoveAt(index)
        End Sub

        Private Function GetTypedEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return Items.Cast(Of T).GetEnumerator()
        End Function
    End Class

    Public Class Site
        Inherits ConfigurationElement
        Private _state As ServerState = ServerState.Started

        Public Sub New()
            MyBase.New("site")
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return GetAttributeValue("name")
            End Get
        End Property

        Public ReadOnly Property Bindings As New BindingCollection
        Public ReadOnly Property LogFile As New ConfigurationElement("logFile")

        Public ReadOnly Property Applications As ApplicationCollection
            Get
                Return GetCollection()
            End Get
        End Property

        Public ReadOnly Property State As ServerState
            Get
                Return _state
            End Get
        End Property

        Public Function Start() As ServerState
            _state = ServerState.Started
            Return _state
        End Function

        ''' <summary>
        ''' Start and Stop only change the stored state; nothing begins or stops answering on the
        ''' site's bindings.
        ''' </summary>
        Public Function [Stop]() As ServerState
            _state = ServerState.Stopped
            Return _state
        End Function

        Protected Overrides Function CreateChildren() As ConfigurationElementCollection
            Return New ApplicationCollection
        End Function
    End Class

    Public Class SiteCollection
        Inherits ConfigurationElementCollection(Of Site)

        Default Public Overloads ReadOnly Property Item(name As String) As Site
            Get
                Return Me.FirstOrDefault(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public Overrides Function CreateElement(tagName As String) As ConfigurationElement
            Return New Site
        End Function

        Public Overloads Function Add(name As String, bindingProtocol As String, bindingInformation As String, physicalPath As String) As Site
            If Item(name) IsNot Nothing Then Throw New ArgumentException("A site named " & name & " already exists.")
            Dim site As New Site
            site("name") = name
            site("id") = Count + 1
            site.Bindings.Add(bindingInformation, bindingProtocol)
            site.Applications.Add("/", physicalPath)
            Add(site)
            Return site
        End Function
    End Class

    Public Class Binding
        Public Property Protocol As String
        Public Property BindingInformation As String
    End Class

    Public Class BindingCollection
        Inherits List(Of Binding)

        ''' <summary>A binding that the site already has is refused, as IIS refuses it.</summary>
        Public Overloads Function Add(bindingInformation As String, bindingProtocol As String) As Binding
            If Exists(Function(b) b.BindingInformation = bindingInformation) Then
                Throw New ArgumentException("Cannot add duplicate binding " & bindingInformation)
            End If
            Dim binding As New Binding With {.Protocol = bindingProtocol, .BindingInformation = bindingInformation}
            Add(binding)
            Return binding
        End Function
    End Class

    Public Class Application
        Inherits ConfigurationElement

        Public Sub New()
            MyBase.New("application")
        End Sub

        Public ReadOnly Property Path As String
            Get
                Return GetAttributeValue("path")
            End Get
        End Property

        Public ReadOnly Property ApplicationPoolName As String
            Get
                Return GetAttributeValue("applicationPool")
            End Get
        End Property

        Public ReadOnly Property VirtualDirectories As VirtualDirectoryCollection
            Get
                Return GetCollection()
            End Get
        End Property

        Protected Overrides Function CreateChildren() As ConfigurationElementCollection
            Return New VirtualDirectoryCollection
        End Function
    End Class

    Public Class ApplicationCollection
        Inherits ConfigurationElementCollection(Of Application)

        Public Overrides Function CreateElement(tagName As String) As ConfigurationElement
            Return New Application
        End Function

        Public Overloads Function Add(path As String, physicalPath As String) As Application
            Dim app As New Application
            app("path") = path
            Dim dir As New VirtualDirectory
            dir("path") = "/"
            dir("physicalPath") = physicalPath
            app.VirtualDirectories.Add(dir)
            Add(app)
            Return app
        End Function
    End Class

    Public Class VirtualDirectory
        Inherits ConfigurationElement

        Public Sub New()
            MyBase.New("virtualDirectory")
        End Sub

        Public ReadOnly Property PhysicalPath As String
            Get
                Return GetAttributeValue("physicalPath")
            End Get
        End Property
    End Class

    Public Class VirtualDirectoryCollection
        Inherits ConfigurationElementCollection(Of VirtualDirectory)

        Public Overrides Function CreateElement(tagName As String) As ConfigurationElement
            Return New VirtualDirectory
        End Function
    End Class

    Public Class ApplicationPool
        Public Property Name As String
        Public Property ManagedRuntimeVersion As String = "v4.0"
        Public Property ManagedPipelineMode As ManagedPipelineMode = ManagedPipelineMode.Integrated
        Public Property QueueLength As Long = 1000
        Public Property AutoStart As Boolean = True
        Public Property Enable32BitAppOnWin64 As Boolean
        Public ReadOnly Property ProcessModel As New ApplicationPoolProcessModel
        Public ReadOnly Property Recycling As New ApplicationPoolRecycling
        Public Property State As ServerState = ServerState.Started

        Public Function Start() As ServerState
            State = ServerState.Started
            Return State
        End Function

        Public Function [Stop]() As ServerState
            State = ServerState.Stopped
            Return State
        End Function

        ''' <summary>
        ''' Recycle only sets the state to Started, exactly as Start does; no worker process is
        ''' restarted, whereas IIS recycles the pool's worker processes.
        ''' </summary>
        Public Function Recycle() As ServerState
            Return Start()
        End Function
    End Class

    Public Class ApplicationPoolCollection
        Inherits List(Of ApplicationPool)

        Default Public Overloads ReadOnly Property Item(name As String) As ApplicationPool
            Get
                Return Find(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public Overloads Function Add(name As String) As ApplicationPool
            If Item(name) IsNot Nothing Then Throw New ArgumentException("An application pool named " & name & " already exists.")
            Dim pool As New ApplicationPool With {.Name = name}
            Add(pool)
            Return pool
        End Function
    End Class

    Public Class ApplicationPoolProcessModel
        Public Property IdleTimeout As TimeSpan = TimeSpan.FromMinutes(20)
    End Class

    Public Class ApplicationPoolRecycling
        Public ReadOnly Property PeriodicRestart As New ApplicationPoolPeriodicRestart
    End Class

    Public Class ApplicationPoolPeriodicRestart
        Public Property Memory As Long
        Public Property PrivateMemory As Long
        Public Property Requests As Long
        Public Property Time As TimeSpan = TimeSpan.FromMinutes(1740)
        Public ReadOnly Property Schedule As New ScheduleCollection
    End Class

    Public Class Schedule
        Public Property Time As TimeSpan
    End Class

    Public Class ScheduleCollection
        Inherits List(Of Schedule)

        ''' <summary>A time that the schedule already holds is refused, as IIS refuses it.</summary>
        Public Overloads Function Add(time As TimeSpan) As Schedule
            If Exists(Function(s) s.Time = time) Then
                Throw New ArgumentException("Cannot add duplicate collection entry with value " & time.ToString())
            End If
            Dim item As New Schedule With {.Time = time}
            Add(item)
            Return item
        End Function
    End Class

    Public Class WorkerProcess
        Public Property AppPoolName As String
        Public Property ProcessId As Integer
        Public Property State As WorkerProcessState

        Public Function GetRequests(timeElapsedFilter As Integer) As List(Of Request)
            Return New List(Of Request)
        End Function
    End Class

    Public Class Request
        Public Property ClientIPAddr As String
        Public Property SiteId As Long
        Public Property Url As String
        Public Property TimeElapsed As Integer
        Public Property ProcessId As Integer
    End Class
End Namespace
