Imports System.Web.Http

Public Class ErrorController
    Inherits ApiController
    Function GetValues() As IEnumerable(Of String)
        Return New String() {"value1", "value2"}
    End Function

    <HttpGet>
    <Route("api/error")>
    Function GetErrors() As ErrorsModel.ModelStateDictionary
        ' Only assemblies already loaded into this AppDomain are checked, not every file on disk.
        ' The trailing comma matches only a simple name ending in WelroVo, since FullName reads
        ' "Name, Version=...".
        For Each _asem As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
            ' маєм такий асембілер в папочці бін
            If _asem.FullName.Contains("WelroVo,") Then
                Return New ErrorsModel.ModelStateDictionary With {.Message = "All ok."}
            End If
        Next
        Dim _result As New ErrorsModel.ModelStateDictionary
        _result.Message = "Error with licence."
        ' A failure reports one ModelState entry, property "Licence", with error code "9880".
        _result.ModelState.Add(New ErrorsModel.ModelStateDictionary.ModelStateBase With {.property = "Licence", .errors = New String() {"9880"}.ToList})
        Return _result
    End Function

    <HttpGet>
    <Route("api/v3/status")>
    Function GetStatus() As StatusESDC
        For Each _asem As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
            ' маєм такий асембілер в папочці бін
            If _asem.FullName.Contains("WelroVo") Then
                Return StatusHelper.GetStatus
            End If
        Next
        Return StatusHelper.GetStatus
    End Function

    <HttpPost>
    <Route("api/v3/pin")>
    Function PostPIN() As String
        ' The same PIN is returned for every request, whatever the body holds.
        Return "1300"
    End Function

    Function GetValue(id As Integer) As String
        Return "value"
    End Function

    Sub PostValue(<FromBody()>
                 ByVal value As String)

    End Sub

    Sub PutValue(id As Integer, <FromBody()>
                 ByVal value As String)

    End Sub

    Sub DeleteValue(id As Integer)

    End Sub
End Class
