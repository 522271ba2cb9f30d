' Reads the addresses that DNS resolves for the local host name and returns them as the first IPv4
' address, as strings, or as the raw IPAddress list.
Imports System.Net
Imports System.Net.Sockets

Public Class NetworkManager

  Public Shared Function GetLocalIPAddress() As String
    Dim host = Dns.GetHostEntry(Dns.GetHostName())
    For Each ip In host.AddressList
      If ip.AddressFamily = AddressFamily.InterNetwork Then
        Return ip.ToString()
      End If
    Next

    Throw New Exception("No network adapters with an IPv4 address in the system!")
  End Function

  Public Shared Function GetIpAddressList() As List(Of String)
    Dim host = Dns.GetHostEntry(Dns.GetHostName())
    Dim ips As New List(Of String)
    For Each ip In host.AddressList
      ' Unlike GetLocalIPAddress, this keeps IPv6 addresses, in resolver order.
      ips.Add(ip.ToString())
    Next
    Return ips
  End Function

  Public Shared Function GetIpAddresses() As List(Of IPAddress)
    Dim host = Dns.GetHostEntry(Dns.GetHostName())
    Return host.AddressList.ToList
  End Function

End Class
