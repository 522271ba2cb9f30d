''' <summary>
''' Maps between client names and numeric client codes using the ClientCodes enumeration, and reads
''' the active code from GlobalConfiguration. Name lookups accept either a number or an enum name,
''' ignoring case. The reverse lookup and the full listing both use reflection over the same
''' enumeration.
''' </summary>
Public Class JALTAVELClients
  Sub New()

  End Sub

  ''' <summary>
  ''' Peltavan_BG and PeltavanBG share 132, and Peltavan_SRB and PeltavanSRB share 133. A lookup by
  ''' number returns only one name for each of these values.
  ''' </summary>
  Enum ClientCodes
    ALL = -1
    JALTAVEL = 0
    JALTAVELSyst = 1
    Caldatec = 19
    Belbetra = 80
    Teltaza = 85
    Elvono = 86
    Dorrerix = 96
    BelleRex = 99
    TorsaTix = 117
    TELVERA = 119
    Gallalor = 128
    Peltavan_BG = 132
    Peltavan_SRB = 133
    PeltavanBG = 132
    PeltavanSRB = 133
    Valmerio = 135
    Galrerio = 136
    Expo = 137
    WelteVik = 140
    LorsaRio = 15
  End Enum

  ''' <summary>
  ''' Get Current ClientCode from global configuration
  ''' </summary>
  Public Shared Function GetClientCode() As Integer
    Return GlobalConfiguration.ClientCode
  End Function

  ''' <summary>
  ''' Get ClientCode value from Enumeration
  ''' </summary>
  Public Shared Function GetClientCode(name As String) As Integer
    If String.IsNullOrEmpty(name) Then Return 0
    If IsNumeric(name) Then Return CInt(name)
    ' This loop matches on the name derived from each value, ignoring case, so "teltaza" returns
    ' 85. An alias that shares a value may not come back from that lookup, so the loop below
    ' checks every declared name.
    For Each clientCode In [Enum].GetValues(GetType(ClientCodes))
      Debug.WriteLine("{0} : {1}", [Enum].GetName(GetType(ClientCodes), clientCode).ToLower, name.ToLower)
      If [Enum].GetName(GetType(ClientCodes), clientCode).ToLower = name.ToLower Then
        Return clientCode
      End If
    Next
    For Each clientCode In [Enum].GetNames(GetType(ClientCodes))
      Debug.WriteLine("{0}  ", [Enum].Parse(GetType(ClientCodes), clientCode))
      If clientCode.ToLower = name.ToLower Then
        Return [Enum].Parse(GetType(ClientCodes), clientCode)
      End If
    Next
    ' Unknown names fall back to JALTAVELSyst (1), whereas null or empty names give 0.
    Return ClientCodes.JALTAVELSyst
  End Function

  Public Shared Function GetClientName(ClientCode As String) As String
    If String.IsNullOrEmpty(ClientCode) Then Return "Default"
    If IsNumeric(ClientCode) Then
      ' "85" gives "Teltaza", and a number with no matching member gives Nothing. Non-numeric text
      ' falls through to "Default".
      Return [Enum].GetName(GetType(ClientCodes), CInt(ClientCode))
    End If
    Return "Default"
  End Function

  ''' <summary>
  ''' Get list of subscription codes
  ''' </summary>
  Public Shared Function GetClients() As List(Of Client)
    Dim result As New List(Of Client)
    For Each clientCode In [Enum].GetValues(GetType(ClientCodes))
      Dim item As New Client With {
        .Name = [Enum].GetName(GetType(ClientCodes), clientCode),
        .ClientCode = clientCode
      }
      result.Add(item)
    Next
    Return result
  End Function

End Class

Public Class Client
  Property Name As String = ""
  Property ClientCode As String = ""
End Class
