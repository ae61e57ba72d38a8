Imports MegaPipe
Imports Xunit
Imports P = MegaPipe.MegaPipeNet.enumProtocol

''' <summary>J15-J16: ZModem both ways against lrzsz's rz and sz.</summary>
Public Class ZModemTests
    ''' <summary>
    ''' The same upload runs once against plain rz and once against rz -e, and both must pass the
    ''' same checks.
    ''' </summary>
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
                ' And, not AndAlso, evaluates both lookups, so every name in Batch needs both its
                ' StartFile and its FinishFile event.
                Assert.True(r.Has("StartFile:" & name) And r.Has("FinishFile:" & name))
            Next
        End Using
        ' AssertSame runs after the Using block, so serial and r have been disposed first.
        AssertSame(dir, Batch)
    End Sub

    <Fact>
    Public Sub DownloadsABatchFromSzNamingEachFile()
        Dim dir As String = NewDir()
        SampleBatch(dir & "/src")
        Using serial As New Line("EXEC:""sz a.bin b.bin c.bin""", dir & "/src"), r As New Recorder()
            Assert.True(r.Transfer(P.pZModem, MegaPipeNet.enumAction.aDownload, dir & "/dst"))
            ' Only events containing "File:" are kept, and order matters: each of the three files
            ' gives a StartFile then a FinishFile, six entries in sz's argument order.
            Assert.Equal(New String() {"StartFile:a.bin", "FinishFile:a.bin", "StartFile:b.bin", "FinishFile:b.bin", "StartFile:c.bin", "FinishFile:c.bin"},
                         r.Events.FindAll(Function(e) e.Contains("File:")).ToArray())
        End Using
        AssertSame(dir, Batch)
    End Sub

    <Fact>
    Public Sub TheSenderWaitsForAReceiverThatIsSlowToFinishAFile()
        ' This receiver's host takes 300 ms over each FinishFile, so its reply to the end of each
        ' file comes late; the example sends.
        Dim dir As String = NewDir()
        SampleBatch(dir & "/src")
        Using serial = Line.Pair(), r As New Recorder()
            ' The delay is set before Prepare and RunWithExample, so it is in place for every
            ' file.
            r.FinishFileDelay = 300
            r.Prepare(P.pZModem, MegaPipeNet.enumAction.aDownload, dir & "/dst")
            r.RunWithExample("pZModem upload " & dir & "/src " & String.Join(" ", Batch))
            ' Three FinishFile events show that no file was lost while the sender waited on the
            ' late replies.
            Assert.Equal(3, r.Count("FinishFile:"))
        End Using
        AssertSame(dir, Batch)
    End Sub

    <Fact>
    Public Sub ADownloadEndsWellWithoutTheClosingOO()
        ' The "OO" that sz writes last is dropped on its way.
        Dim dir As String = NewDir()
        SampleBatch(dir & "/src")
        ' A chunk is swallowed only when its whole text is exactly "OO"; any other chunk passes
        ' unchanged.
        Dim dropOO As Func(Of Byte(), Byte()) = Function(bytes) If(Text.Encoding.ASCII.GetString(bytes) = "OO", New Byte() {}, bytes)
        Using serial As New Line("sz a.bin", dir & "/src", dropOO), r As New Recorder()
            r.Prepare(P.pZModem, MegaPipeNet.enumAction.aDownload, dir & "/dst")
            Assert.True(r.Run(20))
        End Using
        AssertSame(dir, {"a.bin"})
    End Sub

    <Fact>
    Public Sub ADamagedFileHeaderEndsTheDownloadWithAbortTransfer()
        ' One byte of the name in sz's file-info subpacket is changed on its way, so its check fails.
        Dim dir As String = NewDir()
        SampleBatch(dir & "/src")
        ' Code page 28591 maps each byte to one character and back, so only "a" becomes "x" and
        ' the length stays the same.
        Dim damage As Func(Of Byte(), Byte()) = Function(bytes) Text.Encoding.GetEncoding(28591).GetBytes(Text.Encoding.GetEncoding(28591).GetString(bytes).Replace("a.bin", "x.bin"))
        Using serial As New Line("sz a.bin", dir & "/src", damage), r As New Recorder()
            r.Prepare(P.pZModem, MegaPipeNet.enumAction.aDownload, dir & "/dst")
            ' No AssertSame follows, since the failed download leaves nothing to compare.
            Assert.False(r.Run(20))
            Assert.True(r.Has("AbortTransfer"))
        End Using
    End Sub
End Class
