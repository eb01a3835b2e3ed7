Imports Xunit

Public Class PipeTests

    <Fact>
    Public Sub AnotherProgramKeepsAndGetsBackABlobThroughThePipe()
        StartService()
        Try
            Dim bOut() As Byte = Nothing
            SystemIONamedPipeClient.Run("-INSRBL", Field("cert-pipe").Concat(BitConverter.GetBytes(3)).Concat({4, 5, 6}).ToArray(), bOut)
            SystemIONamedPipeClient.Run("-GETRBL", Field("cert-pipe"), bOut)
            Assert.Equal(New Byte() {1, 0, 0, 0, 3, 0, 0, 0, 4, 5, 6}, bOut.Take(11))
            SystemIONamedPipeClient.Run("-DELRBL", Field("cert-pipe"), bOut)
            SystemIONamedPipeClient.Run("-GETRBL", Field("cert-pipe"), bOut)
            Assert.Equal(New Byte() {0, 0, 0, 0, 0, 0, 0, 0}, bOut.Take(8))
        Finally
            StopService()
        End Try
    End Sub

End Class
