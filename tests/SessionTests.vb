Imports System.IO
Imports Xunit

Public Class SessionTests
    Implements IDisposable

    Private ReadOnly sSessions As String
    Private ReadOnly sTxLog As String

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with a fresh sessions file,
    ''' transaction log and user dictionary.
    ''' </summary>
    Public Sub New()
        Dim sFolder As String = NewFolder()
        sSessions = Path.Combine(sFolder, "sessions.txt")
        sTxLog = Path.Combine(sFolder, "txlog.txt")
        ' Each line is session id, domain and user; session 4 has neither domain nor user.
        File.WriteAllText(sSessions, "0,OFFICE,bob" & vbLf & "2,OFFICE,alice" & vbLf & "3,OFFICE,carol" & vbLf & "4,," & vbLf)
        Environment.SetEnvironmentVariable("WTSAPI32_SESSIONS", sSessions)
        ' These variables are process-wide, so they are cleared in Dispose, and the assembly
        ' attribute runs tests one at a time.
        Environment.SetEnvironmentVariable("LMCLIENTV1_TXLOG", sTxLog)
        ReDim ptThreads(0)
        ModGlobals.goLogoffUser.GetUserSessions()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("WTSAPI32_SESSIONS", Nothing)
        Environment.SetEnvironmentVariable("LMCLIENTV1_TXLOG", Nothing)
    End Sub

    Private Function TxLogHas(ByVal sEntry As String) As Boolean
        ' Polls for up to 15 seconds. Matching tab, user, tab, mode ties the user and mode to the
        ' same entry.
        Return WaitFor(Function() File.Exists(sTxLog) AndAlso File.ReadAllText(sTxLog).Contains(sEntry))
    End Function

    <Fact>
    Public Sub SessionListFillsTheUserDictionary()
        ' Sessions 0, 2 and 3 have users; session 4 is not counted.
        Assert.Equal(3, ModGlobals.glUserCount)
        ' The upper-case key finds "OFFICE\alice" because the dictionary ignores case.
        Assert.Equal(2, ModGlobals.gdUserSessionsDictionary("OFFICE\ALICE"))
        Assert.Equal("UNKNOWN USER", ModGlobals.goLogoffUser.GetUserFromSessionId(4))
        File.Delete(sSessions)
        ' With the file gone the enumeration call fails, so the count is 0 and the dictionary is
        ' empty.
        Assert.Equal(0, ModGlobals.goLogoffUser.GetUserSessions())
        Assert.Empty(ModGlobals.gdUserSessionsDictionary)
    End Sub

    <Fact>
    Public Sub SetWorkstationLockSubmitsTheUserOfTheCallersSession()
        ' -SID:00002 names session 2, whose user is alice.
        PerformCustomAction("-SETWL -SID:00002", New Byte() {}, Nothing)
        Assert.True(TxLogHas(vbTab & "alice" & vbTab & "SETWL"))
        PerformCustomAction("-RESETWL -SID:00003", New Byte() {}, Nothing)
        Assert.True(TxLogHas(vbTab & "carol" & vbTab & "RESETWL"))
    End Sub

    <Fact>
    Public Sub TransactionCodeSubmitsTheNamedUser()
        ' The user comes from the command itself; dave has no session.
        PerformCustomAction("-X003 dave", New Byte() {}, Nothing)
        Assert.True(TxLogHas(vbTab & "dave" & vbTab & "X003"))
    End Sub

    <Fact>
    Public Sub CardTimerLogsOffMonitoredUsersWithoutTheCardProcess()
        Dim sCardProcess As String = SleepProgram("scisma12")
        Using oCard As Process = Process.Start(sCardProcess, "60")
            ModGlobals.goLogoffUser.ClearAllUsersCardMonitoring()
            PerformCustomAction("-CHECKCARDMON OFFICE\alice", New Byte() {}, Nothing)
            PerformCustomAction("-CHECKCARDMON office\bob", New Byte() {}, Nothing)
            CardMonAliveTimer.OnCardMonTimer(Nothing, Nothing)
            oCard.Kill()
        End Using
        ' Only alice's line, for session 2, is gone from the sessions file; bob's line stays.
        Assert.Equal("0,OFFICE,bob" & vbLf & "3,OFFICE,carol" & vbLf & "4,," & vbLf, File.ReadAllText(sSessions))
    End Sub

End Class
