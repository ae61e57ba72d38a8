Imports System.IO
Imports System.Text
Imports MegaPipe
Imports Xunit

''' <summary>J1-J4: open, close, send and read raw bytes on a socat line.</summary>
Public Class LineTests
    ''' <summary>
    ''' A port that does not exist is refused, and Connected stays False. After the line settings,
    ''' COM1 opens. Opening it again is refused, but the port stays connected.
    ''' </summary>
    <Fact>
    Public Sub OpenPortConnectsAndRefusesAMissingOrOpenPort()
        Using serial = Line.Pair(), r As New Recorder()
            ' COMPORT_DIR holds no NOPE link, so the open has to fail.
            r.Pipe.Port = "NOPE"
            r.Pipe.PortOpen = True
            Assert.False(r.Pipe.Connected)
            Assert.True(r.Has("HasError:Can not open port NOPE."))

            r.Pipe.Port = "COM1"
            r.Pipe.BaudRate = 19200
            r.Pipe.DataBits = MegaPipeNet.enumDataBit.db8Bits
            r.Pipe.Parity = MegaPipeNet.enumParity.pNone
            r.Pipe.StopBit = MegaPipeNet.enumStopBit.sb1Bit
            r.Pipe.FlowControl = MegaPipeNet.enumFlowControl.fcNone
            r.Pipe.PortOpen = True
            Assert.True(r.Pipe.Connected)
            ' Both Connected and IsConnected must report the open port.
            Assert.True(r.Pipe.IsConnected)

            r.Pipe.PortOpen = True
            Assert.True(r.Has("HasError:COM1 was already open."))
            Assert.True(r.Pipe.Connected)
        End Using
    End Sub

    ''' <summary>
    ''' Everything written to COM1 lands in received.bin. Opening, closing, reopening and Dispose
    ''' without a transfer must leave it empty and raise no AbortTransfer.
    ''' </summary>
    <Fact>
    Public Sub ClosePortAndDisposeWithoutTransferSendNothing()
        Dim dir As String = NewDir()
        Dim received As String = Path.Combine(dir, "received.bin")
        Using serial As New Line("SYSTEM:""cat > received.bin""", dir)
            ' No Using here, because the test calls Pipe.Dispose directly instead of
            ' Recorder.Dispose.
            Dim r As New Recorder()
            r.Pipe.Port = "COM1"
            r.Pipe.PortOpen = True
            Assert.True(r.Pipe.Connected)
            r.Pipe.PortOpen = False
            Assert.False(r.Pipe.Connected)
            r.Pipe.PortOpen = True
            r.Pipe.Dispose()
            ' Half a second lets any stray bytes reach cat before the length is checked.
            Threading.Thread.Sleep(500)
            Assert.Equal(0L, New FileInfo(received).Length)
            Assert.False(r.Has("AbortTransfer"))
        End Using
    End Sub

    <Fact>
    Public Sub OutputDataAndOutputStringDataArriveUnchanged()
        Dim dir As String = NewDir()
        Dim received As String = Path.Combine(dir, "received.bin")
        Dim bytes(255) As Byte
        For i As Integer = 0 To 255
            bytes(i) = CByte(i)
        Next
        Using serial As New Line("SYSTEM:""cat > received.bin""", dir), r As New Recorder()
            r.Pipe.Port = "COM1"
            r.Pipe.PortOpen = True
            r.Pipe.OutputData = bytes
            ' Chr(0) and Chr(255) must each arrive as the single byte 0 and 255, as the expected
            ' bytes below show.
            r.Pipe.OutputStringData = "Hello" & Chr(0) & Chr(255)
            Dim expected As New List(Of Byte)(bytes)
            ' These are the ASCII codes of "Hello" followed by the two bytes from Chr(0) and
            ' Chr(255).
            expected.AddRange(New Byte() {72, 101, 108, 108, 111, 0, 255})
            Assert.True(WaitFor(Function() New FileInfo(received).Length >= expected.Count, 10))
            Assert.Equal(expected.ToArray(), File.ReadAllBytes(received))
        End Using
    End Sub

    <Fact>
    Public Sub AvailDataCountAndInputDataReturnWhatTheFarEndWrote()
        Dim dir As String = NewDir()
        Dim sent As Byte() = Sample(dir, "sent.bin", 300)
        ' The sleep 60 keeps the far end open, so the line stays up while the test reads.
        Using serial As New Line("SYSTEM:""cat sent.bin; sleep 60""", dir), r As New Recorder()
            r.Pipe.Port = "COM1"
            r.Pipe.PortOpen = True
            ' The test polls until all 300 bytes are counted as available, then reads them in one
            ' call.
            Assert.True(WaitFor(Function() r.Pipe.AvailDataCount = sent.Length, 10))
            Dim got As Byte() = r.Pipe.InputData
            Assert.Equal(sent, got.Take(sent.Length).ToArray())
            ' Reading InputData drains the buffer, so the count drops to zero.
            Assert.Equal(0, r.Pipe.AvailDataCount)
        End Using
    End Sub
End Class
