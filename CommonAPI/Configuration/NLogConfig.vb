' Loads logging configuration XML from disk and uses it to find and read today's log file.
' GetLatestLog gets the config through getNLogConfig and takes the first fileName attribute. It
' then expands the date token and returns the whole log text. It returns an empty string when the
' config, the target or the file is missing, or when the path is still the template value. The
' loaders return Nothing for a missing path.
Imports System.IO

Namespace Configuration
    Public Class NLogConfig
        Public Function getNLogConfigXML(path As String) As System.Xml.Linq.XDocument
            Dim XMLData As String = ""
            Dim doc As New System.Xml.XmlDocument
            If File.Exists(path) Then
                ' LoadXml throws on malformed XML, so a bad file fails before the XDocument parse
                ' runs.
                doc.LoadXml(File.ReadAllText(path))
                Dim d2 = System.Xml.Linq.XDocument.Parse(File.ReadAllText(path))
                If d2 IsNot Nothing Then Return d2

            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' Both getNLogConfig and getLog4NetConfig return the XmlDocument typed as Object, so
        ''' callers must cast it, as GetLatestLog does.
        ''' </summary>
        Public Function getNLogConfig(path As String) As Object
            Dim XMLData As String = ""
            Dim doc As New System.Xml.XmlDocument
            If File.Exists(path) Then
                doc.LoadXml(File.ReadAllText(path))
                Return doc
            End If
            Return Nothing
        End Function
        Public Function getLog4NetConfig(path As String) As Object
            Dim XMLData As String = ""
            Dim doc As New System.Xml.XmlDocument
            If File.Exists(path) Then
                doc.LoadXml(File.ReadAllText(path))
                Return doc
            End If
            Return Nothing
        End Function
        Public Function GetLatestLog(name As String) As Object
            ' The file name of the first target that names one; Nothing when the config file is
            ' missing or no target does.
            Dim logFile As String = CType(getNLogConfig(name), System.Xml.XmlDocument)?.SelectSingleNode("//*[@fileName]")?.Attributes("fileName").Value
            ' Callers get an empty string, never Nothing, when there is no config or target.
            If logFile Is Nothing Then Return ""
            ' A config that still has the placeholder path is reported in the debug log and not
            ' read.
            If logFile = "c:/Logs/ChangeThisLogName-${shortdate}.log" Then
                Debugger.Log("Your NLOG settings is wrong. @ " & name)
                Debugger.Log("- Line: @ c:/Logs/ChangeThisLogName-${shortdate}.log")

                Return ""
            End If
            ' ${shortdate} becomes today's date as NLog writes it, yyyy-MM-dd, so March 5 gives -03-05.
            logFile = logFile.Replace("${shortdate}", Now.ToString("yyyy-MM-dd"))
            ' The path is used as written, so a relative fileName resolves against the process's
            ' current directory.
            If File.Exists(logFile) Then

                Debugger.Log("Found NLOG file @ " & logFile)
                Dim logText = File.ReadAllText(logFile)
                If logText IsNot Nothing Then Return logText

            End If

            Return ""

        End Function
    End Class

End Namespace
