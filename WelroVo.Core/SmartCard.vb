Imports System.Security.Cryptography.X509Certificates
Imports PCSC
Imports PCSC.Iso7816

''' <summary>
''' The secure element's holder, read from the subject of its certificate: SERIALNUMBER is the
''' UID, O the company, organizationIdentifier (2.5.4.97) the tax number, OU the location,
''' STREET, L and S its address, city and district; CN names the certificate.
''' </summary>
Public Class CardInfo
    Public Property UID As String = ""
    Public Property Name As String = ""
    Public Property Tin As String = ""
    Public Property Address As String = ""
    Public Property Location As String = ""
    Public Property City As String = ""
    Public Property District As String = ""
    Public Property Certificate As String = ""

    Public Shared Function FromCertificate(cert As X509Certificate2) As CardInfo
        Dim rdn As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim quoted = False, start = 0
        Dim subject = cert.Subject & ","
        For i = 0 To subject.Length - 1
            If subject(i) = """"c Then quoted = Not quoted
            If subject(i) = ","c AndAlso Not quoted Then
                Dim part = subject.Substring(start, i - start)
                If part.Contains("=") Then rdn(part.Substring(0, part.IndexOf("="c)).Trim().Replace("OID.", "")) = part.Substring(part.IndexOf("="c) + 1).Trim()
                start = i + 1
            End If
        Next
        Dim value = Function(key As String) If(rdn.ContainsKey(key), rdn(key), "")
        Return New CardInfo With {.UID = value("SERIALNUMBER"), .Name = value("O"), .Tin = value("2.5.4.97"), .Location = value("OU"),
            .Address = value("STREET"), .City = value("L"), .District = value("S"), .Certificate = value("CN")}
    End Function
End Class

Public Interface ISDCFixture
    ''' <summary>A card is there and, when ESDCFixture.IsPINVerificationRequired, accepts pin.</summary>
    Function IsAvailable(pin As String) As Boolean
End Interface

Public Class FixtureResolver
    ''' <summary>custom: the card of ESDCFixture.CustomIsoReaderResolver (the virtual card).</summary>
    Public Shared Function GetFixture(custom As Boolean) As ISDCFixture
        Return New ESDCFixture(custom)
    End Function
End Class

''' <summary>
''' Talks ISO 7816-4 to the secure element: SELECT FILE (A4) 0001, its public certificate, then
''' READ BINARY (B0) by offset; VERIFY (20) the PIN. The card is in the reader
''' DefaultSmartCardReader (else the first one), or, when custom or SmartCardClass is set, the one
''' CustomIsoReaderResolver gives.
''' </summary>
Public Class ESDCFixture
    Implements ISDCFixture

    Public Delegate Function GetCustomIsoReader(context As ISCardContext) As IIsoReader

    Public Shared Property CustomIsoReaderResolver As GetCustomIsoReader
    Public Shared Property IsPINVerificationRequired As Boolean = True

    Private ReadOnly custom As Boolean

    Public Sub New(Optional custom As Boolean = False)
        Me.custom = custom
    End Sub

    Public Function GetAvailableReaders() As List(Of String)
        Using context = ContextFactory.Instance.Establish(SCardScope.System)
            Return context.GetReaders().ToList()
        End Using
    End Function

    ''' <summary>The card's reader; Nothing when there is no reader.</summary>
    Private Function Connect() As IIsoReader
        Dim context = ContextFactory.Instance.Establish(SCardScope.System)
        If (custom OrElse AppConfiguration.GetInstance().SmartCardClass <> "") AndAlso CustomIsoReaderResolver IsNot Nothing Then Return CustomIsoReaderResolver(context)
        Dim name = AppConfiguration.GetInstance().DefaultSmartCardReader
        If String.IsNullOrEmpty(name) Then name = context.GetReaders().FirstOrDefault()
        If name Is Nothing Then Return Nothing
        Return New IsoReader(context, name)
    End Function

    Private Shared Function Send(reader As IIsoReader, ins As Byte, p1 As Byte, p2 As Byte, data As Byte(), Optional le As Integer = 0) As Response
        Dim response = reader.Transmit(New CommandApdu With {.INS = ins, .P1 = p1, .P2 = p2, .Data = data, .Le = le})
        If AppConfiguration.GetInstance().LogApduCommands Then CommonAPI.Debugger.Log("APDU " & ins.ToString("X2") & " " & p1.ToString("X2") & p2.ToString("X2") & " -> " & response.StatusWord.ToString("X4"))
        Return response
    End Function

    ''' <summary>The card's certificate; Nothing when there is no card.</summary>
    Public Function ReadCertificate() As X509Certificate2
        Using reader = Connect()
            If reader Is Nothing OrElse Send(reader, &HA4, 0, 0, {0, 1}).StatusWord <> &H9000 Then Return Nothing
            Dim raw As New List(Of Byte)
            Do
                Dim chunk = Send(reader, &HB0, CByte(raw.Count >> 8), CByte(raw.Count And &HFF), New Byte() {}, 240)
                If chunk.StatusWord <> &H9000 Then Exit Do
                raw.AddRange(chunk.Data)
                If chunk.Data.Length < 240 Then Exit Do
            Loop
            Return If(raw.Count = 0, Nothing, New X509Certificate2(raw.ToArray()))
        End Using
    End Function

    ''' <summary>The PIN check is kept in SdcPinConfigs under the UID: its status word and failures.</summary>
    Public Function IsAvailable(pin As String) As Boolean Implements ISDCFixture.IsAvailable
        Try
            If Not IsPINVerificationRequired Then Return ReadCertificate() IsNot Nothing
            Using reader = Connect()
                If reader Is Nothing Then Return False
                Dim answer = Send(reader, &H20, 0, 0, Text.Encoding.ASCII.GetBytes(If(pin, "")))
                Dim configs = AppConfiguration.GetInstance().SdcPinConfigs
                Dim uid = AppConfiguration.GetInstance().UID
                If Not configs.ContainsKey(uid) Then configs(uid) = New SdcPinConfig
                configs(uid).lastUpdate = Now
                configs(uid).StatusCode = answer.StatusWord.ToString("X4")
                configs(uid).FailCount = If(answer.StatusWord = &H9000, 0, configs(uid).FailCount + 1)
                Return answer.StatusWord = &H9000
            End Using
        Catch ex As Exception
            CommonAPI.Debugger.Log("Smart card error: " & ex.Message)
            Return False
        End Try
    End Function

End Class

''' <summary>
''' The secure element as the control panel sees it: cardInfo and the tax authority's API address
''' (taxCoreApiUrl, the URI in the certificate's subject alternative name) read from its
''' certificate, and whether a card is there (CardStatus, Running or Stopped). With monitor, the
''' card is checked every five seconds.
''' </summary>
Public Class SmartCardManager
    Inherits ManagerBase

    Public Property cardInfo As New CardInfo
    Public Property taxCoreApiUrl As String = ""
    Private ReadOnly monitorTimer As Threading.Timer

    Public Sub New(path As String, exe As String, name As String, monitor As Boolean)
        MyBase.New(path, exe, name)
        If monitor Then monitorTimer = New Threading.Timer(Sub() CheckSmartCard(), Nothing, 0, 5000)
    End Sub

    Public Sub New(monitor As Boolean)
        Me.New(AppDomain.CurrentDomain.BaseDirectory, "", "Smart card", monitor)
    End Sub

    Public Property CardStatus As Boolean
        Get
            Return Status = ServiceStatus.Running
        End Get
        Set(value As Boolean)
            Status = If(value, ServiceStatus.Running, ServiceStatus.Stopped)
        End Set
    End Property

    Public Sub CheckSmartCard()
        Try
            CardStatus = New ESDCFixture().ReadCertificate() IsNot Nothing
        Catch ex As Exception
            CardStatus = False
        End Try
    End Sub

    ''' <summary>
    ''' "UID Name" of the card, read again when refresh or not read yet; "" when there is no card.
    ''' </summary>
    Public Function GetInfo(refresh As Boolean) As String
        If refresh OrElse cardInfo.UID = "" Then
            Try
                Dim cert = New ESDCFixture().ReadCertificate()
                CardStatus = cert IsNot Nothing
                If cert Is Nothing Then Return ""
                cardInfo = CardInfo.FromCertificate(cert)
                taxCoreApiUrl = SubjectAltNameUri(cert)
            Catch ex As Exception
                CommonAPI.Debugger.Log("Smart card error: " & ex.Message)
                CardStatus = False
                Return ""
            End Try
        End If
        Return cardInfo.UID & " " & cardInfo.Name
    End Function

    ''' <summary>The first URI ([6] IA5String) of the subject alternative name extension.</summary>
    Private Shared Function SubjectAltNameUri(cert As X509Certificate2) As String
        Dim ext = cert.Extensions("2.5.29.17")
        If ext Is Nothing Then Return ""
        Dim der = ext.RawData
        Dim i = If(der(1) And &H80, 2 + (der(1) And &H7F), 2)
        While i < der.Length
            Dim tag = der(i)
            Dim length As Integer = der(i + 1)
            Dim start = i + 2
            If (length And &H80) <> 0 Then
                Dim count = length And &H7F
                length = 0
                For k = 0 To count - 1
                    length = length * 256 + der(start + k)
                Next
                start += count
            End If
            If tag = &H86 Then Return Text.Encoding.ASCII.GetString(der, start, length)
            i = start + length
        End While
        Return ""
    End Function

End Class
