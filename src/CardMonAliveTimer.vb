Imports System.Timers
Imports System.Diagnostics


Public Class CardMonAliveTimer

    Private Shared _tCardMonTimer As Timers.Timer

    Public Shared Sub StartPollingIsCardAliveCheck()
        LogEvents("StartPollingIsCardAliveCheck()", 7, AppName)
        _tCardMonTimer = New Timers.Timer(5000)

        'Hook up the Elapsed event for the timer.
        AddHandler _tCardMonTimer.Elapsed, AddressOf OnCardMonTimer

        _tCardMonTimer.Enabled = True

    End Sub

    'Card monitor timer event processing --- executed every 5 seconds
    Public Shared Sub OnCardMonTimer(sender As Object, e As ElapsedEventArgs)
        Static sCurrentUser As String = ""
        Static tUser As KeyValuePair(Of String, Integer)

        Dim _oProc As Process
        Static i As Integer = 0
        Static _sCardMonUser As String = ""

        'enumerate through all of the current users
        For Each tUser In gdUserSessionsDictionary

            'check all users for whether they are card monitored
            sCurrentUser = UCase(tUser.Key)
            If (sCurrentUser.Length > 0 And sCurrentUser <> "UNKNOWN USER") Then
                If (ClsLogoffUser.gsCardMonitoringSessions.IndexOf(sCurrentUser) > -1) Then
                    i = 0
                    For Each _oProc In Process.GetProcessesByName("scisma12")
                        _sCardMonUser = ModGlobals.goLogoffUser.GetUserFromSessionId(_oProc.SessionId)
                        'UPPERCASE
                        If UCase(sCurrentUser) = UCase(_sCardMonUser) Then
                            i = 1
                            Exit For
                        End If

                    Next

                    If i <> 1 Then
                        'log off the user if we don't find a card monitoring process!
                        i = ModGlobals.goLogoffUser.LogOffUser(sCurrentUser)
                    End If
                End If

            End If
        Next

    End Sub
End Class
