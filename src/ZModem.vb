Option Strict Off
Option Explicit On 
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices
''' <summary>
''' The routines here share module-level state. Builders place outgoing bytes in TxBuf and pass a
''' count to clsCommCalls.TxData. Checksum calls are made once the covered bytes have been copied
''' into Buffer. HeaderData holds the four header data bytes, and zLastChar carries the last
''' transmitted byte between the escape routines. Received bytes reach every parser only through
''' TimeOutRead, which drains the PortBuf cache that ZReadPort fills.
''' </summary>
Module ZModem
	
	
	'   _____  _____  EscapeChar
	'  /        ESC /  Escape ASCII chars XON, XOFF, ESC, CR, etc. for
	' / char   ---> / transmit.  If CtrlEsc is TRUE, escape all control
	'/ to send      /  chars.

    Public Structure COMMTIMEOUTS
        ''' <summary>
        ''' Fields of the Win32 COMMTIMEOUTS structure, in milliseconds; it is passed by reference
        ''' to GetCommTimeouts and SetCommTimeouts, so the field order is the marshalled layout.
        ''' </summary>
        Dim ReadIntervalTimeout As Integer
        Dim ReadTotalTimeoutMultiplier As Integer
        Dim ReadTotalTimeoutConstant As Integer
        Dim WriteTotalTimeoutMultiplier As Integer
        Dim WriteTotalTimeoutConstant As Integer
    End Structure
    ''' <summary>
    ''' Passed by reference to GetCommState, SetCommState and BuildCommDCB, so the declared order
    ''' and sizes of these fields are exactly what gets marshalled and must be kept as they are.
    ''' </summary>
    Public Structure DCB
        ''' <summary>
        ''' Win32 expects the size of the structure in this field.
        ''' </summary>
        Dim DCBlength As Integer
        Dim BaudRate As Integer
        Dim Flags As Short
        Dim fDummy2 As Integer
        Dim wReserved As Short
        Dim XonLim As Short
        Dim XoffLim As Short
        Dim ByteSize As Byte
        Dim Parity As Byte
        Dim StopBits As Byte
        Dim XonChar As Byte
        Dim XoffChar As Byte
        Dim ErrorChar As Byte
        Dim EofChar As Byte
        Dim EvtChar As Byte
        Dim wReserved1 As Short
    End Structure
    ''' <summary>
    ''' Filled by ClearCommError; cbInQue and cbOutQue are the byte counts waiting in the driver's
    ''' receive and transmit queues.
    ''' </summary>
    Public Structure COMSTAT
        Dim fBitMask As Integer
        Dim cbInQue As Integer
        Dim cbOutQue As Integer
    End Structure
    ''' <summary>
    ''' Win32 OVERLAPPED layout; hEvent is the handle signalled when an asynchronous operation
    ''' completes.
    ''' </summary>
    Public Structure OVERLAPPED
        Dim Internal As Integer
        Dim InternalHigh As Integer
        Dim offset As Integer
        Dim OffsetHigh As Integer
        Dim hEvent As Integer
    End Structure
    Private OvlE As OVERLAPPED
    Private OvlW As OVERLAPPED
    Private OvlR As OVERLAPPED
	
	
    ''' <summary>
    ''' Win32 serial-port and file calls; those returning Integer report success as nonzero and
    ''' failure as zero.
    ''' </summary>
    Private Declare Function SetCommState Lib "kernel32.dll" (ByVal hCommDev As IntPtr, ByRef lpDCB As DCB) As Integer
    Private Declare Function GetCommState Lib "kernel32.dll" (ByVal hCommDev As IntPtr, ByRef lpDCB As DCB) As Integer
    Private Declare Auto Function BuildCommDCB Lib "kernel32.dll" (ByVal lpDef As String, ByRef lpDCB As DCB) As Integer
    Private Declare Function SetupComm Lib "kernel32.dll" (ByVal hFile As IntPtr, ByVal dwInQueue As Integer, ByVal dwOutQueue As Integer) As Integer
    Private Declare Function SetCommTimeouts Lib "kernel32.dll" (ByVal hFile As IntPtr, ByRef lpCommTimeouts As COMMTIMEOUTS) As Integer
    Private Declare Function GetCommTimeouts Lib "kernel32.dll" (ByVal hFile As IntPtr, ByRef lpCommTimeouts As COMMTIMEOUTS) As Integer
    Private Declare Function ClearCommError Lib "kernel32.dll" (ByVal hFile As IntPtr, ByRef lpErrors As Integer, ByRef lpComStat As COMSTAT) As Integer
    Private Declare Function PurgeComm Lib "kernel32.dll" (ByVal hFile As IntPtr, ByVal dwFlags As Integer) As Integer
    Private Declare Function EscapeCommFunction Lib "kernel32.dll" (ByVal hFile As IntPtr, ByVal ifunc As Integer) As Boolean
    ''' <summary>
    ''' Passing 0 for lpOverlapped makes the write synchronous: it returns only after the bytes are
    ''' handed over, with the count in lpNumberOfBytesWritten.
    ''' </summary>
    Private Declare Function WriteFile Lib "kernel32.dll" (ByVal hFile As IntPtr, ByVal Buffer() As Byte, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As Integer) As Integer
    ''' <summary>
    ''' &lt;Out()&gt; makes the marshaller copy the bytes ReadFile filled back into the managed
    ''' array; with lpOverlapped 0 the read is synchronous and its waiting is governed by the port's
    ''' COMMTIMEOUTS.
    ''' </summary>
    Private Declare Function ReadFile Lib "kernel32.dll" (ByVal hFile As IntPtr, <Out()> ByVal Buffer() As Byte, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As Integer) As Integer
    Private Declare Auto Function CreateFile Lib "kernel32.dll" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As IntPtr
    Private Declare Function CloseHandle Lib "kernel32.dll" (ByVal hObject As IntPtr) As Boolean
    Public Declare Function GetCommModemStatus Lib "kernel32.dll" (ByVal hFile As IntPtr, ByRef lpModemStatus As Integer) As Boolean
    Private Declare Function SetEvent Lib "kernel32.dll" (ByVal hEvent As IntPtr) As Boolean
    Private Declare Auto Function CreateEvent Lib "kernel32.dll" (ByVal lpEventAttributes As IntPtr, ByVal bManualReset As Integer, ByVal bInitialState As Integer, ByVal lpName As String) As IntPtr
    Private Declare Function WaitForSingleObject Lib "kernel32.dll" (ByVal hHandle As IntPtr, ByVal dwMilliseconds As Integer) As Integer
    Private Declare Function GetOverlappedResult Lib "kernel32.dll" (ByVal hFile As IntPtr, ByVal lpOverlapped As Integer, ByRef lpNumberOfBytesTransferred As Integer, ByVal bWait As Integer) As Integer
    Private Declare Function SetCommMask Lib "kernel32.dll" (ByVal hFile As IntPtr, ByVal lpEvtMask As Integer) As Integer
    Private Declare Function SetCommBreak Lib "kernel32.dll" (ByVal hFile As IntPtr) As Boolean
    Private Declare Function ClearCommBreak Lib "kernel32.dll" (ByVal hFile As IntPtr) As Boolean
    Private Declare Function GetFileSize Lib "kernel32.dll" (ByVal hFile As IntPtr, ByRef lpFileSizeHigh As Integer) As Integer
    Private Declare Sub Sleep Lib "kernel32.dll" (ByVal dwMilliseconds As Integer)
    Private Declare Function SetFilePointer Lib "kernel32.dll" (ByVal hFile As Integer, ByVal lDistanceToMove As Integer, ByVal lpDistanceToMoveHigh As Integer, ByVal dwMoveMethod As Integer) As Integer
    Private Const FILE_BEGIN As Integer = 0
    Private Const FILE_CURRENT As Integer = 1
    ''' <summary>
    ''' ASCII carriage return and XON (DC1); SendByte and SendHexHeader declare local constants with
    ''' the same values.
    ''' </summary>
    Private Const cCR As Integer = 13
    Private Const cXON As Integer = 17

    ''' <summary>
    ''' Reads count bytes from hPort into PortBuf starting at StartPos, in chunks of at most 1200
    ''' through the scratch array MidBuf, and returns the sum of the counts ReadFile reported. Each
    ''' chunk goes to its fixed offset StartPos + k*1200, whatever the previous read returned.
    ''' Example: count 3000 gives reads of 1200, 1200 and 600 at offsets 0, 1200 and 2400 from
    ''' StartPos; count 1200 gives a single read done by the tail block.
    ''' </summary>
    Public Function ZReadPort(ByVal StartPos As Integer, ByVal count As Integer) As Integer
        Dim I As Integer
        Dim RetVal As Integer
        Dim OutBytes As Integer
        Dim BytesToRead As Integer
        Dim LastToRead As Integer
        Dim TotalRead As Integer

        Dim LoopIterations As Integer

        BytesToRead = 1200
		
		'--- zero bytes count bug fix ----
		If count = 0 Then
			' A zero count must stop here: otherwise LoopIterations would be 0, (0-1)*1200 < 0
			' would hold and the tail block would read a full 1200 bytes.
			ZReadPort = 0
			Exit Function
		End If

        ' Ceiling division: 2500 bytes give 2 + 1 = 3 iterations.
        LoopIterations = count \ BytesToRead
        If count Mod BytesToRead <> 0 Then
            LoopIterations = LoopIterations + 1
        End If

        TotalRead = 0
       
        ReDim MidBuf(BytesToRead - 1)

        ' Runs LoopIterations-1 full chunks; the last chunk, full or partial, is always read by
        ' the tail block below.
        For I = 1 To LoopIterations - 1
            RetVal = ReadFile(hPort, MidBuf, BytesToRead, OutBytes, 0)
            Array.Copy(MidBuf, 0, PortBuf, StartPos + (I - 1) * BytesToRead, OutBytes)
            Sleep(1)
            TotalRead = TotalRead + OutBytes
        Next I

        ' For any positive count this holds, since the ceiling makes (LoopIterations-1)*1200
        ' smaller than count.
        If (LoopIterations - 1) * BytesToRead < count Then
            LastToRead = count - (LoopIterations - 1) * BytesToRead
            ' MidBuf is resized to the exact remainder so the array length and the requested
            ' length agree.
            ReDim MidBuf(LastToRead - 1)
            RetVal = ReadFile(hPort, MidBuf, LastToRead, OutBytes, 0)
            Array.Copy(MidBuf, 0, PortBuf, StartPos + (LoopIterations - 1) * BytesToRead, OutBytes)
            Sleep(1)
            TotalRead = TotalRead + OutBytes
        End If

        ZReadPort = TotalRead

    End Function
    ''' <summary>
    ''' PortBufLen is the number of valid bytes in PortBuf and PortBufIndex the next one TimeOutRead
    ''' hands out; when the two are equal the cache is empty and the next TimeOutRead refills it
    ''' from offset 0.
    ''' </summary>
    Public PortBufLen As Integer
    Public PortBufIndex As Integer
    ''' <summary>
    ''' Declared with 16385 elements, while refills through TimeOutRead use at most the first 1200.
    ''' </summary>
    Dim PortBuf(16384) As Byte


   
    ''' <summary>
    ''' Returns the next received byte from the PortBuf cache, refilling it with up to 1200 bytes
    ''' when drained. XON and XOFF, plain (17, 19) or with bit 7 set (145, 147), are discarded, so a
    ''' trailing XON after a header never needs an explicit read. Each pass that yields no usable
    ''' byte sleeps 1 ms, and after 101 such passes the function returns ZTIMEOUT. An exception
    ''' jumps to L0, leaving the Integer default 0 as the result.
    ''' </summary>
    Public Function TimeOutRead() As Integer

        'Returns 8 bit raw data, or -2 on timeout.

        Dim msecs As Integer
        Dim Bytesleft As Integer
        On Error GoTo L0

L1:
        ' Refill only once every cached byte is consumed, so unread bytes are never overwritten.
        If PortBufIndex = PortBufLen Then
            Bytesleft = clsCommCalls.GetAvailDataCount()
            If Bytesleft > 0 Then
                ' Capped so that a refill is a single ZReadPort chunk placed at offset 0.
                If Bytesleft > 1200 Then
                    PortBufLen = ZReadPort(0, 1200)
				Else
                    PortBufLen = ZReadPort(0, Bytesleft)
                End If
                ' Left unchanged when nothing was waiting, so the index still equals the length
                ' and the next pass polls the port again.
                PortBufIndex = 0
            End If
        End If

        If PortBufIndex < PortBufLen Then
            ' RxBuf(0) serves as the scratch slot for the byte being examined.
            RxBuf(0) = PortBuf(PortBufIndex)
            PortBufIndex = PortBufIndex + 1
            If (RxBuf(0) <> cXON) And (RxBuf(0) <> 19) And (RxBuf(0) <> 145) And (RxBuf(0) <> 147) Then
                TimeOutRead = RxBuf(0)
                Return TimeOutRead
            End If
        End If

        Sleep(1)
        ' msecs counts passes rather than measured time, and skipped flow-control bytes also count
        ' toward the limit.
        msecs = msecs + 1
        If msecs > 100 Then
            TimeOutRead = ZTIMEOUT
            Exit Function
        End If
        GoTo L1

L0:

    End Function
	
    ''' <summary>
    ''' Returns the ASCII lowercase hex digit for the high nibble, e.g. &amp;HAB -&gt; 171 \ 16 = 10
    ''' -&gt; Asc("a").
    ''' </summary>
    Public Function GetHexHi(ByVal ch As Byte) As Byte

        Dim Temp As Byte

        Temp = ch \ 16

        If Temp < 10 Then
            GetHexHi = Temp + Asc("0")
        Else
            GetHexHi = Temp - 10 + Asc("a")
        End If

    End Function
    ''' <summary>
    ''' Lowercase hex digit for the low nibble; &amp;HFI masks to 15, so &amp;HAB -&gt; 11 -&gt;
    ''' Asc("b"). The lowercase output matches GetHex, which decodes only lowercase letters.
    ''' </summary>
    Public Function GetHexLo(ByVal ch As Byte) As Byte

        Dim Temp As Byte

        Temp = ch And &HFI

        If Temp < 10 Then
            GetHexLo = Temp + Asc("0")
        Else
            GetHexLo = Temp - 10 + Asc("a")
        End If
    End Function
    ''' <summary>
    ''' Reads two hex characters and returns their byte value, or -1 if either read gives a negative
    ''' result such as a timeout. Anything outside 0-9 is taken as a lowercase a-f letter without a
    ''' range check. Example: "3f" -&gt; 3*16 + (102-97+10) = 63.
    ''' </summary>
    Public Function GetHex() As Integer

        Dim v1 As Integer
        Dim v2 As Integer

        ' Get first hex value

        v1 = TimeOutRead
        If v1 < 0 Then
            GetHex = -1
            Exit Function
        End If

        If v1 >= Asc("0") And v1 <= Asc("9") Then
            v1 = v1 - Asc("0")
        Else
            v1 = v1 - Asc("a") + 10
        End If
		
        ' Get second hex value

        v2 = TimeOutRead
        If v2 < 0 Then
            GetHex = -1
            Exit Function
        End If

        If v2 >= Asc("0") And v2 <= Asc("9") Then
            v2 = v2 - Asc("0")
        Else
            v2 = v2 - Asc("a") + 10
        End If

        GetHex = v1 * 16 + v2

    End Function
    ''' <summary>
    ''' Decides whether b must go out as ZDLE plus a modified byte and returns True if so. On every
    ''' path it leaves in zLastChar the byte actually put on the wire: b Xor &amp;H40 when escaped,
    ''' b otherwise. EscapeBlock relies on that. Example: &amp;H11 returns True with zLastChar =
    ''' &amp;H51.
    ''' </summary>
    Public Function EscapeChar(ByVal b As Byte) As Boolean
        Dim b2 As Byte

        Dim OkChar As Boolean
        Dim lClrLastChar As Byte

        b = b And &HFFI

        ' A byte with bit 5 or bit 6 set (ranges &H20-&H7F and &HA0-&HFF) is never escaped, even
        ' in bCtrlEsc mode.
        If b And &H60 Then
            OkChar = False
            zLastChar = b
            EscapeChar = OkChar
            Exit Function
        End If
        b2 = b And &H7FI
        lClrLastChar = zLastChar And &H7FI
        ' With bCtrlEsc every remaining byte is escaped; otherwise only DLE, XON, XOFF, their
        ' bit-7 forms and ZDLE itself are.
        If bCtrlEsc Or (b = &H10) Or (b = cXON) Or (b = &H13) Or (b = &H90) Or (b = &H91) Or (b = &H93) Or (b = ZDLE) Then
            OkChar = True
            zLastChar = b Xor &H40
        Else
            ' A CR, with or without bit 7, is escaped when the previous byte sent had low seven
            ' bits &H40 ('@'). zLastChar holds the transmitted form, so the check sees what the
            ' receiver saw.
            If ((b2 = cCR) And (lClrLastChar = &H40) And (bCtrlEsc = False)) Then
                OkChar = True
                zLastChar = b Xor &H40
            Else
                OkChar = False
                zLastChar = b
            End If
        End If
        EscapeChar = OkChar
    End Function
    ''' <summary>
    ''' Escapes the nTxCount bytes of Buffer into TxBuf and sends them in one TxData call. TxBuf
    ''' needs room for up to 2*nTxCount bytes, since each byte may gain a ZDLE. Example: {&amp;H41,
    ''' &amp;H11} becomes {&amp;H41, ZDLE, &amp;H51} with j = 3.
    ''' </summary>
    Public Sub EscapeBlock()

        Dim i As Integer
        Dim j As Integer

        j = 0
        ' Resetting zLastChar makes the '@'+CR rule start fresh for each block instead of
        ' depending on whatever was sent before.
        zLastChar = 0
        For i = 0 To nTxCount - 1
            Dim ch As Byte
            ch = Buffer(i)
            If EscapeChar(ch) Then
                TxBuf(j) = ZDLE
                j = j + 1
            End If
            TxBuf(j) = zLastChar
            j = j + 1
        Next i
        clsCommCalls.TxData(0, j)

    End Sub
    ''' <summary>
    ''' Escapes one byte by the same rules as EscapeChar, writes the one or two result bytes to
    ''' TxBuf(0..1) and sends them at once. It updates zLastChar so the '@'+CR rule carries across
    ''' calls. Because it overwrites the start of TxBuf, callers must not keep pending data there.
    ''' </summary>
    Public Sub SendByte(ByVal b As Byte)

        'This routine escapes dangerous Zmodem chars while sending the
        'chars. Perhaps an array should be passed in containing the
        'data, but this way ESC code is kept intact (the ultimate answer
        'to compression).

        Const cCR As Integer = &HD
        Const cXON As Integer = &H11
        Dim b2, b3 As Byte
        Dim j As Integer


        b2 = b And &HFFI
        j = 0
        ' Bytes with bit 5 or 6 set skip the blanket control escape and go to the ordinary checks.
        If ((b2 And &H60) <> 0) Then
            GoTo nextcheck
        End If
        If bCtrlEsc = False Then
            GoTo nextcheck
        End If

        ' In bCtrlEsc mode every control byte is sent as ZDLE followed by the byte Xor &H40, e.g.
        ' &H01 -> ZDLE, &H41.
        TxBuf(j) = ZDLE
        j = j + 1
        TxBuf(j) = (b2 Xor &H40)
        j = j + 1
        zLastChar = (b2 Xor &H40)
        GoTo done

nextcheck:
        ' b2 is reused here as the low seven bits of b, so CR matches with or without bit 7.
        b2 = b And &H7FI
        b3 = zLastChar And &H7FI

        If (b = &H10) Or (b = cXON) Or (b = &H13) Or (b = &H90) Or (b = &H91) Or (b = &H93) Or (b = ZDLE) Then
            TxBuf(j) = ZDLE
            j = j + 1
            TxBuf(j) = (b Xor &H40)
            j = j + 1
            zLastChar = (b Xor &H40)
        Else
            If ((b2 = cCR) And (b3 = &H40)) Then
                TxBuf(j) = ZDLE
                j = j + 1
                TxBuf(j) = (b Xor &H40)
                j = j + 1
                zLastChar = b Xor &H40
            Else
                TxBuf(j) = b
                j = j + 1
                zLastChar = b
            End If
        End If
done:
        clsCommCalls.TxData(0, j)


    End Sub
    ''' <summary>
    ''' Sends the AttnLen bytes of Attn, each escaped through SendByte, so every byte costs one
    ''' TxData call.
    ''' </summary>
    Public Sub SendAttn()

        Dim i As Integer

        For i = 0 To AttnLen - 1
            SendByte((Attn(i)))
        Next i

    End Sub
    ''' <summary>
    ''' Sends eight CAN bytes followed by eight &amp;H08 (ASCII backspace) as one unescaped 16-byte
    ''' write.
    ''' </summary>
    Public Sub SendAbort()
        Dim i As Integer

        For i = 0 To 7
            TxBuf(i) = CAN
        Next i
        For i = 0 To 7
            TxBuf(8 + i) = &H8
        Next i
        clsCommCalls.TxData(0, 16)


    End Sub
    ''' <summary>
    ''' Sends ZPAD ZDLE ZBIN raw, then seven bytes escaped one at a time by SendByte: the type byte,
    ''' the four HeaderData bytes and the CRC16Hi/CRC16Lo pair. Buffer receives the same five bytes
    ''' as TxBuf(0..4) before CRC16(0, 5, False) is called.
    ''' </summary>
    Public Sub SendBinaryHeader()

        ' This routine sends a 7 byte binary zmodem header

        Dim i As Integer

       

        TxBuf(0) = ZPAD
        TxBuf(1) = ZDLE
        TxBuf(2) = ZBIN
        clsCommCalls.TxData(0, 3)

        ' TxBuf is reused from index 0 because the three lead-in bytes have already gone out.
        TxBuf(0) = nTxHeaderType
        Buffer(0) = nTxHeaderType

        For i = 0 To 3
            TxBuf(i + 1) = HeaderData(i)
            Buffer(i + 1) = HeaderData(i)
        Next i

        clsCommCalls.CRC16(0, 5, False)
        TxBuf(5) = clsCommCalls.CRC16Hi
        TxBuf(6) = clsCommCalls.CRC16Lo

        ' SendByte builds its output in TxBuf, so the header is sent from a copy.
        Dim Header(6) As Byte
        Array.Copy(TxBuf, Header, 7)
        For i = 0 To 6
            SendByte(Header(i))
        Next i

    End Sub
    ''' <summary>
    ''' Works like SendBinaryHeader but uses ZBIN32 and a four-byte CRC-32 over the five bytes
    ''' mirrored in Buffer. The CRC-32 uses the reflected polynomial &amp;HEDB88320 with an initial
    ''' value of all ones. The CRC bytes are placed most significant first.
    ''' </summary>
    Public Sub SendBinary32Header()

        ' This routine sends a 9 byte binary zmodem header with a 32 bit crc

        Dim i As Integer
        Dim Temp As Integer
        Dim Crc As Integer

        Temp = 0

        TxBuf(0) = ZPAD
        TxBuf(1) = ZDLE
        TxBuf(2) = ZBIN32
        clsCommCalls.TxData(0, 3)

        TxBuf(0) = nTxHeaderType
        Buffer(0) = nTxHeaderType
        Crc = clsCommCalls.InitCrc32(&HEDB88320, &HFFFFFFFF)
        For i = 0 To 3
            TxBuf(i + 1) = HeaderData(i)
            Buffer(i + 1) = HeaderData(i)
        Next i
        Crc = clsCommCalls.AddCrc32(0, 5, Crc)

        TxBuf(5) = ((clsCommCalls.RightShift(Crc, 24)) And &HFFI)
        TxBuf(6) = ((clsCommCalls.RightShift(Crc, 16)) And &HFFI)
        TxBuf(7) = ((clsCommCalls.RightShift(Crc, 8)) And &HFFI)
        TxBuf(8) = ((clsCommCalls.RightShift(Crc, 0)) And &HFFI)

        ' SendByte builds its output in TxBuf, so the header is sent from a copy.
        Dim Header(8) As Byte
        Array.Copy(TxBuf, Header, 9)
        For i = 0 To 8
            SendByte(Header(i))
        Next i

    End Sub
    ''' <summary>
    ''' Builds an all-ASCII header in TxBuf and sends it unescaped in one write. It starts with ZPAD
    ''' ZPAD ZDLE ZHEX, then the type and four data bytes as hex pairs at indexes 4-13 (data byte i
    ''' at 6+2i and 7+2i). The CRC-16 follows as four hex digits at 14-17, then CR and LF. That is
    ''' 20 bytes, or 21 with the trailing XON.
    ''' </summary>
    Public Sub SendHexHeader()

        ' This Routine sends a hex zmodem header

        Const cCR As Integer = &HD
        Const cXON As Integer = &H11
        Dim i As Integer

        'ZDLE, then hex
        TxBuf(0) = ZPAD
        TxBuf(1) = ZPAD
        TxBuf(2) = ZDLE
        TxBuf(3) = ZHEX

        TxBuf(4) = GetHexHi(nTxHeaderType)
        TxBuf(5) = GetHexLo(nTxHeaderType)
        Buffer(0) = nTxHeaderType


        For i = 0 To 3
            TxBuf(2 * i + 6) = GetHexHi(HeaderData(i))
            TxBuf(2 * i + 6 + 1) = GetHexLo(HeaderData(i))
            Buffer(i + 1) = HeaderData(i)
        Next i

        clsCommCalls.CRC16(0, 5, True)
        TxBuf(14) = GetHexHi(clsCommCalls.CRC16Hi)
        TxBuf(15) = GetHexLo(clsCommCalls.CRC16Hi)
        TxBuf(16) = GetHexHi(clsCommCalls.CRC16Lo)
		TxBuf(17) = GetHexLo(clsCommCalls.CRC16Lo)
        TxBuf(18) = cCR
        TxBuf(19) = 138 'LF with parity bit on

        ' ZFIN and ZACK headers end after the line feed; every other type also gets an XON at
        ' index 20.
        If (nTxHeaderType <> ZFIN) And (nTxHeaderType <> ZACK) Then
            TxBuf(20) = cXON
            clsCommCalls.TxData(0, 21)
        Else
            clsCommCalls.TxData(0, 20)
        End If


    End Sub
    ''' <summary>
    ''' Sends a data subpacket with a 16-bit CRC. First come the nTxCount bytes in Buffer, escaped
    ''' by EscapeBlock, then ZDLE and nFrameEnd raw, then the CRC escaped through SendByte. The CRC
    ''' covers the data plus the frame-end byte, the same span GetData16 checks.
    ''' </summary>
    Public Sub SendData16()

        EscapeBlock()
        ' Stored after EscapeBlock so the frame-end byte is covered by the CRC without being sent
        ' as data; Buffer needs room for nTxCount + 1 bytes.
        Buffer(nTxCount) = (nFrameEnd And &HFFI)
        clsCommCalls.CRC16(0, nTxCount + 1, True)

        TxBuf(0) = ZDLE
        TxBuf(1) = nFrameEnd
        clsCommCalls.TxData(0, 2)

        SendByte(clsCommCalls.CRC16Hi)
        SendByte(clsCommCalls.CRC16Lo)

        ' A ZCRCW subpacket is followed by an XON.
        If nFrameEnd = ZCRCW Then
            TxBuf(0) = cXON
            clsCommCalls.TxData(0, 1)
        End If

    End Sub
    ''' <summary>
    ''' Unlike SendData16, takes its nTxCount data bytes from TxBuf. They are copied into Buffer
    ''' first because SendByte overwrites TxBuf(0..1), then sent one escaped byte at a time. After
    ''' ZDLE and nFrameEnd, a CRC-32 over Buffer(0..nTxCount) (data plus frame end) goes out most
    ''' significant byte first, the order GetData32 compares. The CRC stays in module-level
    ''' lCrc32Value.
    ''' </summary>
    Public Sub SendData32()

        Dim i As Integer

        For i = 0 To nTxCount - 1
            Buffer(i) = TxBuf(i)
        Next i
        For i = 0 To nTxCount - 1
            SendByte(Buffer(i))
        Next i

        TxBuf(0) = ZDLE
        TxBuf(1) = nFrameEnd
        clsCommCalls.TxData(0, 2)
		
        Buffer(nTxCount) = (nFrameEnd And &HFFI)
        ' Each subpacket starts a fresh CRC-32 from an initial value of all ones.
        lCrc32Value = clsCommCalls.InitCrc32(&HEDB88320, &HFFFFFFFF)
		
        lCrc32Value = clsCommCalls.AddCrc32(0, nTxCount + 1, lCrc32Value)

        SendByte((clsCommCalls.RightShift(lCrc32Value, 24)) And &HFFI)
        SendByte((clsCommCalls.RightShift(lCrc32Value, 16)) And &HFFI)
        SendByte((clsCommCalls.RightShift(lCrc32Value, 8)) And &HFFI)
        SendByte((clsCommCalls.RightShift(lCrc32Value, 0)) And &HFFI)

        If nFrameEnd = ZCRCW Then
            TxBuf(0) = cXON
            clsCommCalls.TxData(0, 1)
        End If

    End Sub
	
    ''' <summary>
    ''' Assembles HeaderData into an Integer with byte 0 least significant. Example: {&amp;H10,
    ''' &amp;H27, 0, 0} -&gt; &amp;H2710 = 10000.
    ''' </summary>
    Public Function GetLongFromHeader() As Integer

        Dim val As Integer

        val = HeaderData(3)

        val = clsCommCalls.LeftShift(val, 8) + HeaderData(2)
        val = clsCommCalls.LeftShift(val, 8) + HeaderData(1)
        val = clsCommCalls.LeftShift(val, 8) + HeaderData(0)

        GetLongFromHeader = val

    End Function
    ''' <summary>
    ''' Inverse of GetLongFromHeader: 10000 gives HeaderData = {&amp;H10, &amp;H27, 0, 0}.
    ''' </summary>
    Public Sub PutLongIntoHeader(ByVal val As Integer)

        HeaderData(0) = (val And &HFFI)
        HeaderData(1) = ((clsCommCalls.RightShift(val, 8)) And &HFFI)
        HeaderData(2) = ((clsCommCalls.RightShift(val, 16)) And &HFFI)
        HeaderData(3) = ((clsCommCalls.RightShift(val, 24)) And &HFFI)

    End Sub

    ''' <summary>
    ''' Reads one byte with ZDLE decoding; a non-ZDLE byte or a negative TimeOutRead result is
    ''' returned unchanged. After ZDLE, four CANs in a row give GOTCAN. A frame-end code is returned
    ''' Or GOTOR, so callers can spot it with RightShift(value, 8). ZRUB0 and ZRUB1 give &amp;H7F
    ''' and &amp;HFF. A byte with bit 6 set and bit 5 clear is returned Xor 64, e.g. &amp;H51 -&gt;
    ''' &amp;H11. Anything else gives -1.
    ''' </summary>
    Public Function GetZDLE() As Integer
        Dim c As Integer

        c = TimeOutRead

        If c <> ZDLE Then
            GetZDLE = c
            Exit Function
        End If

        c = TimeOutRead

        If c < 0 Then
            GetZDLE = c
            Exit Function
        End If

        ' Each extra CAN is consumed; if fewer than four arrive, the first non-CAN byte is decoded
        ' by the rules below as if it had directly followed ZDLE.
        If c = CAN Then
            c = TimeOutRead
            If c < 0 Then
                GetZDLE = c
                Exit Function
            End If
        End If

        If c = CAN Then
            c = TimeOutRead
            If c < 0 Then
                GetZDLE = c
                Exit Function
            End If
        End If

        If c = CAN Then
            c = TimeOutRead
            If c < 0 Then
                GetZDLE = c
                Exit Function
            End If
        End If

        If c = CAN Then
            GetZDLE = GOTCAN
            Exit Function
        End If

        ' ZCRCE, ZCRCG, ZCRCQ, ZCRCW
        If (c = ZCRCE) Or (c = ZCRCG) Or (c = ZCRCQ) Or (c = ZCRCW) Then
            GetZDLE = c Or GOTOR
            Exit Function
        End If

        ' ZRUB0
        If c = ZRUB0 Then
            GetZDLE = &H7FI
            Exit Function
        End If

        ' ZRUB1
        If c = ZRUB1 Then
            GetZDLE = &HFFI
            Exit Function
        End If

        If c < 0 Then
            GetZDLE = c
            Exit Function
        End If
        If ((c And &H60I) = &H40I) Then
            GetZDLE = c Xor 64

        Else
            GetZDLE = -1
        End If


    End Function
    ''' <summary>
    ''' Parses a hex header after GetHeader has consumed its ZPAD ZPAD ZDLE ZHEX lead-in. The type
    ''' and four data bytes go to nRxHeaderType, HeaderData and Buffer(0..4). CRC16 is run once
    ''' those five bytes are in Buffer, before the two CRC hex pairs are read and compared. Returns
    ''' the header type, or -1 on any read failure or CRC mismatch.
    ''' </summary>
    Public Function GetHexHeader() As Integer

        Dim I As Integer
        Dim temp As Integer
        Dim Crc16H As Byte
        Dim Crc16L As Byte

        'get header type

        temp = GetHex

        If temp = -1 Then
            GetHexHeader = -1
            Exit Function
        Else
            nRxHeaderType = temp
            Buffer(0) = nRxHeaderType
        End If

        ' ZFILE and ZDATA headers reset FileDataCRC32 to False; both binary header readers do the
        ' same.
        If nRxHeaderType = ZFILE Or nRxHeaderType = ZDATA Then
            FileDataCRC32 = False
        End If


        For I = 0 To 3
            'retrieve the four data bytes

            temp = GetHex
            If temp = -1 Then
                GetHexHeader = -1
                Exit Function
            Else
                HeaderData(I) = temp
                Buffer(I + 1) = temp
            End If

        Next I

        ' get crc

        clsCommCalls.CRC16(0, 5, True)

        temp = GetHex
        If temp = -1 Then
            GetHexHeader = -1
            Exit Function
        Else
            Crc16H = temp
        End If

        temp = GetHex
        If temp = -1 Then
            GetHexHeader = -1
            Exit Function
        Else
            Crc16L = temp
        End If

        If ((Crc16H <> clsCommCalls.CRC16Hi Or Crc16L <> clsCommCalls.CRC16Lo)) Then
            GetHexHeader = -1
            Exit Function
        End If
		
		' different implementations may send cr & cr-xoff at end of packet for cares of tandem implementations   

        temp = TimeOutRead
        ' Together with the read above, consumes the two bytes after the CRC; both results are
        ' discarded, so a timeout here does not change the return value, and an XON after them is
        ' dropped later by TimeOutRead's filter.
        temp = TimeOutRead
        GetHexHeader = nRxHeaderType

    End Function
    ''' <summary>
    ''' Parses a ZBIN header after the ZPAD ZDLE ZBIN lead-in, reading each byte through GetZDLE so
    ''' escapes are undone. Data and CRC bytes are rejected when RightShift(Temp, 8) is nonzero,
    ''' which catches GetZDLE values flagged above the low eight bits, such as frame-end codes.
    ''' Returns the type or -1.
    ''' </summary>
    Public Function GetBinaryHeader() As Integer

        Dim Temp As Integer
        Dim I As Integer
        Dim Crc16H As Byte
        Dim Crc16L As Byte


        Temp = GetZDLE

        ' Only a negative result is rejected for the type byte; unlike the data bytes, it is not
        ' checked for bits above the low eight.
        If Temp < 0 Then
            GetBinaryHeader = -1
            Exit Function
        Else
            nRxHeaderType = Temp
            Buffer(0) = nRxHeaderType
        End If

        If nRxHeaderType = ZFILE Or nRxHeaderType = ZDATA Then
            FileDataCRC32 = False
        End If

        For I = 0 To 3
            Temp = GetZDLE
            If clsCommCalls.RightShift(Temp, 8) Then
                GetBinaryHeader = -1
                Exit Function
            Else
                HeaderData(I) = Temp And &HFFI
                Buffer(I + 1) = Temp And &HFFI
            End If
        Next I


        ' Called once the five header bytes are in Buffer and before the CRC bytes are read, so
        ' those reads cannot disturb it.
        clsCommCalls.CRC16(0, 5, True)

        Temp = GetZDLE

        If (clsCommCalls.RightShift(Temp, 8)) Then
            GetBinaryHeader = -1
            Exit Function
        Else
            Crc16H = Temp And &HFFI
        End If

        Temp = GetZDLE
        If (clsCommCalls.RightShift(Temp, 8)) Then
            GetBinaryHeader = -1
            Exit Function
        Else
            Crc16L = Temp And &HFFI
        End If

        If ((Crc16H <> clsCommCalls.CRC16Hi) Or (Crc16L <> clsCommCalls.CRC16Lo)) Then
            GetBinaryHeader = -1
            Exit Function
        End If
        GetBinaryHeader = nRxHeaderType

    End Function
    ''' <summary>
    ''' Parses a ZBIN32 header; the type, four data bytes and four CRC bytes, all read through
    ''' GetZDLE, land in Buffer(0..8). The sent CRC is never extracted. Instead, CRC-32 is run over
    ''' all nine bytes and compared with the fixed CRC-32 residue &amp;HDEBB20E3. Returns the type
    ''' or -1.
    ''' </summary>
    Public Function GetBinaryHeader32() As Integer

        Dim Temp As Integer
        Dim I As Integer

        Temp = GetZDLE
        If Temp < 0 Then
            GetBinaryHeader32 = -1
            Exit Function
        Else
            nRxHeaderType = Temp
            Buffer(0) = nRxHeaderType
        End If

        If nRxHeaderType = ZFILE Or nRxHeaderType = ZDATA Then
            FileDataCRC32 = False
        End If

        For I = 0 To 3
            Temp = GetZDLE
            If clsCommCalls.RightShift(Temp, 8) Then
                GetBinaryHeader32 = -1
                Exit Function
            Else
                HeaderData(I) = Temp And &HFFI
                Buffer(I + 1) = Temp And &HFFI
            End If
        Next I

        Temp = GetZDLE
        If (clsCommCalls.RightShift(Temp, 8)) Then
            GetBinaryHeader32 = -1
            Exit Function
        Else
            Buffer(5) = Temp And &HFFI
        End If

        Temp = GetZDLE
        If (clsCommCalls.RightShift(Temp, 8)) Then
            GetBinaryHeader32 = -1
            Exit Function
        Else
            Buffer(6) = Temp And &HFFI
        End If

        Temp = GetZDLE
        If clsCommCalls.RightShift(Temp, 8) Then
            GetBinaryHeader32 = -1
            Exit Function
        Else
            Buffer(7) = Temp And &HFFI
        End If

        Temp = GetZDLE
        If (clsCommCalls.RightShift(Temp, 8)) Then
            GetBinaryHeader32 = -1
            Exit Function
        Else
            Buffer(8) = Temp And &HFFI
        End If

        lCrc32Value = clsCommCalls.InitCrc32(&HEDB88320, &HFFFFFFFF)
        lCrc32Value = clsCommCalls.AddCrc32(0, 9, lCrc32Value)

        If ((lCrc32Value <> &HDEBB20E3)) Then
            GetBinaryHeader32 = -1
            Exit Function
        End If

        GetBinaryHeader32 = nRxHeaderType

    End Function
    ''' <summary>
    ''' Reads escaped data bytes into Buffer until GetZDLE reports a frame end, a cancel or a
    ''' timeout; nRxCount counts data bytes only. On a frame end, the CRC-16 over data plus
    ''' frame-end byte is checked against the next two bytes: a match returns the GOTCRC code, a
    ''' mismatch -1. GOTCAN returns ZCAN, and ZTIMEOUT or RCDO return ZTIMEOUT. Example: "AB" then
    ''' ZDLE ZCRCW returns GOTCRCW with nRxCount = 2.
    ''' </summary>
    Public Function GetData16() As Integer

        Dim Temp As Integer
        Dim HiCrc As Integer
        Dim LoCrc As Integer

        nRxCount = 0

        Do
            Temp = GetZDLE
            If clsCommCalls.RightShift(Temp, 8) Then
                ' ZCRCE, ZCRCG, ZCRCQ, ZCRCW frame ends
                If (Temp = GOTCRCE) Or (Temp = GOTCRCG) Or (Temp = GOTCRCQ) Or (Temp = GOTCRCW) Then
                    ' Stored at nRxCount without incrementing, so it is covered by the CRC but not
                    ' counted as data; GetFileInfo's loop runs through this index too.
                    Buffer(nRxCount) = (Temp And &HFFI)
                    clsCommCalls.CRC16(0, nRxCount + 1, True)

                    HiCrc = GetZDLE And &HFFI
                    LoCrc = GetZDLE And &HFFI
                    If (HiCrc = clsCommCalls.CRC16Hi) And (LoCrc = clsCommCalls.CRC16Lo) Then
                        Exit Do
                    Else
                        GetData16 = -1
                        Exit Function
                    End If
                End If
                ' Other flagged values that are neither frame ends nor GOTCAN fall through and are
                ' stored as their low byte.
                If (Temp = GOTCAN) Then
                    Temp = ZCAN
                    Exit Do
                End If
            Else
                If Temp = ZTIMEOUT Then
                    Exit Do
                End If
                If Temp = RCDO Then
                    Temp = ZTIMEOUT
                    Exit Do
                End If
            End If
            Buffer(nRxCount) = (Temp) And &HFFI
            nRxCount = nRxCount + 1
        Loop

        GetData16 = Temp

    End Function
    ''' <summary>
    ''' Same loop as GetData16, but a four-byte CRC-32 follows the frame end and is compared most
    ''' significant byte first, matching SendData32's order. lCrc32Value keeps the computed CRC
    ''' afterwards.
    ''' </summary>
    Public Function GetData32() As Integer

        Dim Temp As Integer
        Dim sent_crc_0 As Integer
        Dim sent_crc_1 As Integer
        Dim sent_crc_2 As Integer
        Dim sent_crc_3 As Byte

        nRxCount = 0

        Do
            Temp = GetZDLE
            If clsCommCalls.RightShift(Temp, 8) Then
                ' ZCRCE, ZCRCG, ZCRCQ, ZCRCW frame ends
                If (Temp = GOTCRCE) Or (Temp = GOTCRCG) Or (Temp = GOTCRCQ) Or (Temp = GOTCRCW) Then
                    Buffer(nRxCount) = (Temp And &HFFI)
                    lCrc32Value = clsCommCalls.InitCrc32(&HEDB88320, &HFFFFFFFF)
                    lCrc32Value = clsCommCalls.AddCrc32(0, nRxCount + 1, lCrc32Value)
                    sent_crc_0 = GetZDLE And &HFFI
                    sent_crc_1 = GetZDLE And &HFFI
                    sent_crc_2 = GetZDLE And &HFFI
                    sent_crc_3 = GetZDLE And &HFFI
                    If ((sent_crc_0 = (clsCommCalls.RightShift(lCrc32Value, 24) And &HFFI)) And (sent_crc_1 = (clsCommCalls.RightShift(lCrc32Value, 16) And &HFFI)) And (sent_crc_2 = (clsCommCalls.RightShift(lCrc32Value, 8) And &HFFI)) And (sent_crc_3 = (clsCommCalls.RightShift(lCrc32Value, 0) And &HFFI))) Then
                        Exit Do
                    Else
                        GetData32 = -1
                        Exit Function
                    End If
                End If
                If (Temp = GOTCAN) Then
                    Temp = ZCAN
                    Exit Do
                End If
            Else
                If Temp = ZTIMEOUT Then
                    Exit Do
                End If
                If Temp = RCDO Then
                    Temp = ZTIMEOUT
                    Exit Do
                End If
            End If
            Buffer(nRxCount) = (Temp And &HFFI)
            nRxCount = nRxCount + 1
        Loop


        GetData32 = Temp

    End Function
    ''' <summary>
    ''' Reads the lead-in of the next header and dispatches to GetHexHeader, GetBinaryHeader or
    ''' GetBinaryHeader32, recording the form in HeaderFormat. Accepted starts are ZPAD ZPAD ZDLE
    ''' ZHEX, ZPAD ZDLE ZBIN and ZPAD ZDLE ZBIN32, optionally preceded by "rz" and CR. The first
    ''' byte read must already be ZPAD, 'r' or GOTCAN, so a caller has to retry past noise. Every
    ''' failure sets nRxHeaderType to -1 and returns -1.
    ''' </summary>
    Public Function GetHeader() As Integer

        Dim Temp As Integer

        Temp = TimeOutRead

        If (Temp <> ZPAD) And (Temp <> &H72) And (Temp <> GOTCAN) Then
            nRxHeaderType = -1
            GetHeader = -1
            Exit Function
        End If

        If Temp = GOTCAN Then
            nRxHeaderType = ZCAN
            GetHeader = GOTCAN
            Exit Function
        End If

        ' skip the "rz" + CR that may come ahead of the first header
        If Temp = &H72 Then
            ' The 'z' and CR are read without checking their values; only the third byte is
            ' required to be ZPAD.
            Temp = TimeOutRead
            Temp = TimeOutRead
            Temp = TimeOutRead
            If Temp <> ZPAD Then
                nRxHeaderType = -1
                GetHeader = -1
                Exit Function
            End If
        End If

        ' This byte decides the form: a second ZPAD means a hex header, ZDLE a binary one.
        Temp = TimeOutRead

        If Temp = ZPAD Then
            Temp = TimeOutRead
            If Temp <> ZDLE Then
                nRxHeaderType = -1
                GetHeader = -1
                Exit Function
            End If

            Temp = TimeOutRead
            If Temp <> ZHEX Then
                nRxHeaderType = -1
                GetHeader = -1
                Exit Function
            End If

            HeaderFormat = ZHEX
            GetHeader = GetHexHeader
        ElseIf Temp = ZDLE Then
            Temp = TimeOutRead
            If Temp = ZBIN Then
                HeaderFormat = ZBIN
                GetHeader = GetBinaryHeader
            ElseIf Temp = ZBIN32 Then
                HeaderFormat = ZBIN32
                GetHeader = GetBinaryHeader32
            Else
                nRxHeaderType = -1
                GetHeader = -1
            End If
        Else
            nRxHeaderType = -1
            GetHeader = -1
        End If

    End Function
    ''' <summary>
    ''' Opens aSrcFileName(FileIndexVal) under sWorkDir for reading and records its size and its
    ''' count of 1024-byte blocks. It then builds the ZFILE subpacket in Buffer, with nTxCount as
    ''' its length. Returns False if the file cannot be opened. Example: "DIR\A.TXT" of 2500 bytes
    ''' gives 3 blocks and "dir/a.txt", NUL, "2500", NUL, so nTxCount = 15.
    ''' </summary>
    Public Function CreateFileInfo(ByVal FileIndexVal As Integer) As Boolean

        Dim Sloop As Integer
        Dim i As Integer
        Dim sFileSize As String

        sFileName = sWorkDir & "\" & aSrcFileName(FileIndexVal)
        ' Share mode 0 denies other opens of the file while this handle is open.
        lFileHandle = CreateFile(sFileName, GENERIC_READ, 0, 0, OPEN_EXISTING, FILE_ATTRIBUTE_NORMAL, 0)

        If lFileHandle.ToInt32() = INVALID_HANDLE_VALUE Then
            CreateFileInfo = False
        Else
            lFileSize = GetFileSize(lFileHandle, Sloop)
            lXferCurrFileSize = lFileSize
            sXferCurrFileName = aSrcFileName(FileIndexVal)
            lXferCurrBytes = 0

            ' Ceiling division: 2500 bytes give 2 + 1 = 3 blocks.
            lTotalBlocks = lFileSize \ 1024
            If lFileSize Mod 1024 <> 0 Then
                lTotalBlocks = lTotalBlocks + 1
            End If

            nTxCount = 0
            sFileName = aSrcFileName(FileIndexVal)
            ' Only A-Z are lowercased (adding &H20), and backslash (92) becomes '/'; every other
            ' character is stored as its Asc value.
            For i = 1 To VB.Len(sFileName)
                If VB.Asc(VB.Mid(sFileName, i, 1)) >= &H41 And VB.Asc(VB.Mid(sFileName, i, 1)) <= &H5AI Then
                    Buffer(nTxCount) = (VB.Asc(VB.Mid(sFileName, i, 1)) - &H41 + &H61I)
                ElseIf VB.Asc(VB.Mid(sFileName, i, 1)) = 92 Then
                    Buffer(nTxCount) = &H2FI
                Else
                    Buffer(nTxCount) = VB.Asc(VB.Mid(sFileName, i, 1))
                End If
                nTxCount = nTxCount + 1
            Next i

            ' NUL ends the name; the decimal size follows and is also NUL-terminated.
            Buffer(nTxCount) = 0
            nTxCount = nTxCount + 1

            sFileSize = "" & CStr(lFileSize)
            For i = 1 To VB.Len(sFileSize)
                Buffer(nTxCount) = VB.Asc(VB.Mid(sFileSize, i, 1))
                nTxCount = nTxCount + 1
            Next i

            Buffer(nTxCount) = 0
            nTxCount = nTxCount + 1


            CreateFileInfo = True
        End If

    End Function
    ''' <summary>
    ''' Parses a received ZFILE subpacket in Buffer(0..nRxCount). The name runs up to the first NUL;
    ''' ':' and '\' are dropped from it, and '/' clears what was gathered so far. Decimal size
    ''' digits are then accumulated until the next NUL or space, skipping other bytes. Example:
    ''' "dir/a.txt", NUL, "2500", NUL gives sFileName "a.txt" and lFileSize 2500.
    ''' </summary>
    Public Sub GetFileInfo()

        Dim OkFileName As Boolean


        Dim i As Integer

        lFileSize = 0
        OkFileName = True
        sFileName = ""

        For i = 0 To nRxCount
            If (Buffer(i) <> Asc(":")) And (Buffer(i) <> 92) And (Buffer(i) <> 47) And OkFileName And (Buffer(i) <> 0) Then
                sFileName = sFileName & VB.Chr(Buffer(i))
            ElseIf (OkFileName = True) And (Buffer(i) = 47) Then
                ' keep only the last component of a sender-side path
                sFileName = ""
            ElseIf (OkFileName = True) And ((Buffer(i) = 0) Or (Buffer(i) = 32)) Then
                OkFileName = False
            ElseIf (OkFileName = False) And ((Buffer(i) >= 48) And (Buffer(i) <= 57)) Then
                lFileSize = 10 * lFileSize + Buffer(i) - 48

            ElseIf (OkFileName = False) And ((Buffer(i) = 0) Or (Buffer(i) = 32)) Then
                Exit For
            End If
        Next i

        sXferCurrFileName = sFileName
        lXferCurrFileSize = lFileSize
        lXferCurrBytes = 0


    End Sub
    ''' <summary>
    ''' Writes the nRxCount received data bytes from Buffer synchronously (lpOverlapped 0), so they
    ''' land at the handle's current file position and successive calls append in order.
    ''' </summary>
    Public Sub SaveToFile()

        Dim lTemp As Integer
        Dim lRetVal As Integer

        OvlW.offset = lCurrOffset
        lRetVal = WriteFile(lFileHandle, Buffer, nRxCount, lTemp, 0)

    End Sub
	
End Module
