Imports System.IO
Imports System.Text
Imports Xunit

Module TestSupport

    ''' <summary>
    ''' The program under test sits beside the test assembly.
    ''' </summary>
    Public ReadOnly sProgram As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LogonManagerTools.exe")

    Public Function NewFolder() As String
        ' Eight hex digits of a new GUID give each call its own folder.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "lmt-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    'a copy of sleep that runs under the process name sName
    Public Function SleepProgram(ByVal sName As String) As String
        ' The copy's file name becomes its process name, which is what the kill and
        ' card-monitoring tests look for.
        Dim sCopy As String = Path.Combine(NewFolder(), sName)
        File.Copy("/bin/sleep", sCopy)
        Process.Start("chmod", "+x " & sCopy).WaitForExit()
        Return sCopy
    End Function

    'a length-prefixed Unicode field, as the pipe's clients send a certificate id or file name
    Public Function Field(ByVal sText As String) As Byte()
        Dim bText() As Byte = Encoding.Unicode.GetBytes(sText)
        ' On a little-endian machine, Field("ab") is 4,0,0,0 followed by the UTF-16 bytes
        ' 97,0,98,0.
        Return BitConverter.GetBytes(bText.Length).Concat(bText).ToArray()
    End Function

    'runs LogonManagerTools.exe with its event log written under sEventLog; returns what it printed
    Public Function RunProgram(ByVal sEventLog As String, ByVal ParamArray args() As String) As String
        ' Arguments are joined with spaces and not quoted, so an argument containing a space
        ' arrives as two.
        Dim oInfo As New ProcessStartInfo("mono", """" & sProgram & """ " & String.Join(" ", args))
        oInfo.UseShellExecute = False
        oInfo.RedirectStandardOutput = True
        ' Given "local:" and a path, Mono's EventLog writes its entries as files under that
        ' folder.
        oInfo.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & sEventLog
        Using oProc As Process = Process.Start(oInfo)
            ' Reading the output before waiting keeps a full output pipe from blocking the child.
            Dim sOutput As String = oProc.StandardOutput.ReadToEnd()
            Assert.True(oProc.WaitForExit(60000))
            Return sOutput
        End Using
    End Function

    Public Function EventLogText(ByVal sEventLog As String) As String
        If Not Directory.Exists(sEventLog) Then Return ""
        ' Joins every .log file in the folder tree, in the order GetFiles returns them.
        Return String.Concat(Directory.GetFiles(sEventLog, "*.log", SearchOption.AllDirectories).Select(Function(f) File.ReadAllText(f)))
    End Function

    Public ReadOnly sLockFile As String = "/tmp/LogonManagerTools.exe.lock"

    Public Function ServiceRunning() As Boolean
        ' A lock file that names a process absent from /proc counts as not running.
        Return File.Exists(sLockFile) AndAlso Directory.Exists("/proc/" & File.ReadAllText(sLockFile).Trim())
    End Function

    'starts the service under mono-service as the README does, and waits for its pipe
    Public Sub StartService()
        ' mono-service returns once the service is launched, so the test waits up to 15 seconds
        ' for both the pipe's file and the process.
        Process.Start("mono-service", """" & sProgram & """").WaitForExit()
        Assert.True(WaitFor(Function() File.Exists("/tmp/CoreFxPipe_LogonManagerToolsPipe") AndAlso ServiceRunning()))
    End Sub

    Public Sub StopService()
        If ServiceRunning() Then
            Dim sPid As String = File.ReadAllText(sLockFile).Trim()
            Process.Start("kill", sPid).WaitForExit()
            ' kill sends SIGTERM, and the process gets 20 seconds to exit.
            Assert.True(WaitFor(Function() Not Directory.Exists("/proc/" & sPid), 20))
        End If
    End Sub

    Public Function WaitFor(ByVal fCondition As Func(Of Boolean), Optional ByVal iSeconds As Integer = 15) As Boolean
        Dim tEnd As DateTime = DateTime.Now.AddSeconds(iSeconds)
        ' The condition is checked before any sleep, then every 200 ms until it holds or the
        ' deadline passes, in which case the function returns False.
        Do Until fCondition()
            If DateTime.Now > tEnd Then Return False
            Threading.Thread.Sleep(200)
        Loop
        Return True
    End Function

End Module
