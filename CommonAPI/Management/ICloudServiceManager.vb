Namespace Management

Public Interface ICloudServiceManager

    ''' <summary>
    ''' Event when a service is completed (sent to the server by an agent or manager)
    ''' </summary>
    ''' <param name="status">Collection of data</param>
    ''' <param name="e">Last object</param>
    Event ServiceUpdateComplete(status As CloudManager.CloudTransactionStatus, e As CloudService)

    ''' <summary>
    ''' Event when data is pulled from the database by the manager
    ''' </summary>
    ''' <param name="e">List based on the command</param>
    Event gotData(e As List(Of CloudService))

    ''' <summary>
    ''' Get all the service instances using the given project, client code and computer id
    ''' </summary>
    ''' <param name="project">Must be implemented when updates will be sent in bulk</param>
    ''' <param name="clientCode">Client code</param>
    ''' <param name="computerID">Should be unique</param>
    ''' <returns></returns>
    Function getServices(ByVal project As String, ByVal clientCode As String, ByVal computerID As String) As List(Of CloudService)
    ''' <summary>
    ''' Update the status of the service.
    ''' </summary>
    ''' <param name="Current">Service to update</param>
    ''' <param name="computerID">Server ID</param>
    ''' <remarks>This must be async</remarks>
    Sub updateServiceStatus(ByVal Current As CloudService, ByVal computerID As String)

    ''' <summary>
    ''' Update multiple configs
    ''' </summary>
    ''' <param name="Configs">Configs to update</param>
    ''' <param name="computerID">Server ID</param>
    Sub updateConfigMulti(ByVal Configs As List(Of CloudConfig), ByVal computerID As String)
    ''' <summary>
    ''' Update the config variable
    ''' </summary>
    ''' <param name="Current">Configuration object to update</param>
    ''' <param name="computerID">Requesting server</param>
    ''' <remarks>This must be async</remarks>
    Sub updateConfig(ByVal Current As CloudConfig, ByVal computerID As String)
    ''' <summary>
    ''' Get the configvariable(s)
    ''' </summary>
    ''' <param name="project">All projects is *</param>
    ''' <param name="clientCode">All client codes are *</param>
    ''' <param name="name">* is get all under the client code</param>
    ''' <param name="computerID">Last updated on time, null will return latest</param>
    ''' <returns></returns>
    Function getConfig(ByVal project As String, ByVal clientCode As String, ByVal name As String, ByVal computerID As String) As List(Of CloudConfig)

    ''' <summary>
    ''' Deletes the service from the update list:
    ''' </summary>
    ''' <param name="srv"></param>
    ''' <remarks>This is an EMERGENCY call and SHOULD NOT be used unless agreed with the monitor team</remarks>
    Sub deleteService(srv As CloudService)

End Interface

End Namespace
