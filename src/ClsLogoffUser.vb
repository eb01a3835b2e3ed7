Imports System.Runtime.InteropServices

Public Class ClsLogoffUser

    'upper-case DOMAIN\user of each user checked in for card monitoring, each between DELIMITERs
    Public Shared gsCardMonitoringSessions As String = ""

    ''' <summary>
    ''' Sequential layout keeps the native field order and padding, so Marshal.SizeOf of this
    ''' structure is the stride between entries of the array that WTSEnumerateSessions returns.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure WTS_SESSION_INFO
        Dim SessionID As Int32
        Dim pWinStationName As IntPtr
        Dim State As Int32
    End Structure

    Private Declare Auto Function WTSEnumerateSessions Lib "wtsapi32.dll" (ByVal hServer As IntPtr, _
ByVal Reserved As Int32, _
ByVal Version As Int32, _
ByRef ppSessionInfo As IntPtr, _
ByRef pCount As Int32) As Boolean

    Private Declare Function WTSLogoffSession Lib "wtsapi32.dll" (ByVal hServer As IntPtr, _
ByVal SessionId As Int32, _
ByVal bWait As Boolean) As Boolean

    'fills gdUserSessionsDictionary (DOMAIN\user -> session id) and glUserCount from the session list
    Public Function GetUserSessions() As Integer
        Dim dSessions As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim pSessionInfo As IntPtr = IntPtr.Zero
        Dim lCount As Int32 = 0
        Dim lUsers As Integer = 0
        Dim tSession As WTS_SESSION_INFO
        Dim sUser As String
        Dim sDomain As String
        Dim i As Integer

        Try
            ' A zero server handle means the local server, and the version must be 1. If the call
            ' fails, nothing is enumerated, so the method returns 0 and publishes an empty
            ' dictionary.
            If WTSEnumerateSessions(IntPtr.Zero, 0, 1, pSessionInfo, lCount) Then
                For i = 0 To lCount - 1
                    ' Entry i lies i strides past the buffer start. In a 64-bit process the stride
                    ' is 24 bytes, so i = 2 is read at offset 48. ToInt64 keeps the address sum
                    ' from overflowing a 32-bit value.
                    tSession = CType(Marshal.PtrToStructure(New IntPtr(pSessionInfo.ToInt64 + i * Marshal.SizeOf(GetType(WTS_SESSION_INFO))), GetType(WTS_SESSION_INFO)), WTS_SESSION_INFO)
                    sUser = QuerySessionString(tSession.SessionID, ModMain.WTS_INFO_CLASS.WTSUserName)
                    ' Only sessions with a user name are counted. With sessions 0 bob, 2 alice, 3
                    ' carol and 4 with no user, the count is 3.
                    If sUser.Length > 0 Then
                        sDomain = QuerySessionString(tSession.SessionID, ModMain.WTS_INFO_CLASS.WTSDomainName)
                        If sDomain.Length > 0 Then
                            sUser = sDomain & "\" & sUser
                        End If
                        lUsers += 1
                    Else
                        ' Every session without a user shares this key, so only the last such
                        ' session id survives. Likewise, a user in two sessions keeps the later
                        ' id.
                        sUser = "UNKNOWN USER"
                    End If
                    dSessions(sUser) = tSession.SessionID
                Next
                ModMain.WTSFreeMemory(pSessionInfo)
            End If
            GetUserSessions = lUsers
        Catch ex As Exception
            ' A failure partway through still publishes the entries gathered so far and their
            ' count below, while the caller sees -1.
            GetUserSessions = -1
            LogEvents("GetUserSessions throws the error: " & ex.Message, EVENTLOG_ERROR_TYPE, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Error, ModGlobals.gsAPPLICATION)
        End Try

        ' The dictionary is replaced rather than changed in place. Its OrdinalIgnoreCase comparer
        ' lets "OFFICE\ALICE" find "OFFICE\alice".
        ModGlobals.gdUserSessionsDictionary = dSessions
        ModGlobals.glUserCount = lUsers
    End Function

    ''' <summary>
    ''' Returns "" when the query fails or the buffer holds at most one byte. Otherwise it reads the
    ''' string up to its terminator; the buffer is freed only when the query succeeded.
    ''' </summary>
    Private Function QuerySessionString(ByVal lSessionId As Int32, ByVal lInfoClass As ModMain.WTS_INFO_CLASS) As String
        Dim pBuffer As IntPtr
        Dim lBytes As Int32
        QuerySessionString = ""
        If ModMain.WTSQuerySessionInformation(IntPtr.Zero, lSessionId, lInfoClass, pBuffer, lBytes) Then
            If lBytes > 1 Then
                QuerySessionString = Marshal.PtrToStringAuto(pBuffer)
            End If
            ModMain.WTSFreeMemory(pBuffer)
        End If
    End Function

    ''' <summary>
    ''' Scans the dictionary built by GetUserSessions for the first key mapped to the id, and
    ''' returns "" when none matches.
    ''' </summary>
    Public Function GetUserFromSessionId(ByVal lSessionId As Integer) As String
        GetUserFromSessionId = ""
        Try
            For Each tUser As KeyValuePair(Of String, Integer) In ModGlobals.gdUserSessionsDictionary
                If tUser.Value = lSessionId Then
                    Return tUser.Key
                End If
            Next
        Catch ex As Exception
            LogEvents("GetUserFromSessionId throws the error: " & ex.Message, EVENTLOG_ERROR_TYPE, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Error, ModGlobals.gsAPPLICATION)
        End Try
    End Function

    ''' <summary>
    ''' Returns 1 when the user is in the dictionary and the logoff request succeeds, 0 when the
    ''' user is unknown or the request fails, and -1 on an exception. A bWait of False returns
    ''' without waiting for the session to end.
    ''' </summary>
    Public Function LogOffUser(ByVal sUser As String) As Integer
        Dim lSessionId As Integer
        LogOffUser = 0
        Try
            If ModGlobals.gdUserSessionsDictionary.TryGetValue(sUser, lSessionId) AndAlso WTSLogoffSession(IntPtr.Zero, lSessionId, False) Then
                LogOffUser = 1
                LogEvents("LogOffUser: " & sUser & " logged off session " & lSessionId.ToString, EVENTLOG_DEBUG, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Information, ModGlobals.gsAPPLICATION)
            End If
        Catch ex As Exception
            LogOffUser = -1
            LogEvents("LogOffUser throws the error: " & ex.Message, EVENTLOG_ERROR_TYPE, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Error, ModGlobals.gsAPPLICATION)
        End Try
    End Function

    Public Function CheckInUserCardMonitoring(ByVal sUser As String) As Integer
        ' A delimiter on each side keeps one name from matching inside a longer one, and the
        ' comparison respects case. Returns 0 when the user is already present and 1 after adding.
        If gsCardMonitoringSessions.IndexOf(DELIMITER & sUser & DELIMITER) > -1 Then
            Return 0
        End If
        gsCardMonitoringSessions = gsCardMonitoringSessions & DELIMITER & sUser & DELIMITER
        Return 1
    End Function

    Public Sub CheckOutUserCardMonitoring(ByVal sUser As String)
        ' Removes every delimited occurrence of the name and does nothing when it is absent.
        gsCardMonitoringSessions = gsCardMonitoringSessions.Replace(DELIMITER & sUser & DELIMITER, "")
    End Sub

    Public Sub ClearAllUsersCardMonitoring()
        gsCardMonitoringSessions = ""
    End Sub

End Class
