Imports MegaPipe
Imports Xunit
Imports P = MegaPipe.MegaPipeNet.enumProtocol

''' <summary>J15-J16: ZModem both ways against lrzsz's rz and sz.</summary>
Public Class ZModemTests
    <Theory>
    <InlineData("rz")>
    <InlineData("rz -e")>
    Public Sub UploadsABatchToRz(ByVal peer As String)
        Dim dir As String = NewDir()
        SampleBatch(dir & "/src")
        Using serial As New Line("EXEC:""" & peer & """", dir & "/dst"), r As New Recorder()
            Assert.True(r.Transfer(P.pZModem, MegaPipeNet.enumAction.aUpload, dir & "/src", Batch))
            Assert.True(serial.Ends(10))
            For Each name As String In Batch
                Assert.True(r.Has("StartFile:" & name) And r.Has("FinishFile:" & name))
            Next
        End Using
        AssertSame(dir, Batch)
    End Sub

    <Fact>
    Public Sub DownloadsABatchFromSzNamingEachFile()
        Dim dir As String = NewDir()
        SampleBatch(dir & "/src")
        Using serial As New Line("EXEC:""sz a.bin b.bin c.bin""", dir & "/src"), r As New Recorder()
            Assert.True(r.Transfer(P.pZModem, MegaPipeNet.enumAction.aDownload, dir & "/dst"))
            Assert.Equal(New String() {"StartFile:a.bin", "FinishFile:a.bin", "StartFile:b.bin", "FinishFile:b.bin", "StartFile:c.bin", "FinishFile:c.bin"},
                         r.Events.FindAll(Function(e) e.Contains("File:")).ToArray())
        End Using
        AssertSame(dir, Batch)
    End Sub
End Class
