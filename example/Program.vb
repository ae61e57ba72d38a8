''' <summary>
''' The host program's part, as a console: opens the port, sets up one transfer, starts it and
''' prints every event with the progress properties.
''' Usage: MegaPipeExample PORT PROTOCOL upload|download WORKDIR [FILE ...]
''' PROTOCOL is an enumProtocol name such as pZModem. An upload sends the FILEs; an XModem download
''' saves to the first FILE. Exits 0 on FinishTransfer and 1 on AbortTransfer.
''' </summary>
Module Program
    Private WithEvents Pipe As MegaPipe.MegaPipeNet
    Private ReadOnly Done As New Threading.ManualResetEvent(False)
    Private ExitCode As Integer = 1
    Private ReadOnly MainThread As Threading.Thread = Threading.Thread.CurrentThread
    Private Refused As Boolean

    Function Main(ByVal args() As String) As Integer
        If args.Length < 4 Then
            Console.Error.WriteLine("Usage: MegaPipeExample PORT PROTOCOL upload|download WORKDIR [FILE ...]")
            Return 2
        End If
        Pipe = New MegaPipe.MegaPipeNet()
        Pipe.Port = args(0)
        Pipe.PortOpen = True
        If Not Pipe.Connected Then Return 1
        Pipe.XferProtocol = [Enum].Parse(GetType(MegaPipe.MegaPipeNet.enumProtocol), args(1))
        Pipe.XferMode = If(args(2) = "download", MegaPipe.MegaPipeNet.enumAction.aDownload, MegaPipe.MegaPipeNet.enumAction.aUpload)
        Pipe.XferWorkDir = args(3)
        For i As Integer = 4 To args.Length - 1
            If Pipe.XferMode = MegaPipe.MegaPipeNet.enumAction.aUpload Then
                Pipe.XferAddFile(args(i))
            Else
                Pipe.XferSetDstFile(args(i))
            End If
        Next
        Pipe.XferStart = True
        If Refused Then Return 1
        Done.WaitOne()
        Pipe.PortOpen = False
        Return ExitCode
    End Function

    Private Sub Show(ByVal text As String)
        Console.WriteLine("{0}: {1} {2}/{3}", text, Pipe.XferCurrFileName, Pipe.XferCurrBytes, Pipe.XferCurrFileSize)
    End Sub

    Private Sub Pipe_HasError(ByVal ErrorMsg As String) Handles Pipe.HasError
        Console.WriteLine("HasError: " & ErrorMsg)
        ' Transfers raise their errors on other threads; on this one it is a refusal to start.
        If Threading.Thread.CurrentThread Is MainThread Then Refused = True
    End Sub

    Private Sub Pipe_DoInit() Handles Pipe.DoInit
        Show("DoInit")
    End Sub

    Private Sub Pipe_StartFile(ByVal FileName As String) Handles Pipe.StartFile
        Show("StartFile " & FileName)
    End Sub

    Private Sub Pipe_OneBlockDone() Handles Pipe.OneBlockDone
        Show("OneBlockDone")
    End Sub

    Private Sub Pipe_FinishFile(ByVal FileName As String) Handles Pipe.FinishFile
        Show("FinishFile " & FileName)
    End Sub

    Private Sub Pipe_FinishTransfer() Handles Pipe.FinishTransfer
        Show("FinishTransfer")
        ExitCode = 0
        Done.Set()
    End Sub

    Private Sub Pipe_AbortTransfer() Handles Pipe.AbortTransfer
        Show("AbortTransfer")
        ExitCode = 1
        Done.Set()
    End Sub
End Module
