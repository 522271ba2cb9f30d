' Stand-in for the PC/SC smart-card reader library (PCSC, PCSC.Iso7816), not the real one: the
' members WelroVo.Core calls. This machine has no reader: a context lists none and connecting to
' a named reader fails. APDUs reach a card only through an IIsoReader the program supplies (the
' virtual card, APDUSimulator.IsoReader).

Public Enum SCardScope
    System
End Enum

Public Class PCSCException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>A connection to the machine's smart-card service.</summary>
Public Interface ISCardContext
    Inherits IDisposable
    Function GetReaders() As String()
End Interface

Public Class ContextFactory
    Public Shared ReadOnly Property Instance As New ContextFactory()

    Public Function Establish(scope As SCardScope) As ISCardContext
        Return New SCardContext()
    End Function

    Private Class SCardContext
        Implements ISCardContext

        Public Function GetReaders() As String() Implements ISCardContext.GetReaders
            Return New String() {}
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Class

Namespace Iso7816

    ''' <summary>An ISO 7816-4 command: instruction, two parameters, data and expected length.</summary>
    Public Class CommandApdu
        Public Property INS As Byte
        Public Property P1 As Byte
        Public Property P2 As Byte
        Public Property Data As Byte() = New Byte() {}
        Public Property Le As Integer
    End Class

    ''' <summary>The card's answer: data and the status word SW1 SW2 (90 00 is success).</summary>
    Public Class Response
        Public Sub New(data As Byte(), sw1 As Byte, sw2 As Byte)
            Me.Data = data
            Me.SW1 = sw1
            Me.SW2 = sw2
        End Sub
        Public ReadOnly Property Data As Byte()
        Public ReadOnly Property SW1 As Byte
        Public ReadOnly Property SW2 As Byte
        Public ReadOnly Property StatusWord As Integer
            Get
                Return SW1 * 256 + SW2
            End Get
        End Property
    End Class

    Public Interface IIsoReader
        Inherits IDisposable
        Function Transmit(command As CommandApdu) As Response
    End Interface

    ''' <summary>A card in a named reader; with no reader attached, connecting fails.</summary>
    Public Class IsoReader
        Implements IIsoReader

        Public Sub New(context As ISCardContext, readerName As String)
            If Not context.GetReaders().Contains(readerName) Then Throw New PCSCException("No smart-card reader named " & readerName & ".")
            Me.ReaderName = readerName
        End Sub

        Private ReadOnly Property ReaderName As String

        Public Function Transmit(command As CommandApdu) As Response Implements IIsoReader.Transmit
            Throw New PCSCException("The reader " & ReaderName & " is not connected.")
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
