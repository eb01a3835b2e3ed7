Imports System.Timers
Imports System.Threading

Module ModGlobals

    'debugging constants
    Public Const gbDebugVersion As Boolean = False
    Public Const glWriteDebugInfoLevel As Integer = 1            '0 = no, 1 = yes and overrides all other settings if gbDebugVersion = True
    Public Const gbWriteToConsole As Boolean = False
    Public Const gbWriteToWindowsEventLog As Boolean = True
    Public Const gbWriteToLogFile As Boolean = False

    'event source and log name
    Public Const gsSERVICE_NAME As String = "LogonManagerTools"
    Public Const gsAPPLICATION As String = "Application"

    'levels handed to LogEvents, which writes only levels of 1 or less
    Public Const EVENTLOG_ERROR_TYPE As Integer = 1
    Public Const EVENTLOG_INFO_TYPE As Integer = 4
    Public Const EVENTLOG_DEBUG As Integer = 8
    Public Const EVENTLOG_DETAIL_DEBUG As Integer = 9

    'INSR blob table
    Public goBlobInRam As New ClsBlobInRam
    Public goRegPerms As New ClsRegPerms

    'LogoffUser class object
    Public goLogoffUser As New ClsLogoffUser

    'number of logged in users
    Public glUserCount As Integer = 0

    'Used for Card Monitoring Process
    Public gtCardMonTimer As System.Timers.Timer
    Public gsThisMachineName As String

    Public gdUserSessionsDictionary As Dictionary(Of String, Integer)

    Public Function AppendArrayByte(ByRef bOrg() As Byte, bApp() As Byte) As Integer
        Dim iOriginalLength As Integer

        iOriginalLength = bOrg.Length
        ReDim Preserve bOrg(bOrg.Length + bApp.Length - 1)
        bApp.CopyTo(bOrg, iOriginalLength)
        Return 0
    End Function


End Module
