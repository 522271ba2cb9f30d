Imports System.Security.Cryptography.X509Certificates
Imports PCSC
Imports PCSC.Iso7816

Namespace Global.APDUSimulator

    ''' <summary>
    ''' The virtual secure element. Its file 0001 is the public certificate at
    ''' AppConfiguration.PublicKeyPath; its PIN is the one that opens the certificate with its
    ''' private key (PKCS#12) at AppConfiguration.CertificatePath. Three wrong PINs block it
    ''' (63Cx counts the tries left, 6983 is blocked); with pinBlocked it starts blocked.
    ''' </summary>
    Public Class IsoReader
        Implements IIsoReader

        ''' <summary>The card's files, by default in src\ beside the program, as Installation_Finished finds them.</summary>
        Public Class AppConfiguration
            Public Shared Property PublicKeyPath As String = AppDomain.CurrentDomain.BaseDirectory & "\src\7379SNFZ_public_key.dat"
            Public Shared Property CertificatePath As String = AppDomain.CurrentDomain.BaseDirectory & "\src\7379SNFZ.cert"
        End Class

        Private selected As Byte() = Nothing
        ' The tries left of each card (certificate), kept while the program runs.
        Private Shared ReadOnly tries As New Dictionary(Of String, Integer)

        Public Sub New(context As ISCardContext, pinBlocked As Boolean)
            SyncLock tries
                If pinBlocked OrElse Not tries.ContainsKey(AppConfiguration.CertificatePath) Then tries(AppConfiguration.CertificatePath) = If(pinBlocked, 0, 3)
            End SyncLock
        End Sub

        Private Property triesLeft As Integer
            Get
                SyncLock tries
                    Return tries(AppConfiguration.CertificatePath)
                End SyncLock
            End Get
            Set(value As Integer)
                SyncLock tries
                    tries(AppConfiguration.CertificatePath) = value
                End SyncLock
            End Set
        End Property

        Public Function Transmit(command As CommandApdu) As Response Implements IIsoReader.Transmit
            Select Case command.INS
                Case &HA4
                    If command.Data.SequenceEqual(New Byte() {0, 1}) AndAlso IO.File.Exists(AppConfiguration.PublicKeyPath) Then
                        selected = IO.File.ReadAllBytes(AppConfiguration.PublicKeyPath)
                        Return Status(&H9000)
                    End If
                    Return Status(&H6A82)
                Case &HB0
                    If selected Is Nothing Then Return Status(&H6986)
                    Dim offset = command.P1 * 256 + command.P2
                    If offset >= selected.Length Then Return Status(&H6B00)
                    Return New Response(selected.Skip(offset).Take(If(command.Le = 0, 256, command.Le)).ToArray(), &H90, 0)
                Case &H20
                    If triesLeft = 0 Then Return Status(&H6983)
                    Try
                        If New X509Certificate2(AppConfiguration.CertificatePath, Text.Encoding.ASCII.GetString(command.Data)).HasPrivateKey Then
                            triesLeft = 3
                            Return Status(&H9000)
                        End If
                    Catch ex As Security.Cryptography.CryptographicException
                        ' Not the PIN of this certificate.
                    End Try
                    triesLeft -= 1
                    Return Status(If(triesLeft = 0, &H6983, &H63C0 + triesLeft))
                Case Else
                    Return Status(&H6D00)
            End Select
        End Function

        Private Shared Function Status(sw As Integer) As Response
            Return New Response(New Byte() {}, CByte(sw >> 8), CByte(sw And &HFF))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
