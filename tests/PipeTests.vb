Imports Xunit

Public Class PipeTests

    <Fact>
    Public Sub AnotherProgramKeepsAndGetsBackABlobThroughThePipe()
        ' StartService waits for the pipe's file, so the requests below do not race the server's
        ' start.
        StartService()
        Try
            Dim bOut() As Byte = Nothing
            ' The 30001 bytes cycle through 1 to 251 and none is zero, so a padded or shifted
            ' reply would differ.
            Dim bBlob() As Byte = Enumerable.Range(0, 30001).Select(Function(i) CByte(i Mod 251 + 1)).ToArray()
            SystemIONamedPipeClient.Run("-INSRBL", Field("cert-pipe").Concat(BitConverter.GetBytes(bBlob.Length)).Concat(bBlob).ToArray(), bOut)
            'a reply longer than the pipe's buffer comes back whole, and no longer than it is
            Assert.Equal(30009, SystemIONamedPipeClient.Run("-GETRBL", Field("cert-pipe"), bOut))
            ' The 30009 bytes are 4 for the found flag, 4 for the length and 30001 for the blob.
            Assert.Equal(BitConverter.GetBytes(1).Concat(BitConverter.GetBytes(bBlob.Length)).Concat(bBlob), bOut)
            SystemIONamedPipeClient.Run("-DELRBL", Field("cert-pipe"), bOut)
            SystemIONamedPipeClient.Run("-GETRBL", Field("cert-pipe"), bOut)
            Assert.Equal(New Byte() {0, 0, 0, 0, 0, 0, 0, 0}, bOut)
        Finally
            StopService()
        End Try
    End Sub

    <Fact>
    Public Sub ARequestThatFailsLeavesThePipeServing()
        StartService()
        Try
            Dim bOut() As Byte = Nothing
            SystemIONamedPipeClient.Run("-DELRBL", New Byte() {}, bOut)     'no certificate id
            SystemIONamedPipeClient.Run("-GETRBL", Field("cert-pipe"), bOut)
            ' The next request still gets the 8-byte reply of a missing entry, so the failed
            ' request did not end the pipe's serving.
            Assert.Equal(8, bOut.Length)
        Finally
            StopService()
        End Try
    End Sub

End Class
