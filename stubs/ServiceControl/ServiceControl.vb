' Stand-in for Windows' service manager and WMI, which Mono doesn't have: LogonManagerTools references
' it where it is not built on Windows, and ModMain then finds these classes first. The service manager's
' place is taken by mono-service: a service is the program file <ServiceName>.exe beside the running
' one, its state is mono-service's lock file /tmp/<ServiceName>.exe.lock, and it is stopped with SIGTERM.
' Win32_Service.ChangeStartMode records the start mode asked for in /tmp/<service name>.startmode.
Imports System.IO
Imports System.Management
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.ServiceProcess

Public Class ServiceController

    Public Property ServiceName As String
    Public Property MachineName As String

    Public ReadOnly Property DisplayName As String
        Get
            Return ServiceName
        End Get
    End Property

    Private ReadOnly Property LockFile As String
        Get
            Return "/tmp/" & ServiceName & ".exe.lock"
        End Get
    End Property

    Private ReadOnly Property ProcessId As String
        Get
            Return If(File.Exists(LockFile), File.ReadAllText(LockFile).Trim(), "")
        End Get
    End Property

    Private sStoppingId As String = ""         'the process told to stop, until it is gone

    Public ReadOnly Property Status As ServiceControllerStatus
        Get
            If ProcessId.Length > 0 AndAlso Directory.Exists("/proc/" & ProcessId) Then
                Return ServiceControllerStatus.Running
            ElseIf sStoppingId.Length > 0 AndAlso Directory.Exists("/proc/" & sStoppingId) Then
                Return ServiceControllerStatus.StopPending
            End If
            Return ServiceControllerStatus.Stopped
        End Get
    End Property

    Public Sub Start()
        File.Delete(LockFile)                  'mono-service won't start beside the lock file of a dead one
        Dim sProgram As String = Path.Combine(Path.GetDirectoryName(Assembly.GetEntryAssembly().Location), ServiceName & ".exe")
        Process.Start("mono-service", """" & sProgram & """").WaitForExit()
    End Sub

    Public Sub [Stop]()
        sStoppingId = ProcessId
        Process.Start("kill", sStoppingId).WaitForExit()
    End Sub

    Public Sub WaitForStatus(ByVal desiredStatus As ServiceControllerStatus, ByVal timeout As TimeSpan)
        Dim tEnd As DateTime = DateTime.Now + timeout
        Do Until Status = desiredStatus
            If DateTime.Now > tEnd Then
                Throw New System.ServiceProcess.TimeoutException("The service did not reach " & desiredStatus.ToString & " in time.")
            End If
            Threading.Thread.Sleep(250)
        Loop
    End Sub

    Public Sub Close()
        'holds no handle
    End Sub

End Class

Public Class ManagedInstallerClass

    'hands on to Mono's installutil, which runs the assembly's installers; it takes an argument that
    'begins with "/" for an option, so the assembly (the last argument) goes by its name, from its folder
    Public Shared Sub InstallHelper(ByVal args() As String)
        Dim sInstallUtil As String = Path.Combine(RuntimeEnvironment.GetRuntimeDirectory(), "installutil.exe")
        Dim sArgs() As String = CType(args.Clone(), String())
        sArgs(sArgs.Length - 1) = Path.GetFileName(args(args.Length - 1))
        Dim oInfo As New ProcessStartInfo("mono", """" & sInstallUtil & """ """ & String.Join(""" """, sArgs) & """")
        oInfo.UseShellExecute = False
        oInfo.WorkingDirectory = Path.GetDirectoryName(args(args.Length - 1))
        Using oProc As Process = Process.Start(oInfo)
            oProc.WaitForExit()
            If oProc.ExitCode <> 0 Then
                Throw New InvalidOperationException("installutil " & String.Join(" ", args) & " failed with exit code " & oProc.ExitCode.ToString)
            End If
        End Using
    End Sub

End Class

Public Class ManagementBaseObject

    Private ReadOnly dProperties As New Dictionary(Of String, Object)

    Default Public Property Item(ByVal propertyName As String) As Object
        Get
            Return dProperties(propertyName)
        End Get
        Set(ByVal value As Object)
            dProperties(propertyName) = value
        End Set
    End Property

End Class

Public Class ManagementObject

    Private ReadOnly sServiceName As String

    'path: Win32_Service.Name='<service name>'
    Public Sub New(ByVal scopeString As String, ByVal pathString As String, ByVal options As ObjectGetOptions)
        sServiceName = pathString.Split("'"c)(1)
    End Sub

    Public Function GetMethodParameters(ByVal methodName As String) As ManagementBaseObject
        Return New ManagementBaseObject
    End Function

    Public Function InvokeMethod(ByVal methodName As String, ByVal inParameters As ManagementBaseObject, ByVal options As InvokeMethodOptions) As ManagementBaseObject
        If methodName <> "ChangeStartMode" Then
            Throw New NotSupportedException(methodName)
        End If
        File.WriteAllText("/tmp/" & sServiceName & ".startmode", CStr(inParameters("StartMode")))
        Dim oResult As New ManagementBaseObject
        oResult("ReturnValue") = 0
        Return oResult
    End Function

End Class
