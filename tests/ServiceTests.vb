Imports System.IO
Imports Xunit

Public Class ServiceTests

    ''' <summary>
    ''' Any reply, even for an unknown id, holds at least the 8-byte header, so a reply of that size
    ''' shows the pipe is serving.
    ''' </summary>
    Private Shared Function PipeAnswers() As Boolean
        Dim bOut() As Byte = Nothing
        SystemIONamedPipeClient.Run("-GETRBL", Field("no-such-cert"), bOut)
        Return bOut.Length >= 8
    End Function

    <Fact>
    Public Sub InstallRunsTheInstallerAndStartsTheStoppedService()
        ' Stops the service first so that install is tested from a stopped service.
        StopService()
        Try
            Assert.Contains("OnAfterInstall", RunProgram(NewFolder(), "-I"))
            Assert.True(ServiceRunning())
            Assert.True(PipeAnswers())
            ' A second install must leave the same process id in the lock file, so installing over
            ' a running service does not restart it.
            Dim sPid As String = File.ReadAllText(sLockFile)
            RunProgram(NewFolder(), "-I")
            Assert.Equal(sPid, File.ReadAllText(sLockFile))
            Assert.True(ServiceRunning())
        Finally
            StopService()
        End Try
    End Sub

    <Fact>
    Public Sub StopEndsTheRunningService()
        StartService()
        Dim sPid As String = File.ReadAllText(sLockFile).Trim()
        RunProgram(NewFolder(), "-STP")
        ' Both the lock file and the process's /proc entry must be gone.
        Assert.False(File.Exists(sLockFile))
        Assert.False(Directory.Exists("/proc/" & sPid))
    End Sub

    <Fact>
    Public Sub StartModeIsSetToDisabled()
        ' Deleting the file first keeps one left by an earlier run from passing the check.
        File.Delete("/tmp/LogonManagerTools.startmode")
        RunProgram(NewFolder(), "-SMM")
        Assert.Equal("Disabled", File.ReadAllText("/tmp/LogonManagerTools.startmode"))
    End Sub

    <Fact>
    Public Sub UninstallRunsTheProjectInstaller()
        Assert.Contains("OnAfterUninstall", RunProgram(NewFolder(), "-U"))
    End Sub

End Class
