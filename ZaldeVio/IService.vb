''' <summary>
''' Contracts for polling work. A data source reloads an IList on a RefreshInterval, hands items out
''' through GetNext and keeps a reference to the worker consuming them. The worker runs Work,
''' reports Complete and exposes its running, availability and enabled state. The generic forms bind
''' both sides to item type T.
''' </summary>
Public Interface IServiceFinalizer(Of T)
    Function Process(ByVal data As T) As T
    Function Process() As T
End Interface
Public Interface IServiceWorker
    Sub Work()
    Function Complete() As Boolean

#Region "Properties"
    Property DataSource As IServiceDataSource

    Property IsRunning As Boolean
    Property IsAvailable As Boolean
    Property Enabled As Boolean
#End Region
End Interface
Public Interface IServiceWorker(Of T)
    Inherits IServiceWorker

    Overloads Function Complete(ByVal Item As T) As Boolean
    Property access_token As String
End Interface
Public Interface IServiceDataSource
    Property RefreshInterval As TimeSpan
    Property PreviousRefresh As DateTime
    Property DataSource As IList
    Function GetDataSource() As IList
    Property Worker As IServiceWorker 'passed reference to consuming worker
    Function GetNext(Of T)() As T
End Interface
''' <summary>
''' A data source whose consuming worker works on items of T.
''' </summary>
Public Interface IServiceDataSource(Of T)
    Inherits IServiceDataSource
    ''' <summary>
    ''' Shadows hides the untyped Worker, so callers holding only the base interface still see that
    ''' untyped property.
    ''' </summary>
    Shadows Property Worker As IServiceWorker(Of T)
End Interface
