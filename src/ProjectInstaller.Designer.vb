Imports System.ComponentModel
Imports System.ServiceProcess

Partial Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    'Required by the Component Designer
    Private components As System.ComponentModel.Container


    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.

    Friend WithEvents ServiceProcessInstaller1 As ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As ServiceInstaller
    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller()
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller()
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.Description = "Auxiliary tools for Logon Manager"
        Me.ServiceInstaller1.DisplayName = "Logon Manager Tools"
        Me.ServiceInstaller1.ServiceName = "LogonManagerTools"
        Me.ServiceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub


End Class
