' Turns CloudService descriptions and their CloudConfig entries into the Jaltavel payload model.
' ConvertListToPayload is the main path. It sorts each service into a web app or a service app,
' converts it with ConvertToWebApp or ConvertToServiceApp, and attaches the result of
' ConvertConfig. Folder arguments only redirect paths; when they are empty, the service's own
' Source and Destination are used. Payload-level values such as client, name, port and version
' come from the first service or config entry in a list.
Namespace Management
Public Class Converter


    ''' <summary>
    ''' OutputFolder and InputFolder are joined to the app name with no separator, so they must end
    ''' in a path separator. With Name "shop", "C:\out\" gives "C:\out\shop", while "C:\out" gives
    ''' "C:\outshop".
    ''' </summary>
    Public Function ConvertToWebApp(ByVal Service As CommonAPI.CloudService, Optional ByVal OutputFolder As String = "", Optional ByVal InputFolder As String = "") As CommonAPI.JaltavelWebApp

        Dim App As New CommonAPI.JaltavelWebApp

        App.AppPool = Service.AppPool
        App.Name = Service.Name
        App.Path = Service.Endpoint


        If String.IsNullOrEmpty(OutputFolder) Then
            App.PhysicalPath = Service.Destination
        Else
            App.PhysicalPath = OutputFolder & App.Name
        End If

        If String.IsNullOrEmpty(InputFolder) Then
            App.Source = Service.Source
        Else
            App.Source = InputFolder & App.Name
        End If

        App.Version = Service.Version

        Return App

    End Function

    Public Function ConvertToServiceApp(ByVal Service As CloudService, Optional ByVal OutputFolder As String = "", Optional ByVal InputFolder As String = "") As JaltavelServiceApp

        Dim App As New JaltavelServiceApp

        App.Executable = Service.Executable
        App.Name = Service.Name
        App.ServiceName = Service.Name
        App.ServiceDescription = Service.Name
        ' AutoStart True gives Automatic; False, or no value at all, gives Manual.
        App.ServiceStartMode = If(Service.AutoStart.HasValue, If(Service.AutoStart.Value = True, JaltavelServiceApp.StartMode.Automatic, JaltavelServiceApp.StartMode.Manual), JaltavelServiceApp.StartMode.Manual)

        ' A non-empty OutputFolder or InputFolder selects the relative path data\ plus Name,
        ' whatever folder text was passed.
        If String.IsNullOrEmpty(OutputFolder) Then
            App.PhysicalPath = Service.Destination
        Else
            App.PhysicalPath = "data\" & App.Name
        End If

        If String.IsNullOrEmpty(InputFolder) Then
            App.Source = Service.Source
        Else
            App.Source = "data\" & App.Name
        End If

        App.Version = Service.Version

        Return App

    End Function

    ''' <summary>
    ''' Splits the entries into two groups: the main mapping, kept directly on the PayloadConfig,
    ''' and one CustomMappings per distinct Parser value. An empty list returns a blank
    ''' PayloadConfig with no Client or Name, which also keeps the Config(0) reads at the end from
    ''' failing.
    ''' </summary>
    Public Function ConvertConfig(Config As List(Of CommonAPI.CloudConfig)) As CommonAPI.PayloadConfig

        Dim config_ As New PayloadConfig

        If Config.Count = 0 Then
            Return config_
        End If

        ' Keyed by the exact Parser string. An entry whose Parser is the empty string still gets a
        ' CustomMappings here, even though it is routed to the main mapping, so an empty group can
        ' appear in the output.
        Dim parserMappings As Dictionary(Of String, CustomMappings) = New Dictionary(Of String, CustomMappings)

        For Each item In Config

            Dim mapping As CommonAPI.CustomMappings = Nothing

            If item.Parser IsNot Nothing Then
                If parserMappings.ContainsKey(item.Parser) Then
                    mapping = parserMappings(item.Parser)
                Else
                    parserMappings.Add(item.Parser, New CustomMappings)
                    mapping = parserMappings(item.Parser)
                End If
            End If

            ' The next two checks reduce to one rule: an entry is a main mapping exactly when its
            ' Parser is null or empty, whatever its File says. For example, File "app.config" with
            ' no Parser becomes main, while File "web.config" with Parser "xml" does not.
            Dim isMainMapping = item.File IsNot Nothing AndAlso item.File.ToLower() = "web.config"

            If isMainMapping And (Not String.IsNullOrEmpty(item.Parser)) = True Then
                isMainMapping = False
            End If

            If item.File Is Nothing And Not String.IsNullOrEmpty(item.Parser) Then
            ElseIf (Not isMainMapping) And String.IsNullOrEmpty(item.Parser) = True Then
                isMainMapping = True
                item.File = "Web.Config"
            End If

            If (isMainMapping) Then

                ' Main mappings are deduplicated on Key and Section together. The first entry wins
                ' and later ones with the same pair are dropped, but a repeated Key in a different
                ' Section is kept.
                Dim Exists As Boolean = False

                For Each er In config_.Mappings

                    If er.Key = item.Key And er.Section = item.Section Then
                        Exists = True
                    End If

                Next

                If Exists = False Then
                    config_.addMap(item.Section, item.Key, item.Value)
                End If

            Else

                ' FileName and Installer are overwritten by every entry of this parser, so the
                ' last entry's File is the one kept for the whole group.
                mapping.FileName = item.File
                mapping.Installer = item.Parser
                mapping.addMap(item.Section, item.Key, item.Value)

            End If

        Next

        ' Client and Name describe the whole config and are taken from the first entry only.
        config_.Client = Config(0).Client.Value
        config_.Name = Config(0).Name
        config_.CustomMappings = parserMappings.Values.ToList()

        Return config_

    End Function

    ''' <summary>
    ''' Builds a payload with one site holding just this service as a web app. It uses the service's
    ''' own Source and Destination and attaches no configuration.
    ''' </summary>
    Public Function ConvertToSite(Service As CloudService)

        Dim Payload As New JaltavelPayload
        Dim Site As New JaltavelSite With {.HttpPort = Service.Port.Value, .Name = Service.Site}

        Site.Applications.Add(Me.ConvertToWebApp(Service))
        Payload.Sites.Add(Site)

        Dim Config As New CommonAPI.PayloadConfigMap

        Return Payload

    End Function

    ''' <summary>
    ''' The parameter order here is InputFolder then OutputFolder, the reverse of the converters;
    ''' the calls below swap them back to the converters' order. An empty list returns Nothing
    ''' rather than an empty payload.
    ''' </summary>
    Public Function ConvertListToPayload(Services As List(Of CloudService), Optional ByVal InputFolder As String = "", Optional ByVal OutputFolder As String = "")

        If Services.Count = 0 Then
            Return Nothing
        End If

        Dim FirstService As CloudService = Services(0)
        Dim Payload As New JaltavelPayload

        Payload.Client = FirstService.Client.Value
        Payload.Name = FirstService.Project

        ' All web apps share this single site, and all other services share one JaltavelService named
        ' after the first service's site.
        Dim Site As New JaltavelSite With {.HttpPort = FirstService.Port.Value, .Name = FirstService.Site}
        Dim Services_ As New JaltavelService With {.Name = FirstService.Site}

        For Each srv In Services

            ' A service with a Site becomes a web app; one without becomes a service app in the
            ' shared JaltavelService.
            If srv.Site IsNot Nothing Then

                Dim webApp As CommonAPI.JaltavelWebApp = Me.ConvertToWebApp(srv, OutputFolder, InputFolder)

                webApp.setConfig(Me.ConvertConfig(srv.Configuration))



                Site.Applications.Add(webApp)

            Else

                Dim serviceApp As JaltavelServiceApp = Me.ConvertToServiceApp(srv, OutputFolder, InputFolder)

                serviceApp.setConfig(Me.ConvertConfig(srv.Configuration))

                Services_.Applications.Add(serviceApp)

            End If


        Next

        ' Version and UpdatedAt, like Client and Name above, come from the first service; later
        ' services do not change them.
        Payload.UpdatedAt = FirstService.Modified
        Payload.Version = FirstService.Version

        ' Empty groups are left out, so a list of only web apps produces no Services entry, and
        ' the reverse.
        If Services_.Applications.Count > 0 Then
            Payload.Services.Add(Services_)
        End If

        If Site.Applications.Count > 0 Then
            Payload.Sites.Add(Site)
        End If

        Return Payload

    End Function

End Class
End Namespace
