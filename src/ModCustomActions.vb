Imports System.Diagnostics

Module ModCustomActions
    ''' <summary>
    ''' The command is matched by its case-insensitive prefix, and the branches are tested in order.
    ''' The function returns _iResult. That is -2 for an unrecognised prefix, or the callee's result
    ''' for the card-monitor, blob and registry branches. It stays 0 for the kill, launch, SETWL,
    ''' RESETWL and X00 branches, whose outcomes go only to _iLaunchResult. bOut is filled only by
    ''' the -GETRBL branch.
    ''' </summary>
    Public Function PerformCustomAction(ByVal sAction As String, ByVal bIn() As Byte, ByRef bOut() As Byte) As Integer
        Dim _iSID As Integer                           'SID of process issuing this command
        Dim _iLaunchResult As Integer
        Dim _iResult As Integer
        Dim _iPosI As Integer
        Dim _sSIDStr As String
        Dim _sActionName As String
        Dim _sAppName As String
        Dim _sUserDomainName As String
        Dim _sTargetPath As String

        _iSID = 1                                       'default is '1' which is SYSTEM
        _iLaunchResult = 0
        _iResult = 0

        'find out if -SID: is in sAction (000nn). 
        _iPosI = InStr(1, sAction, "-SID:")
        ' The SID is read from the characters after "-SID:", and the length test requires at least
        ' four of them. For "-SETWL -SID:00012", the marker starts at 8 and the length is 17,
        ' which is greater than 16. Mid(s, 13, 5) gives "00012", so the SID becomes 12. A
        ' non-numeric value leaves the default of 1.
        If _iPosI > 0 And sAction.Length > _iPosI + 8 Then
            _sSIDStr = Mid(sAction, _iPosI + 5, 5)
            If IsNumeric(_sSIDStr) Then
                _iSID = CType(_sSIDStr, Integer)
            End If
        End If

        ' Left returns the whole string when it is shorter than the count, so short commands fail
        ' the match instead of throwing. The prefix includes the trailing space, so "/K notepad"
        ' gives the process name "notepad".
        If Left(sAction, 3).ToUpper = "/K " Or Left(sAction, 3).ToUpper = "-K " Then
            Dim _sProcessName As String

            _sProcessName = Microsoft.VisualBasic.Right(sAction, sAction.Length - 3)
            _iLaunchResult = ModCustomActions.KillProcess(_sProcessName)

        ElseIf Left(sAction, 6).ToUpper = "-SETWL" Then
            _sActionName = "SETWL"
            _sAppName = ""
            _iLaunchResult = ModMain.LaunchLMCustomAction(_sActionName, _iSID, _sAppName)

        ElseIf Left(sAction, 8).ToUpper = "-RESETWL" Then
            _sActionName = "RESETWL"
            _sAppName = ""
            _iLaunchResult = ModMain.LaunchLMCustomAction(_sActionName, _iSID, _sAppName)

        ElseIf Left(sAction, 11).ToUpper = "-LAUNCHAPP " Then
            _sTargetPath = Microsoft.VisualBasic.Right(sAction, sAction.Length - 11)
            _iLaunchResult = LaunchProcess(_sTargetPath)

        ElseIf Left(sAction, 14).ToUpper = "-CHECKCARDMON " Then

            _sUserDomainName = Microsoft.VisualBasic.Right(sAction, sAction.Length - 14)
            ' The user and domain name is upper-cased before the card-monitoring check.
            _iResult = goLogoffUser.CheckInUserCardMonitoring(_sUserDomainName.ToUpper)

        ElseIf Left(sAction, 7).ToUpper = "-INSRBL" Then
            _iResult = goBlobInRam.Insert(bIn)

        ElseIf Left(sAction, 7).ToUpper = "-DELRBL" Then
            _iResult = goBlobInRam.Remove(bIn)

        ElseIf Left(sAction, 7).ToUpper = "-GETRBL" Then
            _iResult = goBlobInRam.GetElement(bIn, bOut)

        ElseIf Left(sAction, 7).ToUpper = "-GRAP" Then
            _iResult = goRegPerms.GrantRevokeLocalMachineMyCerts(True)

        ElseIf Left(sAction, 7).ToUpper = "-RRAP" Then
            _iResult = goRegPerms.GrantRevokeLocalMachineMyCerts(False)

        ElseIf Left(sAction, 5).ToUpper = "-SCLM" Then
            _iResult = goRegPerms.SaveCertLocalMachine(bIn)

        ElseIf Left(sAction, 4).ToUpper = "-X00" Then
            _sActionName = Mid(sAction, 2, 4).ToUpper
            _sAppName = Mid(sAction, 7)
            _iLaunchResult = ModMain.LaunchLMCustomAction(_sActionName, True, _sAppName)

        Else
            _iResult = -2

        End If

        Return _iResult
    End Function

    ''' <summary>
    ''' The function returns how many processes with this name were killed on the machine named by
    ''' gsThisMachineName. If one Kill throws, the loop stops: the later processes are not
    ''' attempted, and the count covers only those killed before the failure.
    ''' </summary>
    Public Function KillProcess(ByVal sProcessName As String) As Integer

        Dim _bKilled As Integer
        Dim _vProcesses As Process()
        Dim _vProcess As Process

        _bKilled = 0
        _vProcesses = System.Diagnostics.Process.GetProcessesByName(sProcessName, ModGlobals.gsThisMachineName)
        Try
            For Each _vProcess In _vProcesses
                _vProcess.Kill()
                _bKilled += 1
            Next

        Catch sEx As Exception

            LogEvents("Exception error while attempting to kill process '" & sProcessName & "': " & sEx.Message, EVENTLOG_ERROR_TYPE, AppName, EventLogEntryType.Error)
        End Try

        Return _bKilled
    End Function

    ''' <summary>
    ''' UseShellExecute lets the path be any file the shell can open, not only an executable. The
    ''' function returns 0 whether or not Start succeeds, and failures are only logged.
    ''' </summary>
    Public Function LaunchProcess(ByVal sTargetPath As String) As Integer
        Dim _bLaunched As Integer
        Dim _oProc As Process

        _bLaunched = 0

        _oProc = New Process
        Try
            _oProc.StartInfo.UseShellExecute = True                  'use this instead of file name
            _oProc.StartInfo.FileName = sTargetPath                  'existing filename to launch
            _oProc.StartInfo.CreateNoWindow = True
            _oProc.Start()

        Catch sEx As Exception

            LogEvents("Exception error while attempting to launch process '" & sTargetPath & "': " & sEx.Message, EVENTLOG_ERROR_TYPE, AppName, EventLogEntryType.Error)
        End Try

        Return _bLaunched
    End Function

    ''' <summary>
    ''' The function returns 1 at the first process with this name whose session user matches
    ''' strOwner, and 0 if none does or no process has the name.
    ''' </summary>
    Public Function IsProcessRunning(ByVal strServer As String, ByVal strProcess As String, ByVal strOwner As String) As Integer
        Dim _bRunning As Integer
        Static _sUserName As String = ""
        Dim _vProcesses As Process()
        Dim _oProcess As Process

        _bRunning = 0

        _vProcesses = System.Diagnostics.Process.GetProcessesByName(strProcess)
        For Each _oProcess In _vProcesses

            'get the userName for the session of this process
            _sUserName = ModGlobals.goLogoffUser.GetUserFromSessionId(_oProcess.SessionId)
            ' UCase on both sides makes the owner match case-insensitive, so "Domain\User" equals
            ' "DOMAIN\USER".
            If UCase(_sUserName) = UCase(strOwner) Then

                _bRunning = 1
                Exit For
            End If
        Next
        Return _bRunning
    End Function

End Module
