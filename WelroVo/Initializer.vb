Imports System.IO
Imports System.Windows.Markup
Imports System.Xml
Imports WelroVo.Core

''' <summary>
''' Loads the theme (src\theme.xaml) and the chosen language (src\Localization_{DefaultGuiLanguage}.xaml)
''' into the application's resources. A file that is missing is skipped.
''' </summary>
Public Class Initializer

    ''' <summary>
    ''' True when at least one of the files was loaded.
    ''' </summary>
    Public Shared Function Initialize() As Boolean
        Return LoadThemeFiles()
    End Function

    Public Shared Function LoadThemeFiles() As Boolean
        Dim loaded = LoadDictionary("theme.xaml")
        Dim lang = AppConfiguration.GetInstance().DefaultGuiLanguage
        If Not String.IsNullOrEmpty(lang) Then loaded = LoadDictionary("Localization_" & lang & ".xaml") Or loaded
        Return loaded
    End Function

    ''' <summary>
    ''' Merged last, so a file loaded again wins over its earlier copy.
    ''' </summary>
    Private Shared Function LoadDictionary(name As String) As Boolean
        Dim file = AppDomain.CurrentDomain.BaseDirectory & "\src\" & name
        If Not IO.File.Exists(file) Then Return False
        Dim rd As ResourceDictionary
        Using reader = XmlReader.Create(file)
            rd = XamlReader.Load(reader)
        End Using
        Application.Current.Resources.MergedDictionaries.Add(rd)
        Return True
    End Function
End Class
