Imports CommonAPI.Management
Imports CommonAPI.Helpers
Imports System.Runtime.CompilerServices

Namespace Helpers
Public Module SiteExtensions

    <Extension()>
    Public Sub Install(data As JaltavelSite)

        Dim webm As New WebManager

        ' An existing site is kept as found; its physical path and ports are not changed.
        If webm.doesSiteExists(data.Name) = False Then
            webm.AddSite(data.Name, data.PhysicalPath, data.HttpPort, data.HttpsPort)
        End If

    End Sub

    ''' <summary>
    ''' Appends the named site, with its apps and each app's config, to c and returns c itself; an
    ''' unknown site leaves c unchanged.
    ''' </summary>
    <Extension()>
    Public Function FromLocalSite(c As JaltavelPayload, siteName As String) As JaltavelPayload
        Dim wm As New WebManager
        Dim siteData As JaltavelSite = wm.GetSite(siteName)

        If Not siteData Is Nothing Then
            ' The site's application list is replaced by the one read from WebManager before each
            ' app loads its config.
            siteData.Applications = wm.GetWebApps(siteData, Nothing)
            For Each app As JaltavelWebApp In siteData.Applications
                app.getConfig()
            Next
            c.Sites.Add(siteData)
        End If

        Return c
    End Function
  
End Module
End Namespace
