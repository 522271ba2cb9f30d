Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Module X509Certificate2Extension
    Private Function CreateServiceProvider(privateKey As AsymmetricAlgorithm, password As SecureString) As RSACryptoServiceProvider
        Dim csp = DirectCast(privateKey, RSACryptoServiceProvider)

        Dim parameters As New CspParameters() With {
                .KeyContainerName = csp.CspKeyContainerInfo.KeyContainerName,
                .ProviderName = csp.CspKeyContainerInfo.ProviderName,
                .ProviderType = csp.CspKeyContainerInfo.ProviderType,
                .Flags = CspProviderFlags.NoPrompt,
                .KeyPassword = password
            }

        ' This stays Nothing if the container cannot be opened with the given password, so callers
        ' must check for it.
        Dim provider As RSACryptoServiceProvider = Nothing
        Try
            provider = New RSACryptoServiceProvider(parameters)
        Catch ex As CryptographicException
            '' password is likely incorrect
        End Try
        Return provider
    End Function

    ''' <summary>
    ''' Sets the PIN for the private key of the certificate
    ''' </summary>
    ''' <param name="certificate">Certificate with the private key</param>
    ''' <param name="pin">Password here</param>
    Public Sub SetPinForPrivateKey(certificate As X509Certificate2, pin As String)
        Try
            If certificate Is Nothing Then
                Throw New ArgumentNullException("certificate")
            End If

            ' A key that is not an RSACryptoServiceProvider throws InvalidCastException, which
            ' ends up logged.
            Dim rsaProvider As RSACryptoServiceProvider = DirectCast(certificate.PrivateKey, RSACryptoServiceProvider)

            ' The two branches differ only in the helper that runs the steps. The native calls are
            ' identical.
            If Not Environment.Is64BitProcess Then
                Dim stepwise As New SafeNativeMethods32()

                Dim hProv As IntPtr = IntPtr.Zero

                ' A null pin throws here and is logged. Characters outside ASCII become "?" bytes,
                ' so such a PIN is sent altered.
                Dim pinAsByte As Byte() = Encoding.ASCII.GetBytes(pin)

                ' Step 1
                stepwise.Execute(Function()
                                     ' hProv is captured by the lambda, so the handle written here
                                     ' is the one that steps 2 and 3 read. This step must run
                                     ' first.
                                     Return SafeNativeMethods.CryptAcquireContext(hProv,
                                         rsaProvider.CspKeyContainerInfo.KeyContainerName,
                                         rsaProvider.CspKeyContainerInfo.ProviderName,
                                         rsaProvider.CspKeyContainerInfo.ProviderType, 64L)
                                 End Function)

                ' Step 2
                stepwise.Execute(Function()
                                     Return SafeNativeMethods.CryptSetProvParam(hProv, SafeNativeMethods.CryptParameter.KeyExchangePin, pinAsByte, 0UI)
                                 End Function)

                ' Step 3
                stepwise.Execute(Function()
                                     ' This attaches the PIN-bearing handle to the certificate, so
                                     ' later signing with this certificate uses it instead of
                                     ' prompting.
                                     Return SafeNativeMethods.CertSetCertificateContextProperty(certificate.Handle,
                                         SafeNativeMethods.CertificateProperty.CryptoProviderHandle, 0UI, hProv)
                                 End Function)
            Else
                Dim stepwise As New SafeNativeMethods()

                Dim hProv As IntPtr = IntPtr.Zero

                Dim pinAsByte As Byte() = Encoding.ASCII.GetBytes(pin)

                ' Step 1
                stepwise.Execute(Function()
                                     Return SafeNativeMethods.CryptAcquireContext(hProv,
                                         rsaProvider.CspKeyContainerInfo.KeyContainerName,
                                         rsaProvider.CspKeyContainerInfo.ProviderName,
                                         rsaProvider.CspKeyContainerInfo.ProviderType, 64L)
                                 End Function)

                ' Step 2
                stepwise.Execute(Function()
                                     Return SafeNativeMethods.CryptSetProvParam(hProv, SafeNativeMethods.CryptParameter.KeyExchangePin, pinAsByte, 0UI)
                                 End Function)

                ' Step 3
                stepwise.Execute(Function()
                                     Return SafeNativeMethods.CertSetCertificateContextProperty(certificate.Handle,
                                         SafeNativeMethods.CertificateProperty.CryptoProviderHandle, 0UI, hProv)
                                 End Function)
            End If
        Catch ex As Exception
            ' Every failure, including the null-certificate check above, ends here: it is appended
            ' to the log with a timestamp and not rethrown, so the caller gets no sign that the
            ' PIN was not applied.
            File.AppendAllLines(AppDomain.CurrentDomain.BaseDirectory & "\token_log.txt", {Now.ToString & " >> " & ex.Message}.ToList)
        End Try
    End Sub
End Module
