Option Strict On
Option Explicit On
Option Compare Binary

Module ModTxLog

#Region "Resgistry Enumerations and Declarations"

    Public Const HKEY_CLASSES_ROOT As Integer = &H80000000
    Public Const HKEY_CURRENT_USER As Integer = &H80000001
    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002

#End Region

    'this structure used for Transaction Log
    Public Structure structTxLog

        Dim sWinUser As String
        Dim sTxLogMode As String

    End Structure

    Public ptThreads() As System.Threading.Thread
    Public plThreadItem As Integer

    Private LMRprtClient As LMClientV1.CardIO

    ''' <summary>
    ''' Runs one transaction-log submission. The Object parameter matches the
    ''' ParameterizedThreadStart shape, so the method can serve as a thread body. A failure inside
    ''' the Try is logged and not rethrown.
    ''' </summary>
    Public Sub LMCustomAction(ByVal data As Object)
        Dim iReturn As Integer = 0
        ' The cast sits before the Try, so data that is neither Nothing nor a boxed structTxLog
        ' raises InvalidCastException to the caller. Nothing yields a default structure whose two
        ' strings are Nothing.
        Dim pTxLog As structTxLog = If(data Is Nothing, Nothing, DirectCast(data, structTxLog))

        Dim sTxLogMode As String = pTxLog.sTxLogMode
        Dim sWinUser As String = pTxLog.sWinUser
        Try
            ' A new CardIO is created for each submission, and the field is cleared once
            ' SubmitTxLog has returned.
            LMRprtClient = New LMClientV1.CardIO
            iReturn = LMRprtClient.SubmitTxLog(sWinUser, sTxLogMode)
            LMRprtClient = Nothing
            LogEvents("LMCustomAction: LMRprtClient.SubmitTxLog(" + sWinUser + "," + sTxLogMode + ") returns: " + iReturn.ToString, EVENTLOG_DEBUG, "LogonManagerTools", EventLogEntryType.Information, "Application")
        Catch ex As Exception
            LogEvents("WriteTxLog error: " + ex.Message, EVENTLOG_ERROR_TYPE, "LogonManagerTools", EventLogEntryType.Error, "Application")
            iReturn = -1
        Finally

        End Try

    End Sub

End Module 'ModTxLog
