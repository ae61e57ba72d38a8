Imports MegaPipe
Imports Xunit
Imports P = MegaPipe.MegaPipeNet.enumProtocol

''' <summary>J17-J18: Kermit both ways against C-Kermit, with every byte value and runs of one byte.</summary>
Public Class KermitTests
    ''' <summary>A name of 100 characters makes the file header a long packet.</summary>
    Private Const LongName As String = "llllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllll.bin"

    ''' <summary>
    ''' C-Kermit runs on COM2 with a command list: a raw 9600 line, no carrier watch, no flow
    ''' control, binary files and literal names. The list ends with the given command and then exit.
    ''' </summary>
    Private Shared Function StartKermit(ByVal serial As Line, ByVal command As String, ByVal folder As String) As Diagnostics.Process
        Return Launch("kermit", "-Y -B -C ""set line " & serial.Folder & "/COM2, set speed 9600, set carrier-watch off, set flow none, set file type binary, set file names literal, " & command & ", exit""", folder)
    End Function

    ''' <summary>
    ''' The files go to C-Kermit receiving into dst. Kermit ends by itself after its command list,
    ''' and the files are then compared byte for byte.
    ''' </summary>
    Private Shared Sub UploadToCKermit(ByVal dir As String, ByVal files As String())
        Using serial = Line.Pair(), r As New Recorder()
            Dim peer = StartKermit(serial, "receive", dir & "/dst")
            Try
                Assert.True(r.Transfer(P.pKermit, MegaPipeNet.enumAction.aUpload, dir & "/src", files))
                ' The exit proves C-Kermit ended its receive normally after the last file.
                Assert.True(peer.WaitForExit(10000))
            Finally
                ' This kills kermit's whole session if it is still running after a failed assert.
                EndProcess(peer)
            End Try
        End Using
        AssertSame(dir, files)
    End Sub

    <Fact>
    Public Sub UploadsABatchToCKermit()
        Dim dir As String = NewDir()
        SampleBatch(dir & "/src")
        UploadToCKermit(dir, Batch)
    End Sub

    <Fact>
    Public Sub DownloadsABatchFromCKermit()
        Dim dir As String = NewDir()
        SampleBatch(dir & "/src")
        Using serial = Line.Pair(), r As New Recorder()
            ' Kermit expands *.bin in src, so all three batch files are sent.
            Dim peer = StartKermit(serial, "send *.bin", dir & "/src")
            Try
                Assert.True(r.Transfer(P.pKermit, MegaPipeNet.enumAction.aDownload, dir & "/dst"))
            Finally
                EndProcess(peer)
            End Try
        End Using
        AssertSame(dir, Batch)
    End Sub

    <Fact>
    Public Sub AFileHeaderInALongPacketGoesToCKermitAndComesFromTheExample()
        ' After the upload, this process has agreed to 8th-bit prefixing with C-Kermit; the download
        ' from the example, a new process, agrees anew.
        Dim dir As String = NewDir()
        ' A 100-character name with 3000 bytes of data.
        Sample(dir & "/src", LongName, 3000)
        UploadToCKermit(dir, {LongName})
        ' The copy in dst is deleted, so the download from the example must write the file again.
        IO.File.Delete(dir & "/dst/" & LongName)
        Using serial = Line.Pair(), r As New Recorder()
            r.Prepare(P.pKermit, MegaPipeNet.enumAction.aDownload, dir & "/dst")
            ' The example runs as a separate process on COM2 and uploads the long-named file.
            ' Meanwhile this Recorder downloads it on COM1.
            r.RunWithExample("pKermit upload " & dir & "/src " & LongName)
        End Using
        AssertSame(dir, {LongName})
    End Sub
End Class
