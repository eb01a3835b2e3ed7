' Stand-in for Windows' message-mode named pipes, which Mono doesn't have on Linux: LogonManagerTools
' references it where it is not built on Windows, and its pipe classes then find these ones first.
' Each Write travels as one message (a 4-byte length, then the bytes) over Mono's byte-mode pipe of the
' same name; Read returns no more than what is left of the current message, and IsMessageComplete tells
' when all of it is read, in message read mode only (a client starts in byte read mode, as on Windows).
' PipeSecurity is Windows' own: it is taken and left.
Imports System.IO
Imports System.IO.Pipes

Public MustInherit Class MessagePipeStream

    Protected ReadOnly oPipe As PipeStream
    Private lRemaining As Integer          'bytes of the current message not read yet
    Public Property ReadMode As PipeTransmissionMode = PipeTransmissionMode.Byte

    Protected Sub New(ByVal oBytePipe As PipeStream)
        oPipe = oBytePipe
    End Sub

    Public Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
        oPipe.Write(BitConverter.GetBytes(count), 0, 4)
        oPipe.Write(buffer, offset, count)
        oPipe.Flush()
    End Sub

    Public Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        Dim nRead As Integer
        If lRemaining = 0 Then
            Dim bLength(3) As Byte
            Dim nHave As Integer = 0
            Do While nHave < 4
                nRead = oPipe.Read(bLength, nHave, 4 - nHave)
                If nRead = 0 Then
                    Return 0                   'the other end is gone: an empty message
                End If
                nHave += nRead
            Loop
            lRemaining = BitConverter.ToInt32(bLength, 0)
            If lRemaining = 0 Then
                Return 0
            End If
        End If
        nRead = oPipe.Read(buffer, offset, Math.Min(count, lRemaining))
        lRemaining = If(nRead = 0, 0, lRemaining - nRead)
        Return nRead
    End Function

    Public ReadOnly Property IsMessageComplete As Boolean
        Get
            If ReadMode <> PipeTransmissionMode.Message Then
                Throw New InvalidOperationException("ReadMode is not of PipeTransmissionMode.Message.")
            End If
            Return lRemaining = 0
        End Get
    End Property

    Public Sub Close()
        oPipe.Close()
    End Sub

End Class

Public Class NamedPipeServerStream
    Inherits MessagePipeStream

    Public Sub New(ByVal pipeName As String, ByVal direction As PipeDirection, ByVal maxNumberOfServerInstances As Integer,
                   ByVal transmissionMode As PipeTransmissionMode, ByVal options As PipeOptions, ByVal inBufferSize As Integer,
                   ByVal outBufferSize As Integer, ByVal pipeSecurity As PipeSecurity, ByVal inheritability As HandleInheritability)
        MyBase.New(New System.IO.Pipes.NamedPipeServerStream(pipeName, direction, maxNumberOfServerInstances,
                   PipeTransmissionMode.Byte, options, inBufferSize, outBufferSize))
        ReadMode = transmissionMode
    End Sub

    Public Sub WaitForConnection()
        CType(oPipe, System.IO.Pipes.NamedPipeServerStream).WaitForConnection()
    End Sub

    Public Sub WaitForPipeDrain()
        oPipe.Flush()
    End Sub

    Public Sub Disconnect()
        CType(oPipe, System.IO.Pipes.NamedPipeServerStream).Disconnect()
    End Sub

End Class

Public Class NamedPipeClientStream
    Inherits MessagePipeStream

    Public Sub New(ByVal serverName As String, ByVal pipeName As String, ByVal direction As PipeDirection, ByVal options As PipeOptions)
        MyBase.New(New System.IO.Pipes.NamedPipeClientStream(serverName, pipeName, direction, options))
    End Sub

    Public Sub Connect(ByVal timeout As Integer)
        CType(oPipe, System.IO.Pipes.NamedPipeClientStream).Connect(timeout)
    End Sub

End Class
