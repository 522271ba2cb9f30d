' Lets the user pick an invoice status and look-back period, loads matching invoices through
' OwinManager.GetInvoices into a list with a count, and returns via the hosting Frame.
Imports System.Net.Http.Headers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports CommonAPI
Imports FontAwesome.WPF

Public Class InvoiceViewer

    ''' <summary>
    ''' Must be set before Back is clicked, since btnBack_Click calls GoBack on it.
    ''' </summary>
    Public Property Host As Frame

    Private Sub InvoiceViewer_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' "All" is shown first and sent as -1 when loading.
        prevDays.Items.Add("All")
        prevDays.Items.Add(1)
        prevDays.Items.Add(5)
        prevDays.Items.Add(7)
        prevDays.Items.Add(14)
        prevDays.Items.Add(30)
        prevDays.Items.Add(90)
        prevDays.SelectedIndex = 0
    End Sub

    Private Sub btnLoad_Click(sender As Object, e As RoutedEventArgs) Handles btnLoad.Click
        ' Status index 0 maps to -1, 1 to 1, 2 to 2 and 3 to 4 for GetInvoices.
        Select Case invoiceStatus.SelectedIndex
            Case 0
                Dim li = OwinManager.GetInvoices(-1, If(prevDays.Text = "All", -1, prevDays.Text))
                ' Clearing first forces the list to rebind.
                invoiceList.ItemsSource = Nothing
                invoiceList.ItemsSource = li
            Case 1
                Dim li = OwinManager.GetInvoices(1, If(prevDays.Text = "All", -1, prevDays.Text))
                invoiceList.ItemsSource = Nothing
                invoiceList.ItemsSource = li
            Case 2
                Dim li = OwinManager.GetInvoices(2, If(prevDays.Text = "All", -1, prevDays.Text))
                invoiceList.ItemsSource = Nothing
                invoiceList.ItemsSource = li
            Case 3
                Dim li = OwinManager.GetInvoices(4, If(prevDays.Text = "All", -1, prevDays.Text))
                invoiceList.ItemsSource = Nothing
                invoiceList.ItemsSource = li
        End Select
        ' If no status is selected, no branch runs, so the old list is recounted.
        totalInvoices.Content = invoiceList.Items.Count

    End Sub

    Private Sub btnBack_Click(sender As Object, e As RoutedEventArgs) Handles btnBack.Click
        Host.GoBack()
    End Sub

    Private Sub MenuItem_Click(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub MenuItem_Click_1(sender As Object, e As RoutedEventArgs)

    End Sub
End Class
