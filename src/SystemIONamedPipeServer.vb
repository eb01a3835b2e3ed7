Imports System.IO
Imports System.IO.Pipes
Imports System.Text
Imports System.Threading
Imports System.Security.AccessControl
Imports System.Security.Principal

Class SystemIONamedPipeServer

    ''' <summary>
    ''' Holds the thread started by ReceiveAndProcess.
    ''' </summary>
    Private objThread As Thread
    Private Const ServerName As String = "."
    Private Const PipeName As String = "LogonManagerToolsPipe"
    Private Const FullPipeName As String = "\\.\pipe\" + PipeName
    Private Const BufferSize As Integer = 20000

    ''' <summary>
    ''' Serves one client at a time on a single pipe instance. Each pass waits for a connection,
    ''' reads one whole request, splits it into command and blob, passes them to
    ''' PerformCustomAction, replies only for -GETRBL, then disconnects.
    ''' </summary>
    Public Shared Sub Run()
        Dim outBuffer(-1) As Byte
        Dim bInBuffer(-1) As Byte
        Dim nResult As Integer
        Dim sPipeSecurity As PipeSecurity = Nothing

        Dim nPipeServer As NamedPipeServerStream = Nothing
        Try
            sPipeSecurity = CreateSystemIOPipeSecurity()
            If sPipeSecurity Is Nothing Then
                Exit Try
            End If

            ' An instance count of -1 means no maximum, so further Run loops can open more
            ' instances under the same name. Message mode keeps each request and reply as one
            ' unit.
            nPipeServer = New NamedPipeServerStream(PipeName, PipeDirection.InOut, -1,
                        PipeTransmissionMode.Message, PipeOptions.None, BufferSize, BufferSize,
                        sPipeSecurity, HandleInheritability.None)

            LogEvents("The named pipe '\\.\pipe\" + PipeName + "' has been created", EVENTLOG_DEBUG, "LogonManagerTools", EventLogEntryType.Information, "Application")

            LogEvents("Waiting for the client's connection...", EVENTLOG_DEBUG, "LogonManagerTools", EventLogEntryType.Information, "Application")
            Dim bCommand() As Byte
            Dim nCommandLen As Integer
            Dim nBlobLen As Integer
            While True
                ' Blocks until a client connects. The inner Try confines errors to the current
                ' request, so Disconnect still runs and the next client is served.
                nPipeServer.WaitForConnection()
                Try
                    LogEvents("Client is connected.", EVENTLOG_DEBUG, "LogonManagerTools", EventLogEntryType.Information, "Application")

                    Dim sInBuffer As String

                    Dim byteInBuffer() As Byte = New Byte(-1) {}
                    Do
                        Dim byteRead(BufferSize - 1) As Byte
                        Dim nRead As Integer = byteRead.Length
                        ' Read the request from the client. 
                        nResult = nPipeServer.Read(byteRead, 0, nRead)
                        ReDim Preserve byteRead(nResult - 1)
                        AppendArrayByte(byteInBuffer, byteRead)
                    Loop Until nPipeServer.IsMessageComplete() = True

                    ' A value outside 0 to Length - 8 becomes 0, which leaves room for both
                    ' headers and keeps Array.Copy inside the buffer. For the 22-byte -GETRBL
                    ' frame, 14 passes because 22 - 8 = 14, and bCommand receives bytes 4 to 17.
                    If byteInBuffer.Length > 3 Then
                        nCommandLen = BitConverter.ToInt32(byteInBuffer, 0)
                    Else
                        nCommandLen = 0
                    End If
                    If nCommandLen < 0 OrElse nCommandLen > byteInBuffer.Length - 8 Then
                        nCommandLen = 0
                    End If
                    ReDim bCommand(nCommandLen - 1)
                    Array.Copy(byteInBuffer, 4, bCommand, 0, nCommandLen)

                    ' The blob header starts at 4 + nCommandLen and needs 4 more bytes. In the
                    ' 22-byte frame, 22 > 21, so the header at byte 18 is read; it holds 0, and
                    ' bInBuffer ends up empty.
                    If byteInBuffer.Length > 4 + nCommandLen + 3 Then
                        nBlobLen = BitConverter.ToInt32(byteInBuffer, 4 + nCommandLen)
                    Else
                        nBlobLen = 0
                    End If
                    If nBlobLen < 0 OrElse nBlobLen > byteInBuffer.Length - 8 - nCommandLen Then
                        nBlobLen = 0
                    End If
                    ReDim bInBuffer(nBlobLen - 1)
                    Array.Copy(byteInBuffer, 4 + nCommandLen + 4, bInBuffer, 0, nBlobLen)

                    ' Trailing NUL characters are stripped so the command compares equal to plain
                    ' strings such as -GETRBL.
                    sInBuffer = Encoding.Unicode.GetString(bCommand).TrimEnd(ControlChars.NullChar)

                    LogEvents("Receive " + CStr(byteInBuffer.Length) + " bytes from client: " + sInBuffer, EVENTLOG_DEBUG, "LogonManagerTools", EventLogEntryType.Information, "Application")

                    nResult = PerformCustomAction(sInBuffer, bInBuffer, outBuffer)

                    ' Only -GETRBL gets a reply. WaitForPipeDrain blocks until the client has read
                    ' it, since Disconnect would otherwise discard unread bytes.
                    If sInBuffer = "-GETRBL" Then
                        nPipeServer.Write(outBuffer, 0, outBuffer.Length)
                        nPipeServer.WaitForPipeDrain()
                    End If
                Catch ex As Exception
                    LogEvents("The server throws the error: " + ex.Message, EVENTLOG_ERROR_TYPE, "LogonManagerTools", EventLogEntryType.Error, "Application")
                End Try
                nPipeServer.Disconnect()
            End While

        Catch ex As Exception
            LogEvents("The server throws the error: " + ex.Message, EVENTLOG_ERROR_TYPE, "LogonManagerTools", EventLogEntryType.Error, "Application")
        End Try

        ' Reached only after the outer Catch, because the loop has no exit.
        If Not nPipeServer Is Nothing Then
            nPipeServer.Close()
            nPipeServer = Nothing
        End If

        If Not sPipeSecurity Is Nothing Then
            sPipeSecurity = Nothing
        End If

    End Sub

    Private Shared Function CreateSystemIOPipeSecurity() As PipeSecurity
        Dim oPipeSecurity As New PipeSecurity()

        ' Authenticated users get read and write access, which is enough to connect and exchange
        ' messages. LocalSystem is then added with full control.
        Dim sid As New SecurityIdentifier(WellKnownSidType.AuthenticatedUserSid, Nothing)
        oPipeSecurity.SetAccessRule(New PipeAccessRule(sid, PipeAccessRights.ReadWrite, AccessControlType.Allow))

        sid = New SecurityIdentifier(WellKnownSidType.LocalSystemSid, Nothing)
        oPipeSecurity.AddAccessRule(New PipeAccessRule(sid, PipeAccessRights.FullControl, AccessControlType.Allow))

        Return oPipeSecurity
    End Function

    Public Sub ReceiveAndProcess()
        Dim connToClient As New ThreadStart(AddressOf Run)
        objThread = New Thread(connToClient)
        ' As a background thread, it does not keep the process alive. Each call starts a further
        ' Run loop.
        objThread.IsBackground = True
        objThread.Start()
    End Sub

End Class
