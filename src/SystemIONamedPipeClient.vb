Imports System.IO.Pipes
Imports System.Text

Public Structure LookupElement
    Dim sRfCardID As String
    Dim sCertID As String
    Dim sSerial As String
End Structure
Public Structure BlobElement
    Dim bBlob() As Byte
    Dim sCertID As String
    Dim sSerial As String
End Structure

Class SystemIONamedPipeClient

    Private Const ServerName As String = "."

    ' The name of the pipe.
    Private Const PipeName As String = "LogonManagerToolsPipe"

    ' The full name of the pipe.
    Private Const FullPipeName As String = "\\.\pipe\" + PipeName

    ''' <summary>
    ''' Chunk size for each Read of the reply; a larger reply arrives over several reads.
    ''' </summary>
    Private Const BufferSize As Integer = 20000

    ' The function sends a request to the specified named pipe and 
    ' returns the response. The client process uses Read and Write
    ' to communicate with the server process.

    Public Shared Function Run(ByVal sRequestMessage As String, bIn() As Byte, ByRef bOut() As Byte) As Integer
        Dim nPipeClient As NamedPipeClientStream = Nothing
        Dim nLength As Integer = 0
        ' bOut starts empty, so the caller gets an empty array whenever no reply is read.
        ReDim bOut(-1)

        Try
            nPipeClient = New NamedPipeClientStream(".", PipeName, PipeDirection.InOut, PipeOptions.None)
            ' The connect function waits for the pipe to become available
            ' for at most the specified time (in ms)
            nPipeClient.Connect(5000)
            ' Message read mode is set only after Connect, because it needs a connected pipe. It
            ' lets IsMessageComplete mark the end of a single server reply.
            nPipeClient.ReadMode = PipeTransmissionMode.Message

            LogEvents("The named pipe \\.\pipe\" + PipeName + " is connected.", EVENTLOG_DEBUG, "LogonManagerTools", EventLogEntryType.Information, "Application")

            ' The request frame is a 4-byte length of the UTF-16 command, then the command bytes,
            ' then a 4-byte length of bIn, then bIn. For example, -GETRBL with an empty bIn gives
            ' 4 + 14 + 4 + 0 = 22 bytes.
            Dim outStream(-1) As Byte
            Dim inStream() As Byte = Encoding.Unicode.GetBytes(sRequestMessage)
            Dim Length As Integer = inStream.Length
            Dim iBytes As Byte() = BitConverter.GetBytes(Length)
            AppendArrayByte(outStream, iBytes)
            AppendArrayByte(outStream, inStream)

            ' A Nothing bIn fails here inside the Try, so the error is logged and 0 is returned.
            Length = bIn.Length
            iBytes = BitConverter.GetBytes(Length)
            AppendArrayByte(outStream, iBytes)
            AppendArrayByte(outStream, bIn)

            Length = outStream.Length
            nPipeClient.Write(outStream, 0, Length)
            LogEvents("Send " + CStr(Length) + " bytes to server: " + sRequestMessage.TrimEnd(ControlChars.NullChar), EVENTLOG_DETAIL_DEBUG, "LogonManagerTools", EventLogEntryType.Information, "Application")

            ' Only requests beginning with -GETRBL wait for a reply. Other commands are one-way
            ' and return 0.
            If Left(sRequestMessage, 7) = "-GETRBL" Then
                ' Reads until the server's message is complete, trimming each chunk to the bytes
                ' actually read. A 45000-byte reply arrives as 20000, 20000 and 5000, and nLength
                ' ends at 45000.
                Do
                    Dim byteRead(BufferSize - 1) As Byte
                    Dim nRead As Integer = byteRead.Length
                    nRead = nPipeClient.Read(byteRead, 0, nRead)
                    ReDim Preserve byteRead(nRead - 1)
                    AppendArrayByte(bOut, byteRead)
                    nLength += nRead
                Loop Until nPipeClient.IsMessageComplete = True
            Else
                nLength = 0
            End If

        Catch ex As Exception
            LogEvents("The client throws the error: " + ex.Message, EVENTLOG_ERROR_TYPE, "LogonManagerTools", EventLogEntryType.Error, "Application")
        Finally
            If Not nPipeClient Is Nothing Then
                nPipeClient.Close()
                nPipeClient = Nothing
            End If
        End Try


        Return nLength
    End Function 'Run(sRequestMessage)

End Class
