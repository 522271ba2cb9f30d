' Stores configuration entries as section, key and value strings and looks them up
' case-insensitively. PayloadConfig keeps its own entry list, plus a private index by lowercased
' key that only its addMap overloads fill. It also holds a list of CustomMappings groups, which
' its string GetValue searches instead of its own entries. List lookups scan in insertion order,
' so the first match wins, while getConfigMap uses the key index and ignores sections. Serialize
' writes the whole object as indented JSON through Json.NET.
Imports System.Collections.Generic
Imports Newtonsoft.Json


''' <summary>
''' A named group of entries for an installer and file, searched by scanning Mappings in insertion
''' order.
''' </summary>
Public Class CustomMappings

    Property Installer As String
    Property FileName As String
    Property Mappings As List(Of PayloadConfigMap) = New List(Of PayloadConfigMap)
    Private Property _mappingsByName As Dictionary(Of String, PayloadConfigMap) = New Dictionary(Of String, PayloadConfigMap)
    Private Property _mappingsBySection As Dictionary(Of String, List(Of PayloadConfigMap)) = New Dictionary(Of String, List(Of PayloadConfigMap))

    Public Function GetMap(section As String, name As String) As PayloadConfigMap
        If Mappings IsNot Nothing Then
            For Each item As PayloadConfigMap In Mappings
                ' And evaluates both sides, so every scanned item needs a non-null Section and Key
                ' or ToLower throws; lowercasing both sides lets "App"/"PORT" match "app"/"port".
                If item.Section.ToLower = section.ToLower And
                        item.Key.ToLower = name.ToLower Then
                    Return item
                End If
            Next
        End If
        Return Nothing
    End Function
    Public Function GetValue(section As String, name As String) As String
        If Mappings IsNot Nothing Then
            For Each item As PayloadConfigMap In Mappings
                If item.Section.ToLower = section.ToLower And
                        item.Key.ToLower = name.ToLower Then
                    Return item.Value
                End If
            Next
        End If
        Return Nothing
    End Function
    Public Function GetAny(Of T As {Class, New})(section As String, name As String) As T
        If Mappings IsNot Nothing Then
            For Each item As PayloadConfigMap In Mappings
                If item.Section.ToLower = section.ToLower And
                        item.Key.ToLower = name.ToLower Then
                    ' A hit returns the stored string cast to T, or Nothing when it is not a T; a
                    ' miss returns a fresh T instead of Nothing.
                    Return TryCast(item.Value, T)
                End If
            Next
        End If
        Return New T()
    End Function

    ''' <summary>
    ''' The name argument is not used: every entry in the section comes back in list order, and an
    ''' empty list when none match.
    ''' </summary>
    Public Function GetSection(section As String, name As String) As List(Of PayloadConfigMap)
        Dim map As New List(Of PayloadConfigMap)
        If Mappings IsNot Nothing Then
            For Each item As PayloadConfigMap In Mappings
                If item.Section.ToLower = section.ToLower Then
                    map.Add(item)
                End If
            Next
        End If
        Return map
    End Function
    ''' <summary>
    ''' Appends without a duplicate check, so the lookups return the earliest of equal entries.
    ''' </summary>
    Public Sub addMap(Section As String, Key As String, Value As String)
        Mappings.Add(New PayloadConfigMap(Section, Key, Value))

    End Sub
    ''' <summary>
    ''' Entries made here have no section.
    ''' </summary>
    Public Sub addMap(Key As String, Value As String)
        Mappings.Add(New PayloadConfigMap(Key, Value))
    End Sub
End Class
Public Class PayloadConfig
    Property Name As String
    Property Client As String
    Property UpdatedAt As Date
    Property FileName As String
    Property Mappings As List(Of PayloadConfigMap) = New List(Of PayloadConfigMap)
    ''' <summary>
    ''' Index by lowercased key. Json.NET skips private properties, so a deserialized instance has
    ''' an empty index and getConfigMap finds nothing.
    ''' </summary>
    Private Property Keys As Dictionary(Of String, PayloadConfigMap) = New Dictionary(Of String, PayloadConfigMap)
    Property CustomMappings As List(Of CustomMappings) = New List(Of CustomMappings)

    Property Installer As String = ""

    Property Type As ConfigType


    Enum ConfigType
        XML
        JSON
        Config
        WebConfig
        AppSettings
        WmsSettings
    End Enum

    Public Sub New()
    End Sub
    Public Sub New(Name As String, FileName As String, ByVal Type As ConfigType)
        Me.Name = Name
        Me.FileName = FileName
        Me.Type = Type
    End Sub
    Public Function Serialize()
        Return JsonConvert.SerializeObject(Me, Formatting.Indented)
    End Function

    ''' <summary>
    ''' Empty key or value is dropped. The list and the index get separate but equal map objects, so
    ''' editing one does not change the other. A key already indexed, in any case, makes Keys.Add
    ''' throw after the list has grown.
    ''' </summary>
    Public Sub addMap(Key As String, value As String)
        If String.IsNullOrEmpty(Key) Or String.IsNullOrEmpty(value) Then Return
        Mappings.Add(New PayloadConfigMap(Key, value))
        Keys.Add(Key.ToLower, New PayloadConfigMap(Key, value))
    End Sub
    Public Sub addMap(Section As String, Key As String, value As String)
        ' The duplicate check is by key alone, so the same key under a second section is ignored.
        ' It runs before the empty check, so a null Key throws here.
        If Keys.ContainsKey(Key.ToLower) Then Return
        If String.IsNullOrEmpty(Key) Or String.IsNullOrEmpty(value) Then Return
        Mappings.Add(New PayloadConfigMap(Section, Key, value))
        Keys.Add(Key.ToLower, New PayloadConfigMap(Section, Key, value))
    End Sub
    Public Function getConfigMap(key As String) As PayloadConfigMap
        ' Ignores sections and returns the entry indexed under the lowercased key, or Nothing.
        If Keys.ContainsKey(key.ToLower) Then Return Keys(key.ToLower)

        Return Nothing
    End Function

    Public Function GetMap(section As String, name As String) As PayloadConfigMap
        If Mappings IsNot Nothing Then
            For Each item As PayloadConfigMap In Mappings
                If item.Section.ToLower = section.ToLower And
                        item.Key.ToLower = name.ToLower Then
                    Return item
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Searches only the CustomMappings groups, not this config's own Mappings; the first group
    ''' holding the section and key wins.
    ''' </summary>
    Public Function GetValue(section As String, name As String, Optional DefaultValue As String = Nothing) As String
        If CustomMappings IsNot Nothing Then
            Dim _custom As CustomMappings
            For Each _custom In CustomMappings
                For Each item As PayloadConfigMap In _custom.Mappings
                    If item.Section.ToLower = section.ToLower And
                        item.Key.ToLower = name.ToLower Then
                        Return item.Value
                    End If
                Next
            Next
        End If
        Return DefaultValue
    End Function

    ''' <summary>
    ''' Reads this config's own Mappings, unlike the string overload. Convert.ChangeType parses the
    ''' text, so "42" with T as Integer gives 42, and text that cannot convert throws. A miss gives
    ''' DefaultValue.
    ''' </summary>
    Public Function GetValue(Of T As Structure)(section As String, name As String, DefaultValue As T) As T
        If Mappings IsNot Nothing Then
            For Each item As PayloadConfigMap In Mappings
                If item.Section.ToLower = section.ToLower And
                        item.Key.ToLower = name.ToLower Then
                    Return CType(Convert.ChangeType(item.Value, GetType(T)), T)
                End If
            Next
        End If
        Return If(DefaultValue.Equals(Nothing), New T(), DefaultValue)
    End Function

    ''' <summary>
    ''' name is ignored; returns every own entry in the section.
    ''' </summary>
    Public Function GetSection(section As String, name As String) As List(Of PayloadConfigMap)
        Dim map As New List(Of PayloadConfigMap)
        If Mappings IsNot Nothing Then
            For Each item As PayloadConfigMap In Mappings
                If item.Section.ToLower = section.ToLower Then
                    map.Add(item)
                End If
            Next
        End If
        Return map
    End Function

End Class
Public Class PayloadConfigMap

    Public Property Section As String
    Public Property Key As String
    Public Property Value As String

    Public Sub New()
    End Sub
    Public Sub New(key As String, value As String)
        Me.Key = key
        Me.Value = value
    End Sub
    Public Sub New(section As String, key As String, value As String)
        Me.Section = section
        Me.Key = key
        Me.Value = value
    End Sub
End Class
