Imports System.IO
Imports MegaPipe
Imports Xunit
Imports P = MegaPipe.MegaPipeNet.enumProtocol
Imports A = MegaPipe.MegaPipeNet.enumAction

''' <summary>J19-J21: refusals before a transfer, stopping one, progress, timeouts and unsafe names.</summary>
Public Class AroundTransferTests
    <Fact>
    Public Sub RefusalsRaiseTheirErrorAndStartNothing()
        Dim dir As String = NewDir()
        Dim src As String = dir & "/src"
        Sample(src, "a.bin", 500)
        Sample(src, "b.bin", 500)
        File.WriteAllBytes(src & "/empty.bin", New Byte() {})
        ' Line.Pair puts a second pseudo-terminal at the far end and nothing reads it, so the
        ' component never gets an answer on this line.
        Using serial = Line.Pair(), r As New Recorder()
            ' The port is named but PortOpen is still False, so the start just below is refused as
            ' not open yet.
            r.Pipe.Port = "COM1"
            r.Configure(P.pZModem, A.aUpload, src, "a.bin")
            r.Pipe.XferStart = True
            Assert.True(r.Has("HasError:COM1 is not open yet."))
            r.Pipe.PortOpen = True

            ' An empty XferWorkDir is refused in both modes, each with its own message. The upload
            ' and download starts below check the mode-specific text.
            r.Configure(P.pZModem, A.aUpload, "")
            r.Pipe.XferStart = True
            r.Configure(P.pZModem, A.aDownload, "")
            r.Pipe.XferStart = True
            ' This message quotes the folder exactly as given. The file messages below join src
            ' and the name with a backslash.
            r.Configure(P.pZModem, A.aDownload, dir & "/nope")
            r.Pipe.XferStart = True
            ' One start reports both bad files, each with its own HasError: the missing one first,
            ' then the zero-byte one.
            r.Configure(P.pZModem, A.aUpload, src, "missing.bin", "empty.bin")
            r.Pipe.XferStart = True
            ' XModem carries no file name, so a download needs a destination name. An empty one is
            ' refused.
            r.Configure(P.pXModemCRC, A.aDownload, dir & "/dst")
            r.Pipe.XferSetDstFile("")
            r.Pipe.XferStart = True
            ' No XferStart follows this Configure. The last expected error comes from XferAddFile
            ' adding a second file under an XModem protocol.
            r.Configure(P.pXModemCRC, A.aUpload, src, "a.bin", "b.bin")
            Assert.Equal(New String() {"HasError:COM1 is not open yet.",
                                       "HasError:Uploading directory is empty.",
                                       "HasError:Downloading directory is empty.",
                                       "HasError:Folder (" & dir & "/nope) does not exist.",
                                       "HasError:File (" & src & "\missing.bin) does not exist.",
                                       "HasError:" & src & "\empty.bin is empty.",
                                       "HasError:For all XModem protocols, download file name must be specified.",
                                       "HasError:XModem can not only transfer one file at one time"}, r.Events.ToArray())

            ' The far end is silent, so this transfer waits until it is stopped.
            r.Configure(P.pZModem, A.aUpload, src, "a.bin")
            ' This start goes ahead and waits on the silent line. The second start, on the next
            ' line, hits the running transfer.
            r.Pipe.XferStart = True
            r.Pipe.XferStart = True
            Assert.True(r.Has("HasError:You can't do file-transfer now since another file-transfer is underway."))
            ' Exactly one DoInit shows that the refused second start began nothing.
            Assert.True(WaitFor(Function() r.Count("DoInit") = 1, 5))
            ' This stops the waiting transfer before Recorder.Dispose closes the port.
            r.Pipe.XferStop = True
        End Using
    End Sub

    ''' <summary>
    ''' After XferStop, no further event arrives and neither AbortTransfer nor FinishTransfer is
    ''' raised. The same Recorder then completes a new transfer.
    ''' </summary>
    <Fact>
    Public Sub XferStopCancelsTheTransferWithoutAbortTransfer()
        Dim dir As String = NewDir()
        ' At 2,000,000 bytes, rz is still receiving when three OneBlockDone events have been seen,
        ' so the stop lands mid-data.
        Sample(dir & "/src", "big.bin", 2000000)
        Sample(dir & "/src", "a.bin", 500)
        Using r As New Recorder()
            ' Stopped while it waits for a silent far end, and while it sends data to rz.
            Using serial = Line.Pair()
                r.Prepare(P.pZModem, A.aUpload, dir & "/src", "big.bin")
                r.Pipe.XferStart = True
                Assert.True(WaitFor(Function() r.Count("DoInit") = 1, 5))
                r.Pipe.XferStop = True
                ' COM1 is closed here so that Prepare can open it again on the next Line.
                r.Pipe.PortOpen = False
            End Using
            Using serial As New Line("EXEC:rz", dir & "/dst")
                r.Prepare(P.pZModem, A.aUpload, dir & "/src", "big.bin")
                r.Pipe.XferStart = True
                Assert.True(WaitFor(Function() r.Count("OneBlockDone") >= 3, 20))
                r.Pipe.XferStop = True
                ' rz exits once the sender stops, and that ends socat.
                Assert.True(serial.Ends(10))
                ' The count is taken now and compared after a second, to prove the stopped
                ' transfer raises nothing late.
                Dim n As Integer = r.Events.Count
                Threading.Thread.Sleep(1000)
                Assert.Equal(n, r.Events.Count)
                Assert.False(r.Has("AbortTransfer") Or r.Has("FinishTransfer"))
                r.Pipe.PortOpen = False
            End Using
            Using serial As New Line("EXEC:rz", dir & "/dst")
                ' The stopped runs never set Ended, so this Run waits for its own transfer's end.
                Assert.True(r.Transfer(P.pZModem, A.aUpload, dir & "/src", "a.bin"))
            End Using
        End Using
        ' Only a.bin is compared, because big.bin in dst was cut off by the stop.
        AssertSame(dir, {"a.bin"})
    End Sub

    ''' <summary>
    ''' Progress entries read "event name, XferCurrFileName, bytes/size", captured inside the
    ''' handler. DoInit therefore shows an empty name and 0/0.
    ''' </summary>
    <Fact>
    Public Sub EventsComeInOrderWithTheProgressOfEachFile()
        Dim dir As String = NewDir()
        Sample(dir & "/src", "a.bin", 500)
        Sample(dir & "/src", "b.bin", 3000)
        ' sb sends from src while the component receives into dst.
        Using serial As New Line("EXEC:""sb a.bin b.bin""", dir & "/src"), r As New Recorder()
            Assert.True(r.Transfer(P.pYModem, A.aDownload, dir & "/dst"))
            Assert.Equal(New String() {"DoInit  0/0", "StartFile a.bin 0/500", "FinishFile a.bin 500/500",
                                       "StartFile b.bin 0/3000", "FinishFile b.bin 3000/3000", "FinishTransfer b.bin 3000/3000"},
                         r.Progress.FindAll(Function(e) Not e.StartsWith("OneBlockDone")).ToArray())
            Dim blocks = r.Progress.FindAll(Function(e) e.StartsWith("OneBlockDone b.bin"))
            Assert.Equal("OneBlockDone b.bin 3000/3000", blocks(blocks.Count - 1))
            ' "OneBlockDone b.bin 1024/3000" split on spaces gives "1024/3000". The part before
            ' "/" gives 1024.
            Dim bytes = blocks.ConvertAll(Function(e) CInt(e.Split(" "c)(2).Split("/"c)(0)))
            ' The byte counts must never decrease across the blocks of one file.
            Assert.Equal(bytes.OrderBy(Function(b) b), bytes)
        End Using
    End Sub

    ''' <summary>
    ''' Against a silent line, an XModem-CRC download logs five "try again" timeouts and then "Too
    ''' many errors". AbortTransfer is the last event.
    ''' </summary>
    <Fact>
    Public Sub SilentFarEndTimesOutSixTimesThenAborts()
        Dim dir As String = NewDir()
        Using serial = Line.Pair(), r As New Recorder()
            Assert.False(r.Transfer(P.pXModemCRC, A.aDownload, dir & "/dst", "f.bin"))
            Assert.Equal(5, r.Count("HasError:No response (timeout), try again..."))
            Assert.True(r.Has("HasError:Too many errors, action terminated."))
            Assert.Equal("AbortTransfer", r.Events(r.Events.Count - 1))
            ' After a second there is still exactly one AbortTransfer, so the abort is not raised
            ' twice.
            Threading.Thread.Sleep(1000)
            Assert.Equal(1, r.Count("AbortTransfer"))
        End Using
    End Sub

    ''' <summary>
    ''' The receiver starts only after sleep 7, so the sender times out at least once before rx -c
    ''' takes the file.
    ''' </summary>
    <Fact>
    Public Sub AReceiverThatStartsAfterATimeoutStillGetsTheFile()
        Dim dir As String = NewDir()
        Dim data As Byte() = Sample(dir & "/src", "f.bin", 3000)
        Using serial As New Line("SYSTEM:""sleep 7; exec rx -c f.bin""", dir & "/dst"), r As New Recorder()
            Assert.True(r.Transfer(P.pXModemCRC, A.aUpload, dir & "/src", "f.bin"))
            Assert.True(r.Has("HasError:No response (timeout), try again..."))
            Assert.True(serial.Ends(10))
        End Using
        ' Only the first data.Length bytes are compared, since XModem pads its last block.
        Assert.Equal(data, File.ReadAllBytes(dir & "/dst/f.bin").Take(data.Length).ToArray())
    End Sub

    ''' <summary>
    ''' sb -f sends the path "../evil.bin" as the file name. The download must refuse it rather than
    ''' write into dir, one level above dst.
    ''' </summary>
    <Fact>
    Public Sub ANameThatLeavesTheWorkDirectoryIsRefused()
        Dim dir As String = NewDir()
        Sample(dir & "/src", "evil.bin", 500)
        Directory.CreateDirectory(dir & "/src/sub")
        Using serial As New Line("EXEC:""sb -f ../evil.bin""", dir & "/src/sub"), r As New Recorder()
            Assert.False(r.Transfer(P.pYModem, A.aDownload, dir & "/dst"))
            Assert.True(r.Has("HasError:Can not create file ../evil.bin."))
        End Using
        Assert.False(File.Exists(dir & "/evil.bin"))
    End Sub
End Class
