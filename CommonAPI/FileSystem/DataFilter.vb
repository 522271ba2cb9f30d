Namespace FileSystem
Public Class DataFilter

    ''' <summary>
    ''' Filters and _FilterKeys hold the same Filter objects, keyed by the lowercased "path\name".
    ''' setAction and RemoveAction update both so they stay matched.
    ''' </summary>
    Public Property Filters As New List(Of Filter)
    Public Property _FilterKeys As New Dictionary(Of String, Filter)
#Region "Helper Methods"

    ''' <summary>
    ''' A missing file yields an empty DataFilter. Because df is created before deserializing, JSON
    ''' that fails to parse leaves an empty list, and a JSON null also becomes an empty list.
    ''' </summary>
    Public Shared Function LoadFilters(path As String) As DataFilter
        Dim data As String = ""
        If IO.File.Exists(path) Then
            data = IO.File.ReadAllText(path)
            Dim df As DataFilter = Nothing

            Try
                df = New DataFilter
                df.Filters = If(Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Filter))(data), New List(Of Filter))
            Catch ex As Exception

            End Try


            If df IsNot Nothing Then
                'rebuild keys
                For Each filter In df.Filters
                    ' An empty path gives the key "\name", which is the form setAction uses. For
                    ' duplicates only the first entry gets a key, while later ones remain in
                    ' Filters.
                    If Not df._FilterKeys.ContainsKey(df.getHash(filter.path & "\" & filter.name)) Then
                        df._FilterKeys.Add(df.getHash(filter.path & "\" & filter.name), filter)
                        Debugger.Log("Adding filters & " & filter.path & "\" & filter.name)
                    End If

                Next

                Return df
            End If

        End If

        Return New DataFilter
    End Function
    Private Function getHash(e As String) As String
        Return e.ToLower
    End Function
#End Region
    ''' <summary>
    ''' An existing key is updated in place. Since the list and dictionary share the object, both
    ''' see the new action, and the key keeps its lowercased form.
    ''' </summary>
    Public Sub setAction(fileName As String, path As String, action As Filter.actionType)
        Dim key As String = ""
        If path <> "" Then
            key = path & "\" & fileName
        Else
            key = "\" & fileName
        End If
        If Not checkHash(key) Then
            Dim f As New Filter(fileName, path, action)
            Filters.Add(f)
            _FilterKeys.Add(getHash(key), f)
        Else
            Dim f As New Filter(fileName, path, action)
            Dim existingFilter As Filter = _FilterKeys(getHash(key))
            existingFilter.action = action
            existingFilter.name = fileName
            existingFilter.path = path

            existingFilter = Nothing
        End If
    End Sub
    Function checkHash(e) As Boolean
        If _FilterKeys.ContainsKey(getHash(e)) Then
            Return True
        End If

        Return False
    End Function
    ''' <summary>
    ''' For example, ("", "docs") gives "docs", ("a.txt", "docs") gives "docs\a.txt", ("a.txt", "")
    ''' gives "a.txt", and two empty strings give "".
    ''' </summary>
    Private Function getFormat(filename, path)
        If filename = "" And path <> "" Then
            Return path
        ElseIf filename <> "" And path <> "" Then
            'this is a file only
            Return path & "\" & filename
        ElseIf filename <> "" And path = "" Then
            'this is full path string 
            Return filename
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Checks a path-only key when filename is empty, then the exact "path\filename" key, then a
    ''' wildcard scan. With no match it returns a new, unstored Default filter for the lowercased
    ''' names.
    ''' </summary>
    Public Function GetAction(filename As String, path As String) As Filter
        '' this is optimized as this will be called quite often throughout the system
        filename = filename.ToLower
        path = path.ToLower
        Dim count As Integer = 0
        Dim action As Filter = Nothing
        Dim key As String = getFormat(filename, path)


        If filename = "" Then
            If checkHash(path) And path <> "" Then
                action = _FilterKeys(getHash(path))
            End If

        End If

        If checkHash(path & "\" & filename) Then
            action = _FilterKeys(getHash(path & "\" & filename))
        Else
            'ext filer
            For Each e As Filter In _FilterKeys.Values
                Dim ext As String = IO.Path.GetExtension(e.name)
                If filename <> "" Then

                    If filename Like e.name.ToLower And (path = LCase(e.path) Or e.path = "") Then
                        Dim filterName As String = e.name.ToLower.Replace("*", "")
                        Dim index As Integer = filename.ToLower.IndexOf(filterName)
                        If index <> -1 Then
                            Dim thisitemstring As String = filename.ToLower.Substring(index, filterName.Length)


                            If count <= thisitemstring.Length Then
                                count = thisitemstring.Length
                                action = e

                            End If
                        End If
                    End If
                End If
            Next
        End If
        If action Is Nothing Then
            Return New Filter(filename, path, Filter.actionType.Default)
        End If
        Return action
    End Function
    ''' <summary>
    ''' Only the exact "path\filename" entry is removed, so wildcard filters matching the name stay.
    ''' </summary>
    Public Sub RemoveAction(filename As String, path As String)
        Dim action As Filter = Nothing
        If checkHash(path & "\" & filename) Then
            Dim e As Filter = _FilterKeys(getHash(path & "\" & filename))
            action = e
            _FilterKeys.Remove(getHash(path & "\" & filename))
            Filters.Remove(e)
        End If

    End Sub
    Public Class Filter
        Public Property name As String
        Public Property path As String
        Public Property action As actionType
        Public Function Serialize()
            Return Newtonsoft.Json.JsonConvert.SerializeObject(Me)
        End Function
        Public Sub New(FileName As String, Path As String, action As actionType)
            Me.name = FileName
            Me.path = Path
            Me.action = action
        End Sub
        ''' <summary>
        ''' JsonConvert writes these numeric values by default, so saved filter files depend on
        ''' them.
        ''' </summary>
        Public Enum actionType
            [Default] = 0
            AddOrUpdate = 1
            Exclude = 2
        End Enum
    End Class
End Class
End Namespace
