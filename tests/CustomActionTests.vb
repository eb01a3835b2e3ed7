Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class CustomActionTests

    <Fact>
    Public Sub BlobStoreInsertsReplacesReturnsAndDrops()
        Dim bOut() As Byte = Nothing
        ' The request is the certificate id field, a 4-byte blob length, then the blob. The first
        ' insert returns 1; a second insert for the same id returns 0 and replaces the blob.
        Assert.Equal(1, PerformCustomAction("-INSRBL", Field("cert-a").Concat(BitConverter.GetBytes(3)).Concat({1, 2, 3}).ToArray(), bOut))
        Assert.Equal(0, PerformCustomAction("-INSRBL", Field("cert-a").Concat(BitConverter.GetBytes(2)).Concat({7, 8}).ToArray(), bOut))
        Assert.Equal(1, PerformCustomAction("-GETRBL", Field("cert-a"), bOut))
        ' A hit returns a 4-byte 1, the 4-byte length 2, then the latest bytes 7 and 8.
        Assert.Equal(New Byte() {1, 0, 0, 0, 2, 0, 0, 0, 7, 8}, bOut)
        Assert.Equal(1, PerformCustomAction("-DELRBL", Field("cert-a"), bOut))
        Assert.Equal(0, PerformCustomAction("-GETRBL", Field("cert-a"), bOut))
        ' After the delete the lookup misses and returns only two zero integers; deleting again
        ' returns 0.
        Assert.Equal(New Byte() {0, 0, 0, 0, 0, 0, 0, 0}, bOut)
        Assert.Equal(0, PerformCustomAction("-DELRBL", Field("cert-a"), bOut))
    End Sub

    <Fact>
    Public Sub KillEndsEveryProcessOfThatName()
        ' A random name keeps the kill from matching other processes on the machine.
        Dim sName As String = "lmtk" & New Random().Next(1000, 9999).ToString
        Dim sCopy As String = SleepProgram(sName)
        Dim oProcs() As Process = {Process.Start(sCopy, "60"), Process.Start(sCopy, "60")}
        ModGlobals.gsThisMachineName = Environment.MachineName
        PerformCustomAction("-K " & sName, New Byte() {}, Nothing)
        ' Each copy would sleep 60 seconds, so both exiting within 10 seconds shows that the
        ' action ended them.
        Assert.True(oProcs.All(Function(p) p.WaitForExit(10000)))
    End Sub

    <Fact>
    Public Sub LaunchAppStartsTheProgram()
        Dim sScript As String = Path.Combine(NewFolder(), "launched.sh")
        ' The script creates its own path plus ".done", which the test then waits for.
        File.WriteAllText(sScript, "#!/bin/sh" & vbLf & "touch ""$0.done""" & vbLf)
        Process.Start("chmod", "+x " & sScript).WaitForExit()
        PerformCustomAction("-LAUNCHAPP " & sScript, New Byte() {}, Nothing)
        Assert.True(WaitFor(Function() File.Exists(sScript & ".done")))
    End Sub

    <Fact>
    Public Sub CertificateFileGoesToLocalMachineMyStore()
        Dim sFile As String = Path.Combine(NewFolder(), "test.cer")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "test.cer"), sFile)
        Dim oCert As New X509Certificate2(sFile)

        Assert.Equal(0, PerformCustomAction("-SCLM", Field(sFile), Nothing))
        ' The certificate file is removed once it has been imported.
        Assert.False(File.Exists(sFile))
        Dim oStore As New X509Store(StoreLocation.LocalMachine)
        oStore.Open(OpenFlags.ReadWrite)
        Dim oFound = oStore.Certificates.Find(X509FindType.FindByThumbprint, oCert.Thumbprint, False)
        Assert.Equal(1, oFound.Count)
        ' Removing the imported certificate leaves the store as it was before the test.
        oStore.Remove(oFound(0))
        oStore.Close()

        ' The file is gone now, so the same request returns -6.
        Assert.Equal(-6, PerformCustomAction("-SCLM", Field(sFile), Nothing))
    End Sub

    <Fact>
    Public Sub UnknownArgumentIsWrittenToTheEventLog()
        ' The program's event log is written into this folder through the MONO_EVENTLOG_TYPE
        ' variable that RunProgram sets.
        Dim sEventLog As String = NewFolder()
        RunProgram(sEventLog, "-Q")
        Assert.Contains("Invalid command line argument.", EventLogText(sEventLog))
    End Sub

End Class
