' Wraps SQL Server access to three tables (config, services and projects). Each method opens its
' own connection and, on its normal path, closes and disposes it before returning. All queries
' take their connection string from SQL_CNN, which falls back to the SqlConnection app setting and
' then to a local DEV catalog when no string was supplied. Reads map each row into CloudConfig,
' CloudService or the nested Project type. Writes run an exists query first, use it to choose
' between UPDATE and INSERT, and return an integer that encodes both the branch taken and whether
' exactly one row was affected.
Imports System.Data.SqlClient
Imports System.Configuration

Namespace Data
Public Class Database
    ''' <summary>
    ''' The optional string becomes the connection string. Because the default is non-empty, the
    ''' SQL_CNN fallbacks apply only when a caller passes an empty string or Nothing.
    ''' </summary>
    Sub New(Optional DbConnection As String = "Data Source = localhost\sqlexpress;Initial Catalog = DEV;Integrated Security = True;")
        ' The helper objects receive this instance before SQL_CNN is assigned. ProjectsReader
        ' reads db.SQL_CNN only when one of its methods runs, so this order does not affect it.
        reader = New ProjectsReader(Me)
        Commands = New Commands(Me)
        ' db points back at this instance and is declared without a type, so every db.SQL_CNN read
        ' below is a late-bound call resolved at run time.
        db = Me
        SQL_CNN = DbConnection

    End Sub
    Property reader As ProjectsReader
    Property Commands As Commands
    Property db
    ''' <summary>
    ''' Backing store for SQL_CNN; it keeps whatever the setter or the fallback chain last put in
    ''' it.
    ''' </summary>
    Private Property _cnn As String
    Property SQL_CNN As String
        Get
            ' In VB, comparing Nothing with "" using = gives True, so both an unset and an empty
            ' value start the fallback chain. The chosen string is cached, so the app setting is
            ' read at most once per non-empty result.
            If (_cnn = "") Then
                _cnn = ConfigurationManager.AppSettings("SqlConnection")
                If String.IsNullOrEmpty(_cnn) Then
                    ' Used when neither the constructor nor the app setting supplied a string. The
                    ' literal spans several lines, so its line breaks and indentation are part of
                    ' the value.
                    _cnn = "Data Source=localhost\sqlexpress;
                            Initial Catalog=DEV;
                            Integrated Security=true;"
                End If


            End If

            Return _cnn
        End Get
        Set(value As String)
            _cnn = value
        End Set
    End Property
    ''' <summary>
    ''' Returns a new random Guid in its default hyphenated form: 36 characters in 8-4-4-4-12 hex
    ''' groups.
    ''' </summary>
    Function generateGUID() As String
        Return Guid.NewGuid().ToString()
    End Function
    ''' <summary>
    ''' Returns every config row for a client, project and name. The rows are narrowed to one
    ''' computer only when computerID is non-empty; an empty computerID returns the rows of all
    ''' computers.
    ''' </summary>
    Function getConfig(clientID As String, project As String, name As String, computerID As String) As List(Of CloudConfig)
        ' Nothing returns an empty list without touching the database, but an empty project string
        ' still runs the query.
        If (project Is Nothing) Then Return New List(Of CloudConfig)
        Dim cnnConnection As New SqlClient.SqlConnection(db.SQL_CNN)
        ' The computerID clause and its parameter use the same IsNullOrEmpty test below, so the
        ' SQL text and the parameter list stay in step and must change together.
        Dim cmdComand As New SqlClient.SqlCommand("select * from config WHERE client=@client And project=@project And name=@name " + If(String.IsNullOrEmpty(computerID), "", "And computerID=@computerID"), cnnConnection)
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@client", clientID))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@project", project))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@name", name))
        If Not String.IsNullOrEmpty(computerID) Then
            cmdComand.Parameters.Add(New SqlClient.SqlParameter("@computerID", computerID))
        End If
        cnnConnection.Open()
        Dim sdrConfigs As SqlClient.SqlDataReader = cmdComand.ExecuteReader()
        Dim lstConfigs As New List(Of CloudConfig)
        ' With no matching rows the loop is skipped and an empty list comes back, never Nothing.
        If (sdrConfigs.HasRows) Then
            While (sdrConfigs.Read())
                Dim srv As New CloudConfig
                srv.ID = sdrConfigs.GetValue(Of Integer)("id")
                srv.Name = sdrConfigs.GetNullableValue(Of String)("name")
                srv.Value = sdrConfigs.GetNullableValue(Of String)("value")
                srv.Key = sdrConfigs.GetNullableValue(Of String)("key")
                srv.Section = sdrConfigs.GetNullableValue(Of String)("section")
                srv.Parser = sdrConfigs.GetNullableValue(Of String)("parser")
                srv.File = sdrConfigs.GetNullableValue(Of String)("file")
                srv.Project = sdrConfigs.GetNullableValue(Of String)("project")
                srv.Client = sdrConfigs.GetNullableValue(Of Integer)("client")
                srv.computerID = sdrConfigs.GetNullableValue(Of String)("computerid")
                lstConfigs.Add(srv)
            End While
        End If
        cnnConnection.Close()
        cnnConnection.Dispose()
        Return lstConfigs
    End Function
    Function doesConfigExists(srv As CloudConfig) As Boolean
        Dim configExists As Boolean = False

        Dim cnnConnection As New SqlClient.SqlConnection(db.SQL_CNN)
        ' Each optional clause is paired with a parameter added under the same IsNullOrEmpty test,
        ' so no referenced parameter is ever left undeclared.
        Dim cmdComand As New SqlClient.SqlCommand("select * from config where 
            project=@project 
            and client=@client 
            and computerID=@computerID 
            and name=@name and [key]=@key " + If(String.IsNullOrEmpty(srv.Section),
                                    " and section is null", "and section=@section ") +
                                    If(Not String.IsNullOrEmpty(srv.File), " and [file]=@file",
                                         " and [file] is null") +
                        If(Not String.IsNullOrEmpty(srv.Parser), " and parser=@parser ", "") +
                        " order by modified desc", cnnConnection)

        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@name", srv.Name))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@client", srv.Client))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@project", srv.Project))
        If Not String.IsNullOrEmpty(srv.Section) Then
            cmdComand.Parameters.Add(New SqlClient.SqlParameter("@section", srv.Section.NullableValue()))
        End If

        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@key", srv.Key))
        If Not String.IsNullOrEmpty(srv.Parser) Then
            cmdComand.Parameters.Add(New SqlClient.SqlParameter("@parser", srv.Parser.NullableValue()))
        End If

        If Not String.IsNullOrEmpty(srv.File) Then
            cmdComand.Parameters.Add(New SqlClient.SqlParameter("@file", srv.File.NullableValue()))
        End If
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@computerID", srv.computerID))

        cnnConnection.Open()
        Dim sdrConfigs As SqlClient.SqlDataReader = cmdComand.ExecuteReader()
        Dim lstServices As New List(Of CloudService)
        ' Only the presence of rows is checked and they are never read, so the ORDER BY has no
        ' effect on the answer.
        If (sdrConfigs.HasRows) Then
            configExists = True
        End If
        cnnConnection.Close()
        cnnConnection.Dispose()
        Return configExists
    End Function
    ''' <summary>
    ''' Upserts one config row and returns a status code. It gives 1 when an existing row was
    ''' updated and 11 when a new row was inserted. It gives 0 or 10 when the update or insert did
    ''' not affect exactly one row or threw. Example: a new key takes the insert branch with 10,
    ''' then becomes 10 + 1 = 11 when ExecuteNonQuery returns 1.
    ''' </summary>
    Function updateConfig(srv As CloudConfig) As Integer
        Dim cnnConnection As New SqlClient.SqlConnection(db.SQL_CNN)
        Dim cmdComand As SqlClient.SqlCommand = Nothing
        Dim result As Integer = -1
        ' An empty key is rejected with 0 before any query runs; this is the same value a failed
        ' update returns.
        If (String.IsNullOrEmpty(srv.Key)) Then Return 0
        ' The existence check runs on its own connection and also filters on file and parser. The
        ' UPDATE below matches only on client, project, computerID, name, key and section. If the
        ' UPDATE hits more than one row, the count is not 1 and the result stays 0.
        If (doesConfigExists(srv)) Then

            cmdComand = New SqlClient.SqlCommand("update config 
            SET name=@name,
            [key]=@key,
            section=@section,
            [value]=@value,
            [file]=@file,
            parser=@parser
            WHERE client=@client AND project=@project and computerID=@computerID 
            and name=@name and [key]=@key " + If(String.IsNullOrEmpty(srv.Section),
                                        " and section is null", "and section=@section"), cnnConnection)

            ' Base code for the update branch; a single affected row adds 1.
            result = 0

        Else
            cmdComand = New SqlClient.SqlCommand("insert into config 
            (name,client,project,[key],section,[value],[file],parser,computerID)
            values (@name,@client,@project,@key,@section,@value,@file,@parser,
            @computerID)", cnnConnection)

            ' Base code for the insert branch, set apart from the update codes so the caller can
            ' tell which path ran.
            result = 10
        End If


        ' Both statements share this parameter list, so a column added to either SQL text also
        ' needs its parameter here.
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@name", srv.Name))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@client", srv.Client.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@project", srv.Project.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@key", srv.Key.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@section", srv.Section.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@value", srv.Value.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@file", srv.File.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@parser", srv.Parser.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@computerID", srv.computerID.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@version", srv.Version.NullableValue()))
        cnnConnection.Open()
        Try

            ' Only an affected count of exactly 1 counts as success; zero or several rows leave
            ' the base code.
            If (cmdComand.ExecuteNonQuery() = 1) Then
                result += 1
            End If


        Catch ex As Exception
            ' The exception is logged and swallowed, so the caller sees only the unchanged base
            ' code.
            Debugger.Log(ex.Message)
        End Try
        cnnConnection.Close()
        cnnConnection.Dispose()
        Return result
    End Function
    ''' <summary>
    ''' Deletes the config row matching srv and returns a status code. It gives -1 when the
    ''' existence check finds nothing, and 0 when the key is empty or the delete did not affect
    ''' exactly one row. It gives 1 when exactly one row was removed.
    ''' </summary>
    Function deleteConfig(srv As CloudConfig) As Integer
        Dim cnnConnection As New SqlClient.SqlConnection(db.SQL_CNN)
        Dim cmdComand As SqlClient.SqlCommand = Nothing
        Dim result As Integer = -1
        If (String.IsNullOrEmpty(srv.Key)) Then Return 0
        ' The existence check also filters on file and parser, but the DELETE does not. It can
        ' therefore remove rows whose file or parser differ, provided they share client, project,
        ' computerID, name, key and section.
        If (doesConfigExists(srv)) Then
            cmdComand = New SqlClient.SqlCommand("delete config 
            WHERE client=@client AND project=@project and computerID=@computerID 
            and name=@name and [key]=@key " + If(String.IsNullOrEmpty(srv.Section),
                                        " and section is null", "and section=@section"), cnnConnection)
            result = 0
        End If
        ' No matching row was found, so -1 is returned without running any statement.
        If cmdComand Is Nothing Then Return result


        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@name", srv.Name))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@client", srv.Client.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@project", srv.Project.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@key", srv.Key.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@section", srv.Section.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@value", srv.Value.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@file", srv.File.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@parser", srv.Parser.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@computerID", srv.computerID.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@version", srv.Version.NullableValue()))
        cnnConnection.Open()
        Try

            ' Errors here are swallowed without logging, leaving the result at 0.
            If (cmdComand.ExecuteNonQuery() = 1) Then
                result += 1
            End If


        Catch ex As Exception

        End Try
        cnnConnection.Close()
        cnnConnection.Dispose()
        Return result
    End Function
    ''' <summary>
    ''' Removes every row from config. It returns 0 once the connection opens, whatever number of
    ''' rows the delete affected and even if it threw.
    ''' </summary>
    Function deleteAllConfigs() As Integer
        Dim cnnConnection As New SqlClient.SqlConnection(db.SQL_CNN)
        Dim cmdComand As SqlClient.SqlCommand = Nothing
        Dim result As Integer = -1

        cmdComand = New SqlClient.SqlCommand("delete config", cnnConnection)
        result = 0

        cnnConnection.Open()
        Try

            If (cmdComand.ExecuteNonQuery() = 1) Then

            End If


        Catch ex As Exception

        End Try
        cnnConnection.Close()
        cnnConnection.Dispose()
        Return result
    End Function
    ''' <summary>
    ''' Unlike getService it does not read endpoint, protocol, version, computerID or Modified, so
    ''' those stay at their defaults.
    ''' </summary>
    Function getServices() As List(Of CloudService)
        Dim cnnConnection As New SqlClient.SqlConnection(db.SQL_CNN)
        ' No filter is applied, so services of all clients and projects come back, newest modified
        ' first.
        Dim cmdComand As New SqlClient.SqlCommand("select * from services order by modified desc", cnnConnection)
        cnnConnection.Open()
        Dim sdrServices As SqlClient.SqlDataReader = cmdComand.ExecuteReader()
        Dim lstServices As New List(Of CloudService)
        If (sdrServices.HasRows) Then
            While (sdrServices.Read())
                Dim srv As New CloudService
                srv.ID = sdrServices.GetValue(Of Integer)("id")
                srv.Name = sdrServices.GetNullableValue(Of String)("name")
                srv.Source = sdrServices.GetNullableValue(Of String)("source")
                srv.Destination = sdrServices.GetNullableValue(Of String)("destination")
                srv.Port = sdrServices.GetNullableValue(Of Integer)("port")
                srv.Address = sdrServices.GetNullableValue(Of String)("address")
                ' Status, like id, is read with the non-nullable getter, while the other columns
                ' use the nullable one.
                srv.Status = sdrServices.GetValue(Of Integer)("status")
                srv.Project = sdrServices.GetNullableValue(Of String)("project")
                srv.Client = sdrServices.GetNullableValue(Of Integer)("client")
                srv.Site = sdrServices.GetNullableValue(Of String)("site")
                srv.Executable = sdrServices.GetNullableValue(Of String)("executable")
                srv.CommandLine = sdrServices.GetNullableValue(Of String)("commandline")
                srv.GUID = sdrServices.GetNullableValue(Of String)("GUID")
                lstServices.Add(srv)
            End While
        End If
        cnnConnection.Close()
        cnnConnection.Dispose()
        Return lstServices
    End Function

    ''' <summary>
    ''' Returns the services of one client, newest first. Project and name narrow the result only
    ''' when non-empty, so an empty project and name return every service of that client. The result
    ''' is a list even when a single service is expected.
    ''' </summary>
    Function getService(clientID As String, project As String, name As String) As List(Of CloudService)
        Dim cnnConnection As New SqlClient.SqlConnection(db.SQL_CNN)
        Dim cmdComand As New SqlClient.SqlCommand("select * from services WHERE client=@client " + If(String.IsNullOrEmpty(project), "", "And project=@project ") +
                                             If(String.IsNullOrEmpty(name), "", "And name=@name") + " ORDER by MODIFIED desc",
                                              cnnConnection)
        ' All three parameters are added every time, even when their clause was left out of the
        ' SQL text.
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@client", clientID))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@project", project))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@name", name))
        cnnConnection.Open()
        Dim sdrServices As SqlClient.SqlDataReader = cmdComand.ExecuteReader()
        Dim lstServices As New List(Of CloudService)
        If (sdrServices.HasRows) Then
            While (sdrServices.Read())
                Dim srv As New CloudService
                srv.ID = sdrServices.GetValue(Of Integer)("id")
                srv.Name = sdrServices.GetNullableValue(Of String)("name")
                srv.Source = sdrServices.GetNullableValue(Of String)("source")
                srv.Destination = sdrServices.GetNullableValue(Of String)("destination")
                srv.Port = sdrServices.GetNullableValue(Of Integer)("port")
                srv.Address = sdrServices.GetNullableValue(Of String)("address")
                srv.Endpoint = sdrServices.GetNullableValue(Of String)("endpoint")
                srv.Status = sdrServices.GetValue(Of Integer)("status")
                srv.Protocol = sdrServices.GetNullableValue(Of String)("protocol")
                srv.Project = sdrServices.GetNullableValue(Of String)("project")
                srv.Client = sdrServices.GetNullableValue(Of Integer)("client")
                srv.Version = sdrServices.GetNullableValue(Of String)("version")
                srv.Site = sdrServices.GetNullableValue(Of String)("site")
                srv.computerID = sdrServices.GetNullableValue(Of String)("computerID")
                srv.Executable = sdrServices.GetNullableValue(Of String)("executable")
                srv.CommandLine = sdrServices.GetNullableValue(Of String)("commandline")
                srv.GUID = sdrServices.GetNullableValue(Of String)("GUID")
                ' Modified is taken straight from the reader's indexer rather than through the
                ' nullable helper used for the other columns.
                srv.Modified = sdrServices("Modified")
                lstServices.Add(srv)
            End While
        End If
        cnnConnection.Close()
        cnnConnection.Dispose()
        Return lstServices
    End Function

    ''' <summary>
    ''' Deletes services rows for a client, project and name. It deletes across all computers when
    ''' computerID is empty, or for that one computer otherwise.
    ''' </summary>
    Function deleteService(clientID As String, project As String, name As String, computerID As String) As List(Of CloudService)
        Dim cnnConnection As New SqlClient.SqlConnection(db.SQL_CNN)
        Dim cmdComand As New SqlClient.SqlCommand("delete services WHERE client=@client And project=@project And name=@name " + If(String.IsNullOrEmpty(computerID), "", "And computerID=@computerID"), cnnConnection)
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@client", clientID))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@project", project))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@name", name))
        If Not String.IsNullOrEmpty(computerID) Then
            cmdComand.Parameters.Add(New SqlClient.SqlParameter("@computerID", computerID))
        End If
        cnnConnection.Open()
        ' The affected row count is discarded, so the caller cannot tell how many services were
        ' removed.
        cmdComand.ExecuteNonQuery()

        cnnConnection.Close()
        cnnConnection.Dispose()

    End Function
    ''' <summary>
    ''' True when any services row matches srv on project, client, computerID and name.
    ''' updateService uses the same four columns in its WHERE clause, so the check and the update
    ''' agree on which row exists.
    ''' </summary>
    Function doesServiceExists(srv As CloudService) As Boolean
        Dim serviceExists As Boolean = False

        Dim cnnConnection As New SqlClient.SqlConnection(db.SQL_CNN)
        Dim cmdComand As New SqlClient.SqlCommand("select * from services where 
            project=@project 
            and client=@client 
            and computerID=@computerID 
            and name=@name
            order by modified desc", cnnConnection)

        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@name", srv.Name))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@client", srv.Client))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@project", srv.Project))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@computerID", srv.computerID))

        cnnConnection.Open()
        Dim sdrServices As SqlClient.SqlDataReader = cmdComand.ExecuteReader()
        Dim lstServices As New List(Of CloudService)
        If (sdrServices.HasRows) Then
            serviceExists = True
        End If
        cnnConnection.Close()
        cnnConnection.Dispose()
        Return serviceExists
    End Function
    ''' <summary>
    ''' Upserts a service using the same codes as updateConfig. It gives 1 for an update and 11 for
    ''' an insert. It gives 0 or 10 when the statement affected other than one row or threw.
    ''' Example: an existing row updated once yields 0 + 1 = 1.
    ''' </summary>
    Function updateService(srv As CloudService) As Integer
        Dim cnnConnection As New SqlClient.SqlConnection(db.SQL_CNN)
        Dim cmdComand As SqlClient.SqlCommand = Nothing
        Dim result As Integer = -1
        If (doesServiceExists(srv)) Then

            ' name is both set and matched, so this statement never renames a service; a changed
            ' name fails the existence check and goes to the insert branch.
            cmdComand = New SqlClient.SqlCommand("update services 
            SET name=@name,
            source=@source,
            destination=@destination,
            site=@site,
            endpoint=@endpoint,
            address=@address,
            port=@port,
            status=@status,
            protocol=@protocol,
            executable=@executable,
            version=@version,
            commandLine=@commandLine,
            GUID=@GUID WHERE client=@client AND project=@project and computerID=@computerID 
            and name=@name", cnnConnection)
            result = 0

        Else
            cmdComand = New SqlClient.SqlCommand("insert into services 
            (name,client,project,source,destination,site,endpoint,protocol,address,port,status,
            executable,commandline,computerID,GUID,version)
            values (@name,@client,@project,@source,@destination,@site,@endpoint,@protocol,
            @address,@port,@status,@executable,@commandline,@computerID,@GUID,@version)", cnnConnection)
            result = 10
        End If


        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@name", srv.Name))
        ' One parameter set serves both the UPDATE and the INSERT, so a new column in either SQL
        ' text needs its parameter added here too.
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@client", srv.Client.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@project", srv.Project.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@source", srv.Source.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@destination", srv.Destination.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@site", srv.Site.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@address", srv.Address.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@protocol", srv.Protocol.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@endpoint", srv.Endpoint.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@port", srv.Port.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@status", srv.Status.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@computerID", srv.computerID.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@executable", srv.Executable.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@commandline", srv.CommandLine.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@version", srv.Version.NullableValue()))
        cmdComand.Parameters.Add(New SqlClient.SqlParameter("@GUID", srv.GUID.NullableValue()))
        cnnConnection.Open()
        Try

            ' Errors from the statement are swallowed without logging, leaving the branch's base
            ' code as the result.
            If (cmdComand.ExecuteNonQuery() = 1) Then
                result += 1
            End If


        Catch ex As Exception

        End Try
        cnnConnection.Close()
        cnnConnection.Dispose()
        Return result

    End Function

    ''' <summary>
    ''' Row shape for the projects table; Client maps to the ClientID column.
    ''' </summary>
    Class Project
        Property ID As Integer
        Property Client As Integer
        Property GUID As String
        Property Name As String
    End Class
    ''' <summary>
    ''' Every method here connects through the SQL_CNN of the owning Database.
    ''' </summary>
    Class ProjectsReader
        ''' <summary>
        ''' The owning Database, which supplies the connection string each time a method runs.
        ''' </summary>
        Property db As Database
        Sub New(db As Database)
            Me.db = db
        End Sub

        ''' <summary>
        ''' True when a project row matches name, client and GUID together. A row that differs in
        ''' any one of the three counts as absent.
        ''' </summary>
        Function doesProjectExists(srv As Project) As Boolean
            Dim projectExists As Boolean = False

            Dim cnnConnection As New SqlClient.SqlConnection(db.SQL_CNN)
            Dim cmdComand As New SqlClient.SqlCommand("select * from projects where 
            name=@name 
            and clientid=@client 
            and GUID=@GUID 
            order by modified desc", cnnConnection)

            cmdComand.Parameters.Add(New SqlClient.SqlParameter("@name", srv.Name))
            cmdComand.Parameters.Add(New SqlClient.SqlParameter("@client", srv.Client))
            cmdComand.Parameters.Add(New SqlClient.SqlParameter("@GUID", srv.GUID))

            cnnConnection.Open()
            Dim sdrProjects As SqlClient.SqlDataReader = cmdComand.ExecuteReader()
            Dim lstServices As New List(Of CloudService)
            If (sdrProjects.HasRows) Then
                projectExists = True
            End If
            cnnConnection.Close()
            cnnConnection.Dispose()
            Return projectExists
        End Function
        ''' <summary>
        ''' Returns all projects, newest modified first; an empty table gives an empty list.
        ''' </summary>
        Function getProjects() As List(Of Project)
            Dim cnnConnection As New SqlClient.SqlConnection(db.SQL_CNN)
            Dim cmdComand As New SqlClient.SqlCommand("select * from projects order by modified desc", cnnConnection)
            cnnConnection.Open()
            Dim sdrProjects As SqlClient.SqlDataReader = cmdComand.ExecuteReader()
            Dim lstProjects As New List(Of Project)
            If (sdrProjects.HasRows) Then
                While (sdrProjects.Read())
                    Dim srv As New Project
                    srv.ID = sdrProjects.GetValue(Of Integer)("id")
                    srv.Name = sdrProjects.GetNullableValue(Of String)("name")
                    srv.Client = sdrProjects.GetNullableValue(Of Integer)("ClientID")
                    srv.GUID = sdrProjects.GetNullableValue(Of String)("GUID")

                    lstProjects.Add(srv)
                End While
            End If
            cnnConnection.Close()
            cnnConnection.Dispose()
            Return lstProjects
        End Function
        ''' <summary>
        ''' Inserts a project unless one with the same name, client and GUID already exists. It
        ''' returns nothing, so the affected row count never reaches the caller.
        ''' </summary>
        Sub updateProject(srv As Project)
            Dim cnnConnection As New SqlClient.SqlConnection(db.SQL_CNN)
            Dim cmdComand As SqlClient.SqlCommand = Nothing

            If (doesProjectExists(srv)) Then

                ' The SET values are the same three values the WHERE clause matches on, so a
                ' matched row keeps its column values.
                cmdComand = New SqlClient.SqlCommand("update projects 
                       SET name=@name,
                       clientID=@client,
                       GUID=@GUID 
                       WHERE clientID=@client AND name=@name and GUID=@GUID", cnnConnection)

            Else
                cmdComand = New SqlClient.SqlCommand("insert into projects 
                (name,clientID,GUID)
                values (@name,@client,@GUID)", cnnConnection)

            End If


            cmdComand.Parameters.Add(New SqlClient.SqlParameter("@name", srv.Name))
            cmdComand.Parameters.Add(New SqlClient.SqlParameter("@client", srv.Client.NullableValue()))
            cmdComand.Parameters.Add(New SqlClient.SqlParameter("@GUID", srv.GUID.NullableValue()))

            ' Unlike the upserts in Database, there is no Try here, so an exception from the
            ' statement propagates to the caller.
            cnnConnection.Open()
            If (cmdComand.ExecuteNonQuery() = 1) Then

            End If


            cnnConnection.Close()
            cnnConnection.Dispose()
        End Sub

    End Class

End Class
End Namespace
