Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports MegaPipe

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helpers: folders with sample files, the serial line (a socat pseudo-terminal whose far end
''' is a real peer) and a recorder of MegaPipeNet's events.
''' </summary>
Public Module Helpers
    ''' <summary>A new empty folder with src/ and dst/ inside.</summary>
    Public Function NewDir() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "megapipe-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(Path.Combine(d, "src"))
        Directory.CreateDirectory(Path.Combine(d, "dst"))
        Return d
    End Function

    ''' <summary>Writes a file holding every byte value, runs of one byte and the protocols' control bytes.</summary>
    Public Function Sample(ByVal folder As String, ByVal name As String, ByVal size As Integer) As Byte()
        Dim data(size - 1) As Byte
        Dim special() As Byte = {0, &HD, &H11, &H13, &H18, &H1A, &H7E, &H7F, &HFF, &H23, &H26, &H2A}
        For i As Integer = 0 To size - 1
            data(i) = CByte((i * 7 + size) Mod 256)
            If i Mod 11 = 0 Then data(i) = special((i \ 11) Mod special.Length)
            If (i \ 64) Mod 5 = 2 Then data(i) = special((i \ 320) Mod special.Length)
        Next
        File.WriteAllBytes(Path.Combine(folder, name), data)
        Return data
    End Function

    ''' <summary>Starts a program in a session of its own, so that ending it by its id ends its children too.
    ''' A relayed one keeps its standard input and output as streams for the caller.</summary>
    Public Function Launch(ByVal program As String, ByVal args As String, ByVal folder As String, Optional ByVal relayed As Boolean = False) As Process
        Dim info As New ProcessStartInfo("setsid", program & " " & args)
        info.WorkingDirectory = folder
        info.UseShellExecute = False
        info.RedirectStandardInput = relayed
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Dim p As Process = Process.Start(info)
        If Not relayed Then p.BeginOutputReadLine()
        p.BeginErrorReadLine()
        Return p
    End Function

    ''' <summary>Copies source to target on a thread of its own, each read passed through change.</summary>
    Public Sub Pump(ByVal source As Stream, ByVal target As Stream, ByVal change As Func(Of Byte(), Byte()))
        Dim copy As New Thread(Sub()
                                   Dim buffer(4095) As Byte
                                   Try
                                       Dim n As Integer = source.Read(buffer, 0, buffer.Length)
                                       While n > 0
                                           Dim bytes As Byte() = change(buffer.Take(n).ToArray())
                                           target.Write(bytes, 0, bytes.Length)
                                           target.Flush()
                                           n = source.Read(buffer, 0, buffer.Length)
                                       End While
                                       target.Close()
                                   Catch ex As Exception
                                   End Try
                               End Sub)
        copy.IsBackground = True
        copy.Start()
    End Sub

    ''' <summary>Starts the example program on COM2 of this line's folder, as a second host program.</summary>
    Public Function LaunchExample(ByVal args As String) As Process
        Return Launch("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MegaPipeExample.exe") & " COM2 " & args, Path.GetTempPath())
    End Function

    Public Sub EndProcess(ByVal p As Process)
        If p Is Nothing Then Exit Sub
        If Not p.HasExited Then Process.Start("kill", "-s KILL -- -" & p.Id).WaitForExit(5000)
        p.WaitForExit(5000)
    End Sub

    Public ReadOnly Batch As String() = {"a.bin", "b.bin", "c.bin"}

    Public Sub SampleBatch(ByVal folder As String)
        Sample(folder, "a.bin", 500)
        Sample(folder, "b.bin", 3000)
        Sample(folder, "c.bin", 20000)
    End Sub

    ''' <summary>Each named file in dir/dst is byte for byte the one in dir/src.</summary>
    Public Sub AssertSame(ByVal dir As String, ByVal names As String())
        For Each name As String In names
            Xunit.Assert.Equal(File.ReadAllBytes(dir & "/src/" & name), File.ReadAllBytes(dir & "/dst/" & name))
        Next
    End Sub

    ''' <summary>Polls until the condition holds or the seconds run out.</summary>
    Public Function WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim limit As DateTime = DateTime.Now.AddSeconds(seconds)
        While DateTime.Now < limit
            If condition() Then Return True
            Thread.Sleep(50)
        End While
        Return condition()
    End Function
End Module

''' <summary>
''' A serial line: socat makes COM1 (for the component, through COMPORT_DIR) and joins it to the far
''' end, a socat address such as EXEC:rz or a second pseudo-terminal COM2.
''' </summary>
Public Class Line
    Implements IDisposable
    Public ReadOnly Folder As String
    Private ReadOnly Socat, Peer As Process

    ''' <summary>
    ''' "{line}" in farEnd stands for the folder that holds the line's links. With change, farEnd is
    ''' a peer's command line instead: socat joins COM1 to this test, which passes COM1's bytes to the
    ''' peer and what the peer writes through change back to COM1.
    ''' </summary>
    Public Sub New(ByVal farEnd As String, ByVal peerFolder As String, Optional ByVal change As Func(Of Byte(), Byte()) = Nothing)
        Folder = Path.Combine(Path.GetTempPath(), "megapipe-line-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(Folder)
        Environment.SetEnvironmentVariable("COMPORT_DIR", Folder)
        farEnd = farEnd.Replace("{line}", Folder)
        If change Is Nothing Then
            Socat = Launch("socat", "pty,raw,echo=0,link=" & Folder & "/COM1 " & farEnd, peerFolder)
        Else
            Socat = Launch("socat", "pty,raw,echo=0,link=" & Folder & "/COM1 STDIO", peerFolder, True)
            Peer = Launch(farEnd, "", peerFolder, True)
            Pump(Socat.StandardOutput.BaseStream, Peer.StandardInput.BaseStream, Function(bytes) bytes)
            Pump(Peer.StandardOutput.BaseStream, Socat.StandardInput.BaseStream, change)
        End If
        If Not WaitFor(Function() File.Exists(Folder & "/COM1") AndAlso (Not farEnd.StartsWith("pty") OrElse File.Exists(Folder & "/COM2")), 10) Then
            Throw New IOException("socat made no line")
        End If
    End Sub

    ''' <summary>A line whose far end is a second pseudo-terminal, COM2.</summary>
    Public Shared Function Pair() As Line
        Return New Line("pty,raw,echo=0,link={line}/COM2", Path.GetTempPath())
    End Function

    ''' <summary>Waits for the far end to end the line (a peer that exits ends socat).</summary>
    Public Function Ends(ByVal seconds As Integer) As Boolean
        Return Socat.WaitForExit(seconds * 1000)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        EndProcess(Peer)
        EndProcess(Socat)
    End Sub
End Class

''' <summary>Drives one MegaPipeNet the way a host program does and records its events in order.</summary>
Public Class Recorder
    Implements IDisposable
    Public WithEvents Pipe As New MegaPipeNet()
    Public ReadOnly Events As New List(Of String)
    ''' <summary>Each transfer event with XferCurrFileName, XferCurrBytes and XferCurrFileSize as it was raised.</summary>
    Public ReadOnly Progress As New List(Of String)
    Public ReadOnly Ended As New ManualResetEvent(False)
    Public Finished As Boolean
    ''' <summary>Milliseconds the FinishFile handler takes, as in a host program that does work there.</summary>
    Public FinishFileDelay As Integer

    Public Sub Log(ByVal text As String)
        SyncLock Events
            Events.Add(text)
            If Not text.StartsWith("HasError") Then Progress.Add(text.Split(":"c)(0) & " " & Pipe.XferCurrFileName & " " & Pipe.XferCurrBytes & "/" & Pipe.XferCurrFileSize)
        End SyncLock
    End Sub

    Public Function Has(ByVal text As String) As Boolean
        SyncLock Events
            Return Events.Contains(text)
        End SyncLock
    End Function

    Public Function Count(ByVal prefix As String) As Integer
        SyncLock Events
            Return Events.FindAll(Function(e) e.StartsWith(prefix)).Count
        End SyncLock
    End Function

    ''' <summary>Opens COM1 and sets up a transfer.</summary>
    Public Sub Prepare(ByVal protocol As MegaPipeNet.enumProtocol, ByVal mode As MegaPipeNet.enumAction, ByVal workDir As String, ByVal ParamArray files() As String)
        Pipe.Port = "COM1"
        Pipe.PortOpen = True
        Configure(protocol, mode, workDir, files)
    End Sub

    ''' <summary>Sets up a transfer; files are sent (upload) or name the XModem destination.</summary>
    Public Sub Configure(ByVal protocol As MegaPipeNet.enumProtocol, ByVal mode As MegaPipeNet.enumAction, ByVal workDir As String, ByVal ParamArray files() As String)
        Pipe.XferProtocol = protocol
        Pipe.XferMode = mode
        Pipe.XferWorkDir = workDir
        Pipe.XferClearAllFiles()
        For Each f As String In files
            If mode = MegaPipeNet.enumAction.aUpload Then Pipe.XferAddFile(f) Else Pipe.XferSetDstFile(f)
        Next
    End Sub

    ''' <summary>Starts the transfer and waits for FinishTransfer (True) or AbortTransfer (False).</summary>
    Public Function Run(Optional ByVal seconds As Integer = 60) As Boolean
        Pipe.XferStart = True
        Ended.WaitOne(seconds * 1000)
        Return Finished
    End Function

    ''' <summary>
    ''' Starts the transfer, then the example with these arguments on COM2 as the far end, and checks
    ''' that both finish well.
    ''' </summary>
    Public Sub RunWithExample(ByVal args As String)
        Pipe.XferStart = True
        Dim peer As Process = LaunchExample(args)
        Try
            Xunit.Assert.True(Ended.WaitOne(60000) And Finished)
            Xunit.Assert.True(peer.WaitForExit(10000))
            Xunit.Assert.Equal(0, peer.ExitCode)
        Finally
            EndProcess(peer)
        End Try
    End Sub

    Public Function Transfer(ByVal protocol As MegaPipeNet.enumProtocol, ByVal mode As MegaPipeNet.enumAction, ByVal workDir As String, ByVal ParamArray files() As String) As Boolean
        Prepare(protocol, mode, workDir, files)
        Return Run()
    End Function

    Private Sub Pipe_HasError(ByVal msg As String) Handles Pipe.HasError
        Log("HasError:" & msg)
    End Sub
    Private Sub Pipe_DoInit() Handles Pipe.DoInit
        Log("DoInit")
    End Sub
    Private Sub Pipe_StartFile(ByVal name As String) Handles Pipe.StartFile
        Log("StartFile:" & name)
    End Sub
    Private Sub Pipe_OneBlockDone() Handles Pipe.OneBlockDone
        Log("OneBlockDone")
    End Sub
    Private Sub Pipe_FinishFile(ByVal name As String) Handles Pipe.FinishFile
        Log("FinishFile:" & name)
        Thread.Sleep(FinishFileDelay)
    End Sub
    Private Sub Pipe_FinishTransfer() Handles Pipe.FinishTransfer
        Log("FinishTransfer")
        Finished = True
        Ended.Set()
    End Sub
    Private Sub Pipe_AbortTransfer() Handles Pipe.AbortTransfer
        Log("AbortTransfer")
        Ended.Set()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Pipe.PortOpen = False
        Pipe.Dispose()
    End Sub
End Class
