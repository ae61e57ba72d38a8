' Drives a Windows serial port through kernel32 calls and moves files over it with XModem, YModem,
' YModem-G, ZModem or Kermit, packaged as a designer component. Setting PortOpen applies the
' stored port settings. Setting XferStart checks the work directory and file list, then runs
' DoXfer on a new thread, which picks one sender or receiver routine. Those routines share class
' fields such as TxBuf, RxBuf, Buffer and lFileHandle with the helpers clsCommCalls, XYModem,
' ZModem and Kermit. They poll bAbort and the bTimeIsOut flag that TimerOut sets. Results leave
' only through events, and failures and stops end in SendEndInfo.
Option Explicit On
Option Strict Off
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

<ToolboxBitmap(GetType(MegaPipeNet))> _
Public Class MegaPipeNet
Inherits System.ComponentModel.Component

    Public Enum Mode
        NonOverlapped
        Overlapped
    End Enum

    ''' <summary>
    ''' OpenPort stores nDataBit + 4 as the DCB byte size, so db4Bits (0) gives 4 bits and the
    ''' default db8Bits (4) gives 8.
    ''' </summary>
    Public Enum enumDataBit
        db4Bits
        db5Bits
        db6Bits
        db7Bits
        db8Bits
    End Enum
    Public Enum enumDTRControl
        dtrDisable
        dtrEnable
    End Enum

    ''' <summary>
    ''' OpenPort turns fcXonXoff into the DCB's output and input XON/XOFF bits, and fcHardware into
    ''' CTS output flow with RTS handshaking; fcNone leaves the flag bits as GetCommState read them.
    ''' </summary>
    Public Enum enumFlowControl
        fcNone
        fcXonXoff
        fcHardware
    End Enum

    ''' <summary>
    ''' These events are raised from the transfer thread started by XferStart, and HasError also
    ''' from TimerOut's Elapsed handler on a thread-pool thread, so a handler that touches a form
    ''' has to marshal to the UI thread itself.
    ''' </summary>
    Public Event HasError(ByVal ErrorMsg As String)
    Public Event DoInit()
    Public Event StartFile(ByVal FileName As String)
    Public Event AbortTransfer()
    Public Event FinishTransfer()
    Public Event FinishFile(ByVal FileName As String)
    ''' <summary>
    ''' A 5000 ms System.Timers.Timer whose Elapsed handler disables it, sets bTimeIsOut and counts
    ''' nTryTimes; the protocol loops re-enable it after each timeout, so one wait lasts up to
    ''' AllowedTrys windows of five seconds.
    ''' </summary>
    Friend WithEvents TimerOut As System.Timers.Timer
    Public Event OneBlockDone()

    ''' <summary>
    ''' Bit values of the Win32 communication event mask, combinable because of the Flags attribute;
    ''' OpenPort sets only RxChar.
    ''' </summary>
    <Flags()> _
    Public Enum EventMasks
        RxChar = &H1            ' /* Any Character received */
        RXFlag = &H2            ' /* Received certain character */
        TxBufferEmpty = &H4     ' /* Transmitt Queue Empty */
        ClearToSend = &H8       ' /* CTS changed state */
        DataSetReady = &H10     ' /* DSR changed state */
        CarrierDetect = &H20    ' /* RLSD changed state */
        Break = &H40            ' /* BREAK received */
        StatusError = &H80      ' /* Line status error occurred */
        Ring = &H100            ' /* Ring signal detected */
    End Enum

    ''' <summary>
    ''' Mirrors the Win32 COMSTAT layout for ClearCommError: the C bit fields listed below all share
    ''' the first Integer, and the two queue counts follow it.
    ''' </summary>
    Private Structure comstat         ' used in ClearCommError
        Public fbitfields As Integer
        Public cbinque As Integer          'number of bytes in input buffer '
        Public cboutque As Integer        'number of bytes in output buffer
        '   fCtsHold : 1;       /* Tx waiting for CTS signal */
        '   fDsrHold : 1;       /* Tx waiting for DSR signal */
        '   fRlsdHold : 1;      /* Tx waiting for RLSD signal */
        '   fXoffHold : 1;      /* Tx waiting, XOFF char rec'd */
        '   fXoffSent : 1;      /* Tx waiting, XOFF char sent */
        '   fEof : 1;           /* EOF character sent */
        '   fTxim : 1;          /* character waiting for Tx */
        '   fReserved : 25;     /* reserved */
    End Structure

    Private Structure commconfig
        Public dwsize As Integer
        Public wversion As Short
        Public wreserved As Short
        Public dcbx As dcb
        Public dwprovidersubtype As Integer
        Public dwprovideroffset As Integer
        Public dwprovidersize As Integer
        Public wcproviderdata As Short
    End Structure

    ''' <summary>
    ''' Mirrors Win32 COMMTIMEOUTS field by field, in milliseconds; the order matters because the
    ''' structure is passed by reference to SetCommTimeouts and GetCommTimeouts.
    ''' </summary>
    Private Structure commtimeouts
        Public readintervaltimeout As Integer
        Public readtotaltimeoutmultiplier As Integer
        Public readtotaltimeoutconstant As Integer
        Public writetotaltimeoutmultiplier As Integer
        Public writetotaltimeoutconstant As Integer
    End Structure

    ''' <summary>
    ''' Mirrors the Win32 DCB. The 32 bits of C bit fields are split so that flags holds bits 0 to
    ''' 15 (fBinary through fAbortOnError plus the first filler bit) and fdummy2 holds bits 16 to
    ''' 31. Thus OpenPort's 256 and 512 are fOutX and fInX, &amp;H4 is fOutxCtsFlow, &amp;H10 is the
    ''' low bit of fDtrControl and &amp;H2000 the high bit of fRtsControl.
    ''' </summary>
    Private Structure dcb
        Public dcblength As Integer
        Public baudrate As Integer   '//  /* current baud rate            */
        '  fBinary : 1;              //if binary data transfer protocol
        '  fParity : 1;              //if Allow parity errors
        '  fOutxCtsFlow : 1;           //CTS output flow control
        '  fOutxDsrFlow : 1; /   //DSR output flow control
        '  fDtrControl : 2;    //DTR flow control type
        '  fDsrSensitivity : 1; //DSR sensitivity
        '  fTXContinueOnXoff : 1;//TXcontinue char XOFF or not
        '  fOutX : 1;          // Auto Flow control on output
        '  fInX : 1;           // Auto Flow control on input
        '  fErrorChar : 1;     // Replace character for bad parity
        '  fNull : 1;          //Toss null char if parity error
        '  fRtsControl : 2;    // RTS flow control type
        '  fAbortOnError : 1;  // Abort  futher I/'s? parity err
        '  fDummy2 : 17;
        Public flags As Short
        '  WORD wReserved;               /* not currently used           */
        '  WORD XonLim;               /*   transmit XON threshold      */
        '  WORD XoffLim;              /*   transmit XOFF threshold     */
        '  BYTE ByteSize;             /*   number of bits/byte, 4-8    */
        '  BYTE Parity;               /*    0-4=None,Odd,Even,Mark,Space*/
        '  BYTE StopBits;             /* 0,1,2 = 1, 1.5, 2           */
        '  char XonChar;              /* Tx and Rx XON character      */
        '  char XoffChar;             /* Tx and Rx XOFF character     */
        '  char ErrorChar;            /* error replacement char       */
        '  char EofChar;              /*end of input character        */
        '  char EvtChar;              /*received event character     */
        Public fdummy2 As Short
        Public wreserved As Short
        Public xonlim As Short
        Public xofflim As Short
        Public bytesize As Byte
        Public parity As Byte
        Public stopbits As Byte
        Public xonchar As Byte
        Public xoffchar As Byte
        Public errorchar As Byte
        Public eofchar As Byte
        Public evtchar As Byte
        Public wreserved2 As Short
    End Structure

    ''' <summary>
    ''' Mirrors the Win32 OVERLAPPED record that ReadFile, WriteFile, WaitCommEvent and
    ''' GetOverlappedResult take by reference; offset and offsethigh form a 64-bit position and
    ''' hevent is the event signalled when the operation completes.
    ''' </summary>
    Public Structure overlapped
        Public [internal] As Integer
        Public internalhigh As Integer
        Public offset As Integer
        Public offsethigh As Integer
        Public hevent As IntPtr
    End Structure

    ''' <summary>
    ''' The status calls such as SetupComm, GetCommState, SetCommState, SetCommTimeouts and
    ''' SetCommMask return 0 on failure, the test OpenPort applies to each. The Auto declarations
    ''' pick the ANSI or Unicode export and marshal their strings to match.
    ''' </summary>
    Private Declare Function SetCommState Lib "kernel32.dll" (ByVal hCommDev As IntPtr, ByRef lpDCB As dcb) As Integer
    Private Declare Function GetCommState Lib "kernel32.dll" (ByVal hCommDev As IntPtr, ByRef lpDCB As dcb) As Integer
    Private Declare Auto Function BuildCommDCB Lib "kernel32.dll" (ByVal lpDef As String, ByRef lpDCB As dcb) As Integer
    Private Declare Function SetupComm Lib "kernel32.dll" (ByVal hFile As IntPtr, ByVal dwInQueue As Integer, ByVal dwOutQueue As Integer) As Integer
    Private Declare Function SetCommTimeouts Lib "kernel32.dll" (ByVal hFile As IntPtr, ByRef lpCommTimeouts As commtimeouts) As Integer
    Private Declare Function GetCommTimeouts Lib "kernel32.dll" (ByVal hFile As IntPtr, ByRef lpCommTimeouts As commtimeouts) As Integer
    Private Declare Function ClearCommError Lib "kernel32.dll" (ByVal hFile As IntPtr, ByRef lpErrors As Integer, ByRef lpComStat As comstat) As Integer
    Private Declare Function PurgeComm Lib "kernel32.dll" (ByVal hFile As IntPtr, ByVal dwFlags As Integer) As Integer
    Private Declare Function EscapeCommFunction Lib "kernel32.dll" (ByVal hFile As IntPtr, ByVal ifunc As Integer) As Boolean
    Private Declare Function WaitCommEvent Lib "kernel32.dll" (ByVal hFile As IntPtr, ByRef Mask As EventMasks, ByRef lpOverlap As overlapped) As Integer
    Private Declare Function WriteFile Lib "kernel32.dll" (ByVal hFile As IntPtr, ByVal Buffer() As Byte, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByRef lpOverlapped As overlapped) As Integer
    Private Declare Function ReadFile Lib "kernel32.dll" (ByVal hFile As IntPtr, <Out()> ByVal Buffer() As Byte, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByRef lpOverlapped As overlapped) As Integer
    ''' <summary>
    ''' CreateFile gives INVALID_HANDLE_VALUE (-1) on failure, which callers check through ToInt32
    ''' before using the handle.
    ''' </summary>
    Private Declare Auto Function CreateFile Lib "kernel32.dll" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As IntPtr
    Private Declare Function CloseHandle Lib "kernel32.dll" (ByVal hObject As IntPtr) As Boolean
    Public Declare Function GetCommModemStatus Lib "kernel32.dll" (ByVal hFile As IntPtr, ByRef lpModemStatus As Integer) As Boolean
    Private Declare Function SetEvent Lib "kernel32.dll" (ByVal hEvent As IntPtr) As Boolean
    Private Declare Auto Function CreateEvent Lib "kernel32.dll" (ByVal lpEventAttributes As IntPtr, ByVal bManualReset As Integer, ByVal bInitialState As Integer, ByVal lpName As String) As IntPtr
    Private Declare Function WaitForSingleObject Lib "kernel32.dll" (ByVal hHandle As IntPtr, ByVal dwMilliseconds As Integer) As Integer
    Private Declare Function GetOverlappedResult Lib "kernel32.dll" (ByVal hFile As IntPtr, ByRef lpOverlapped As overlapped, ByRef lpNumberOfBytesTransferred As Integer, ByVal bWait As Integer) As Integer
    Private Declare Function SetCommMask Lib "kernel32.dll" (ByVal hFile As IntPtr, ByVal lpEvtMask As Integer) As Integer
    Private Declare Auto Function GetDefaultCommConfig Lib "kernel32.dll" (ByVal lpszName As String, ByRef lpCC As commconfig, ByRef lpdwSize As Integer) As Boolean
    Private Declare Function SetCommBreak Lib "kernel32.dll" (ByVal hFile As IntPtr) As Boolean
    Private Declare Function ClearCommBreak Lib "kernel32.dll" (ByVal hFile As IntPtr) As Boolean
    ''' <summary>
    ''' GetFileSize returns the low 32 bits of the size and writes the high part to lpFileSizeHigh;
    ''' XYModemSender keeps only the low part in lFileSize.
    ''' </summary>
    Private Declare Function GetFileSize Lib "kernel32.dll" (ByVal hFile As IntPtr, ByRef lpFileSizeHigh As Integer) As Integer
    Private Declare Sub Sleep Lib "kernel32.dll" (ByVal dwMilliseconds As Integer)
    ''' <summary>
    ''' lpDistanceToMoveHigh is a pointer in Win32; passing 0 here means none, so the move is a
    ''' signed 32-bit offset from the chosen origin.
    ''' </summary>
    Private Declare Function SetFilePointer Lib "kernel32.dll" (ByVal hFile As IntPtr, ByVal lDistanceToMove As Integer, ByVal lpDistanceToMoveHigh As Integer, ByVal dwMoveMethod As Integer) As Integer

    ''' <summary>
    ''' The values 0 to 4 are the DCB parity codes, so OpenPort copies nParity into the DCB without
    ''' mapping.
    ''' </summary>
    Public Enum enumParity
        pNone
        pOdd
        pEven
        pMark
        pSpace
    End Enum

    ''' <summary>
    ''' DoXfer routes the five XModem and YModem values to XYModemSender or XYModemReceiver, pZModem
    ''' to the ZModem routines, and any other value to the Kermit routines.
    ''' </summary>
    Public Enum enumProtocol
        pXModemChecksum
        pXModemCRC
        pXModem1K
        pYModem
        pYModemG
        pZModem
        pKermit
    End Enum

    ''' <summary>
    ''' 0, 1 and 2 are the DCB codes for 1, 1.5 and 2 stop bits, copied as they are by OpenPort.
    ''' </summary>
    Public Enum enumStopBit
        sb1Bit
        sb1x5Bits
        sb2Bits
    End Enum

    Public Enum enumAction
        aUpload
        aDownload
    End Enum

    ''' <summary>
    ''' Subkey under HKEY_CLASSES_ROOT that CreateKey, GetRegKey and SaveRegKey use for the trial
    ''' record; its "Data" value is the string ValidDemo parses.
    ''' </summary>
    Private Const RegName As String = "System Data\\USB NC"
    Dim key As RegistryKey
    Const FILE_FLAG_OVERLAPPED As Integer = &H40000000
    ''' <summary>
    ''' FILE_BEGIN makes SetFilePointer count from the start of the file, as ZModemSender needs when
    ''' it seeks to the offset a receiver asked for.
    ''' </summary>
    Const FILE_BEGIN As Integer = 0
    Const FILE_CURRENT As Integer = 1
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' These defaults are what OpenPort applies when the properties are left alone: 9600 baud, 8
    ''' data bits, no parity and one stop bit on COM1.
    ''' </summary>
    Private lBaudRate As Integer = 9600
    Private bConnected As Boolean
    Private nDataBit As enumDataBit = enumDataBit.db8Bits
    Private nFlowControl As enumFlowControl = enumFlowControl.fcNone
    Private lInputQ As Integer
    Private lOutputQ As Integer
    Private nParity As enumParity = enumParity.pNone
    Private sPort As String = "COM1"
    Private nStopBit As enumStopBit = enumStopBit.sb1Bit
    Private bPortOpen As Boolean
    Private nAvailDataCount As Integer
    ''' <summary>
    ''' &amp;H13 and &amp;H11 are the ASCII DC3 and DC1 characters, the usual XOFF and XON; OpenPort
    ''' writes them into the DCB.
    ''' </summary>
    Private nXoffChar As Byte = &H13
    Private nXonChar As Byte = &H11
    Private lXonLim As Integer
    Private lXoffLim As Integer
    Private nDTRControl As Short
    Private bDiscardNull As Boolean
    Private nXferMode As enumAction
    Private nXferProtocol As enumProtocol
    Private sXferWorkDir As String
    Private bXferStart As Boolean
    Private bXferStop As Boolean
    Private bNoAction As Boolean
    ''' <summary>
    ''' bAction is True from XferStart until a routine finishes, is cancelled or fails; XferStart
    ''' refuses a second transfer while it is set, and Dispose uses it to cancel a running one.
    ''' </summary>
    Private bAction As Boolean
    Private bValidDir As Boolean
    Private NextCodePos As Integer

    Private bShowProgress As Boolean

    ''' <summary>
    ''' ZModemSender offsets: lRxPos is where the receiver last asked data to start, lTxPos is the
    ''' next byte to send, and lBeginPos is the first requested offset, subtracted for progress
    ''' after a ZRPOS.
    ''' </summary>
    Private lRxPos, lTxPos, lBeginPos As Integer
    Private bResend As Boolean

    ''' <summary>
    ''' In the XModem routines lBlockNum counts data blocks from 1, and only its low byte goes on
    ''' the wire, so block 256 is sent as 0 with complement 255.
    ''' </summary>
    Private lTotalBlocks, lBlockNum As Integer
    ''' <summary>
    ''' Start byte a receiver sends and a sender waits for: NAK for checksum XModem, "C" for the CRC
    ''' modes and YModem, "G" for YModem-G.
    ''' </summary>
    Private XModemFlag As Byte
    ''' <summary>
    ''' 1 for an arithmetic checksum, 2 for a CRC-16. A frame is nBlockSize + 4 + (nCheckSize - 1)
    ''' bytes, header and check included: 128 + 4 + 0 = 132 with a checksum, 1024 + 4 + 1 = 1029 for
    ''' a 1K CRC block.
    ''' </summary>
    Private nCheckSize As Integer
    ''' <summary>
    ''' XYModemReceiver keeps the last good block in Buffer and writes it only when the next frame
    ''' header or EOT arrives, so the final block can be cut to its real length before it reaches
    ''' the file.
    ''' </summary>
    Private bSaveData As Boolean
    ''' <summary>
    ''' Number and size of the held block; the sequence test compares an arriving block number with
    ''' lPrevBlockNum.
    ''' </summary>
    Private lPrevBlockNum, nPrevBlockSize As Integer
    ''' <summary>
    ''' Frame start bytes the receiver accepts: SOH for 128-byte blocks and STX for 1024-byte ones;
    ''' checksum and CRC XModem set both to SOH.
    ''' </summary>
    Private nHeader1 As Byte
    Private nHeader2 As Byte
    Private nComeInCount As Integer
    Private bGotOneEOT As Boolean
    Private lCount, lSubCount As Integer
    ''' <summary>
    ''' Worker thread that runs DoXfer; SendEndInfo aborts it, and the routines clear it when they
    ''' finish.
    ''' </summary>
    Private XferThread As Threading.Thread
    ''' <summary>
    ''' Both constructors set this False, so OpenPort runs ValidDemo before each open.
    ''' </summary>
    Private bFullVersion As Boolean
    ''' <summary>
    ''' Set by TimerOut's Elapsed handler and cleared by the protocol loops when they restart the
    ''' timer.
    ''' </summary>
    Private bTimeIsOut As Boolean

    <ComponentModel.DefaultValue("0")> _
    <ComponentModel.Category("MegaPipe")> _
    Public ReadOnly Property AvailDataCount() As Integer
        Get
            ' The count is fetched from clsCommCalls on every read, so the value is current; it is
            ' also kept in nAvailDataCount.
            nAvailDataCount = clsCommCalls.GetAvailDataCount()
            Return nAvailDataCount
        End Get
    End Property
    <ComponentModel.DefaultValue("9600")> _
    <ComponentModel.Category("MegaPipe")> _
    Public Property BaudRate() As Integer
        Get
            Return lBaudRate
        End Get
        Set(ByVal Value As Integer)
            lBaudRate = Value
        End Set
    End Property
    <ComponentModel.Category("MegaPipe")> _
    Public ReadOnly Property Connected() As Boolean
        Get
            Return bConnected
        End Get
    End Property
    <ComponentModel.Category("MegaPipe")> _
    <ComponentModel.DefaultValue(GetType(enumDataBit), "db8Bits")> _
    Public Property DataBits() As enumDataBit
        Get
            Return nDataBit
        End Get
        Set(ByVal Value As enumDataBit)
            nDataBit = Value
        End Set
    End Property
    <ComponentModel.Category("MegaPipe")> _
    <ComponentModel.DefaultValue(GetType(enumFlowControl), "fcNone")> _
    Public Property FlowControl() As enumFlowControl
        Get
            Return nFlowControl
        End Get
        Set(ByVal Value As enumFlowControl)
            nFlowControl = Value
        End Set
    End Property
    ''' <summary>
    ''' Chains to the parameterless constructor, which creates TimerOut, then repeats the same
    ''' resets and adds itself to the container so the container's disposal reaches this component.
    ''' </summary>
    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        MyClass.New()
        bAction = False
        bConnected = False
        nDTRControl = 0
        bDiscardNull = False
        lInputQ = 16384
        lOutputQ = 16384
        bPortOpen = False
        nAvailDataCount = 0
        bShowProgress = False
        'Required for Windows.Forms Class Composition Designer support
        Container.Add(Me)
    End Sub

    ''' <summary>
    ''' Sets both 16384-byte queue sizes and the closed state; InitializeComponent then creates
    ''' TimerOut with its 5000 ms interval, which every transfer routine relies on.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        bFullVersion = False
        bAction = False
        bConnected = False
        nDTRControl = 0
        bDiscardNull = False
        lInputQ = 16384
        lOutputQ = 16384
        bPortOpen = False
        nAvailDataCount = 0
        bShowProgress = False

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub
    <ComponentModel.Category("MegaPipe")> _
    <ComponentModel.DefaultValue("16384")> _
    Public Property InputQ() As Integer
        Get
            Return lInputQ
        End Get
        Set(ByVal Value As Integer)
            lInputQ = Value
        End Set
    End Property
    <ComponentModel.DefaultValue("False")> _
    <ComponentModel.Category("MegaPipe")> _
    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return bConnected
        End Get
    End Property

    <ComponentModel.Category("MegaPipe")> _
    Public ReadOnly Property InputData() As Byte()
        Get
            Dim sRet() As Byte
            nAvailDataCount = clsCommCalls.GetAvailDataCount()
            ' ReDim takes an upper bound, so this array has nAvailDataCount + 1 zero bytes. That
            ' is what comes back when the port is not connected, a single zero byte when nothing
            ' waits. When connected, the array from ReadDataVar replaces it.
            ReDim sRet(nAvailDataCount)
            If bConnected = True Then
                sRet = clsCommCalls.ReadDataVar(nAvailDataCount)
            End If
            Return sRet
        End Get
    End Property
    <ComponentModel.Category("MegaPipe")> _
    Public WriteOnly Property OutputData() As Byte()
        Set(ByVal Value As Byte())
            ' Ignored when the port is not connected. The bytes are copied into TxBuf from index 0
            ' and sent from there, so Value has to fit in TxBuf.
            If bConnected Then
                Array.Copy(Value, TxBuf, Value.Length)
                clsCommCalls.TxData(0, Value.Length)
            End If
        End Set
    End Property

    <ComponentModel.Category("MegaPipe")> _
    Public WriteOnly Property OutputStringData() As String
        Set(ByVal Value As String)
            If bConnected Then
                Dim n As Short
                Dim m As Short = Value.Length
                For n = 0 To m - 1
                    ' Each character becomes one byte through Convert.ToByte, which throws
                    ' OverflowException above U+00FF, so only 8-bit text can be sent; n and m are
                    ' Short, which limits a string to 32767 characters.
                    TxBuf(n) = Convert.ToByte(Value(n))
                Next
                clsCommCalls.TxData(0, m)
            End If
        End Set
    End Property
    <ComponentModel.Category("MegaPipe")> _
    <ComponentModel.DefaultValue("16384")> _
    Public Property OutputQ() As Integer
        Get
            Return lOutputQ
        End Get
        Set(ByVal Value As Integer)
            lOutputQ = Value
        End Set
    End Property
    <ComponentModel.Category("MegaPipe")> _
    <ComponentModel.DefaultValue(GetType(enumParity), "pNone")> _
    Public Property Parity() As enumParity
        Get
            Return nParity
        End Get
        Set(ByVal Value As enumParity)
            nParity = Value
        End Set
    End Property
    <ComponentModel.Category("MegaPipe")> _
    <ComponentModel.DefaultValue("COM1")> _
    Public Property Port() As String
        Get
            Return sPort
        End Get
        Set(ByVal Value As String)
            sPort = Value

        End Set
    End Property
    <ComponentModel.Category("MegaPipe")> _
    <ComponentModel.DefaultValue(GetType(enumStopBit), "sb1Bit")> _
    Public Property StopBit() As enumStopBit
        Get
            Return nStopBit
        End Get
        Set(ByVal Value As enumStopBit)
            nStopBit = Value
        End Set
    End Property
    <ComponentModel.Category("MegaPipe")> _
    Public WriteOnly Property PortOpen() As Boolean
        Set(ByVal Value As Boolean)
            bPortOpen = Value

            ' True opens the port unless it is already connected, which raises HasError instead;
            ' False always calls ClosePort, and nothing can be read back.
            If bPortOpen Then
                If bConnected = True Then
                    RaiseEvent HasError(sPort + " was already open.")
                Else
                    OpenPort()
                End If
            Else
                ClosePort()
            End If
        End Set
    End Property
    <ComponentModel.DefaultValue(GetType(enumAction), "aUpload")> _
    <ComponentModel.Category("MegaPipe")> _
    Public Property XferMode() As enumAction
        Get
            Return nXferMode
        End Get
        Set(ByVal Value As enumAction)
            nXferMode = Value
        End Set
    End Property

    <ComponentModel.Category("MegaPipe")> _
    <ComponentModel.DefaultValue(GetType(enumProtocol), "pXModemChecksum")> _
    Public Property XferProtocol() As enumProtocol
        Get
            Return nXferProtocol
        End Get
        Set(ByVal Value As enumProtocol)
            nXferProtocol = Value
        End Set
    End Property
    <ComponentModel.Category("MegaPipe")> _
    Public WriteOnly Property XferStart() As Boolean
        Set(ByVal Value As Boolean)
            bXferStart = Value
            If bXferStart = False Then Exit Property
            If bAction = True Then
                RaiseEvent HasError("You can't do file-transfer now since another file-transfer is underway.")
            Else
                bAction = Value
                ' CheckFiles runs before the port test, so both errors can be reported for one
                ' call.
                If Not CheckFiles() Then
                    bAction = False
                End If
                If bConnected = False Then
                    RaiseEvent HasError(sPort + " is not open yet.")
                    bAction = False
                End If
                If bAction Then
                    StatusMsg = ""
                    ' bAbort is reset before the thread starts because every routine polls it and
                    ' SendEndInfo leaves it True after an earlier stop or failure.
                    bAbort = False
                    GC.Collect()
                    XferThread = New Threading.Thread(AddressOf DoXfer)
                    XferThread.Start()
                End If

            End If
        End Set
    End Property
    <ComponentModel.Category("MegaPipe")> _
    Public WriteOnly Property XferStop() As Boolean
        Set(ByVal Value As Boolean)

            bXferStop = Value
            ' True makes the polling loops quit, and SendEndInfo, run here on the caller's thread,
            ' sends the cancel sequence and aborts the worker. False only clears bAbort.
            bAbort = Value
            If bAbort Then
                SendEndInfo()
                CloseHandle(lFileHandle)
            End If

        End Set
    End Property
    <ComponentModel.Category("MegaPipe")> _
    Public ReadOnly Property XferCurrFileSize() As Integer
        Get
            ' For senders this is the size of the file being sent, for YModem receivers it comes
            ' from block 0, and for XModem receivers it stays 0.
            Return lXferCurrFileSize
        End Get
    End Property
    <ComponentModel.Category("MegaPipe")> _
    Public ReadOnly Property XferCurrBytes() As Integer
        Get
            ' Bytes sent or written so far for the current file; a ZModem sender recomputes it
            ' from the requested offset after a ZRPOS.
            Return lXferCurrBytes
        End Get
    End Property
    <ComponentModel.Category("MegaPipe")> _
    Public ReadOnly Property XferCurrFileName() As String
        Get
            Return sXferCurrFileName
        End Get
    End Property
    <ComponentModel.Category("MegaPipe")> _
    Public Property XferWorkDir() As String
        Get
            Return sWorkDir
        End Get
        Set(ByVal Value As String)
            On Error GoTo L0
            sWorkDir = Value
            bValidDir = True
            If sWorkDir.EndsWith("\") Then
                sWorkDir = sWorkDir.Substring(0, sWorkDir.Length - 1)
            End If
            ' One trailing backslash was removed above. ChDir both tests the folder and makes it
            ' the process's current directory. Any error jumps to L0 and marks the folder invalid,
            ' which CheckFiles reports when a transfer starts; the value itself stays stored.
            ChDir(sWorkDir)
            Exit Property
L0:
            bValidDir = False
            Exit Property
        End Set
    End Property
    ''' <summary>
    ''' Only the count is reset; XferAddFile overwrites the old names from index 0.
    ''' </summary>
    Public Sub XferClearAllFiles()
        nTotalFiles = 0
    End Sub
    ''' <summary>
    ''' The three XModem variants take a single file, so with one of them selected a second call
    ''' raises HasError and adds nothing; the test uses the protocol selected at call time.
    ''' </summary>
    Public Sub XferAddFile(ByVal FileName As String)
        If (nXferProtocol = enumProtocol.pXModemChecksum Or nXferProtocol = enumProtocol.pXModemCRC Or nXferProtocol = enumProtocol.pXModem1K) And nTotalFiles >= 1 Then
            RaiseEvent HasError("XModem can not only transfer one file at one time")
            Exit Sub
        Else
            aSrcFileName(nTotalFiles) = FileName
            nTotalFiles = nTotalFiles + 1
        End If
    End Sub
    ''' <summary>
    ''' The target name for XModem receivers; the YModem, ZModem and Kermit receivers replace
    ''' sDstFileName with the name the sender transmits.
    ''' </summary>
    Public Sub XferSetDstFile(ByVal FileName As String)
        sDstFileName = FileName
    End Sub

    ''' <summary>
    ''' Runs on the transfer thread. It sets block and check sizes for the protocol and waits for
    ''' the receiver's start byte. Then, for each file, it sends YModem's block 0 when needed, the
    ''' data blocks with ACK or NAK handling, and EOT. A YModem batch ends with an empty block 0.
    ''' Any error, including a runtime exception caught by On Error, goes to L0.
    ''' </summary>
    Private Sub XYModemSender()
        'abort when error

        Dim i As Integer
        Dim sFileName As String
        Dim sTmp As String
        Dim sSize As String
        Dim nTotalBytes As Integer
        Dim nCount As Integer
        Dim nReadCount As Integer
        Dim nFileSizeHi As Integer
        On Error GoTo L0

        If bAbort = True Then GoTo L0

        ' The XModem variants force nTotalFiles to 1, so only the first added file is sent.
        If nXferProtocol = enumProtocol.pXModemChecksum Then
            nBlockSize = 128
            XModemFlag = NAK
            nCheckSize = 1
            nTotalFiles = 1
        ElseIf nXferProtocol = enumProtocol.pXModemCRC Then
            nBlockSize = 128
            nCheckSize = 2
            XModemFlag = Asc("C")
            nTotalFiles = 1
        ElseIf nXferProtocol = enumProtocol.pXModem1K Then
            nBlockSize = 1024
            nCheckSize = 2
            XModemFlag = Asc("C")
            nTotalFiles = 1
        ElseIf nXferProtocol = enumProtocol.pYModem Then
            nBlockSize = 128
            nCheckSize = 2
            XModemFlag = Asc("C")
        ElseIf nXferProtocol = enumProtocol.pYModemG Then
            nBlockSize = 128
            nCheckSize = 2
            XModemFlag = Asc("G")
        End If

        RaiseEvent DoInit()
        StatusMsg = "Doing initialization ..."
        nTryTimes = 0
        TimerOut.Enabled = True
        ' Only the last byte read is judged, because a waiting receiver may have sent its start
        ' byte several times. The XModemFlag test comes first, so for CRC, 1K and YModem a "C" is
        ' taken there; the later "C" cases matter only for YModem-G and checksum XModem.
        Do
            If bAbort Then SendEndInfo() : Exit Sub
            nCount = clsCommCalls.GetAvailDataCount()
            If nCount >= 1 Then
                clsCommCalls.ReadData(nCount)
                If RxBuf(nCount - 1) = XModemFlag Then
                    TimerOut.Enabled = False
                    FileIndex = 0
                    Exit Do
                ElseIf RxBuf(nCount - 1) = CAN Then
                    GoTo L0
                ElseIf RxBuf(nCount - 1) = Asc("C") And nXferProtocol = enumProtocol.pYModemG Then
                    TimerOut.Enabled = False
                    FileIndex = 0
                    nXferProtocol = enumProtocol.pYModem
                    Exit Do
                ElseIf RxBuf(nCount - 1) = Asc("C") And nXferProtocol = enumProtocol.pXModemChecksum Then
                    TimerOut.Enabled = False
                    FileIndex = 0
                    nXferProtocol = enumProtocol.pXModem1K
                    nBlockSize = 1024
                    nCheckSize = 2
                    Exit Do
                End If
            End If
            ' nTryTimes is counted by TimerOut_Elapsed, so the wait gives up after AllowedTrys
            ' five-second windows with no start byte.
            If bTimeIsOut Then
                If nTryTimes = AllowedTrys Then GoTo L0
                bTimeIsOut = False
                TimerOut.Enabled = True
                Sleep(10)
            Else
                Sleep(10)
            End If
        Loop

        Do
            If bAbort Then SendEndInfo() : Exit Sub
            ' Per-file state is reset here; lBlockNum starts at 1 because block 0 is YModem's file
            ' header.
            lBlockNum = 1
            bResend = False
            bAbort = False
            nTotalBytes = 0

            sFileName = sWorkDir & "\" & aSrcFileName(FileIndex)
            ' Share mode 0 keeps other openers out while sending.
            lFileHandle = CreateFile(sFileName, GENERIC_READ, 0, 0, OPEN_EXISTING, FILE_ATTRIBUTE_NORMAL, 0)
            ' An unopenable file is reported and skipped; when it was the last one, the loop ends
            ' and the transfer still finishes with FinishTransfer.
            If lFileHandle.ToInt32 = INVALID_HANDLE_VALUE Then
                RaiseEvent HasError("Can not open file " + aSrcFileName(FileIndex))
                FileIndex = FileIndex + 1
                If FileIndex >= nTotalFiles Then Exit Do
                CloseHandle(lFileHandle)
                Continue Do
            End If
            lFileSize = GetFileSize(lFileHandle, nFileSizeHi)
            '******************* write FILE info ****************
            lXferCurrFileSize = lFileSize
            sXferCurrFileName = aSrcFileName(FileIndex)
            lXferCurrBytes = 0
            RaiseEvent StartFile(aSrcFileName(FileIndex))
            ' Rounds up: a 1000-byte file in 128-byte blocks is 7 full blocks plus 104 bytes, so 8
            ' blocks. For 1K blocks the count is taken with 1024, even if the last block later
            ' shrinks to 128.
            lTotalBlocks = lFileSize \ nBlockSize
            If lFileSize Mod nBlockSize <> 0 Then
                lTotalBlocks = lTotalBlocks + 1
            End If
            ' The header byte tells the receiver the block size: SOH for 128 bytes, STX for 1024.
            If nBlockSize = 128 Then
                TxBuf(0) = SOH
            Else
                TxBuf(0) = STX
            End If
            ' YModem block 0 has number 0 and complement &HFF, then the file name, a NUL and the
            ' size in decimal digits, padded with NUL. Only nBlockSize data bytes are checksummed and
            ' sent, so the name, NUL and digits must fit in 128 bytes. The receiver's ACK and "C"
            ' (or "G") ask for block 1.
            If nXferProtocol = enumProtocol.pYModem Or nXferProtocol = enumProtocol.pYModemG Then
                TxBuf(1) = 0
                TxBuf(2) = &HFF
                sTmp = aSrcFileName(FileIndex)
                For i = 1 To Len(sTmp)
                    TxBuf(3 + i - 1) = Asc(Mid$(sTmp, i, 1))
                Next
                TxBuf(3 + Len(sTmp)) = 0
                sSize = "" & lFileSize
                For i = 1 To Len(sSize)
                    TxBuf(3 + Len(sTmp) + i) = Asc(Mid$(sSize, i, 1))
                Next
                ' The clear starts right after the size digits, which makes that byte the
                ' terminating NUL. It runs up to index 1026, the last data byte of a 1024-byte
                ' block, so everything after the text is NUL for either block size.
                Array.Clear(TxBuf, 3 + Len(sTmp) + 1 + Len(sSize), 1024 - Len(sTmp) - Len(sSize) - 1)

                ' Block 0 always carries a CRC-16, high byte first, and goes out as nBlockSize + 5
                ' bytes, 133 for 128-byte blocks.
                clsCommCalls.CRC16(3, nBlockSize, False)
                TxBuf(3 + nBlockSize) = clsCommCalls.CRC16Hi
                TxBuf(4 + nBlockSize) = clsCommCalls.CRC16Lo
                clsCommCalls.TxData(0, nBlockSize + 4 + (nCheckSize - 1))
                ' With 0, nothing already read counts, so only bytes arriving after block 0 can
                ' satisfy the wait.
                If Not WaitForYModemStart(0) Then GoTo L0
            ElseIf nXferProtocol = enumProtocol.pYModemG Then
                clsCommCalls.ClearInput()

            End If
L3:
            Do
                If bAbort Then SendEndInfo() : Exit Sub
                If lBlockNum > lTotalBlocks And Not (bAbort) Then CloseHandle(lFileHandle) : Exit Do
                ' On a resend TxBuf still holds the frame built for the previous attempt, so the
                ' same bytes go out again without rereading the file.
                If bResend = False Then
                    nDataErrors = 0
                    ' Block 300 goes out as 44 with complement 211.
                    TxBuf(1) = lBlockNum Mod &H100
                    TxBuf(2) = (255 - TxBuf(1))
                    ' lCurrOffset is set to the bytes already sent before the read, and
                    ' nTotalBytes adds the bytes actually read, so a short last block counts its
                    ' real length and not the padded one.
                    lCurrOffset = lXferCurrBytes
                    nReadCount = clsCommCalls.GoodReadFile(3, nBlockSize, False)
                    nTotalBytes = nTotalBytes + nReadCount
                    'make xferFile compatible with hyperTerm, when last block is little than requested 1k size, change to 128bytes
                    If nBlockSize = 1024 And nReadCount <= 128 Then
                        nBlockSize = 128
                        TxBuf(0) = SOH
                    End If
                    ' The short last block is padded with &H1A to a full block.
                    If nReadCount < nBlockSize Then XYModem.XYPadWithCtrlZ(3 + nReadCount, nBlockSize - nReadCount)
                    ' Only checksum XModem uses the one-byte sum; every other mode puts the CRC-16
                    ' after the data, high byte first.
                    If nXferProtocol = enumProtocol.pXModemChecksum Then
                        TxBuf(3 + nBlockSize) = XYModem.GetCheckSum(3, nBlockSize, False)
                    Else
                        clsCommCalls.CRC16(3, nBlockSize, False)
                        TxBuf(3 + nBlockSize) = clsCommCalls.CRC16Hi
                        TxBuf(4 + nBlockSize) = clsCommCalls.CRC16Lo
                    End If
                End If
                ' Stale input, such as repeated start bytes, is dropped just before sending so the
                ' reply read next belongs to this block.
                clsCommCalls.ClearInput()
                clsCommCalls.TxData(0, nBlockSize + 4 + (nCheckSize - 1))
                lXferCurrBytes = nTotalBytes
                RaiseEvent OneBlockDone()
                If bAbort = True Then
                    SendEndInfo()
                    Exit Sub
                End If
                If bAbort = True Then
                    SendEndInfo()
                    Exit Sub
                End If

                ' Only the first byte read, RxBuf(0), decides the reply.
                If nXferProtocol <> enumProtocol.pYModemG Then 'YModemG sends a stream, it does not wait for ACK
                    nTryTimes = 0
                    TimerOut.Enabled = True
                    Do
                        If bAbort Then SendEndInfo() : Exit Sub
                        nCount = clsCommCalls.GetAvailDataCount()
                        If nCount >= 1 Then
                            clsCommCalls.ReadData(nCount)
                            If RxBuf(0) = ACK Then
                                bResend = False
                                lBlockNum = lBlockNum + 1
                                nTryTimes = 0
                                nDataErrors = 0
                                TimerOut.Enabled = False
                                GoTo L3
                            ElseIf RxBuf(0) = NAK Or RxBuf(0) = XModemFlag Then
                                bResend = True
                                If DataError() = False Then
                                    GoTo L0
                                End If
                                nTryTimes = 0
                                TimerOut.Enabled = False
                                GoTo L3
                            ElseIf RxBuf(0) = CAN Then
                                clsCommCalls.ReadData(5)
                                If RxBuf(0) = CAN And RxBuf(1) = CAN _
                                    And RxBuf(2) = CAN And RxBuf(3) = CAN _
                                    And RxBuf(4) = CAN Then
                                    RaiseEvent AbortTransfer()
                                    TimerOut.Enabled = False
                                    bAction = False
                                    Exit Sub
                                End If
                            End If
                        End If
                        If bTimeIsOut Then
                            If nTryTimes = AllowedTrys Then GoTo L0
                            bTimeIsOut = False
                            TimerOut.Enabled = True
                        End If
                    Loop
                End If 'yModemG
                ' With no ACK to wait for, YModem-G moves to the next block right after sending.
                lBlockNum = lBlockNum + 1 'For yModemG mode, We just sending one block and do not wait ack packet, sending data as a stream
                bResend = False
            Loop
L4:
L5:
            ' EOT is resent until the receiver answers ACK; any other first byte, such as a NAK,
            ' jumps back to L5 and sends EOT again.
            Do
                If bAbort Then SendEndInfo() : Exit Sub
                TxBuf(0) = EOT
                clsCommCalls.ClearInput()
                clsCommCalls.TxData(0, 1)
                Sleep(10)
                bTimeIsOut = False
                TimerOut.Enabled = True
                Do
                    If bAbort Then SendEndInfo() : Exit Sub

                    nCount = clsCommCalls.GetAvailDataCount()
                    If nCount >= 1 Then
                        clsCommCalls.ReadData(nCount)
                        If RxBuf(0) = ACK Then
                            TimerOut.Enabled = False
                            ' A YModem receiver follows the ACK with "C" (or "G") for the next block 0.
                            If (nXferProtocol = enumProtocol.pYModem Or nXferProtocol = enumProtocol.pYModemG) AndAlso Not WaitForYModemStart(nCount) Then GoTo L0
                            GoTo L6
                        Else
                            TimerOut.Enabled = False
                            GoTo L5
                        End If
                    End If
                Loop Until bTimeIsOut
                If nTryTimes = AllowedTrys Then GoTo L0
                bTimeIsOut = False
                TimerOut.Enabled = True
                Sleep(10)
            Loop
' The file is done; the outer loop then opens the next listed file, or leaves when all are sent.
L6:
            If bAbort Then SendEndInfo() : Exit Sub
            RaiseEvent FinishFile(aSrcFileName(FileIndex))
            CloseHandle(lFileHandle)
            If bAbort Then SendEndInfo() : Exit Sub
            FileIndex = FileIndex + 1
            If FileIndex >= nTotalFiles Then Exit Do
        Loop

        ' The empty block 0 is what XYModemReceiver reads as the end of a batch.
        If (nXferProtocol = enumProtocol.pYModem Or nXferProtocol = enumProtocol.pYModemG) Then XYModem.SendEmptyPacket()

        ' Normal end: the timer stops and bAction clears so a new transfer may start.
        RaiseEvent FinishTransfer()
        TimerOut.Enabled = False
        bAction = False
        XferThread = Nothing
        Exit Sub
' Reached on failures and, through On Error, on runtime errors; SendEndInfo then cancels the link
' and ends this thread.
L0:
        bAction = False
        SendEndInfo()
    End Sub

    ''' <summary>
    ''' Waits until the last byte read is "C" or "G", a YModem receiver's call for the next block;
    ''' the last of the nRead bytes already in RxBuf counts. Six timeouts give False.
    ''' </summary>
    Private Function WaitForYModemStart(ByVal nRead As Integer) As Boolean
        nTryTimes = 0
        bTimeIsOut = False
        TimerOut.Enabled = True
        Do
            ' Bytes the caller already read are checked before anything new is read, so a "C" that
            ' came in together with the ACK is not missed.
            If nRead >= 1 AndAlso (RxBuf(nRead - 1) = Asc("C") Or RxBuf(nRead - 1) = Asc("G")) Then
                TimerOut.Enabled = False
                Return True
            End If
            If bTimeIsOut Then
                If nTryTimes = AllowedTrys Then Return False
                bTimeIsOut = False
                TimerOut.Enabled = True
            End If
            Sleep(10)
            ' Input is polled every 10 ms, and each read replaces what RxBuf held.
            nRead = clsCommCalls.GetAvailDataCount()
            If nRead >= 1 Then clsCommCalls.ReadData(nRead)
        Loop
    End Function

    ''' <summary>
    ''' Runs on the transfer thread. It sends the start byte until any byte comes back. For XModem
    ''' it opens the target file at once; for YModem it opens it when block 0 arrives. It then reads
    ''' frame after frame, checking, acknowledging, holding and writing each block. It finishes on
    ''' EOT for XModem or on an empty block 0 for YModem.
    ''' </summary>
    Private Sub XYModemReceiver()

        Dim i, j As Integer
        Dim sFileName As String
        Dim nLen As Integer
        Dim bCheckOK As Boolean
        Dim bBatchEnd As Boolean
        On Error GoTo L0
        If bAbort = True Then GoTo L0

        ' The block size set here is only a starting value: each frame's header byte sets it
        ' again.
        If nXferProtocol = enumProtocol.pXModemChecksum Then
            nBlockSize = 128
            nCheckSize = 1
            XModemFlag = NAK
            nHeader1 = SOH
            nHeader2 = SOH
            lXferCurrFileSize = 0
        ElseIf nXferProtocol = enumProtocol.pXModemCRC Then
            nBlockSize = 128
            nCheckSize = 2
            XModemFlag = Asc("C")
            nHeader1 = SOH
            nHeader2 = SOH
            lXferCurrFileSize = 0
        ElseIf nXferProtocol = enumProtocol.pXModem1K Then
            nBlockSize = 1024
            nCheckSize = 2
            XModemFlag = Asc("C")
            nHeader1 = SOH
            nHeader2 = STX
            lXferCurrFileSize = 0
        ElseIf nXferProtocol = enumProtocol.pYModem Then
            nBlockSize = 1024
            nCheckSize = 2
            XModemFlag = Asc("C")
            nHeader1 = SOH
            nHeader2 = STX
        ElseIf nXferProtocol = enumProtocol.pYModemG Then
            nBlockSize = 1024
            nCheckSize = 2
            XModemFlag = Asc("G")
            nHeader1 = SOH
            nHeader2 = STX
        End If

        StatusMsg = "Waiting ..."
        RaiseEvent DoInit()
        nTryTimes = 0
' Each pass clears the input and sends the start byte once; a timeout jumps back here to send it
' again until AllowedTrys windows pass with no reply.
L3:
        Do
            If bAbort Then SendEndInfo() : Exit Sub
            clsCommCalls.ClearInput()
            TxBuf(0) = XModemFlag
            clsCommCalls.TxData(0, 1)
            Sleep(10)
            bTimeIsOut = False
            TimerOut.Enabled = True
            Do
                If bAbort Then SendEndInfo() : Exit Sub
                nComeInCount = clsCommCalls.GetAvailDataCount()
                If nComeInCount >= 1 Then
                    TimerOut.Enabled = False
                    Exit Do
                ElseIf bTimeIsOut Then
                    If nTryTimes = AllowedTrys Then ' cancel transfer
                        GoTo L0
                    End If
                    bTimeIsOut = False
                    TimerOut.Enabled = True
                    Sleep(10)
                    GoTo L3
                Else
                    Sleep(10)
                End If
            Loop
            Exit Do
        Loop

        If bAbort Then SendEndInfo() : Exit Sub
        ' XModem carries no file name, so the target is sDstFileName, which CheckFiles requires
        ' for XModem downloads.
        If nXferProtocol <> enumProtocol.pYModem And nXferProtocol <> enumProtocol.pYModemG Then 'for yModem, we should get the file name which sent by the sender
            sFileName = sWorkDir & "\" & sDstFileName
            ' CREATE_ALWAYS truncates an existing file of that name.
            lFileHandle = CreateFile(sFileName, GENERIC_WRITE, 0, 0, CREATE_ALWAYS, FILE_ATTRIBUTE_NORMAL, 0)
            If lFileHandle.ToInt32 = INVALID_HANDLE_VALUE Then
                RaiseEvent HasError("Can not create file " + sDstFileName)
                CloseHandle(lFileHandle)
                GoTo L0
            End If
            sXferCurrFileName = sDstFileName
            lXferCurrBytes = 0
            lXferCurrFileSize = 0
            RaiseEvent StartFile(sDstFileName)
        End If
        ' lPrevBlockNum 0 makes block 1 the first block accepted as in sequence.
        lCount = 0
        bSaveData = False
        lPrevBlockNum = 0
        lBlockNum = 0
        Do
            If bAbort Then SendEndInfo() : Exit Sub

            ' Bytes are already waiting, either from the start-up wait or from the wait at L5. Only
            ' the first is read here; the frame loop below reads the rest of a frame.
            nComeInCount = 1
            clsCommCalls.ReadData(nComeInCount)
            ' As in the sender, a CAN counts only when five more CAN bytes follow; otherwise the
            ' bytes are dropped and the wait at L5 follows.
            If RxBuf(0) = CAN Then
                clsCommCalls.ReadData(5)
                If RxBuf(0) = CAN And RxBuf(1) = CAN _
                    And RxBuf(2) = CAN And RxBuf(3) = CAN _
                    And RxBuf(4) = CAN Then
                    RaiseEvent AbortTransfer()
                    CloseHandle(lFileHandle)
                    bAction = False
                    Exit Sub
                End If
            ElseIf RxBuf(0) = EOT Then
                nLen = XYModem.XYGetLengthWithoutPadding(nPrevBlockSize)
                ' YModem's block 0 gave the size, which decides where the last block ends.
                If nXferProtocol = enumProtocol.pYModem Or nXferProtocol = enumProtocol.pYModemG Then nLen = lXferCurrFileSize - lCount
                ' Only a block still held is written: a repeated last block was written already.
                If Not bSaveData Then nLen = 0
                ' Example: for a YModem file of 1000 bytes in 128-byte blocks, seven written
                ' blocks bring lCount to 896 when EOT arrives, so nLen is 104 and only those bytes
                ' of the held eighth block are written.
                lCurrOffset = lXferCurrBytes
                clsCommCalls.GoodWriteFile(3, nLen)
                lCount = lCount + nLen
                lBlockNum = lBlockNum + 1
                lXferCurrBytes = lCount
                CloseHandle(lFileHandle)
                RaiseEvent OneBlockDone()
                RaiseEvent FinishFile(sDstFileName)
                ' XModem ends with one ACK. YModem and YModem-G answer ACK plus "C" or "G" to ask
                ' for the next block 0, reset the per-file counters and wait at L5.
                If nXferProtocol <> enumProtocol.pYModem And nXferProtocol <> enumProtocol.pYModemG Then
                    TxBuf(0) = ACK
                    clsCommCalls.TxData(0, 1)
                    TimerOut.Enabled = False
                    RaiseEvent FinishTransfer()
                    bAction = False
                    XferThread = Nothing
                    Exit Sub
                ElseIf nXferProtocol = enumProtocol.pYModem Then
                    TxBuf(0) = ACK
                    TxBuf(1) = Asc("C")
                    clsCommCalls.TxData(0, 2)
                ElseIf nXferProtocol = enumProtocol.pYModemG Then
                    TxBuf(0) = ACK
                    TxBuf(1) = Asc("G")
                    clsCommCalls.TxData(0, 2)
                End If
                lCount = 0
                bSaveData = False
                lPrevBlockNum = 0
                lBlockNum = 0
                nTryTimes = 0
                TimerOut.Enabled = True
                GoTo L5
            ElseIf RxBuf(0) = nHeader1 Or RxBuf(0) = nHeader2 Then
                ' The header byte sets the size of this frame, so 128- and 1024-byte blocks may be
                ' mixed in one file.
                If RxBuf(0) = SOH Then
                    nBlockSize = 128
                Else
                    nBlockSize = 1024
                End If
                ' The held block is written before the frame loop overwrites Buffer; lPrevBlockNum
                ' takes the held block's number from Buffer(1) while it is still there.
                If bSaveData Then
                    lPrevBlockNum = Buffer(1)
                    lCount = lCount + nPrevBlockSize
                    lBlockNum = lBlockNum + 1
                    lXferCurrBytes = lCount
                    RaiseEvent OneBlockDone()
                    clsCommCalls.GoodWriteFile(3, nPrevBlockSize)
                    bSaveData = False
                End If

                ' j counts bytes copied into Buffer. The first pass copies the header byte already
                ' in RxBuf(0). Later reads ask only for the bytes this frame still lacks, so bytes
                ' of a following frame stay in the port.
                j = 0
                nTryTimes = 0
                TimerOut.Enabled = True
                Do

                    If bAbort Then SendEndInfo() : Exit Sub
                    For i = 0 To nComeInCount - 1
                        Buffer(j) = RxBuf(i)
                        j = j + 1
                    Next
                    If j = nBlockSize + 4 + nCheckSize - 1 Then
                        TimerOut.Enabled = False
                        Exit Do
                    End If
                    nComeInCount = clsCommCalls.GetAvailDataCount()
                    If nComeInCount >= 1 Then
                        ' Example: for a 1029-byte frame with 1000 bytes copied, at most 29 are
                        ' read, however many wait.
                        If nComeInCount > nBlockSize + 4 + nCheckSize - 1 - j Then
                            nComeInCount = nBlockSize + 4 + nCheckSize - 1 - j
                        End If
                        clsCommCalls.ReadData(nComeInCount)
                    ElseIf bTimeIsOut Then
                        If nTryTimes = AllowedTrys Then
                            GoTo L0
                        End If
                        bTimeIsOut = False
                        TimerOut.Enabled = True
                    End If
                Loop
                If bAbort Then SendEndInfo() : Exit Sub
                ' The check covers Buffer bytes 3 to 3 + nBlockSize - 1, the data only.
                If nXferProtocol = enumProtocol.pXModemChecksum Then
                    If Buffer(3 + nBlockSize) = XYModem.GetCheckSum(3, nBlockSize, True) Then
                        bCheckOK = True
                    Else
                        bCheckOK = False
                    End If
                Else
                    clsCommCalls.CRC16(3, nBlockSize, True)
                    If Buffer(3 + nBlockSize) = clsCommCalls.CRC16Hi And Buffer(4 + nBlockSize) = clsCommCalls.CRC16Lo Then
                        bCheckOK = True
                    Else
                        bCheckOK = False
                    End If
                End If
                If bCheckOK Then
                    ' Block 0 before any data is a YModem header. An empty file name ends the
                    ' batch.
                    If Buffer(1) = 0 And lCount = 0 Then
                        bSaveData = False
                        bBatchEnd = (Buffer(3) = 0)
                        If bBatchEnd Then
                            TxBuf(0) = ACK
                            clsCommCalls.TxData(0, 1)
                            TimerOut.Enabled = False
                            RaiseEvent FinishTransfer()
                            bAction = False
                            XferThread = Nothing
                            Exit Sub
                        End If
                        sDstFileName = ""
                        i = 0
                        ' The name ends at a NUL or a space. i then steps over that terminator,
                        ' and the size is read as decimal digits up to the next NUL or space, each
                        ' byte minus Asc("0"), so "1000" gives 1000.
                        While ((Not (Buffer(3 + i) = 0)) And Not (Buffer(3 + i) = 32))
                            sDstFileName = sDstFileName & Chr(Buffer(3 + i))
                            i = i + 1
                        End While
                        sXferCurrFileName = sDstFileName
                        i = i + 1
                        lXferCurrFileSize = 0
                        lXferCurrBytes = 0
                        While ((Not (Buffer(3 + i) = 0)) And Not (Buffer(3 + i) = 32))
                            lXferCurrFileSize = lXferCurrFileSize * 10 + (Buffer(3 + i) - Asc("0"))
                            i = i + 1
                        End While
                        sFileName = sWorkDir & "\" & sDstFileName
                        ' IsInsideWorkDir rejects a sent name that would resolve outside the work
                        ' directory, such as one with "..\" or a drive path.
                        If Not IsInsideWorkDir(sFileName) Then
                            RaiseEvent HasError("Can not create file " + sDstFileName + ".")
                            GoTo L0
                        End If
                        lFileHandle = CreateFile(sFileName, GENERIC_WRITE, 0, 0, CREATE_ALWAYS, FILE_ATTRIBUTE_NORMAL, 0)
                        If lFileHandle.ToInt32 = INVALID_HANDLE_VALUE Then
                            RaiseEvent HasError("Can not create file " + sDstFileName + ".")
                            GoTo L0
                        End If
                        RaiseEvent StartFile(sDstFileName)
                        ' YModem acknowledges block 0 and asks for data with "C"; YModem-G sends
                        ' only "G" and no ACK.
                        If nXferProtocol = enumProtocol.pYModem Then
                            TxBuf(0) = ACK
                            TxBuf(1) = Asc("C")
                            clsCommCalls.TxData(0, 2)
                        ElseIf nXferProtocol = enumProtocol.pYModemG Then
                            TxBuf(0) = Asc("G")
                            clsCommCalls.TxData(0, 1)
                        End If
                    ElseIf (lPrevBlockNum = Buffer(1) - 1 And lPrevBlockNum < 255) Or _
                           (Buffer(1) = 0 And lPrevBlockNum = 255) Then
                        bSaveData = True
                        nPrevBlockSize = nBlockSize
                        TxBuf(0) = ACK
                        If nXferProtocol <> enumProtocol.pYModemG Then
                            clsCommCalls.TxData(0, 1)
                        End If
                    Else
                        bSaveData = False
                        TxBuf(0) = ACK
                        If nXferProtocol <> enumProtocol.pYModemG Then
                            clsCommCalls.TxData(0, 1)
                        End If
                    End If
                Else
                    ' A failed check drops the frame and asks for it again with NAK, except in
                    ' YModem-G, which sends no reply per block.
                    bSaveData = False
                    TxBuf(0) = NAK
                    If nXferProtocol <> enumProtocol.pYModemG Then
                        clsCommCalls.TxData(0, 1)
                    End If
                End If
            Else
                bSaveData = False
                TxBuf(0) = NAK
                If nXferProtocol <> enumProtocol.pYModemG Then
                    clsCommCalls.TxData(0, 1)
                End If
            End If
            nTryTimes = 0
            TimerOut.Enabled = True
L5:
            ' Waits for the first byte of the next frame, which the top of the outer loop reads;
            ' timeouts here also give up after AllowedTrys windows.
            Do
                If bAbort Then SendEndInfo() : Exit Sub
                nComeInCount = clsCommCalls.GetAvailDataCount()
                If nComeInCount >= 1 Then
                    nTryTimes = 0
                    TimerOut.Enabled = False
                    Exit Do
                ElseIf bTimeIsOut Then
                    If nTryTimes = AllowedTrys Then 'cancel transfer
                        GoTo L0
                    End If
                    bTimeIsOut = False
                    TimerOut.Enabled = True
                End If
            Loop
        Loop
        Exit Sub
L0:
        bAction = False
        SendEndInfo()
    End Sub

    ''' <summary>
    ''' Runs on the transfer thread. It wakes the receiver with "rz" and ZRQINIT until a ZRINIT
    ''' gives the receiver's options. For each file it sends ZFILE with the file information, waits
    ''' for ZRPOS and streams 1 KB subpackets from that offset, ending with ZEOF. After the last
    ''' file it closes the session with ZFIN and "OO". A ZRPOS or an unexpected reply restarts the
    ''' data from an offset.
    ''' </summary>
    Private Sub ZModemSender()

        Dim i, j, nRxBufLen, nTmp As Integer

        On Error GoTo L0
        If bAbort Then SendEndInfo() : Exit Sub
        nTryTimes = 0
        TimerOut.Enabled = True
        RaiseEvent DoInit()
L1:
        'Put the Receiver to ReceiveString mode
        Do
            ' "rz" and Enter for a remote command line, followed by a ZRQINIT header.
            TxBuf(0) = Asc("r") : TxBuf(1) = Asc("z") : TxBuf(2) = CR
            clsCommCalls.TxData(0, 3)
            ' ZRQINIT carries a zero argument; each retry sends the wake-up text and the header
            ' again.
            nTxHeaderType = ZRQINIT
            ZModem.PutLongIntoHeader(0)
            clsCommCalls.ClearInput()

            ZModem.SendHexHeader()

            Do 'WaitHeader
                If bAbort Then SendEndInfo() : Exit Sub
                ' GetHeader gives -1 while no complete header has been read; nRxHeaderType holds
                ' the type of the last one.
                i = ZModem.GetHeader()
                If i <> -1 Then Exit Do 'WaitHeader

                If bTimeIsOut Then
                    If nTryTimes = AllowedTrys Then GoTo L0
                    bTimeIsOut = False
                    TimerOut.Enabled = True
                    Sleep(10)
                    GoTo L1
                Else
                    Sleep(10)
                End If

            Loop

            ' GOTCAN from GetHeader means the receiver sent a cancel.
            If i = GOTCAN Then
                SendEndInfo()
                Exit Sub
            End If
            ' A ZCHALLENGE header is answered by echoing its 32-bit value in a ZACK header.
            If nRxHeaderType = ZCHALLENGE Then
                j = ZModem.GetLongFromHeader()
                ZModem.PutLongIntoHeader(j)
                nTxHeaderType = ZACK
                ZModem.SendHexHeader()
                ' Disabling then enabling restarts the five-second window once the challenge is
                ' answered.
                TimerOut.Enabled = False
                TimerOut.Enabled = True
            ElseIf nRxHeaderType = ZRINIT Then
                ' Header bytes 0 and 1 give the receiver's buffer length, low byte first: 0 and
                ' &H20 give 8192, and 0 means no limit. The flags CANFC32, ESCCTL and ESC8 in ZF0 set
                ' bCRC32, bCtrlEsc and b8thEsc.
                nRxBufLen = clsCommCalls.LeftShift(HeaderData(ZP1), 8) + HeaderData(ZP0)
                bCRC32 = ((HeaderData(ZF0) And CANFC32) <> 0)
                bCtrlEsc = ((HeaderData(ZF0) And ESCCTL) <> 0)
                b8thEsc = ((HeaderData(ZF0) And ESC8) <> 0)
                TimerOut.Enabled = False
                GoTo L2
            ElseIf nRxHeaderType = ZCAN Then
                Exit Do
            End If
        Loop
        nTryTimes = 0
        SendEndInfo()
        Exit Sub
L2:
        If bAbort Then SendEndInfo() : Exit Sub
        ' Subpackets hold 1024 bytes, and files are sent in the order they were added.
        nBlockSize = 1024
        FileIndex = 0

        '-------------------------------------------------------------------------------------------
NextFile:
        If bAbort Then SendEndInfo() : Exit Sub

        nTxHeaderType = ZFILE
        ZModem.PutLongIntoHeader(0)
        ' ZF1 of the ZFILE header carries the file management option, here zWriteClobber.
        HeaderData(ZF1) = zWriteClobber
        ZModem.SendHexHeader()
        ' CreateFileInfo returning False ends the whole session; the remaining files are not
        ' tried.
        If Not (ZModem.CreateFileInfo(FileIndex)) Then
            RaiseEvent HasError("Can not open file " + aSrcFileName(FileIndex))
            GoTo L0  'the sender can not continue work
        End If
        RaiseEvent StartFile(aSrcFileName(FileIndex))
        ' ZCRCW ends the file-info subpacket with a request for a reply, which the loop below
        ' waits for.
        nFrameEnd = ZCRCW
        clsCommCalls.ClearInput()
        ZModem.SendData16()
        nTryTimes = 0
        TimerOut.Enabled = True
        Do 'WaitReceiver
            If bAbort Then SendEndInfo() : Exit Sub
            ' ZRPOS carries the offset the receiver wants data from, and ZSKIP skips this file.
            ' ZCAN, ZFIN and ZABORT end the session, and -1 means no header yet. Any other type jumps to the closing
            ' handshake.
            i = ZModem.GetHeader()
            Select Case nRxHeaderType
                Case ZSKIP
                    GoTo AsyncDone
                Case ZRPOS
                    Exit Do 'WaitReceiver
                Case ZCAN
                    SendEndInfo()
                    Exit Sub
                Case ZFIN
                    SendEndInfo()
                    Exit Sub
                Case ZABORT
                    SendEndInfo()
                    Exit Sub
                Case -1
                Case Else
                    GoTo AllDone
            End Select
            If bTimeIsOut Then
                If nTryTimes = AllowedTrys Then GoTo L0
                bTimeIsOut = False
                TimerOut.Enabled = True
            End If
        Loop

        ' The ZRPOS argument is the byte offset the receiver wants first; ZModemReceiver always
        ' asks for 0.
        lRxPos = ZModem.GetLongFromHeader()

        lBeginPos = lRxPos

L7:
        Do 'SentFile
            ' Every restart from L7 begins with a ZDATA header carrying the offset and seeks the
            ' file there, so the data matches the offset sent.
            lTxPos = lRxPos
            nTxHeaderType = ZDATA
            ZModem.PutLongIntoHeader(lTxPos)
            ZModem.SendBinaryHeader()
            lBlockNum = 0
            lSubCount = 0
            SetFilePointer(lFileHandle, lRxPos, 0, FILE_BEGIN)
            ' With no receiver buffer limit, input is cleared before streaming, so bytes seen
            ' between subpackets belong to a fresh header.
            If nRxBufLen = 0 Then
                clsCommCalls.ClearInput()
            End If
            Do 'TransferData
                lCurrOffset = lTxPos
                ' lXferCurrBytes and lTxPos advance by the bytes read; lTxPos reaching lFileSize
                ' marks the last subpacket.
                nTmp = clsCommCalls.GoodReadFile(0, 1024, True)
                lXferCurrBytes = lXferCurrBytes + nTmp
                nTxCount = nTmp
                lTxPos = lTxPos + nTxCount
                lBlockNum = lBlockNum + 1
                If nRxBufLen > 0 Then
                    lSubCount = lSubCount + nTmp
                End If
                ' ZCRCE ends the file's data, ZCRCW makes the receiver reply before more data, and
                ' ZCRCG streams on. With an 8192-byte receiver buffer, the ninth 1 KB subpacket brings
                ' lSubCount to 9216 and ends with ZCRCW.
                If lTxPos = lFileSize Then
                    nFrameEnd = ZCRCE
                ElseIf nRxBufLen > 0 And lSubCount > nRxBufLen Then
                    nFrameEnd = ZCRCW
                Else
                    nFrameEnd = ZCRCG
                End If
                ' A negative count skips the send and jumps to CompleteSkip below.
                If nTxCount >= 0 Then
                    ZModem.SendData16()
                    RaiseEvent OneBlockDone()
                End If
                ' After the last subpacket, a ZEOF header carries the end offset. A ZRINIT
                ' reply means the file arrived. Any other reply reopens the file and resends from
                ' lRxPos.
                If nFrameEnd = ZCRCE And nTxCount >= 0 Then
                    nTxHeaderType = ZEOF
                    ZModem.PutLongIntoHeader(lTxPos)
                    ZModem.SendHexHeader()
                    nTryTimes = 0
                    TimerOut.Enabled = True
                    Do 'WaitReceiver0
                        If bAbort Then SendEndInfo() : Exit Sub
                        Sleep(1)
                        i = ZModem.GetHeader()
                        If i <> -1 Then Exit Do 'WaitReceiver0
                        If bTimeIsOut Then
                            If nTryTimes = AllowedTrys Then GoTo L0
                            bTimeIsOut = False
                            TimerOut.Enabled = True
                        End If
                    Loop
                    If nRxHeaderType = ZRINIT Then
                        TimerOut.Enabled = False
                        GoTo CompleteSkip
                    End If
                    CloseHandle(lFileHandle)
                    ZModem.CreateFileInfo(FileIndex)
                    GoTo L7
                ElseIf nFrameEnd = ZCRCW And nTxCount >= 0 Then
                    nTryTimes = 0
                    TimerOut.Enabled = True
                    Do 'WaitReceiver1
                        If bAbort Then SendEndInfo() : Exit Sub
                        i = ZModem.GetHeader()
                        If i <> -1 Then
                            Exit Do 'WaitReceiver1
                        End If
                        If bTimeIsOut Then
                            If nTryTimes = AllowedTrys Then GoTo L0
                            bTimeIsOut = False
                            TimerOut.Enabled = True
                        End If
                    Loop
                    ' ZACK acknowledges the window, so the count restarts and a new data header
                    ' carries the current offset.
                    If nRxHeaderType = ZACK Then
                        lSubCount = 0
                        TimerOut.Enabled = False
                        nTxHeaderType = ZDATA
                        ZModem.PutLongIntoHeader(lTxPos)
                        ZModem.SendBinaryHeader()
                        Continue Do
                    End If
                    ' As after ZEOF, any other reply reopens the file and restarts from lRxPos.
                    CloseHandle(lFileHandle)
                    ZModem.CreateFileInfo(FileIndex)

                    GoTo L7
                ElseIf nTxCount < 0 Then
                    GoTo CompleteSkip
                Else
                    ' Between subpackets, a waiting ZRPOS header interrupts streaming to resend
                    ' from the offset it carries.
                    If clsCommCalls.GetAvailDataCount() > 0 Then
                        Sleep(1)
                        i = ZModem.GetHeader()
                        If nRxHeaderType = ZRPOS Then 'The Receiver ask for resending this BLOCK
                            Exit Do
                        End If
                    End If

                End If 'if tx_count>0
            Loop 'TransferData

            ' Example: with lBeginPos 0, a ZRPOS for 5120 sets progress to 5120 bytes, and the
            ' next pass seeks there.
            lRxPos = ZModem.GetLongFromHeader()
            lXferCurrBytes = lRxPos - lBeginPos
            If lXferCurrBytes < 0 Then lXferCurrBytes = 0
            'resend
            RaiseEvent HasError("The receiver side of ZModem is asking resending data.")
        Loop 'SentFile
' Only a file whose last subpacket was sent (ZCRCE) counts as finished here; otherwise the session
' goes straight to ZFIN.
CompleteSkip:
        If nFrameEnd = ZCRCE Then
            RaiseEvent FinishFile(aSrcFileName(FileIndex))
            FileIndex = FileIndex + 1
            CloseHandle(lFileHandle)
            If FileIndex < nTotalFiles Then GoTo NextFile
        End If
        GoTo AllDone
' A ZSKIP from the receiver still raises FinishFile and moves to the next file.
AsyncDone:
        RaiseEvent FinishFile(aSrcFileName(FileIndex))
        FileIndex = FileIndex + 1
        CloseHandle(lFileHandle)
        If FileIndex < nTotalFiles Then GoTo NextFile
AllDone:
        If bAbort Then SendEndInfo() : Exit Sub
        ' ZFIN closes the session. The wait for the receiver's ZFIN has no timeout, and
        ' only an abort ends it early; "OO" follows as the final bytes the receiver reads.
        nTxHeaderType = ZFIN
        ZModem.PutLongIntoHeader(0)
        ZModem.SendHexHeader()
        Do
            If bAbort Then SendEndInfo() : Exit Sub
            i = ZModem.GetHeader()
        Loop While nRxHeaderType <> ZFIN
        Sleep(1)
        TxBuf(0) = Asc("O")
        TxBuf(1) = Asc("O")
        clsCommCalls.TxData(0, 2)
        RaiseEvent FinishTransfer()
        TimerOut.Enabled = False
        bAction = False
        XferThread = Nothing
        Exit Sub
L0:
        SendEndInfo()
    End Sub
    ''' <summary>
    ''' Runs on the transfer thread. It waits for ZRQINIT and answers with ZRINIT, then acts on each
    ''' header. ZFILE opens the target file and asks for data from offset 0 with ZRPOS. ZDATA reads
    ''' subpackets into the file, and ZFIN ends the session with a ZFIN reply. A ZCAN while waiting,
    ''' the retry limit or a runtime error ends it through SendEndInfo.
    ''' </summary>
    Private Sub ZModemReceiver()

        Dim i, j As Integer
        Dim lRxBytes As Integer
        Dim nBlocks As Integer
        Dim lTmp As Integer

        On Error GoTo L0
        If bAbort Then SendEndInfo() : Exit Sub
        nTryTimes = 0
        TimerOut.Enabled = True
        RaiseEvent DoInit()
        'WaitSender
        Do
            If bAbort Then SendEndInfo() : Exit Sub
            i = ZModem.GetHeader()
            If nRxHeaderType = ZRQINIT Then
                TimerOut.Enabled = False
                ' Sets the buffer length this component's sender reads from header bytes 0 and 1.
                ' ZF0 asks for every control character escaped, which that sender reads as bCtrlEsc
                ' set and bCRC32 and b8thEsc clear.
                ZModem.PutLongIntoHeader(&H2000)
                HeaderData(ZF0) = CANFDX Or CANOVIO Or CANBRK Or ESCCTL
                nTxHeaderType = ZRINIT
                nTryTimes = 0
                TimerOut.Enabled = True
                ZModem.SendHexHeader()
                Exit Do
            End If
            If nRxHeaderType = ZCAN Then
                SendEndInfo()
                Exit Sub
            End If

            If bTimeIsOut Then
                If nTryTimes = AllowedTrys Then GoTo L0
                bTimeIsOut = False
                TimerOut.Enabled = True
                Sleep(10)
            Else
                Sleep(10)
            End If
        Loop
L4:
        Do
            If bAbort Then SendEndInfo() : Exit Sub
            i = ZModem.GetHeader()
            If nRxHeaderType = ZFILE Then
                ' FileDataCRC32 chooses between the 32-bit and the 16-bit CRC reader for data
                ' subpackets.
                If FileDataCRC32 Then
                    j = ZModem.GetData32()
                Else
                    j = ZModem.GetData16()
                End If

                ' The file-info subpacket must end with the reply-requested GOTCRCW; anything
                ' else ends the transfer.
                If j <> GOTCRCW Then GoTo L0
                ' After GetFileInfo, sFileName holds the sent name; it is kept in sDstFileName
                ' before sFileName becomes the full path.
                ZModem.GetFileInfo()
                sDstFileName = sFileName
                sFileName = sWorkDir & "\" & sFileName
                If Not IsInsideWorkDir(sFileName) Then
                    RaiseEvent HasError("Can not create file " + sDstFileName)
                    GoTo L0
                End If
                lFileHandle = CreateFile(sFileName, GENERIC_WRITE, 0, 0, CREATE_ALWAYS, FILE_ATTRIBUTE_NORMAL, 0)
                If lFileHandle.ToInt32 = INVALID_HANDLE_VALUE Then
                    RaiseEvent HasError("Can not create file " + sDstFileName)
                    CloseHandle(lFileHandle)
                    GoTo L0
                End If
                RaiseEvent StartFile(sDstFileName)

                nBlocks = lFileSize / 1024
                If lFileSize Mod 1024 <> 0 Then
                    nBlocks = nBlocks + 1
                End If
                ' The receiver always asks for the file from byte 0, so an earlier partial file is
                ' not resumed; CREATE_ALWAYS has already truncated it.
                nTxHeaderType = ZRPOS : lRxBytes = 0
                ZModem.PutLongIntoHeader(lRxBytes)
                ZModem.SendHexHeader()
                lBlockNum = 0
            ElseIf nRxHeaderType = ZDATA Then
                nTryTimes = 0
                TimerOut.Enabled = True
                Do 'ReceiveData
                    If bAbort Then SendEndInfo() : Exit Sub
                    If FileDataCRC32 Then
                        j = ZModem.GetData32()
                    Else
                        j = ZModem.GetData16()
                    End If
                    If bAbort Then SendEndInfo() : Exit Sub

                    ' GOTCRCG means more data follows. GOTCRCW also wants an acknowledgement carrying
                    ' the byte count. GOTCRCE ends the data, and the next header is read after it.
                    If j = GOTCRCG Then
                        TimerOut.Enabled = False
                        lCurrOffset = lXferCurrBytes
                        ZModem.SaveToFile()
                        lRxBytes = lRxBytes + nRxCount
                        lXferCurrBytes = lXferCurrBytes + nRxCount
                        RaiseEvent OneBlockDone()
                        nTryTimes = 0
                        TimerOut.Enabled = True
                    ElseIf j = GOTCRCW Then
                        TimerOut.Enabled = False
                        lCurrOffset = lXferCurrBytes
                        ZModem.SaveToFile()
                        lRxBytes = lRxBytes + nRxCount
                        lXferCurrBytes = lXferCurrBytes + nRxCount
                        RaiseEvent OneBlockDone()
                        nTxHeaderType = ZACK
                        ZModem.PutLongIntoHeader(lRxBytes)
                        ZModem.SendHexHeader()
                        GoTo L4
                    ElseIf j = GOTCRCE Then
                        TimerOut.Enabled = False
                        lCurrOffset = lXferCurrBytes
                        ZModem.SaveToFile()
                        lRxBytes = lRxBytes + nRxCount
                        lXferCurrBytes = lXferCurrBytes + nRxCount
                        RaiseEvent OneBlockDone()
                        ' A header other than ZEOF after ZCRCE keeps the data loop reading.
                        j = ZModem.GetHeader()
                        ' ZEOF marks the end of the file. The file is closed, and a ZRINIT
                        ' header says this side is ready for the next one.
                        If nRxHeaderType = ZEOF Then
                            lTmp = ZModem.GetLongFromHeader()
                            RaiseEvent FinishFile(sDstFileName)
                            CloseHandle(lFileHandle)
                            ZModem.PutLongIntoHeader(0)
                            nTxHeaderType = ZRINIT
                            ZModem.SendHexHeader()
                            nTryTimes = 0
                            TimerOut.Enabled = True
                            GoTo L4
                        Else
                            nTryTimes = 0
                            TimerOut.Enabled = True
                        End If
                    Else
                        ' if timeout occurs
                        If bTimeIsOut Then
                            If nTryTimes = AllowedTrys Then GoTo L0
                            bTimeIsOut = False
                            TimerOut.Enabled = True
                        End If
                    End If
                Loop 'ReceiveData
            ElseIf nRxHeaderType = ZFIN Then
                Sleep(1)
                nTxHeaderType = ZFIN
                ZModem.PutLongIntoHeader(0)
                ZModem.SendHexHeader()
                j = ZModem.TimeOutRead() 'ignore char "O" which the Sender would send
                If j = Asc("O") Then j = ZModem.TimeOutRead()
                TimerOut.Enabled = False
                RaiseEvent FinishTransfer()
                bAction = False
                XferThread = Nothing
                Exit Sub
            Else
                If bTimeIsOut Then
                    If nTryTimes = AllowedTrys Then GoTo L0
                    bTimeIsOut = False
                    TimerOut.Enabled = True
                End If
            End If
        Loop 'WaitFileRead
        Exit Sub
L0:
        SendEndInfo()
    End Sub

    ''' <summary>
    ''' Runs on the transfer thread as a Kermit sender whose states are packet type codes: 83 ("S",
    ''' send-init), 70 ("F", file header), 68 ("D", data) and 90 ("Z", end of file). Each state
    ''' sends its packet and waits for an 89 ("Y", ACK) with the same number, which moves it on. A
    ''' wrong number or another packet counts a data error and resends. An 81 ("Q") result keeps the
    ''' wait going. Packet numbers run modulo 64.
    ''' </summary>
    Private Sub KSender()


        On Error GoTo L0
        If bAbort Then SendEndInfo() : Exit Sub

        FileIndex = 0
        lCurrOffset = 0
        KState = 83
        LocalPacketNo = 0
        RaiseEvent DoInit()
        Do ' main while loop
            If bAbort Then SendEndInfo() : Exit Sub
            ' Retry and error counters and the timer restart on each state change.
            nTryTimes = 0
            nDataErrors = 0
            TimerOut.Enabled = True
            Select Case (KState)
                Case 83
LL4:
                    Do
                        If bAbort Then SendEndInfo() : Exit Sub
                        LocalPacketNo = 0
                        Kermit.LocalPrefs()
                        Kermit.PrepInitPara()
                        clsCommCalls.ClearInput()
                        ' The S packet carries ten parameter bytes prepared by PrepInitPara.
                        Kermit.SendPacket(83, LocalPacketNo, 10)
LL3:
                        Do
                            If bAbort Then SendEndInfo() : Exit Sub
                            Kermit.ReadPacket()
                            If bAbort Then GoTo L0

                            If (RxPacketType <> 81) Then Exit Do

                            If (bTimeIsOut) Then
                                If (nTryTimes = AllowedTrys) Then GoTo L0
                                bTimeIsOut = False
                                TimerOut.Enabled = True
                                Sleep(10)
                                GoTo LL4
                            Else
                                Sleep(10)
                                GoTo LL3
                            End If
                        Loop

                        ' On a matching ACK the receiver's parameters are read and negotiated,
                        ' then the first file is opened and the state moves to 70.
                        If (RxPacketType = 89) Then
                            If (LocalPacketNo <> RxPacketNo) Then
                                If Not (DataError()) Then GoTo L0
                                nTryTimes = 0
                                TimerOut.Enabled = True
                            Else
                                nTryTimes = 0
                                nDataErrors = 0
                                TimerOut.Enabled = False
                                Kermit.GetInitPara()
                                Kermit.NegoPara()
                                LocalPacketNo = (LocalPacketNo + 1) Mod 64
                                KState = 70
                                If Not Kermit.CreateFileInfo(FileIndex) Then
                                    RaiseEvent HasError("Can not open file " + aSrcFileName(FileIndex))
                                    GoTo L0
                                End If
                                RaiseEvent StartFile(aSrcFileName(FileIndex))
                                Exit Do
                            End If
                        Else
                            If Not (DataError()) Then GoTo L0
                            TimerOut.Enabled = True

                        End If
                    Loop
                Case 70
LL1:
                    Do
                        If bAbort Then SendEndInfo() : Exit Sub
                        clsCommCalls.ClearInput()
                        ' nTxCount gives the length of the F packet's data.
                        Kermit.SendPacket(70, LocalPacketNo, nTxCount)
LL2:
                        Do

                            If bAbort Then SendEndInfo() : Exit Sub
                            Kermit.ReadPacket()
                            If bAbort Then GoTo L0
                            If (RxPacketType = 81) Then
                                If (bTimeIsOut) Then
                                    If (nTryTimes = AllowedTrys) Then GoTo L0
                                    bTimeIsOut = False
                                    TimerOut.Enabled = True
                                    GoTo LL1
                                Else
                                    GoTo LL2
                                End If
                            Else
                                Exit Do
                            End If
                        Loop
                        If (RxPacketType = 89) Then
                            If (LocalPacketNo <> RxPacketNo) Then
                                If Not (DataError()) Then GoTo L0
                                TimerOut.Enabled = True
                            Else
                                nTryTimes = 0
                                nDataErrors = 0
                                TimerOut.Enabled = False
                                ' Read state for the data phase is reset before the first D
                                ' packet.
                                bEOF = 0
                                FileBufSize = 0
                                CurrBufHead = 0
                                KState = 68
                                LocalPacketNo = (LocalPacketNo + 1) Mod 64
                                RaiseEvent StartFile(aSrcFileName(FileIndex))
                                Exit Do
                            End If
                        Else
                            If Not (DataError()) Then GoTo L0
                            nTryTimes = 0
                            nDataErrors = 0
                            TimerOut.Enabled = True
                        End If
                    Loop
                Case 68
LL11:
                    Do

                        If bAbort Then SendEndInfo() : Exit Sub
                        ' Kermit.ReadData fills the packet that SendPacket sends with nBufferCount
                        ' bytes; progress grows by KDataLen.
                        Kermit.ReadData()
                        clsCommCalls.ClearInput()
                        Kermit.SendPacket(68, LocalPacketNo, nBufferCount)
                        lXferCurrBytes = lXferCurrBytes + KDataLen
                        RaiseEvent OneBlockDone()
LL13:
                        Do
                            If bAbort Then SendEndInfo() : Exit Sub
                            Kermit.ReadPacket()
                            If bAbort Then GoTo L0

                            If RxPacketType = 81 Then
                                If bTimeIsOut Then
                                    If nTryTimes = AllowedTrys Then
                                        GoTo L0
                                    End If
                                    bTimeIsOut = False
                                    TimerOut.Enabled = True
                                    GoTo LL11
                                Else
                                    GoTo LL13
                                End If
                            Else

                                Exit Do
                            End If

                        Loop
                        If RxPacketType = 89 Then
                            If LocalPacketNo <> RxPacketNo Then
                                If Not (DataError()) Then GoTo L0
                                nTryTimes = 0
                                nDataErrors = 0
                                TimerOut.Enabled = True
                            Else
                                TimerOut.Enabled = False
                                LocalPacketNo = (LocalPacketNo + 1) Mod 64
                                ' Once bEOF is set, the ACK of the last data packet closes the
                                ' file and moves to state 90.
                                If bEOF <> 0 Then
                                    KState = 90
                                    CloseHandle(lFileHandle)
                                    RaiseEvent FinishFile(aSrcFileName(FileIndex))
                                End If
                                Exit Do
                            End If

                        Else
                            If Not (DataError()) Then GoTo L0
                            nTryTimes = 0
                            nDataErrors = 0
                            TimerOut.Enabled = True
                        End If
                    Loop
                Case 90
LL111:
                    Do
                        If bAbort Then SendEndInfo() : Exit Sub

                        clsCommCalls.ClearInput()
                        Kermit.SendPacket(90, LocalPacketNo, 0)
LL113:
                        Do
                            If bAbort Then SendEndInfo() : Exit Sub

                            Kermit.ReadPacket()
                            If bAbort Then GoTo L0

                            If RxPacketType = 81 Then
                                If bTimeIsOut Then
                                    If nTryTimes = AllowedTrys Then
                                        GoTo L0
                                    End If
                                    bTimeIsOut = False
                                    TimerOut.Enabled = True
                                    GoTo LL111
                                Else
                                    GoTo LL113
                                End If
                            Else
                                Exit Do
                            End If
                        Loop


                        If RxPacketType = 89 Then
                            If LocalPacketNo <> RxPacketNo Then
                                If Not (DataError()) Then GoTo L0
                                nTryTimes = 0
                                nDataErrors = 0
                                TimerOut.Enabled = True
                            Else
                                TimerOut.Enabled = False
                                LocalPacketNo = (LocalPacketNo + 1) Mod 64
                                RaiseEvent FinishFile(aSrcFileName(FileIndex))


                                CloseHandle(lFileHandle)
                                ' With files left, state 70 sends the next file header; otherwise
                                ' a 66 ("B", break) packet ends the session without waiting for
                                ' its ACK.
                                FileIndex = FileIndex + 1
                                If FileIndex < nTotalFiles Then
                                    KState = 70
                                    nTryTimes = 0
                                    nSubTimes = 0
                                    If Not Kermit.CreateFileInfo(FileIndex) Then 'the sender can not continue work
                                        RaiseEvent HasError("Can not open file " + sWorkDir + "\" + aSrcFileName(FileIndex))
                                        GoTo L0
                                    End If
                                    RaiseEvent StartFile(aSrcFileName(FileIndex))
                                    Exit Do
                                Else
                                    Kermit.SendPacket(66, LocalPacketNo, 0)
                                    RaiseEvent FinishTransfer()
                                    TimerOut.Enabled = False
                                    bAction = False

                                    XferThread = Nothing
                                    Exit Sub
                                End If
                            End If
                        Else
                            If Not (DataError()) Then GoTo L0
                            nTryTimes = 0
                            nDataErrors = 0
                            TimerOut.Enabled = True
                        End If
                    Loop
                Case Else
                    Exit Do
            End Select
        Loop
        Exit Sub
L0:
        SendEndInfo()
    End Sub
    ''' <summary>
    ''' Runs on the transfer thread as a Kermit receiver. State 82 waits for the sender's S packet
    ''' and answers with this side's parameters. State 70 waits for a file header and opens the
    ''' file, and 68 stores data packets until a Z packet. State 90 takes the next file header, or a
    ''' B packet that ends the session. Each accepted packet is acknowledged with a Y carrying the
    ''' sender's packet number.
    ''' </summary>
    Private Sub KReceiver()

        Dim str As String
        Dim item As Integer
        If bAbort Then SendEndInfo() : Exit Sub

        lCurrOffset = 0
        RaiseEvent DoInit()
        KState = 82
        LocalPacketNo = 0
        Kermit.LocalPrefs()

L1:
        ' Each pass of this outer loop resets retries and the timer; the states return here
        ' through GoTo L1 after every accepted packet.
        Do
            If bAbort Then SendEndInfo() : Exit Sub
            nTryTimes = 0
            nDataErrors = 0
            TimerOut.Enabled = True
            Do
                If bAbort Then SendEndInfo() : Exit Sub
                Select Case (KState)
                    Case 82
                        LocalPacketNo = 0
                        'getting ready for the first packet of the
                        'transaction-get the first sendinit packet
                        'from the remote kermit
                        Kermit.ReadPacket()
                        If bAbort Then GoTo L0

                        If (RxPacketType = 81) Then
                            If bTimeIsOut Then
                                If nTryTimes = AllowedTrys Then GoTo L0
                                bTimeIsOut = False
                                TimerOut.Enabled = True
                                Sleep(10)
                            Else
                                Sleep(10)
                            End If
                        Else
                            If (RxPacketType = 83) Then
                                Kermit.GetInitPara()
                                Kermit.NegoPara()
                                Kermit.PrepInitPara()
                                ' The ACK ("Y") echoes the sender's packet number and carries this
                                ' side's ten parameters from PrepInitPara.
                                Kermit.SendPacket(89, RxPacketNo, 10)
                                TimerOut.Enabled = False
                                KState = 70 'supposed to be file, but....
                                GoTo L1
                            End If
                            If Not (DataError()) Then GoTo L0
                            nTryTimes = 0
                            nDataErrors = 0
                            TimerOut.Enabled = True
                        End If

                    Case 70
                        'time to read a file send packet
                        Kermit.ReadPacket()
                        If bAbort Then GoTo L0
                        If (RxPacketType = 81) Then
                            If bTimeIsOut Then
                                If nTryTimes = AllowedTrys Then GoTo L0
                                bTimeIsOut = False
                                TimerOut.Enabled = True
                            End If
                        Else
                            If (RxPacketType = 70) Then

                                TimerOut.Enabled = False
                                ' Closing first covers a handle still open from an earlier step.
                                CloseHandle(lFileHandle)
                                Kermit.GetFileInfo()
                                sDstFileName = sFileName
                                str = sFileName
                                sFileName = sWorkDir & "\" & sFileName
                                If Not IsInsideWorkDir(sFileName) Then
                                    RaiseEvent HasError("Can not create file " + sDstFileName)
                                    GoTo L0
                                End If
                                lFileHandle = CreateFile(sFileName, GENERIC_WRITE, 0, 0, CREATE_ALWAYS, FILE_ATTRIBUTE_NORMAL, 0)
                                If lFileHandle.ToInt32 = INVALID_HANDLE_VALUE Then
                                    RaiseEvent HasError("Can not create file " + sDstFileName)
                                    GoTo L0
                                End If
                                RaiseEvent StartFile(sDstFileName)

                                ' The ACK returns the name of the file being written, copied into
                                ' Buffer.
                                For item = 1 To Len(sDstFileName)
                                    Buffer(item - 1) = Asc(Mid(sDstFileName, item, 1))
                                Next
                                clsCommCalls.ClearInput()
                                Kermit.SendPacket(89, RxPacketNo, Len(sDstFileName))
                                KState = 68
                                GoTo L1

                            End If
                            If Not (DataError()) Then GoTo L0
                            nTryTimes = 0
                            nDataErrors = 0
                            TimerOut.Enabled = True
                        End If
                    Case 68
                        ' looking for spackets
                        Kermit.ReadPacket()
                        If bAbort Then GoTo L0

                        If (RxPacketType = 81) Then

                            If bTimeIsOut Then
                                If nTryTimes = AllowedTrys Then GoTo L0
                                bTimeIsOut = False
                                TimerOut.Enabled = True
                            End If
                        Else

                            If RxPacketType = 68 Then
                                TimerOut.Enabled = False
                                Kermit.SaveData()

                                Kermit.SendPacket(89, RxPacketNo, 0)
                                RaiseEvent OneBlockDone()
                                GoTo L1
                            End If
                            If RxPacketType = 90 Then
                                TimerOut.Enabled = False
                                Kermit.SendPacket(89, RxPacketNo, 0)
                                RaiseEvent FinishFile(sDstFileName)
                                CloseHandle(lFileHandle)
                                KState = 90
                                GoTo L1
                            End If
                            ' An 65 ("A", attributes) packet is acknowledged and its content
                            ' ignored.
                            If RxPacketType = 65 Then
                                Kermit.SendPacket(89, RxPacketNo, 0)
                                GoTo L1
                            End If
                            If Not (DataError()) Then GoTo L0
                            nTryTimes = 0
                            nDataErrors = 0
                            TimerOut.Enabled = True
                        End If
                    Case 90
                        Kermit.ReadPacket()
                        If bAbort Then GoTo L0
                        If (RxPacketType = 81) Then ' we should be done!
                            If bTimeIsOut Then
                                If nTryTimes = AllowedTrys Then GoTo L0
                                bTimeIsOut = False
                                TimerOut.Enabled = True
                            End If
                        Else
                            If (RxPacketType = 70) Then
                                TimerOut.Enabled = False

                                CloseHandle(lFileHandle)
                                Kermit.GetFileInfo()
                                sDstFileName = sFileName
                                sFileName = sWorkDir & "\" & sFileName
                                If Not IsInsideWorkDir(sFileName) Then
                                    RaiseEvent HasError("Can not create file " + sDstFileName)
                                    ' Here a failure to create the next file also sends a B packet
                                    ' and raises AbortTransfer before the cancel in SendEndInfo.
                                    Kermit.SendPacket(66, LocalPacketNo, 0)
                                    RaiseEvent AbortTransfer()
                                    GoTo L0
                                End If
                                lFileHandle = CreateFile(sFileName, GENERIC_WRITE, 0, 0, CREATE_ALWAYS, FILE_ATTRIBUTE_NORMAL, 0)
                                If lFileHandle.ToInt32 = INVALID_HANDLE_VALUE Then
                                    RaiseEvent HasError("Can not create file " + sDstFileName)
                                    Kermit.SendPacket(66, LocalPacketNo, 0)
                                    RaiseEvent AbortTransfer()
                                    GoTo L0 'THE RECEIVERSIDE CAN NOT PROCESS
                                End If
                                RaiseEvent StartFile(sDstFileName)
                                Kermit.SendPacket(89, RxPacketNo, 0)
                                KState = 68
                                GoTo L1

                            End If
                            ' A B packet is acknowledged and ends the session normally.
                            If RxPacketType = 66 Then
                                Kermit.SendPacket(89, RxPacketNo, 0)
                                TimerOut.Enabled = False
                                RaiseEvent FinishTransfer()
                                bAction = False
                                XferThread = Nothing
                                Exit Sub
                            End If
                            If Not (DataError()) Then GoTo L0
                            nTryTimes = 0
                            nDataErrors = 0
                            TimerOut.Enabled = True
                        End If
                    Case Else
                        Exit Do
                End Select
            Loop
            Exit Do
        Loop
        Exit Sub
L0:
        SendEndInfo()
    End Sub

    ''' <summary>
    ''' Counts errors in nDataErrors, which callers reset after progress. Returns True to retry
    ''' while the count is below AllowedTrys, and False, with a final message, once it reaches it.
    ''' </summary>
    Private Function DataError() As Boolean
        Dim bTmp As Boolean
        nDataErrors = nDataErrors + 1
        bTmp = True
        If nDataErrors < AllowedTrys Then
            RaiseEvent HasError("Data error, try again...")
        Else
            RaiseEvent HasError("Too many errors, action stopped.")
            bTmp = False
        End If
        DataError = bTmp
    End Function

    Private Sub SendEndInfo()

        On Error GoTo L0
        ' The cancel sequence depends on the protocol in use; an error while sending it skips to
        ' L0 so the cleanup still runs.
        If nXferProtocol = enumProtocol.pXModemChecksum Or nXferProtocol = enumProtocol.pXModemCRC _
            Or nXferProtocol = enumProtocol.pXModem1K Or _
            nXferProtocol = enumProtocol.pYModem Or nXferProtocol = enumProtocol.pYModemG Then
            XYModem.SendAbort()

        ElseIf nXferProtocol = enumProtocol.pZModem Then
            ZModem.SendAbort()
        ElseIf nXferProtocol = enumProtocol.pKermit Then
            Kermit.SendAbort()
        End If
L0:
        ' AbortTransfer is raised only on the failure path, and once: setting bAbort with it keeps a
        ' second run through here (Mono's On Error catches the Abort below, and the protocol routine
        ' calls again) from raising it again. XferStop sets bAbort before calling here, so a user
        ' stop ends without this event.
        If bAbort = False Then
            bAbort = True
            RaiseEvent AbortTransfer()
        End If
        ' Flags, timer and file are reset before Thread.Abort, because when this runs on the
        ' transfer thread itself the abort ends the thread at that call.
        bAction = False
        TimerOut.Enabled = False
        CloseHandle(lFileHandle)
        ' A later close of this value (XferStop closes it again) must not reach a reused handle.
        lFileHandle = New IntPtr(INVALID_HANDLE_VALUE)
        If Not (XferThread Is Nothing) Then
            XferThread.Abort()
        End If
        XferThread = Nothing
    End Sub

    ''' <summary>
    ''' Returns False and raises HasError for an empty work directory, a folder that failed
    ''' XferWorkDir's test, a missing or empty upload file, or an XModem download with no target
    ''' name. Every missing or empty upload file is reported, not only the first.
    ''' </summary>
    Private Function CheckFiles() As Boolean
        Dim sTmp As String
        Dim i As Integer
        CheckFiles = True
        If Len(Trim(sWorkDir)) = 0 Then
            If nXferMode = enumAction.aDownload Then
                RaiseEvent HasError("Downloading directory is empty.")
            Else
                RaiseEvent HasError("Uploading directory is empty.")
            End If
            CheckFiles = False
            Exit Function
        ElseIf Not (bValidDir) Then
            CheckFiles = False
            RaiseEvent HasError("Folder (" + sWorkDir + ") does not exist.")
            Return False
        End If
        Dim sDir As String
        ' XferWorkDir already removes a trailing backslash, so the Else branch is the one taken
        ' for a folder set through that property.
        If sWorkDir.EndsWith("\") Then
            sDir = sWorkDir.Substring(sWorkDir.Length - 2, 1)
        Else
            sDir = sWorkDir
        End If
        If nXferMode = enumAction.aUpload Then
            For i = 0 To nTotalFiles - 1
                sTmp = sDir & "\" & aSrcFileName(i)
                ' Dir returns an empty string when no file matches the path.
                If Dir(sTmp) = "" Then
                    CheckFiles = False
                    RaiseEvent HasError("File (" + sTmp + ") does not exist.")
                ElseIf FileLen(sTmp) = 0 Then
                    CheckFiles = False
                    RaiseEvent HasError(sTmp + " is empty.")
                End If
            Next
        End If

        If (nXferProtocol = enumProtocol.pXModemChecksum Or nXferProtocol = enumProtocol.pXModemCRC Or _
            nXferProtocol = enumProtocol.pXModem1K) _
             AndAlso (Len(Trim(sDstFileName)) = 0 And nXferMode = enumAction.aDownload) Then
            RaiseEvent HasError("For all XModem protocols, download file name must be specified.")
            CheckFiles = False
        End If
        Return CheckFiles


    End Function

    ''' <summary>
    ''' Both paths are made absolute and normalized by GetFullPath, so "..\" parts are resolved
    ''' first. The base gets a trailing backslash, so "C:\work2\a" does not pass for base "C:\work",
    ''' and the length test rejects the folder itself. Case is ignored; any exception, such as
    ''' invalid path characters, gives False.
    ''' </summary>
    Private Function IsInsideWorkDir(ByVal sPath As String) As Boolean
        Try
            Dim sBase As String = System.IO.Path.GetFullPath(sWorkDir & "\")
            Dim sFull As String = System.IO.Path.GetFullPath(sPath)
            Return sFull.Length > sBase.Length AndAlso sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread. Disabling the timer allows one Elapsed per enable, and the
    ''' protocol loops then see bTimeIsOut and retry or stop. The message changes once nTryTimes
    ''' reaches AllowedTrys, the value the loops test for giving up.
    ''' </summary>
    Private Sub TimerOut_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimerOut.Elapsed
        TimerOut.Enabled = False
        bTimeIsOut = True
        nTryTimes = nTryTimes + 1
        If nTryTimes < AllowedTrys Then
            RaiseEvent HasError("No response (timeout), try again...")
        Else
            RaiseEvent HasError("Too many errors, action terminated.")
        End If

    End Sub

    ''' <summary>
    ''' Builds year, two-digit month and two-digit day as one digit string, eight characters for a
    ''' four-digit year; ValidDemo compares it with the date stored in the trial record.
    ''' </summary>
    Private Function GetDateValue() As String
        Dim sToday As String
        sToday = "" & DateTime.Now.Year
        If DateTime.Now.Month < 10 Then
            sToday = sToday & "0" & DateTime.Now.Month
        Else
            sToday = sToday & DateTime.Now.Month
        End If
        If DateTime.Now.Day < 10 Then
            sToday = sToday & "0" & DateTime.Now.Day
        Else
            sToday = sToday & DateTime.Now.Day
        End If
        Return sToday
    End Function

    ''' <summary>
    ''' Keeps a trial record in the registry. Characters 0 to 7 hold a date from GetDateValue, 8 and
    ''' 9 a day counter written as letters counted from "h", and 10 a status letter. A new record is
    ''' today's date plus "hhs". Returns False only when the counter letters are "im"; every other
    ''' path, including runtime errors through L0, returns True.
    ''' </summary>
    Private Function ValidDemo() As Boolean
        Dim sToday, sTmp As String
        Dim nCount As Short
        Dim bIsFixed As Boolean
        Dim bIsExpired As Boolean
        bIsFixed = False
        On Error GoTo L0

        ' A notice box appears when the current second is a multiple of 10.
        If DateTime.Now.Second Mod 10 = 0 Then
            MsgBox("You are using the trial version of MegaPipe .Net Control.")
        End If
        sToday = GetDateValue()
        sTmp = GetRegKey()
        If sTmp <> "" Then
            ' Counter letters "ih" (10) show the five-day warning; the record is then marked with
            ' "s" below, so the warning does not repeat.
            If Convert.ToInt32(sTmp.Chars(8)) = Asc("i") And _
                Convert.ToInt32(sTmp.Chars(9)) = Asc("h") And _
                Convert.ToInt32(sTmp.Chars(10)) <> Asc("s") Then
                '5 days
                MessageBox.Show("TALREREX MegaPipe .Net control trial version will expire in 5 days.")
                bIsFixed = True
            End If

            If Convert.ToInt32(sTmp.Chars(8)) = Asc("i") And _
                Convert.ToInt32(sTmp.Chars(9)) = Asc("m") Then

                If Convert.ToInt32(sTmp.Chars(10)) <> Asc("s") Then
                    MessageBox.Show("TALREREX MegaPipe .Net control trial version expired, please buy the full version.")
                    sTmp = sTmp.Substring(0, 10)
                    sTmp = sTmp + "s"
                    SaveRegKey(sTmp)
                End If
                Return False
            End If
        End If


        If sTmp = "" Then
            CreateKey()
            sToday = sToday.Substring(0, 8)
            sToday += "hhs"
            SaveRegKey(sToday)
            ValidDemo = True
        Else    'there is a sTmp
            bIsExpired = False
            ' Any day other than the stored one counts as a new day.
            If sToday.CompareTo(sTmp.Substring(0, 8)) <> 0 Then
                bIsExpired = True
            End If


            If bIsExpired And (Not bIsFixed) Then
                ' Example: stored "hh" reads as 0; on a new day the count becomes 1 and the record
                ' is rewritten with today's date, "hi" and "f".
                nCount = (Convert.ToInt32(sTmp.Chars(8)) - Asc("h")) * 10 + (Convert.ToInt32(sTmp.Chars(9)) - Asc("h"))
                nCount = nCount + 1
                sTmp = sToday & Chr(CInt(nCount / 10 + Asc("h")))
                sTmp = sTmp + Chr(nCount Mod 10 + Asc("h"))
                sTmp = sTmp + "f"
                SaveRegKey(sTmp)
            End If
            If bIsFixed Then
                sTmp = sTmp.Substring(0, 10)
                sTmp = sTmp + "s"
                SaveRegKey(sTmp)
            End If
        End If

L0:
        Return True
    End Function
    Private Sub CreateKey()
        ' Creates the subkey under HKEY_CLASSES_ROOT so SaveRegKey can later open it for writing.
        key = Registry.ClassesRoot.CreateSubKey(RegName)
        key.Close()
    End Sub
    Private Function GetRegKey() As String
        On Error GoTo L0
        ' A missing key makes OpenSubKey return Nothing, so GetValue raises an error and On Error
        ' returns an empty string, the case ValidDemo treats as a first run.
        key = Registry.ClassesRoot.OpenSubKey(RegName)
        Dim Value As String = CStr(key.GetValue("Data"))
        key.Close()
        Return Value
L0:
        Return ""
    End Function
    Private Sub SaveRegKey(ByVal v As String)
        ' Opens the key writable; it has to exist already, which CreateKey or an earlier record
        ' ensures.
        key = Registry.ClassesRoot.OpenSubKey(RegName, True)
        key.SetValue("Data", v)
        key.Close()
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TimerOut = New System.Timers.Timer
        CType(Me.TimerOut, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'TimerOut
        '
        Me.TimerOut.Interval = 5000
        CType(Me.TimerOut, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    ''' <summary>
    ''' ZModem and Kermit port read buffers are emptied so bytes left from an earlier session are
    ''' not parsed, and the progress values reset before the routine chosen by mode and protocol
    ''' runs.
    ''' </summary>
    Private Sub DoXfer()
        ZModem.PortBufLen = 0
        ZModem.PortBufIndex = 0
        Kermit.PortBufLen = 0
        Kermit.PortBufIndex = 0
        lXferCurrFileSize = 0
        sXferCurrFileName = ""
        lXferCurrBytes = 0
        lFileSize = 0
        If nXferMode = enumAction.aDownload Then
            If nXferProtocol = enumProtocol.pXModemChecksum Or _
                nXferProtocol = enumProtocol.pXModemCRC Or _
                nXferProtocol = enumProtocol.pXModem1K Or _
                nXferProtocol = enumProtocol.pYModem Or nXferProtocol = enumProtocol.pYModemG Then
                XYModemReceiver()
            ElseIf nXferProtocol = enumProtocol.pZModem Then
                ZModemReceiver()
            Else
                KReceiver()
            End If
        Else
            If nXferProtocol = enumProtocol.pXModemChecksum Or _
                nXferProtocol = enumProtocol.pXModemCRC Or _
                nXferProtocol = enumProtocol.pXModem1K Or _
                nXferProtocol = enumProtocol.pYModem Or nXferProtocol = enumProtocol.pYModemG Then
                XYModemSender()
            ElseIf nXferProtocol = enumProtocol.pZModem Then
                ZModemSender()
            Else
                KSender()
            End If
        End If
    End Sub
    ''' <summary>
    ''' While a transfer runs, SendEndInfo sends the selected protocol's cancel sequence and ends it
    ''' before the port handle is closed.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If bAction Then SendEndInfo()
        CloseHandle(hPort)
        ' Child components are released only when disposing is True.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If

        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Runs the trial check, opens the port and sets queue sizes. It reads the current DCB, changes
    ''' only baud rate, framing, flow control and XON/XOFF settings, and writes it back, then sets
    ''' timeouts and the event mask. bConnected becomes True only after every step succeeds. API
    ''' failures raise HasError, while a failed trial check or a runtime error returns silently.
    ''' </summary>
    Private Sub OpenPort()

        Dim dLimitShare As Double
        Dim controltmtos As commtimeouts
        Dim dcbPort As dcb
        bConnected = False
        On Error GoTo L0
        If Not (bFullVersion) Then
            If Not (ValidDemo()) Then
                Exit Sub
            End If
        End If



        ' Create the communication port file
        hPort = CreateFile("\\.\" & sPort, GENERIC_READ Or GENERIC_WRITE, 0, 0, OPEN_EXISTING, 0, 0)
        ' The \\.\ prefix lets names such as COM10 open. Share mode 0 makes the port exclusive,
        ' and flags 0 keep the handle non-overlapped.
        If hPort.ToInt32 = INVALID_HANDLE_VALUE Then
            RaiseEvent HasError("Can not open port " + sPort + ".")
            Exit Sub
        End If

        ' Set the size of the input and output buffers.
        If SetupComm(hPort, 32768, 32768) = 0 Then
            RaiseEvent HasError("SetupComm() function failed.")
            Exit Sub
        End If

        ' Get the state of the port
        If (GetCommState(hPort, dcbPort) = 0) Then
            RaiseEvent HasError("GetCommState() function failed.")
            Exit Sub
        End If

        'Set the serial port
        dcbPort.baudrate = lBaudRate
        dcbPort.parity = nParity
        dcbPort.bytesize = nDataBit + 4
        dcbPort.stopbits = nStopBit
        ' dLimitShare is the fraction of the 32768-byte input queue used for both the XON and XOFF
        ' limits: 0.1 gives 3277 bytes, and 0.25 with XON/XOFF gives 8192.
        dLimitShare = 0.1

        If nFlowControl = enumFlowControl.fcXonXoff Then
            ' 256 and 512 set fOutX and fInX, XON/XOFF control in both directions.
            dcbPort.flags = dcbPort.flags Or 256 Or 512
            dLimitShare = 0.25

        ElseIf nFlowControl = enumFlowControl.fcHardware Then
            ' &H4 sets fOutxCtsFlow, &H10 sets DTR to enabled, and &H2000 sets RTS to handshake
            ' mode.
            dcbPort.flags = dcbPort.flags Or &H4 Or &H2000 Or &H10  'Do CTS handshake.
        End If
        dcbPort.xonchar = nXonChar
        dcbPort.xoffchar = nXoffChar
        dcbPort.xonlim = CShort(dLimitShare * 32768)
        dcbPort.xofflim = CShort(dLimitShare * 32768)

        If (SetCommState(hPort, dcbPort) = 0) Then
            RaiseEvent HasError("SetCommState() function failed.")
            Exit Sub
        End If
        ' SetupComm runs again after SetCommState with the same 32768-byte queues, the input size
        ' the XON and XOFF limits above were taken from.
        If SetupComm(hPort, 32768, 32768) = 0 Then
            RaiseEvent HasError("SetupComm() function failed.")
            Exit Sub
        End If


        ' A gap of more than 3 ms between bytes ends a read, and a whole read may take 3 ms per
        ' byte plus 3 ms. A write may take 1 ms per byte plus 20 ms, so 133 bytes get 153 ms.
        controltmtos.readintervaltimeout = 3
        controltmtos.readtotaltimeoutmultiplier = 3
        controltmtos.readtotaltimeoutconstant = 3
        controltmtos.writetotaltimeoutmultiplier = 1
        controltmtos.writetotaltimeoutconstant = 20

        If (SetCommTimeouts(hPort, controltmtos) = 0) Then
            RaiseEvent HasError("SetCommTimeouts() function failed.")
            Exit Sub
        End If
        'Set the Mask for break detect of the port and all communication events.
        If SetCommMask(hPort, EventMasks.RxChar) = 0 Then
            RaiseEvent HasError("SetCommMask() function failed.")
            Exit Sub
        End If

        ' Reached only when every call succeeded; the mask set just above holds only RxChar, so
        ' comm events report received characters alone.
        bConnected = True
        Exit Sub
L0:

    End Sub
    ''' <summary>
    ''' The handle value is kept after closing; OpenPort replaces it on the next open.
    ''' </summary>
    Private Sub ClosePort()
        CloseHandle(hPort)
        bConnected = False
    End Sub
End Class
