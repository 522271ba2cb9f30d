' Drives a WPF service page that maintains the web service's JSON logs and asks a local HTTP
' service to restore or resend audits. The Loaded handler fills the two time combos and date
' pickers that both audit handlers read to build their time range, and it loads the saved email.
' The log handlers work on the Logs folder under the configured web service path. The archive
' handler sorts old logs into dated backup folders, then hands off to
' FileSystemHelper.ZipLogFiles. HTTP calls block until their results arrive and report outcomes
' through NotificationsController.
Imports Newtonsoft.Json
Imports WelroVo.Core
Imports System.Net.Http
Imports System.Windows
Imports System.Windows.Controls

Public Class ServicePanel
    Inherits Page

    ''' <summary>
    ''' Frame that shows this page; it must be assigned before the back button is used, since
    ''' btnBack_Click navigates it.
    ''' </summary>
    Public Property Host As Frame
    ''' <summary>
    ''' Archives old logs in two passes: first it collects at most 50000 *.json paths, then it
    ''' creates a backup\yyyy_MM_dd folder for each file whose name encodes a time more than 60 days
    ''' ago.
    ''' </summary>
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)


        Dim fileCount = 0
        Dim webServiceFolder = AppConfiguration.GetInstance().WebServicePath & "\Logs\"
        Dim maxNumberOfFilesToArchive As Integer = 50000

        Dim items As New List(Of String)

        For Each logFile In System.IO.Directory.EnumerateFiles(webServiceFolder, "*.json").ToArray
            If fileCount + 1 > maxNumberOfFilesToArchive Then
                Exit For
            End If

            items.Add(logFile)
            fileCount = fileCount + 1

        Next

        For Each logFile In items

            Try
                If logFile.Contains("_") And logFile.Contains("-") Then
                    ' Takes the text between the first '-' and the next '_' of the file name as
                    ' DateTime ticks, so log-100_a.json gives 100; a name without '-', or with
                    ' non-numeric ticks, throws and the empty Catch skips that file.
                    Dim ticks = System.IO.Path.GetFileName(logFile).Split("-"c)(1).Split("_"c)(0)
                    Dim fileDateTime = New DateTime(CLng(ticks))

                    If (Now - fileDateTime).TotalDays > 60 Then

                        Dim onlyDate As String = fileDateTime.ToString("yyyy_MM_dd")

                        ' fileCount still holds the count from the first loop, so this check shares
                        ' the same 50000 budget.
                        If fileCount + 1 > maxNumberOfFilesToArchive Then
                            Exit For
                        End If

                        If Not IO.Directory.Exists(AppConfiguration.GetInstance().WebServicePath & "\Logs\backup\" & onlyDate) Then
                            IO.Directory.CreateDirectory(AppConfiguration.GetInstance().WebServicePath & "\Logs\backup\" & onlyDate)
                        End If

                        fileCount = fileCount + 1
                    End If
                End If
            Catch ex As Exception

            End Try

        Next

        ' Runs even when files in the loop failed, because those errors are caught; CInt throws if
        ' the day box does not hold a number.
        FileSystemHelper.ZipLogFiles(CInt(logArhiveDays.Text))

    End Sub


    Private Sub btnAuditRestore_Click(sender As Object, e As RoutedEventArgs)

        Dim dateStart = CDate(dPicker1.SelectedDate)
        Dim dateStop = CDate(dPicker2.SelectedDate)

        ' TimeSpan.Parse reads combo text such as 08:30 as 8 hours 30 minutes, which is added to
        ' the picked date to give the range start; dateStop gets the same from the second combo.
        dateStart = dateStart.Add(TimeSpan.Parse(dCombo1.Text))
        dateStop = dateStop.Add(TimeSpan.Parse(dCombo2.Text))

        NotificationsController.Notify("Starting audit restore for selected timespan", "AuditRestore")


        Dim client As New HttpClient()

        ' Both bounds are sent as yyyy-MM-ddTHH:mm:ss, and .Result blocks the calling thread until
        ' the local service responds.
        Dim result = client.PostAsync("http://localhost:7788/api/v3/audit_restore/find/all?fromDate=" & dateStart.ToString("yyyy-MM-ddTHH:mm:ss") & "&toDate=" & dateStop.ToString("yyyy-MM-ddTHH:mm:ss") & "&uid=" & AppConfiguration.GetInstance().UID, Nothing).Result
        If (result.StatusCode = System.Net.HttpStatusCode.OK) Then
            Dim dynObj As Object = JsonConvert.DeserializeObject(Of System.Dynamic.ExpandoObject)(result.Content.ReadAsStringAsync().Result)
            If dynObj IsNot Nothing Then
                ' processed is looked up late-bound on the parsed JSON object at run time.
                NotificationsController.Notify("Processed number of audits: " & dynObj.processed, "LPFR")
            End If
        Else
            NotificationsController.Notify("Cannot start audit restore", "AuditRestore")

        End If

    End Sub

    Private Sub btnBack_Click(sender As Object, e As RoutedEventArgs)
        Host.GoBack()
    End Sub

    Private Sub ServicePanel_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Builds 144 entries, from 00:00 to 23:50 in 10-minute steps, in each combo.
        For h = 0 To 23
            For m = 0 To 59 Step 10
                dCombo1.Items.Add(h.ToString.PadLeft(2, "0"c) & ":" & m.ToString.PadLeft(2, "0"c))
                dCombo2.Items.Add(h.ToString.PadLeft(2, "0"c) & ":" & m.ToString.PadLeft(2, "0"c))
            Next
        Next

        ' The default range pairs the first entry (00:00) on the start date with the last entry
        ' (23:50) on the stop date.
        dCombo1.SelectedIndex = 0
        dCombo2.SelectedIndex = dCombo2.Items.Count - 1

        dPicker1.SelectedDate = Now.AddDays(-1)
        dPicker2.SelectedDate = Now

        ' Any exception while reading the saved address leaves the box as it is.
        Try
            emailBox.Text = AppConfiguration.GetInstance().UserSettings.EmailAddress
        Catch ex As Exception

        End Try

    End Sub

    Private Sub btnUpdateEmail_Click(sender As Object, e As RoutedEventArgs)
        AppConfiguration.GetInstance().UserSettings.EmailAddress = emailBox.Text
        SaveConfig()
    End Sub

    Private Sub btnUpdateInfo_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim logCount = 0
            ' Counts entries lazily without building an array; only the top level of Logs is
            ' searched, and any failure leaves the label unchanged.
            Dim operationLogsTotal As IEnumerator(Of String) =
                    IO.Directory.EnumerateFileSystemEntries(AppConfiguration.GetInstance().WebServicePath & "\Logs", "*.json").GetEnumerator
            While operationLogsTotal.MoveNext
                logCount += 1
            End While

            logsInfo.Content = "Total log files: " & logCount

        Catch ex As Exception

        End Try

    End Sub

    Private Sub btnResendAudits_Click(sender As Object, e As RoutedEventArgs)
        Dim dateStart = CDate(dPicker1.SelectedDate)
        Dim dateStop = CDate(dPicker2.SelectedDate)

        dateStart = dateStart.Add(TimeSpan.Parse(dCombo1.Text))
        dateStop = dateStop.Add(TimeSpan.Parse(dCombo2.Text))

        NotificationsController.Notify("Sending audits for selected timespan", "AuditRestore")


        Dim client As New HttpClient()

        ' Same flow as the audit restore, but it calls audit/reset and reports the total field
        ' instead of processed.
        Dim result = client.PostAsync("http://localhost:7788/api/v3/audit/reset?fromDate=" & dateStart.ToString("yyyy-MM-ddTHH:mm:ss") & "&toDate=" & dateStop.ToString("yyyy-MM-ddTHH:mm:ss") & "&uid=" & AppConfiguration.GetInstance().UID, Nothing).Result
        If (result.StatusCode = System.Net.HttpStatusCode.OK) Then
            Dim dynObj As Object = JsonConvert.DeserializeObject(Of Dynamic.ExpandoObject)(result.Content.ReadAsStringAsync().Result)
            If dynObj IsNot Nothing Then
                NotificationsController.Notify("Processed number of audits: " & dynObj.total, "LPFR")
            End If
        Else
            NotificationsController.Notify("Cannot resend audits.", "AuditResend")
        End If

    End Sub
End Class
