Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.ServiceProcess
Imports System.Reflection
Imports System.ComponentModel
Imports System.Management
Imports System.Configuration.Install
Imports System.Net
Imports System.Windows.Forms


''' <summary>
''' Windows service class that is also the executable's entry point. Run with no arguments, it hosts
''' the service. With arguments, it installs, controls or reconfigures the service, or forwards a
''' command to the running service over a named pipe.
''' </summary>
Public Class ModMain
    Inherits ServiceBase

    Private components As System.ComponentModel.Container

    ''' <summary>
    ''' The buffer returned through ppBuffer is allocated by the native side and must be released
    ''' with WTSFreeMemory.
    ''' </summary>
    Friend Declare Auto Function WTSQuerySessionInformation Lib "Wtsapi32.dll" (ByVal hServer As IntPtr, _
ByVal sessionId As Int32, _
ByVal wtsInfoClass As WTS_INFO_CLASS, _
ByRef ppBuffer As IntPtr, _
ByRef pBytesReturned As Int32) As Boolean

    Friend Declare Auto Sub WTSFreeMemory Lib "Wtsapi32.dll" (ByVal pointer As IntPtr)

    Private Declare Function WTSQueryUserToken Lib "wtsapi32.dll" Alias "WTSQueryUserToken" _
     (ByVal SessionId As Integer, ByRef phToken As IntPtr) As Boolean

    Private Declare Function WTSGetActiveConsoleSessionId Lib "kernel32.dll" () As Integer

    Private Declare Function CloseHandle Lib "kernel32.dll" ( _
     ByVal lpObject As IntPtr) As Boolean

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' Without this flag the service control manager would not deliver session logon, logoff,
        ' lock and unlock events to OnSessionChange.
        Me.CanHandleSessionChangeEvent = True
        ' ClsBlobInRam keeps Shared state, so this construction also resets any table already
        ' held.
        ModGlobals.goBlobInRam = New ClsBlobInRam
    End Sub


    <STAThread()> _
    Public Shared Sub Main(ByVal args As String())
        ' Slot 0 of the worker thread array is created here. LaunchLMCustomAction scans from index
        ' 1, so slot 0 never holds a worker.
        ReDim Preserve ptThreads(0)
        Dim bTx() As Byte
        Dim bRx() As Byte
        ReDim bTx(-1)
        ReDim bRx(-1)
        Dim i As Integer
        Try
            Dim sAsmLocation As String = Assembly.GetExecutingAssembly.Location
            Dim newArgs As String() = Nothing : Dim sMsg As String = "" : Dim lsessionid As Integer = 1
            ' Each argument case returns or throws, except -U, which falls through to the
            ' uninstall call after the Select. Exceptions, including invalid arguments, are
            ' written to the event log rather than the console.
            If args.Length > 0 Then
                Select Case args(0).ToUpper()
                    Case "-I"
                        newArgs = New String() {sAsmLocation}
                        sMsg = "Service installed sucessfully! Please start it from the Services control panel."
                        ' Installs the service from this executable's own path, then starts it
                        ' right away.
                        ManagedInstallerClass.InstallHelper(newArgs)
                        Dim objService As New ServiceController
                        objService.ServiceName = ModGlobals.gsSERVICE_NAME
                        objService.MachineName = Dns.GetHostName()
                        ModMain.StartService(objService)
                        objService.Close()
                        'log to Windows Event Log
                        ModEventLogs.LogEvents(sMsg, EVENTLOG_INFO_TYPE, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Information, ModGlobals.gsAPPLICATION)
                        Return

                    Case "-U"
                        newArgs = New String() {"/u", sAsmLocation}
                        sMsg = "Service uninstalled sucessfully!"
                    Case "-STP"
                        sMsg = "Service stopped sucessfully!"
                        Dim objService As New ServiceController
                        objService.ServiceName = ModGlobals.gsSERVICE_NAME
                        objService.MachineName = Dns.GetHostName()
                        ModMain.StopService(objService)
                        objService.Close()
                        'Open Event Log and append status of the service
                        ModEventLogs.LogEvents(sMsg, EVENTLOG_INFO_TYPE, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Information, ModGlobals.gsAPPLICATION)
                        Return
                    Case "-SMM"
                        sMsg = "Changed start mode of service '" & ModGlobals.gsSERVICE_NAME & "' to 'Disabled'!"
                        ModMain.ChangeServiceStartMode(Dns.GetHostName(), ModGlobals.gsSERVICE_NAME, "Disabled")
                        'Open Event Log and append status of the service
                        ModEventLogs.LogEvents(sMsg, EVENTLOG_INFO_TYPE, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Information, ModGlobals.gsAPPLICATION)
                        Return
                    Case "-SETWL"
                        lsessionid = Process.GetCurrentProcess.SessionId
                        ' The session ID is zero-padded to five digits. Session 3 sends "-SETWL
                        ' -SID:00003" to the running service.
                        i = SystemIONamedPipeClient.Run("-SETWL -SID:" & Right$("00000" & lsessionid.ToString(), 5), bTx, bRx)
                        Return
                    Case "-RESETWL"
                        lsessionid = Process.GetCurrentProcess.SessionId
                        i = SystemIONamedPipeClient.Run("-RESETWL -SID:" & Right$("00000" & lsessionid.ToString(), 5), bTx, bRx)
                        Return
                    ' These commands need a second argument, which is forwarded as "command
                    ' argument". An empty or missing second argument throws and is logged by the
                    ' Catch.
                    Case "-X001", "-X002", "-X003", "-X004", "-X005", "-X006", "-X007", "-X008"
                        If args.Length > 1 AndAlso args(1).Length > 0 Then
                            i = SystemIONamedPipeClient.Run(args(0) & " " & args(1), bTx, bRx)
                        Else
                            Throw New ArgumentException("Invalid command line argument.")
                        End If
                        Return
                    Case "-K"
                        If args.Length > 1 AndAlso args(1).Length > 0 Then
                            i = SystemIONamedPipeClient.Run(args(0) & " " & args(1), bTx, bRx)
                        Else
                            Throw New ArgumentException("Invalid command line argument.")
                        End If
                        Return
                    Case "-LAUNCHAPP"
                        If args.Length > 1 AndAlso args(1).Length > 0 Then
                            i = SystemIONamedPipeClient.Run(args(0) & " " & args(1), bTx, bRx)
                        Else
                            Throw New ArgumentException("Invalid command line argument.")
                        End If
                        Return
                    Case "-CHECKCARDMON"
                        LogEvents("Main() -CHECKCARDMON (" & args.Length & ")", 7, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Information, ModGlobals.gsAPPLICATION)
                        If args.Length > 1 AndAlso args(1).Length > 0 Then
                            i = SystemIONamedPipeClient.Run(args(0) & " " & args(1), bTx, bRx)
                        Else
                            Throw New ArgumentException("Invalid command line argument.")
                        End If
                        Return
                    Case Else
                        Throw New ArgumentException("Invalid command line argument.")
                End Select
                ' Only -U reaches this line, so newArgs is {"/u", path} and the service is
                ' uninstalled.
                ManagedInstallerClass.InstallHelper(newArgs)
                ' Windows Event Logging is once performed @ installation time - we need one LogEvents to
                ' register Windows EventLog source (it will happen on the 1st call, e.g. if 'thisAsmName.Name'
                ' is not an exising event source. Consequent calls with same source do not invoke registration
                ' HOWEVER if you plan to specify different sources for logging - consider writing those in uninstall
                ' codeblock
                LogEvents(sMsg, EVENTLOG_INFO_TYPE, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Information, ModGlobals.gsAPPLICATION)

            Else

                Dim ServicesToRun As ServiceBase()
                ' This is the path taken when the service control manager launches the executable
                ' without arguments.
                ServicesToRun = New ServiceBase() {New ModMain}

                'Start the service
                ServiceBase.Run(ServicesToRun)
            End If
        Catch ex As Exception
            ModEventLogs.LogEvents("Main: The server throws the error: " & ex.Message, EVENTLOG_ERROR_TYPE, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Error, ModGlobals.gsAPPLICATION)
        End Try
    End Sub
    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        ' 
        ' LogonWinService
        ' 
        Me.ServiceName = "LogonManagerTools"
    End Sub

    'When the Windows Service is started, this will be the first procedure called
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Each step depends on the one before: the user session list is populated before card
        ' monitoring is cleared and polling begins.
        ModGlobals.gsThisMachineName = Environment.MachineName.ToString

        ' Populates global user list
        ModGlobals.goLogoffUser.GetUserSessions()


        ' Reset card monitoring
        ModGlobals.goLogoffUser.ClearAllUsersCardMonitoring()


        'Initiate polling to check if card is present
        CardMonAliveTimer.StartPollingIsCardAliveCheck()

        ' ReceiveAndProcess runs on the service start thread. The message pump thread is created
        ' only after it returns.
        Dim oPipeServer As New SystemIONamedPipeServer
        ' build thread listener connection 
        oPipeServer.ReceiveAndProcess()

        'run the hidden form's message pump on a thread of its own
        Dim oMessagePump As New Thread(AddressOf RunMessagePump)
        ' As a background thread, the pump does not keep the process alive. STA apartment state is
        ' required for a Windows Forms message loop.
        oMessagePump.IsBackground = True
        oMessagePump.SetApartmentState(ApartmentState.STA)
        oMessagePump.Start()

    End Sub

    ''' <summary>
    ''' Application.Run blocks this thread until the message loop ends, for example when OnStop
    ''' calls Application.Exit.
    ''' </summary>
    Public Sub RunMessagePump()
        LogEvents("Starting SimpleService Message Pump", EVENTLOG_DETAIL_DEBUG, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Information, ModGlobals.gsAPPLICATION)

        'Create something to execute the message pump and track user LogOn/LogOff
        Try
            Application.Run(New HiddenForm)
        Catch ex As Exception
            LogEvents("Application.Run(New HiddenForm()) throws the error: " & ex.Message, EVENTLOG_ERROR_TYPE, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Error, ModGlobals.gsAPPLICATION)
        End Try
    End Sub
    ''' <summary>
    ''' Maps logon, logoff, lock and unlock to the action codes X001 to X004. Any other reason
    ''' leaves sLogType empty, so no action thread is started. Exceptions are logged, not rethrown
    ''' to the service host.
    ''' </summary>
    Protected Overrides Sub OnSessionChange(ByVal changeDescription As SessionChangeDescription)
        Dim iResult As Integer
        Dim sLogType As String = ""
        Dim sWinUser As String = ""

        Try
            Dim sessionid As Integer = changeDescription.SessionId
            LogEvents("OnSessionChange: Session change notice received: " + changeDescription.Reason.ToString() + "  Session ID: " + changeDescription.SessionId.ToString(), EVENTLOG_DEBUG, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Information, ModGlobals.gsAPPLICATION)

            Select Case changeDescription.Reason

                'User login is detected 
                Case SessionChangeReason.SessionLogon
                    ' The session list is refreshed before the lookup so that the newly logged-on
                    ' session is present.
                    iResult = goLogoffUser.GetUserSessions()
                    sWinUser = goLogoffUser.GetUserFromSessionId(sessionid)
                    sLogType = "X001"
                    LogEvents("OnSessionChange: SessionLogon, Win User (from array): " & sWinUser & ", total users: " & ModGlobals.glUserCount.ToString, EVENTLOG_DETAIL_DEBUG, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Information, ModGlobals.gsAPPLICATION)

                Case SessionChangeReason.SessionLogoff
                    ' On logoff, the user is resolved before the session list is refreshed. The
                    ' logged count is reduced by one to reflect the departing user.
                    sWinUser = goLogoffUser.GetUserFromSessionId(sessionid)
                    sLogType = "X002"
                    iResult = goLogoffUser.GetUserSessions()

                    ' Reset card monitoring info on this user
                    goLogoffUser.CheckOutUserCardMonitoring(sWinUser.ToUpper)

                    LogEvents("OnSessionChange: SessionLogoff, Win User (from array): " & sWinUser & ", total users: " & (ModGlobals.glUserCount - 1).ToString, EVENTLOG_DETAIL_DEBUG, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Information, ModGlobals.gsAPPLICATION)

                Case SessionChangeReason.SessionLock
                    sWinUser = goLogoffUser.GetUserFromSessionId(sessionid)
                    sLogType = "X003"
                    LogEvents("OnSessionChange: SessionLock, Win User (from array): " & sWinUser & ", total users: " & glUserCount.ToString, EVENTLOG_DETAIL_DEBUG, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Information, ModGlobals.gsAPPLICATION)

                Case SessionChangeReason.SessionUnlock
                    LogEvents("OnSessionChange: SessionUnlock, Win User (from array): " & sWinUser & ", total users: " & ModGlobals.glUserCount.ToString, EVENTLOG_DETAIL_DEBUG, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Information, ModGlobals.gsAPPLICATION)

                    ' On unlock, the name is resolved after the log line, so the log shows the
                    ' name as empty.
                    sWinUser = goLogoffUser.GetUserFromSessionId(sessionid)
                    sLogType = "X004"

            End Select

            If sLogType.Length > 0 Then
                ' An empty user name is passed on as is. LaunchLMCustomAction then resolves it
                ' from the session ID.
                iResult = LaunchLMCustomAction(sLogType, sessionid, sWinUser)
            End If

        Catch ex As Exception
            LogEvents("OnSessionChange throws the error: " & ex.Message, EVENTLOG_ERROR_TYPE, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Error, ModGlobals.gsAPPLICATION)
        End Try
    End Sub
    ''' <summary>
    ''' Starts LMCustomAction on a new worker thread with a structTxLog carrying the user and action
    ''' code. It returns as soon as the thread is started, with 0, or -1 if setting up the thread
    ''' failed.
    ''' </summary>
    Public Shared Function LaunchLMCustomAction(ByVal sLogType As String, ByVal lSessionId As Integer, ByVal sWinUser As String) As Integer
        LaunchLMCustomAction = 0

        LogEvents("LaunchLMCustomAction: lSessionId: " & lSessionId.ToString, EVENTLOG_DEBUG, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Information, ModGlobals.gsAPPLICATION)

        ' Falls back to a WTS lookup by session. That lookup yields "SYSTEM" if the query fails.
        If (sWinUser.Length = 0 And lSessionId >= 0) Then
            sWinUser = GetUsernameBySessionId(lSessionId)
        End If

        LogEvents("LaunchLMCustomAction: sWinUser: " & sWinUser, EVENTLOG_DETAIL_DEBUG, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Information, ModGlobals.gsAPPLICATION)

        Try
            Dim lThread As Integer                   ' used for tranversing the thread array
            Dim liThreadArraySize As Integer         ' used to debug thread count
            Dim tTxLog As structTxLog                ' transaction log packet
            Dim tThread As Thread                    ' thread object

            ' Finds the first finished thread in slots 1 and up to reuse its slot, otherwise grows
            ' the array by one. For example, with UBound 2 and slot 2 dead, slot 2 is reused. If
            ' all are alive, the array grows to UBound 3 and slot 3 is used.
            liThreadArraySize = UBound(ptThreads)

            plThreadItem = -1
            For lThread = 1 To liThreadArraySize
                If ptThreads(lThread).IsAlive = False Then
                    plThreadItem = lThread
                    Exit For
                End If
            Next lThread
            If plThreadItem < 0 Then
                liThreadArraySize = liThreadArraySize + 1
                ReDim Preserve ptThreads(0 To liThreadArraySize)
                plThreadItem = liThreadArraySize
            End If

            tTxLog.sWinUser = sWinUser
            tTxLog.sTxLogMode = sLogType

            tThread = New Thread(AddressOf LMCustomAction)
            ' The thread is started before its slot is assigned. A concurrent scan could therefore
            ' still see the old, dead thread in that slot.
            tThread.Start(tTxLog)
            ptThreads(plThreadItem) = tThread

            LogEvents("LaunchLMCustomAction: returns: " & LaunchLMCustomAction.ToString & ", sLogType = " & sLogType, EVENTLOG_DEBUG, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Information, ModGlobals.gsAPPLICATION)

        Catch ex As Exception
            LaunchLMCustomAction = -1
            LogEvents("LaunchLMCustomAction: throws the error: " & ex.Message, EVENTLOG_ERROR_TYPE, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Error, ModGlobals.gsAPPLICATION)
        End Try
    End Function

    Protected Overrides Sub OnStop()
        ' Ends the hidden form's message loop on the pump thread, which lets RunMessagePump
        ' return.
        System.Windows.Forms.Application.Exit()
    End Sub

    ''' <summary>
    ''' Queries the user name of a session through WTS. strLen counts bytes including the
    ''' terminator, so requiring more than 1 skips empty names. Without a usable result it returns
    ''' "SYSTEM".
    ''' </summary>
    Public Shared Function GetUsernameBySessionId(sessionId As Integer) As String
        Dim buffer As IntPtr

        Dim strLen As Int32
        Dim userName As String = "SYSTEM"

        If WTSQuerySessionInformation(IntPtr.Zero, sessionId, WTS_INFO_CLASS.WTSUserName, buffer, strLen) AndAlso strLen > 1 Then
            userName = Marshal.PtrToStringAuto(buffer)
            ' The native buffer is freed only when the query succeeded and a name was read.
            WTSFreeMemory(buffer)
        End If
        GetUsernameBySessionId = userName
    End Function
    ''' <summary>
    ''' Starts the service only when it is stopped, waiting up to 20 seconds for Running. Timeouts
    ''' and errors are logged as information. Other states only print a debug line.
    ''' </summary>
    Private Shared Sub StartService(ByVal Service As ServiceController)
        Dim msg$ = ""
        Select Case Service.Status
            Case ServiceControllerStatus.Running
                Debug.Print(Service.DisplayName & " Service already running")
            Case ServiceControllerStatus.Stopped
                Try

                    Service.Start()
                    Service.WaitForStatus(ServiceControllerStatus.Running, _
                     TimeSpan.FromSeconds(20))

                Catch exTimeout As System.ServiceProcess.TimeoutException
                    msg$ = "Could not Start " & Service.DisplayName & " - TimeOut expired"
                Catch ex As Exception
                    msg$ = "Could not Start " & Service.DisplayName & " - " & ex.Message
                End Try
                If msg.Length > 0 Then
                    'Open Event Log and append status of the service
                    ModEventLogs.LogEvents(msg, EVENTLOG_INFO_TYPE, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Information, ModGlobals.gsAPPLICATION)
                End If
            Case ServiceControllerStatus.Paused
                Debug.Print(Service.DisplayName & " Service paused")
            Case ServiceControllerStatus.PausePending
                Debug.Print(Service.DisplayName & " Service going to pause")
            Case ServiceControllerStatus.StartPending
                Debug.Print(Service.DisplayName & " Service going to start")
            Case ServiceControllerStatus.StopPending
                Debug.Print(Service.DisplayName & " Service going to stop")
        End Select
    End Sub
    ''' <summary>
    ''' Mirrors StartService: stops the service only when it is running, waiting up to 20 seconds
    ''' for Stopped and logging failures.
    ''' </summary>
    Private Shared Sub StopService(ByVal Service As ServiceController)
        Dim msg$ = ""
        Select Case Service.Status
            Case ServiceControllerStatus.Running
                Try
                    Service.Stop()
                    Service.WaitForStatus(ServiceControllerStatus.Stopped, _
                     TimeSpan.FromSeconds(20))

                Catch exTimeout As System.ServiceProcess.TimeoutException
                    msg$ = "Could not Stop " & Service.DisplayName & "Service - TimeOut expired"
                Catch ex As Exception
                    msg$ = "Could not Stop " & Service.DisplayName & "Service - " & ex.Message
                End Try
                If msg.Length > 0 Then
                    'Open Event Log and append status of the service
                    ModEventLogs.LogEvents(msg, EVENTLOG_INFO_TYPE, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Information, ModGlobals.gsAPPLICATION)
                End If
            Case ServiceControllerStatus.Stopped
                Debug.Print(Service.DisplayName & " Service not running")
            Case ServiceControllerStatus.PausePending
                Debug.Print(Service.DisplayName & " Service hasn´t yet pause")
            Case ServiceControllerStatus.StartPending
                Debug.Print(Service.DisplayName & " Service hasn´t yet start")
            Case ServiceControllerStatus.StopPending
                Debug.Print(Service.DisplayName & " Service hasn´t yet stop")
        End Select
    End Sub
    ' ChangeServiceStartMode - modify service config using WMI
    ' wmiService.Change Method of the Win32_Service class
    Private Shared Sub ChangeServiceStartMode(ByVal hostname As String, ByVal serviceName As String, ByVal startMode As String)
        Dim msg As String = ""
        Try
            Dim objWMIService As New ManagementObject("\\" & hostname & "\root\cimv2", _
                "Win32_Service.Name='" & serviceName & "'", Nothing)
            Dim params As ManagementBaseObject = objWMIService.GetMethodParameters("ChangeStartMode")
            params("StartMode") = startMode
            ' The method's return value is not examined, so a failed change reported through
            ' retVal goes unnoticed here.
            Dim retVal As ManagementBaseObject = objWMIService.InvokeMethod("ChangeStartMode", params, Nothing)
        Catch err As ManagementException
            msg = "Could not change start mode of 'LogonManagerTools' service " & err.Message
        End Try
    End Sub

    ''' <summary>
    ''' Values are passed to the native call as integers, so the order must match the native
    ''' enumeration. WTSUserName is 5.
    ''' </summary>
    Friend Enum WTS_INFO_CLASS As Integer
        WTSInitialProgram
        WTSApplicationName
        WTSWorkingDirectory
        WTSOEMId
        WTSSessionId
        WTSUserName
        WTSWinStationName
        WTSDomainName
        WTSConnectState
        WTSClientBuildNumber
        WTSClientName
        WTSClientDirectory
        WTSClientProductId
        WTSClientHardwareId
        WTSClientAddress
        WTSClientDisplay
        WTSClientProtocolType
        WTSIdleTime
        WTSLogonTime
        WTSIncomingBytes
        WTSOutgoingBytes
        WTSIncomingFrames
        WTSOutgoingFrames
    End Enum

End Class
