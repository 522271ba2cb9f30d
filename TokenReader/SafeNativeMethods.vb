Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' The advapi32 and crypt32 calls that SetPinForPrivateKey makes. Execute runs one call and turns
''' a False result into a Win32Exception with the call's error code. Where these Windows DLLs are
''' missing, a call throws DllNotFoundException, which SetPinForPrivateKey logs.
''' </summary>
Friend Class SafeNativeMethods

    Public Enum CryptParameter As UInteger
        ' PP_KEYEXCHANGE_PIN
        KeyExchangePin = 32
    End Enum

    Public Enum CertificateProperty As UInteger
        ' CERT_KEY_PROV_HANDLE_PROP_ID
        CryptoProviderHandle = 1
    End Enum

    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function CryptAcquireContext(ByRef hProv As IntPtr, pszContainer As String, pszProvider As String, dwProvType As Integer, dwFlags As UInteger) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Public Shared Function CryptSetProvParam(hProv As IntPtr, dwParam As CryptParameter, pbData As Byte(), dwFlags As UInteger) As Boolean
    End Function

    <DllImport("crypt32.dll", SetLastError:=True)>
    Public Shared Function CertSetCertificateContextProperty(pCertContext As IntPtr, dwPropId As CertificateProperty, dwFlags As UInteger, pvData As IntPtr) As Boolean
    End Function

    Public Sub Execute(nativeCall As Func(Of Boolean))
        If Not nativeCall() Then Throw New Win32Exception(Marshal.GetLastWin32Error())
    End Sub
End Class

''' <summary>The helper that runs the same calls in a 32-bit process.</summary>
Friend Class SafeNativeMethods32
    Inherits SafeNativeMethods
End Class
