Imports System.Reflection

''' <summary>
''' Loads assemblies from their bytes into application domains of their own, calls their methods
''' there and unloads the domains. What is loaded is kept in shared tables, so every manager
''' sees the same assemblies and domains.
''' </summary>
Public Class AssemblyReflectionManager

    Public Enum AppDomainStatusType
        Loaded
        Unloaded
    End Enum

    ' Assembly name -> the loader that holds it in its domain.
    Private Shared _loadedAssemblies As New Dictionary(Of String, AssemblyLoader)
    Private Shared _appDomains As New Dictionary(Of String, AppDomain)

    ''' <summary>
    ''' Loads rawAssembly into the domain domainName, created when missing with basePath (or this
    ''' program's folder when empty) as its base folder. Returns the assembly's full name.
    ''' </summary>
    Public Function LoadAssembly(name As String, rawAssembly As Byte(), domainName As String, basePath As String) As String
        SyncLock _appDomains
            Dim domain As AppDomain = Nothing
            If Not _appDomains.TryGetValue(domainName, domain) Then
                Dim setup As New AppDomainSetup With {
                    .ApplicationBase = If(String.IsNullOrEmpty(basePath), AppDomain.CurrentDomain.BaseDirectory, basePath)
                }
                domain = AppDomain.CreateDomain(domainName, Nothing, setup)
                _appDomains(domainName) = domain
            End If
            Dim loader = CType(domain.CreateInstanceFromAndUnwrap(GetType(AssemblyLoader).Assembly.Location, GetType(AssemblyLoader).FullName), AssemblyLoader)
            Dim fullName = loader.Load(rawAssembly)
            _loadedAssemblies(name) = loader
            Return fullName
        End SyncLock
    End Function

    ''' <summary>The full name of the loaded assembly; "" when it is not loaded.</summary>
    Public Function GetAssemblyInfo(name As String) As String
        SyncLock _appDomains
            If Not _loadedAssemblies.ContainsKey(name) Then Return ""
            Return _loadedAssemblies(name).FullName
        End SyncLock
    End Function

    ''' <summary>
    ''' Calls methodName of typeName in the loaded assembly, on a new instance unless the method is
    ''' shared. The result crosses the domain boundary, so it must be serializable.
    ''' </summary>
    Public Function Execute(name As String, typeName As String, methodName As String, ParamArray args As Object()) As Object
        Dim loader As AssemblyLoader = Nothing
        SyncLock _appDomains
            If Not _loadedAssemblies.TryGetValue(name, loader) Then Throw New InvalidOperationException("Assembly " & name & " is not loaded.")
        End SyncLock
        Return loader.Execute(typeName, methodName, args)
    End Function

    ''' <summary>Forgets the assembly; its code stays in its domain until the domain is unloaded.</summary>
    Public Function UnloadAssembly(name As String) As Boolean
        SyncLock _appDomains
            Return _loadedAssemblies.Remove(name)
        End SyncLock
    End Function

    ''' <summary>
    ''' With Unloaded, unloads the domain and forgets the assemblies in it. False when no such
    ''' domain was created.
    ''' </summary>
    Public Function UnloadDomain(domainName As String, status As AppDomainStatusType) As Boolean
        Dim domain As AppDomain = Nothing
        SyncLock _appDomains
            If status <> AppDomainStatusType.Unloaded OrElse Not _appDomains.TryGetValue(domainName, domain) Then Return False
            _appDomains.Remove(domainName)
            For Each key In _loadedAssemblies.Where(Function(kv) kv.Value.DomainName = domainName).Select(Function(kv) kv.Key).ToList()
                _loadedAssemblies.Remove(key)
            Next
        End SyncLock
        AppDomain.Unload(domain)
        Return True
    End Function

    ''' <summary>Lives in the loaded assembly's domain.</summary>
    Friend Class AssemblyLoader
        Inherits MarshalByRefObject

        Private _assembly As Assembly

        Public Property FullName As String = ""
        Public Property DomainName As String = ""

        Public Function Load(rawAssembly As Byte()) As String
            _assembly = Assembly.Load(rawAssembly)
            FullName = _assembly.FullName
            DomainName = AppDomain.CurrentDomain.FriendlyName
            Return FullName
        End Function

        Public Function Execute(typeName As String, methodName As String, args As Object()) As Object
            If args Is Nothing Then args = New Object() {}
            Dim type = _assembly.GetType(typeName, True)
            Dim method = type.GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static).
                First(Function(m) m.Name = methodName AndAlso m.GetParameters().Length = args.Length)
            Dim target = If(method.IsStatic, Nothing, Activator.CreateInstance(type))
            Return method.Invoke(target, args)
        End Function

        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function
    End Class

End Class
