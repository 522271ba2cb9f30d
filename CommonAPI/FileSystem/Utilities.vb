Namespace FileSystem
Public Class Utilities
    Public Shared Function GetDownloadPath(data As CloudFile)


        Dim clientname As String = JALTAVELClients.GetClientName(data.ClientCode)
        Dim downloadsFolder As String = "files\downloads\"
        Dim relativePath As String = downloadsFolder & If(Not String.IsNullOrEmpty(data.ClientCode), data.ClientCode, "Default") & "\" & If(Not String.IsNullOrEmpty(data.Project), data.Project, "Default") & "\" & If(Not String.IsNullOrEmpty(data.Version), data.Version, "1.0.0.0") & "\" & IO.Path.GetFileName(data.FileName)

        ' Rooted before GetFullPath: Mono reads "\" as a separator only in rooted paths.
        Dim baseFull As String = IO.Path.GetFullPath(IO.Path.Combine(Environment.CurrentDirectory, downloadsFolder))
        Dim targetFull As String = IO.Path.GetFullPath(IO.Path.Combine(Environment.CurrentDirectory, relativePath))
        ' ClientCode, Project and Version are used unstripped, so a ".." segment could resolve
        ' above the downloads folder, and in that case this throws. The relative path is returned,
        ' not the full one.
        If Not targetFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase) Then
            Throw New UnauthorizedAccessException("Download path is outside the downloads folder.")
        End If

        Return relativePath


    End Function
End Class


Public Class DecipherServices
    ''' <summary>
    ''' Encrypts the UTF-8 bytes of s with the given key and IV and returns the result as Base64.
    ''' </summary>
    Public Shared Function EncryptAes(ByVal s As String, ByVal key As Byte(), ByVal IV As Byte()) As String
        Dim result As String
        Dim aes As System.Security.Cryptography.AesCryptoServiceProvider = New System.Security.Cryptography.AesCryptoServiceProvider()

        Using encryptor As System.Security.Cryptography.ICryptoTransform = aes.CreateEncryptor(key, IV)

            Using ms As System.IO.MemoryStream = New System.IO.MemoryStream()

                Using cs As System.Security.Cryptography.CryptoStream = New System.Security.Cryptography.CryptoStream(ms, encryptor, System.Security.Cryptography.CryptoStreamMode.Write)
                    Dim input As Byte() = System.Text.Encoding.UTF8.GetBytes(s)
                    cs.Write(input, 0, input.Length)
                End Using

                ' The stream is read only after the CryptoStream is disposed, because disposal
                ' writes the final padded block; reading inside the inner Using would lose it.
                result = System.Convert.ToBase64String(ms.ToArray())
            End Using
        End Using

        aes.Clear()

        Return result
    End Function
    ''' <summary>
    ''' Any decode or decrypt failure is logged and returns "", so an empty result can mean either
    ''' empty plaintext or an error. Key or IV errors from CreateDecryptor are outside the Try and
    ''' still throw.
    ''' </summary>
    Public Shared Function DecryptAes(ByVal s As String, ByVal key As Byte(), ByVal IV As Byte()) As String
        Dim result As String = ""
        Dim aes As System.Security.Cryptography.AesCryptoServiceProvider = New System.Security.Cryptography.AesCryptoServiceProvider()

        Using decryptor As System.Security.Cryptography.ICryptoTransform = aes.CreateDecryptor(key, IV)
            Try
                Using fs As System.IO.MemoryStream = New System.IO.MemoryStream(System.Convert.FromBase64String(s))

                    Using cs As System.Security.Cryptography.CryptoStream = New System.Security.Cryptography.CryptoStream(fs, decryptor, System.Security.Cryptography.CryptoStreamMode.Read)

                        Using rd As System.IO.StreamReader = New System.IO.StreamReader(cs)
                            result = rd.ReadToEnd()
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                Debugger.Log("An error occured while reading encrypted globals package.")
            End Try

        End Using

        aes.Clear()

        Return result
    End Function
End Class
End Namespace
