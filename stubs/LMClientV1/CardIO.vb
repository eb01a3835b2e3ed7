' Stand-in for the Logon Manager client library LMClientV1.dll, whose server can't be had here.
' SubmitTxLog writes each transaction-log entry it is given as one line (time, user, mode) to the
' file named by LMCLIENTV1_TXLOG, else LMClientV1.TxLog.txt in the temp folder.
Imports System.IO

Public Class CardIO

    Private Shared ReadOnly oLock As New Object

    Public Function SubmitTxLog(ByVal sWinUser As String, ByVal sTxLogMode As String) As Integer
        Dim sTxLogFile As String = Environment.GetEnvironmentVariable("LMCLIENTV1_TXLOG")
        If String.IsNullOrEmpty(sTxLogFile) Then
            sTxLogFile = Path.Combine(Path.GetTempPath(), "LMClientV1.TxLog.txt")
        End If
        Try
            SyncLock oLock
                File.AppendAllText(sTxLogFile, DateTime.Now.ToString("s") & vbTab & sWinUser & vbTab & sTxLogMode & Environment.NewLine)
            End SyncLock
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function

End Class
