' Reads, inserts and updates rows of the commands table in SQL Server, using the connection string
' of the Database given to the constructor. Each method opens its own connection, runs one
' parameterized statement and then closes it, so no connection or reader is shared between calls.
' GetCommands turns each row into a CloudCommand through the reader extensions, which map DBNull
' to a default value or Nothing. addCommand does the reverse, turning Nothing fields into DBNull
' before they are sent.
Imports System.Data.SqlClient

Namespace Data
    Public Class Commands
        Public Property db As Database
        Public Sub New(db As Database)
            Me.db = db
        End Sub
        ''' <summary>
        ''' Returns the client's commands, newest first, optionally narrowed by project and name; an
        ''' empty or Nothing filter value means that filter is not applied.
        ''' </summary>
        Public Function GetCommands(clientID As String, project As String, name As String) As List(Of CloudCommand)
            Dim result As New List(Of CloudCommand)
            Dim sqlConnection1 As New SqlConnection(db.SQL_CNN)
            Dim cmd As SqlCommand
            ' A filter clause is added only when its value is non-empty. For example, project "A"
            ' and name "" give "WHERE client=@client And project=@project  ORDER by MODIFIED
            ' desc".
            cmd = New SqlCommand("select * from commands WHERE client=@client " & If(String.IsNullOrEmpty(project), "", "And project=@project ") & If(String.IsNullOrEmpty(name), "", "And name=@name") & " ORDER by MODIFIED desc", sqlConnection1)
            cmd.Parameters.Add(New SqlParameter("@client", clientID))
            ' A parameter is added only when its placeholder appears in the text, so this check
            ' must stay in step with the one in the query string.
            If Not String.IsNullOrEmpty(project) Then
                cmd.Parameters.Add(New SqlParameter("@project", project))
            End If
            If Not String.IsNullOrEmpty(name) Then
                cmd.Parameters.Add(New SqlParameter("@name", name))
            End If
            sqlConnection1.Open()
            Dim reader As SqlDataReader = cmd.ExecuteReader()
            If reader.HasRows Then
                Do While reader.Read()
                    ' DBNull in id or status becomes 0, and DBNull in the text columns and client
                    ' becomes Nothing.
                    Dim command As New CloudCommand With {
                        .ID = reader.GetValue(Of Integer)("id"),
                        .Name = reader.GetNullableValue(Of String)("name"),
                        .Status = reader.GetValue(Of Integer)("status"),
                        .Project = reader.GetNullableValue(Of String)("project"),
                        .Client = reader.GetNullableValue(Of Integer)("client"),
                        .ComputerID = reader.GetNullableValue(Of String)("computerID"),
                        .Command = reader.GetNullableValue(Of String)("command"),
                        .Value = reader.GetNullableValue(Of String)("value"),
                        .Modified = reader("Modified")
                    }
                    result.Add(command)
                Loop
            End If
            sqlConnection1.Close()
            sqlConnection1.Dispose()
            Return result
        End Function

        ''' <summary>
        ''' Inserts one row and leaves status and modified out of the column list.
        ''' </summary>
        Public Sub addCommand(srv As CloudCommand)
            Dim sqlConnection1 As New SqlConnection(db.SQL_CNN)

            Dim cmd As SqlCommand = Nothing
            cmd = New SqlCommand("insert into commands 
                (name,client,project,command,value,computerid,serviceID)
                values (@name,@client,@project,@command,@value,@computerID,@serviceID)", sqlConnection1)

            cmd.Parameters.Add(New SqlParameter("@name", srv.Name))
            ' NullableValue sends DBNull in place of Nothing, so the column is stored as NULL.
            cmd.Parameters.Add(New SqlParameter("@client", srv.Client.NullableValue))
            cmd.Parameters.Add(New SqlParameter("@project", srv.Project.NullableValue))
            cmd.Parameters.Add(New SqlParameter("@command", srv.Command.NullableValue))
            cmd.Parameters.Add(New SqlParameter("@value", srv.Value.NullableValue))
            cmd.Parameters.Add(New SqlParameter("@computerid", srv.ComputerID.NullableValue))
            cmd.Parameters.Add(New SqlParameter("@serviceID", SqlReaderExtensions.NullableValue(srv.ServiceID)))

            sqlConnection1.Open()
            Dim ret As Integer = cmd.ExecuteNonQuery()
            If ret = 1 Then
            End If
            sqlConnection1.Close()
            sqlConnection1.Dispose()
        End Sub
        ''' <summary>
        ''' Changes only the status of the row whose id matches; if no row matches, nothing is
        ''' changed.
        ''' </summary>
        Public Sub updateCommand(id As Integer, status As Integer)
            Dim sqlConnection1 As New SqlConnection(db.SQL_CNN)
            Dim cmd As SqlCommand = New SqlCommand("update commands 
                       SET status=@status
                       WHERE id=@id", sqlConnection1)
            cmd.Parameters.Add(New SqlParameter("@id", id))
            ' CObj makes the call use the SqlParameter constructor that takes a value, not the one
            ' that takes a SqlDbType.
            cmd.Parameters.Add(New SqlParameter("@status", CObj(status)))
            sqlConnection1.Open()
            Dim ret As Integer = cmd.ExecuteNonQuery()
            If ret = 1 Then
            End If
            sqlConnection1.Close()
            sqlConnection1.Dispose()
        End Sub

    End Class
End Namespace
