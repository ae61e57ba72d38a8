Imports System.Collections.Generic
Imports System.IO
Imports MegaPipe
Imports Xunit
Imports P = MegaPipe.MegaPipeNet.enumProtocol

''' <summary>J5-J14: XModem (checksum, CRC, 1K), YModem and YModem-G both ways against lrzsz.</summary>
Public Class XYModemTests
    ''' <summary>
    ''' An upload pads the last block with 0x1A. For example, 3000 bytes in 128-byte or 1024-byte
    ''' blocks fill 3072 bytes, which adds 72 pad bytes. The test allows 0 to 1023 extra bytes.
    ''' </summary>
    <Theory>
    <InlineData(P.pXModemChecksum, "rx f.bin")>
    <InlineData(P.pXModemCRC, "rx -c f.bin")>
    <InlineData(P.pXModem1K, "rx -c f.bin")>
    Public Sub XModemUploadArrivesPadded(ByVal protocol As P, ByVal peer As String)
        Dim dir As String = NewDir()
        Dim data As Byte() = Sample(dir & "/src", "f.bin", 3000)
        Using serial As New Line("EXEC:""" & peer & """", dir & "/dst"), r As New Recorder()
            Assert.True(r.Transfer(protocol, MegaPipeNet.enumAction.aUpload, dir & "/src", "f.bin"))
            ' The receiver exits once the transfer ends, which ends socat.
            Assert.True(serial.Ends(10))
        End Using
        Dim got As Byte() = File.ReadAllBytes(dir & "/dst/f.bin")
        Assert.InRange(got.Length - data.Length, 0, 1023)
        Assert.Equal(data, got.Take(data.Length).ToArray())
        Assert.All(got.Skip(data.Length), Sub(b) Assert.Equal(CByte(&H1A), b))
    End Sub

    ''' <summary>
    ''' A download must match the sent file exactly, with no padding left. sx -k makes the peer send
    ''' 1K blocks.
    ''' </summary>
    <Theory>
    <InlineData(P.pXModemChecksum, "sx f.bin")>
    <InlineData(P.pXModemCRC, "sx f.bin")>
    <InlineData(P.pXModem1K, "sx -k f.bin")>
    Public Sub XModemDownloadArrivesWhole(ByVal protocol As P, ByVal peer As String)
        Dim dir As String = NewDir()
        Dim data As Byte() = Sample(dir & "/src", "f.bin", 3000)
        Using serial As New Line("EXEC:""" & peer & """", dir & "/src"), r As New Recorder()
            Assert.True(r.Transfer(protocol, MegaPipeNet.enumAction.aDownload, dir & "/dst", "f.bin"))
        End Using
        Assert.Equal(data, File.ReadAllBytes(dir & "/dst/f.bin"))
    End Sub

    ''' <summary>
    ''' YModem sends each file's name and size, so rb's files must match byte for byte.
    ''' </summary>
    <Fact>
    Public Sub YModemUploadsABatchToRb()
        Dim dir As String = NewDir()
        SampleBatch(dir & "/src")
        Using serial As New Line("EXEC:rb", dir & "/dst"), r As New Recorder()
            Assert.True(r.Transfer(P.pYModem, MegaPipeNet.enumAction.aUpload, dir & "/src", Batch))
            Assert.True(serial.Ends(10))
        End Using
        AssertSame(dir, Batch)
    End Sub

    ''' <summary>
    ''' Both YModem and YModem-G receive sb's three files and must raise FinishFile three times.
    ''' </summary>
    <Theory>
    <InlineData(P.pYModem)>
    <InlineData(P.pYModemG)>
    Public Sub YModemDownloadsABatchFromSb(ByVal protocol As P)
        Dim dir As String = NewDir()
        SampleBatch(dir & "/src")
        Using serial As New Line("EXEC:""sb a.bin b.bin c.bin""", dir & "/src"), r As New Recorder()
            Assert.True(r.Transfer(protocol, MegaPipeNet.enumAction.aDownload, dir & "/dst"))
            Assert.Equal(3, r.Count("FinishFile:"))
        End Using
        AssertSame(dir, Batch)
    End Sub

    ''' <summary>
    ''' The example, in a separate process on COM2, is the YModem-G receiver here.
    ''' </summary>
    <Fact>
    Public Sub YModemGUploadsABatchToTheExample()
        Dim dir As String = NewDir()
        SampleBatch(dir & "/src")
        Using serial = Line.Pair(), r As New Recorder()
            r.Prepare(P.pYModemG, MegaPipeNet.enumAction.aUpload, dir & "/src", Batch)
            r.RunWithExample("pYModemG download " & dir & "/dst")
        End Using
        AssertSame(dir, Batch)
    End Sub

    <Fact>
    Public Sub YModemGUploadToRbTurnsToYModemFromTheFirstFileEachRun()
        ' rb answers the YModem-G sender with "C", so the batch goes as YModem; the second run
        ' starts from the first file again.
        Dim dir As String = NewDir()
        SampleBatch(dir & "/src")
        Using r As New Recorder()
            For run As Integer = 1 To 2
                Using serial As New Line("EXEC:""rb -y""", dir & "/dst")
                    ' Ended is still set from the first run, so it is reset to make Run wait for
                    ' this one.
                    r.Ended.Reset()
                    Assert.True(r.Transfer(P.pYModemG, MegaPipeNet.enumAction.aUpload, dir & "/src", Batch))
                    Assert.True(serial.Ends(10))
                    ' The port is closed before the Line is disposed, so the next run opens a new
                    ' line.
                    r.Pipe.PortOpen = False
                End Using
                AssertSame(dir, Batch)
                ' The dst files are emptied, so the second run must recreate every file.
                Array.ForEach(Directory.GetFiles(dir & "/dst"), AddressOf File.Delete)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub XModemDownloadWritesARepeatedLastBlockOnce()
        ' The sender sends its last block twice, as it does when the ACK to it is lost, then EOT.
        Dim dir As String = NewDir()
        ' 256 bytes make exactly two 128-byte blocks.
        Dim data As Byte() = Sample(dir, "f.bin", 256)
        Dim frames As New List(Of Byte)
        For Each n As Integer In {1, 2, 2}
            Dim block As Byte() = data.Skip((n - 1) * 128).Take(128).ToArray()
            ' Each frame is SOH (1), the block number, and its complement 255-n. Then come 128
            ' data bytes and the sum of those bytes mod 256. The order 1, 2, 2 repeats block 2.
            frames.AddRange({1, CByte(n), CByte(255 - n)})
            frames.AddRange(block)
            frames.Add(CByte(block.Sum(Function(b) CInt(b)) Mod 256))
        Next
        frames.Add(4)
        File.WriteAllBytes(dir & "/frames.bin", frames.ToArray())
        ' head -c 1 consumes the receiver's first byte before the frames go out. The final cat
        ' swallows the rest of the receiver's output.
        Using serial As New Line("SYSTEM:""head -c 1 >/dev/null; cat frames.bin; cat >/dev/null""", dir), r As New Recorder()
            Assert.True(r.Transfer(P.pXModemChecksum, MegaPipeNet.enumAction.aDownload, dir & "/dst", "f.bin"))
        End Using
        ' Exactly 256 bytes means the repeated block 2 was not written a second time.
        Assert.Equal(data, File.ReadAllBytes(dir & "/dst/f.bin"))
    End Sub

    ''' <summary>
    ''' The last three bytes are 0x1A. The YModem header's size covers them, so the receiver must
    ''' keep them rather than trim them as padding.
    ''' </summary>
    <Fact>
    Public Sub YModemKeepsATrailingSubByteThatTheSizeCovers()
        Dim dir As String = NewDir()
        Dim data As Byte() = Sample(dir & "/src", "t.bin", 1003)
        data(1000) = &H1A : data(1001) = &H1A : data(1002) = &H1A
        File.WriteAllBytes(dir & "/src/t.bin", data)
        Using serial As New Line("EXEC:""sb t.bin""", dir & "/src"), r As New Recorder()
            Assert.True(r.Transfer(P.pYModem, MegaPipeNet.enumAction.aDownload, dir & "/dst"))
        End Using
        Assert.Equal(data, File.ReadAllBytes(dir & "/dst/t.bin"))
    End Sub
End Class
