Imports System.IO

Module ModEventLogs

    Public Const DELIMITER As String = "####"
    Public Const AppName As String = "LogonManagerTools"

    'Public interface for writing event messages
    Public Function LogEvents(ByVal sEntry As String, ByVal lSeverityLevel As Integer, Optional ByVal sAppName As String = "VB.NET Application", Optional ByVal iEventType As EventLogEntryType = EventLogEntryType.Information, Optional ByVal sLogName As String = "Application") As Boolean

        If lSeverityLevel <= 1 Then
            'only log errors or less

            'ALWAYS prepend date and time!
            Return WriteToEventLog(DateTime.Now.ToLongTimeString & ": " & sEntry, sAppName, iEventType, sLogName)
        End If

    End Function

    'Write to Windows System Event Log
    Public Function WriteToEventLog(ByVal Entry As String, Optional ByVal AppName As String = _
     "VB.NET Application", Optional ByVal EventType As EventLogEntryType = EventLogEntryType.Information, Optional ByVal LogName As String = "Application") As Boolean

        Dim objEventLog As New EventLog

        Try

            'register the App as an Event Source
            If Not EventLog.SourceExists(AppName) Then
                EventLog.CreateEventSource(AppName, LogName)

            End If

            objEventLog.Source = AppName

            'WriteEntry is overloaded; this is one
            'of 10 ways to call it
            objEventLog.WriteEntry(Entry, EventType)
            Return True

        Catch Ex As Exception

            Return False

        End Try

    End Function

    'Write to debug log
    Public Sub WriteDebugLog(sInBuf As String)
        Dim sDebugLogFile As String
        Dim oLogStream As StreamWriter

        Try
            sDebugLogFile = "C:\LogonManagerToolsService_" & DateTime.Today.ToString("dd-MMM-yyyy") & ".log"
            Dim bLogExists As Boolean = File.Exists(sDebugLogFile)
            'open file for read/write
            oLogStream = New StreamWriter(File.Open(sDebugLogFile, FileMode.Append))
            Using oLogStream
                If Not bLogExists Then
                    oLogStream.WriteLine(DateTime.Now.ToString() & ": Start Error Log")
                End If
                oLogStream.WriteLine(DateTime.Now.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.ffff") & ":   " & sInBuf)
            End Using
        Catch

        End Try

    End Sub


End Module
