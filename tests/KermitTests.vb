Imports MegaPipe
Imports Xunit
Imports P = MegaPipe.MegaPipeNet.enumProtocol

''' <summary>J17-J18: Kermit both ways against C-Kermit, with every byte value and runs of one byte.</summary>
Public Class KermitTests
    Private Shared Function StartKermit(ByVal serial As Line, ByVal command As String, ByVal folder As String) As Diagnostics.Process
        Return Launch("kermit", "-Y -B -C ""set line " & serial.Folder & "/COM2, set speed 9600, set carrier-watch off, set flow none, set file type binary, set file names literal, " & command & ", exit""", folder)
    End Function

    <Fact>
    Public Sub UploadsABatchToCKermit()
        Dim dir As String = NewDir()
        SampleBatch(dir & "/src")
        Using serial = Line.Pair(), r As New Recorder()
            Dim peer = StartKermit(serial, "receive", dir & "/dst")
            Try
                Assert.True(r.Transfer(P.pKermit, MegaPipeNet.enumAction.aUpload, dir & "/src", Batch))
                Assert.True(peer.WaitForExit(10000))
            Finally
                EndProcess(peer)
            End Try
        End Using
        AssertSame(dir, Batch)
    End Sub

    <Fact>
    Public Sub DownloadsABatchFromCKermit()
        Dim dir As String = NewDir()
        SampleBatch(dir & "/src")
        Using serial = Line.Pair(), r As New Recorder()
            Dim peer = StartKermit(serial, "send *.bin", dir & "/src")
            Try
                Assert.True(r.Transfer(P.pKermit, MegaPipeNet.enumAction.aDownload, dir & "/dst"))
            Finally
                EndProcess(peer)
            End Try
        End Using
        AssertSame(dir, Batch)
    End Sub
End Class
