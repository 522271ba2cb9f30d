Public Interface ICommandManager

    ''' <summary>
    ''' Gets the commands given a client code, project and name. Specify * for all.
    ''' </summary>
    ''' <param name="client"></param>
    ''' <param name="project"></param>
    ''' <param name="name"></param>
    ''' <returns>A list of commands which is not completed and to be executed on the agent</returns>
    ''' <remarks></remarks>
    Function getCommands(ByVal client As String, ByVal project As String, ByVal name As String) As List(Of CloudCommand)

    ''' <summary>
    ''' Updates the command using the Id and the new status
    ''' </summary>
    ''' <param name="id"></param>
    ''' <param name="status"></param>
    Sub updateStatus(ByVal id As Integer, ByVal status As Integer)

End Interface
