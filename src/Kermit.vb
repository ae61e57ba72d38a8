Imports System.Runtime.InteropServices
Imports System.Collections.Generic

Module Kermit

    'kermit subroutine
    'define constant

    Private Const FILE_BEGIN As Integer = 0
    Private Const FILE_CURRENT As Integer = 1

    'Kermit negotiation parameters

    Private MaxPacketLen As Integer
    Private MaxTimeout As Integer
    Private PadCount As Integer
    Private PadChar As Byte
    Private Terminator As Byte
    Private CtrlPrefix As Byte
    Private HibitPrefix As Byte
    ''' <summary>
    ''' Holds the ASCII digit of the check type. 49, 50 and 51 select the one-, two- and
    ''' three-character checks in SendPacket and ReadPacket, and GetCheckLen maps any other value to
    ''' 5.
    ''' </summary>
    Private CheckType As Byte
    Private RepeatPrefix As Byte
    Private CapabilitiesMask As Byte
    Private WindowSize As Integer
    Private MaxLongPacketLen As Integer
    ''' <summary>
    ''' NegoPara switches this on only for an acceptable RepeatPrefix, and GetInitPara switches it
    ''' off when the peer's init is too short to carry one. ReadData and SaveData use it to decide
    ''' whether repeat sequences are encoded or decoded.
    ''' </summary>
    Private bUseRepeat As Boolean
    Private bUseHiBit As Boolean
    ''' <summary>
    ''' Index in Buffer where a received packet's data begins: 4 after a normal header, 7 after a
    ''' long one. ReadPacket sets it and SaveData, GetInitPara and GetFileInfo read from it, so they
    ''' must run after the packet they parse has been read.
    ''' </summary>
    Private BufStart As Integer

    'Capabilities mask bits
    Private Const LastMask As Integer = 0
    ''' <summary>
    ''' GetInitPara and NegoPara test the values 2 and 4 as literals, so changing these constants
    ''' does not change their behaviour.
    ''' </summary>
    Private Const LongPacket As Integer = 2
    Private Const SlidingWindows As Integer = 4
    Private Const APacket As Integer = 8

    'Com port structure

    Structure DCB       'Device control block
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


    Structure COMMTIMEOUTS
        Dim ReadIntervalTimeout As Integer
        Dim ReadTotalTimeoutMultiplier As Integer
        Dim ReadTotalTimeoutConstant As Integer
        Dim WriteTotalTimeoutMultiplier As Integer
        Dim WriteTotalTimeoutConstant As Integer
    End Structure

    Structure COMSTAT
        Dim fBitMask As Integer
        Dim cbInQue As Integer
        Dim cbOutQue As Integer
    End Structure


    Structure OVERLAPPED
        Dim Internal As Integer
        Dim InternalHigh As Integer
        Dim offset As Integer
        Dim OffsetHigh As Integer
        Dim hEvent As Integer
    End Structure

    'declare win32 API

    Private Declare Function SetCommState Lib "kernel32" (ByVal hCommDev As IntPtr, ByRef lpDCB As DCB) As Integer

    Private Declare Function GetCommState Lib "kernel32" (ByVal hCommDev As IntPtr, ByRef lpDCB As DCB) As Integer
    Private Declare Auto Function BuildCommDCB Lib "kernel32" (ByVal lpDef As String, ByRef lpDCB As DCB) As Integer
    Private Declare Function SetupComm Lib "kernel32" (ByVal hFile As IntPtr, ByVal dwInQueue As Integer, ByVal dwOutQueue As Integer) As Integer
    Private Declare Function SetCommTimeouts Lib "kernel32" (ByVal hFile As IntPtr, ByRef lpCommTimeouts As COMMTIMEOUTS) As Integer
    Private Declare Function GetCommTimeouts Lib "kernel32" (ByVal hFile As IntPtr, ByRef lpCommTimeouts As COMMTIMEOUTS) As Integer
    Private Declare Function ClearCommError Lib "kernel32" (ByVal hFile As IntPtr, ByRef lpErrors As Integer, ByRef lpComStat As COMSTAT) As Integer
    Private Declare Function PurgeComm Lib "kernel32" (ByVal hFile As IntPtr, ByVal dwFlags As Integer) As Integer
    Private Declare Function EscapeCommFunction Lib "kernel32" (ByVal hFile As IntPtr, ByVal ifunc As Integer) As Boolean

    Private Declare Function WriteFile Lib "kernel32" (ByVal hFile As IntPtr, ByVal Buffer() As Byte, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As Integer) As Integer
    Private Declare Function ReadFile Lib "kernel32" (ByVal hFile As IntPtr, <Out()> ByVal Buffer() As Byte, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As Integer) As Integer
    Private Declare Auto Function CreateFile Lib "kernel32" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As IntPtr
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Boolean

    Public Declare Function GetCommModemStatus Lib "kernel32" (ByVal hFile As IntPtr, ByRef lpModemStatus As Integer) As Boolean
    Private Declare Function SetEvent Lib "kernel32" (ByVal hEvent As IntPtr) As Boolean
    Private Declare Auto Function CreateEvent Lib "kernel32" (ByVal lpEventAttributes As IntPtr, ByVal bManualReset As Integer, ByVal bInitialState As Integer, ByVal lpName As String) As IntPtr
    Private Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As IntPtr, ByVal dwMilliseconds As Integer) As Integer
    Private Declare Function GetOverlappedResult Lib "kernel32" (ByVal hFile As IntPtr, ByVal lpOverlapped As Integer, ByRef lpNumberOfBytesTransferred As Integer, ByVal bWait As Integer) As Integer
    Private Declare Function SetCommMask Lib "kernel32" (ByVal hFile As IntPtr, ByVal lpEvtMask As Integer) As Integer

    Private Declare Function SetCommBreak Lib "kernel32" (ByVal hFile As IntPtr) As Boolean
    Private Declare Function ClearCommBreak Lib "kernel32" (ByVal hFile As IntPtr) As Boolean
    Private Declare Function GetFileSize Lib "kernel32" (ByVal hFile As IntPtr, ByRef lpFileSizeHigh As Integer) As Integer
    Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)

    Private Declare Function SetFilePointer Lib "kernel32" (ByVal hFile As Integer, ByVal lDistanceToMove As Integer, ByVal lpDistanceToMoveHigh As Integer, ByVal dwMoveMethod As Integer) As Integer


    'declare Kermit Variables

    Dim FileBuf(4096) As Byte
    ''' <summary>
    ''' GetChar refills it from offset 0 with at most 1600 bytes. PortBufIndex runs from 0 up to
    ''' PortBufLen as bytes are handed out, and equal values mean nothing is left.
    ''' </summary>
    Dim PortBuf(4096) As Byte
    Public PortBufLen As Integer
    Public PortBufIndex As Integer
    Private dc As Integer

    ''' <summary>
    ''' Reads count bytes from hPort into PortBuf at StartPos, in reads of at most 1200 bytes
    ''' through MidBuf, and returns the total the reads reported. Example: count 2500 gives
    ''' BlockCount 3, so the loop reads 1200 bytes to offsets 0 and 1200 and the final read takes
    ''' 100 bytes to offset 2400.
    ''' </summary>
    Public Function kReadPort(ByVal StartPos As Integer, ByVal count As Integer) As Integer
        Dim Data As Integer
        Dim dwBytesRead As Integer
        Dim i As Integer
        Dim TotalByteRead As Integer
        Dim BlockCount As Integer
        Dim unitsize As Integer
        Dim LastSize As Integer

        unitsize = 1200

        If count = 0 Then
            kReadPort = 0
            Exit Function
        End If
        BlockCount = count \ unitsize
        If count Mod unitsize <> 0 Then
            BlockCount = BlockCount + 1
        End If
        TotalByteRead = 0
        ReDim MidBuf(unitsize - 1)
        For i = 1 To BlockCount - 1
            Data = ReadFile(hPort, MidBuf, unitsize, dwBytesRead, 0)
            Array.Copy(MidBuf, 0, PortBuf, StartPos + (i - 1) * unitsize, dwBytesRead)
            Sleep(1)
            TotalByteRead = TotalByteRead + dwBytesRead
        Next
        ' BlockCount is count divided by 1200 rounded up, so this holds whenever count is above
        ' zero. With count 2400, BlockCount is 2, the loop reads one block and this branch reads
        ' the second full 1200.
        If (BlockCount - 1) * unitsize < count Then
            LastSize = count - (BlockCount - 1) * unitsize
            ReDim MidBuf(LastSize - 1)
            Data = ReadFile(hPort, MidBuf, LastSize, dwBytesRead, 0)
            Array.Copy(MidBuf, 0, PortBuf, StartPos + (BlockCount - 1) * unitsize, dwBytesRead)
            Sleep(1)
            TotalByteRead = TotalByteRead + dwBytesRead
        End If
        kReadPort = TotalByteRead
    End Function

    ''' <summary>
    ''' Puts the next received byte in RxBuf(0) and returns True, refilling PortBuf when it is used
    ''' up. With nothing to read it sleeps 1 ms and retries, and it returns False after 101 empty
    ''' passes, which ReadPacket treats as a timeout.
    ''' </summary>
    Public Function GetChar() As Boolean
        Dim nDelayCount As Integer
        Dim nTotalBytesAvail As Integer
        nDelayCount = 0
WaitDataLabel:

        If PortBufIndex = PortBufLen Then
            nTotalBytesAvail = clsCommCalls.GetAvailDataCount
            If nTotalBytesAvail > 0 Then
                ' The cap of 1600 means a refill from offset 0 always fits in PortBuf.
                If nTotalBytesAvail > 1600 Then
                    PortBufLen = kReadPort(0, 1600)
                Else
                    PortBufLen = kReadPort(0, nTotalBytesAvail)
                End If
                PortBufIndex = 0
            End If
        End If

        If PortBufIndex < PortBufLen Then
            RxBuf(0) = PortBuf(PortBufIndex)
            PortBufIndex = PortBufIndex + 1
            GetChar = True
            Exit Function
        Else
            Sleep(1)
            nDelayCount = nDelayCount + 1
            If nDelayCount > 100 Then
                GetChar = False
                Exit Function
            Else
                GoTo WaitDataLabel
            End If
        End If
    End Function
    ''' <summary>
    ''' Loads nine fixed bytes into Buffer and sends them as the data of a packet of type 69 with
    ''' the current LocalPacketNo. The sequence number is not advanced here.
    ''' </summary>
    Public Sub SendAbort()
        Buffer(0) = 67
        Buffer(1) = 97
        Buffer(2) = 110
        Buffer(3) = 99
        Buffer(4) = 101
        Buffer(5) = 108
        Buffer(6) = 108
        Buffer(7) = 101
        Buffer(8) = 100
        SendPacket(69, LocalPacketNo, 9) ' GOSUB SendPacket
    End Sub

    ''' <summary>
    ''' Shifts a value up by SP into the printable range used for length, sequence, count and check
    ''' fields. UnChar undoes it, so UnChar(ToChar(x)) equals x.
    ''' </summary>
    Public Function ToChar(ByVal ch As Byte) As Integer
        ToChar = ch + SP
    End Function


    Public Function UnChar(ByVal ch As Byte) As Integer
        UnChar = ch - SP
    End Function

    ''' <summary>
    ''' Flips bit 6, which maps a control code to a printable character and back: 13 becomes 77 and
    ''' 77 becomes 13. Bit 7 is left as it is.
    ''' </summary>
    Public Function Ctrl(ByVal ch As Byte) As Integer
        Ctrl = ch Xor 64
    End Function

    ''' <summary>
    ''' Sequence numbers wrap modulo 64, so 63 goes to 0.
    ''' </summary>
    Public Function Inc64(ByVal W As Integer) As Integer
        Inc64 = (W + 1) Mod 64
    End Function

    ''' <summary>
    ''' Undoes Inc64: 0 goes back to 63, and any other value drops by one.
    ''' </summary>
    Public Function Dec64(ByVal W As Integer) As Integer
        Dim dc As Integer
        dc = W - 1
        If dc < 0 Then
            dc = 63
        End If
        Dec64 = dc
    End Function


    ''' <summary>
    ''' True for codes 0 to 31 and for DEL. Bit 7 is not masked off, so 141 does not count as a
    ''' control code here.
    ''' </summary>
    Public Function IsCtl(ByVal c As Integer) As Boolean
        If c <= 31 Or c = DEL Then
            IsCtl = True
        Else
            IsCtl = False
        End If
    End Function

    ''' <summary>
    ''' Tests bit 7 only: 200 gives True and 72 gives False.
    ''' </summary>
    Public Function IsHiBit(ByVal c As Integer) As Boolean
        If c And 128 Then
            IsHiBit = True
        Else
            IsHiBit = False
        End If
    End Function

    ''' <summary>
    ''' Returns the number of check characters plus 2 for the sequence and type fields, which is
    ''' what LEN counts besides the data. Check type 1 gives 3, type 2 gives 4, and any other value,
    ''' type 3 included, gives 5.
    ''' </summary>
    Public Function GetCheckLen() As Integer
        If CheckType = 49 Then      'ASCII 1
            GetCheckLen = 3
        ElseIf CheckType = 50 Then      'ASCII 2
            GetCheckLen = 4
        Else
            GetCheckLen = 5
        End If
    End Function

    ''' <summary>
    ''' Adds to the running sum only for check types 1 and 2. Type 3 ignores it and computes a CRC
    ''' over the whole span afterwards. CheckSum must be reset to 0 before each packet.
    ''' </summary>
    Public Sub UpdateCheck(ByVal b As Byte)
        If CheckType = 49 Or CheckType = 50 Then
            CheckSum = CheckSum + b
        End If
    End Sub

    ''' <summary>
    ''' Frames the first DataLen bytes of Buffer, which must already be encoded, into TxBuf as mark,
    ''' header, data, check and Terminator, then sends it with TxData. A normal header is used when
    ''' n fits below MAXPACKSIZ. Otherwise a long header is built, with LEN set to zero, a
    ''' two-character extended length and its own header check.
    ''' </summary>
    Public Sub SendPacket(ByVal PacketType As Byte, ByVal PacketNo As Integer, ByVal DataLen As Integer)

        Dim i As Integer
        Dim HeaderCheck As Integer
        Dim n As Integer
        ' Padding goes out in its own TxData call before TxBuf is reused for the packet from index
        ' 0.
        If PadCount > 0 Then
            For i = 0 To PadCount - 1
                TxBuf(i) = PadChar
            Next i
            clsCommCalls.TxData(0, PadCount)
        End If
        TxBuf(0) = SOH
        ' n is what LEN counts after itself. Example: 9 data bytes with check type 1 give n = 12,
        ' sent as ToChar(12).
        n = DataLen + GetCheckLen()
        CheckSum = 0
        If n < MAXPACKSIZ Then
            TxBuf(1) = ToChar(n)
            UpdateCheck(TxBuf(1))
            TxBuf(2) = ToChar(PacketNo)
            UpdateCheck(TxBuf(2))
            TxBuf(3) = PacketType
            UpdateCheck(TxBuf(3))
            nTxCount = 4
        Else
            ' The header check, like the block check, sums the five characters as sent.
            HeaderCheck = 0
            TxBuf(1) = ToChar(0)
            UpdateCheck(TxBuf(1))
            HeaderCheck = HeaderCheck + TxBuf(1)
            TxBuf(2) = ToChar(PacketNo)
            UpdateCheck(TxBuf(2))
            HeaderCheck = HeaderCheck + TxBuf(2)
            TxBuf(3) = PacketType
            UpdateCheck(TxBuf(3))
            HeaderCheck = HeaderCheck + TxBuf(3)
            ' LENX1 and LENX2 count the data and the check characters, not SEQ and TYPE.
            TxBuf(4) = ToChar((n - 2) \ 95)
            UpdateCheck(TxBuf(4))
            HeaderCheck = HeaderCheck + TxBuf(4)
            TxBuf(5) = ToChar((n - 2) Mod 95)
            UpdateCheck(TxBuf(5))
            HeaderCheck = HeaderCheck + TxBuf(5)
            ' Folds bits 6 and 7 of the header sum into the low six bits. Example: a sum of 200
            ' gives (200 + 3) And 63 = 11.
            HeaderCheck = (HeaderCheck + (clsCommCalls.RightShift(HeaderCheck And 192, 6))) And 63
            TxBuf(6) = ToChar(HeaderCheck)
            UpdateCheck(TxBuf(6))
            nTxCount = 7
        End If
        ' Data bytes enter the sum as they stand, since ReadData has already made them printable.
        For i = 0 To DataLen - 1
            TxBuf(nTxCount) = Buffer(i)
            nTxCount = nTxCount + 1
            UpdateCheck(Buffer(i))
        Next i
        ' Type 1 takes the low 8 bits of the sum, adds bits 6 and 7 back in, and keeps 6 bits.
        ' Example: a sum of 456 masks to 200 and is sent as ToChar(11).
        If CheckType = 49 Then
            CheckSum = CheckSum And 255
            CheckSum = (clsCommCalls.RightShift(CheckSum, 6) + CheckSum) And 63
            TxBuf(nTxCount) = ToChar(CheckSum)
            nTxCount = nTxCount + 1
        ElseIf CheckType = 50 Then
            TxBuf(nTxCount) = ToChar((clsCommCalls.RightShift(CheckSum, 6)) And 63)
            nTxCount = nTxCount + 1
            TxBuf(nTxCount) = ToChar((CheckSum) And 63)
            nTxCount = nTxCount + 1
        ElseIf CheckType = 51 Then
            clsCommCalls.CRC16(0, nTxCount, True) '/* calculates a new running crc16 value */
            TxBuf(nTxCount) = ToChar((clsCommCalls.RightShift(clsCommCalls.nCRC16, 12)) And 63)
            nTxCount = nTxCount + 1
            TxBuf(nTxCount) = ToChar((clsCommCalls.RightShift(clsCommCalls.nCRC16, 6)) And 63)
            nTxCount = nTxCount + 1
            TxBuf(nTxCount) = ToChar((clsCommCalls.nCRC16) And 63)
            nTxCount = nTxCount + 1
        End If
        ' The terminator follows the check and is not counted in LEN.
        TxBuf(nTxCount) = Terminator
        nTxCount = nTxCount + 1

        clsCommCalls.TxData(0, nTxCount)
    End Sub

    ''' <summary>
    ''' Receives one packet: it skips bytes until SOH, reads a normal or long header, stores the
    ''' data raw in Buffer from BufStart and verifies the block check. It returns True only when
    ''' every byte arrived and every check matched. On any timeout or mismatch it returns False at
    ''' once, leaving the fields read so far, so callers must not use RxPacketNo or the data after
    ''' False.
    ''' </summary>
    Public Function ReadPacket()
        Dim i As Integer
        Dim HeaderCheck As Integer
        ' RxPacketType stays Q when the read fails before the type field arrives.
        RxPacketType = Asc("Q")
        CheckSum = 0
ReadPacketLabel:
        If GetChar() = True Then
            ' Any byte other than SOH, including leftovers of a broken packet, is dropped here.
            ' The loop ends only on SOH or a GetChar timeout.
            If RxBuf(0) <> SOH Then
                GoTo ReadPacketLabel
            End If
        Else
            ReadPacket = False
            Exit Function
        End If
        If GetChar() = False Then
            ReadPacket = False
            Exit Function
        End If
        Buffer(0) = 1
        CheckSum = 0
        ' A LEN of zero after UnChar marks a long packet.
        If UnChar(RxBuf(0)) = 0 Then
            ' A long packet: the header check and the block check sum the characters as received,
            ' from LEN on, and LENX1 and LENX2 count the data and the check characters.
            Buffer(1) = 0
            UpdateCheck(RxBuf(0))
            HeaderCheck = RxBuf(0)
            If GetChar() = False Then
                ReadPacket = False
                Exit Function
            End If
            RxPacketNo = UnChar(RxBuf(0))
            UpdateCheck(RxBuf(0))
            HeaderCheck = HeaderCheck + RxBuf(0)
            Buffer(2) = UnChar(RxBuf(0))
            If GetChar() = False Then
                ReadPacket = False
                Exit Function
            End If
            RxPacketType = RxBuf(0)
            UpdateCheck(RxBuf(0))
            HeaderCheck = HeaderCheck + RxPacketType
            Buffer(3) = UnChar(RxBuf(0))
            If GetChar() = False Then
                ReadPacket = False
                Exit Function
            End If
            ' The data length is LENX1 * 95 + LENX2 minus the check characters. Example with type
            ' 1: ToChar(10) and ToChar(51) give 1001 - 1 = 1000 data bytes.
            RxPacketLen = 95 * UnChar(RxBuf(0))
            UpdateCheck(RxBuf(0))
            HeaderCheck = HeaderCheck + RxBuf(0)
            Buffer(4) = UnChar(RxBuf(0))
            If GetChar() = False Then
                ReadPacket = False
                Exit Function
            End If
            RxPacketLen = RxPacketLen + UnChar(RxBuf(0)) - (GetCheckLen() - 2)
            UpdateCheck(RxBuf(0))
            HeaderCheck = HeaderCheck + RxBuf(0)
            HeaderCheck = (HeaderCheck + clsCommCalls.RightShift(HeaderCheck And 192, 6)) And 63
            Buffer(5) = UnChar(RxBuf(0))
            If GetChar() = False Then
                ReadPacket = False
                Exit Function
            End If
            ' The header check is verified before any data is read. On a mismatch the rest of the
            ' packet stays unread and is discarded by the next call's search for SOH.
            If UnChar(RxBuf(0)) <> HeaderCheck Then
                ReadPacket = False
                Exit Function
            End If
            UpdateCheck(RxBuf(0))
            Buffer(6) = UnChar(RxBuf(0))
            BufStart = 7
        Else
            ' The data length is LEN less the sequence, type and check fields. Example: a LEN
            ' character of ToChar(12) with type 1 gives 9 data bytes.
            RxPacketLen = UnChar(RxBuf(0)) - GetCheckLen()
            UpdateCheck(RxBuf(0))
            Buffer(1) = UnChar(RxBuf(0))
            If GetChar() = False Then
                ReadPacket = False
                Exit Function
            End If
            RxPacketNo = UnChar(RxBuf(0))
            UpdateCheck(RxBuf(0))
            Buffer(2) = UnChar(RxBuf(0))
            If GetChar() = False Then
                ReadPacket = False
                Exit Function
            End If
            RxPacketType = RxBuf(0)
            UpdateCheck(RxBuf(0))
            Buffer(3) = RxBuf(0)
            BufStart = 4
        End If

        ' Data is stored as received, prefixes included; SaveData, GetInitPara or GetFileInfo
        ' interpret it later.
        For i = 0 To RxPacketLen - 1
            If GetChar() = False Then
                ReadPacket = False
                Exit Function
            End If
            Buffer(BufStart + i) = RxBuf(0)
            UpdateCheck(RxBuf(0))
        Next i
        ' A zero byte is written after the data, and nRxCount carries the length for the decoding
        ' routines.
        Buffer(BufStart + RxPacketLen) = 0
        nRxCount = RxPacketLen
        ' Each branch rebuilds the check with the same formula SendPacket uses and compares it
        ' character by character against what arrived.
        If CheckType = 49 Then
            CheckSum = CheckSum And 255
            CheckSum = (clsCommCalls.RightShift(CheckSum, 6) + CheckSum) And 63
            If GetChar() = False Then
                ReadPacket = False
                Exit Function
            End If
            If CheckSum <> UnChar(RxBuf(0)) Then
                ReadPacket = False
                Exit Function
            End If
        ElseIf CheckType = 50 Then
            If GetChar() = False Then
                ReadPacket = False
                Exit Function
            End If
            If (clsCommCalls.RightShift(CheckSum, 6) And 63) <> UnChar(RxBuf(0)) Then
                ReadPacket = False
                Exit Function
            End If
            If GetChar() = False Then
                ReadPacket = False
                Exit Function
            End If
            If (CheckSum And 63) <> UnChar(RxBuf(0)) Then
                ReadPacket = False
                Exit Function
            End If
        ElseIf CheckType = 51 Then
            ' CRC16 gets the range from 0 to the end of the data, matching the range SendPacket
            ' passes before its check.
            clsCommCalls.CRC16(0, BufStart + RxPacketLen, True)
            If GetChar() = False Then
                ReadPacket = False
                Exit Function
            End If
            If ((clsCommCalls.RightShift(clsCommCalls.nCRC16, 12)) And 63) <> UnChar(RxBuf(0)) Then
                ReadPacket = False
                Exit Function
            End If
            If GetChar() = False Then
                ReadPacket = False
                Exit Function
            End If
            If ((clsCommCalls.RightShift(clsCommCalls.nCRC16, 6)) And 63) <> UnChar(RxBuf(0)) Then
                ReadPacket = False
                Exit Function
            End If
            If GetChar() = False Then
                ReadPacket = False
                Exit Function
            End If
            If (clsCommCalls.nCRC16 And 63) <> UnChar(RxBuf(0)) Then
                ReadPacket = False
                Exit Function
            End If
        End If

        ReadPacket = True
    End Function

    ''' <summary>
    ''' Uses the same block reading as kReadPort, but reads from lFileHandle into FileBuf and
    ''' advances lCurrOffset by the bytes read. A return of 0 is what ReadData takes as end of file.
    ''' </summary>
    Public Function KReadFile(ByVal StartPos As Integer, ByVal count As Integer) As Integer
        Dim Data As Integer
        Dim dwBytesRead As Integer
        Dim i As Integer
        Dim TotalByteRead As Integer
        Dim BlockCount As Integer
        Dim unitsize As Integer
        Dim LastSize As Integer

        unitsize = 1200

        If count = 0 Then
            KReadFile = 0
            Exit Function
        End If
        BlockCount = count \ unitsize
        If count Mod unitsize <> 0 Then
            BlockCount = BlockCount + 1
        End If
        TotalByteRead = 0
        ReDim MidBuf(unitsize - 1)
        For i = 1 To BlockCount - 1
            Data = ReadFile(lFileHandle, MidBuf, unitsize, dwBytesRead, 0)
            Array.Copy(MidBuf, 0, FileBuf, StartPos + (i - 1) * unitsize, dwBytesRead)
            Sleep(1)
            TotalByteRead = TotalByteRead + dwBytesRead
        Next
        If (BlockCount - 1) * unitsize < count Then
            LastSize = count - (BlockCount - 1) * unitsize
            ReDim MidBuf(LastSize - 1)
            Data = ReadFile(lFileHandle, MidBuf, LastSize, dwBytesRead, 0)
            Array.Copy(MidBuf, 0, FileBuf, StartPos + (BlockCount - 1) * unitsize, dwBytesRead)
            Sleep(1)
            TotalByteRead = TotalByteRead + dwBytesRead
        End If
        lCurrOffset = lCurrOffset + TotalByteRead
        KReadFile = TotalByteRead
    End Function

    ''' <summary>
    ''' Encodes file bytes into Buffer for one data packet. nBufferCount gets the encoded length and
    ''' KDataLen the number of file bytes consumed. It refills FileBuf through KReadFile when
    ''' CurrBufHead reaches FileBufSize, and sets bEOF when the file gives no more bytes.
    ''' </summary>
    Public Sub ReadData()
        Dim b As Byte
        Dim t As Boolean

        Dim d As Integer

        Dim i As Integer
        Dim p As Byte
        Dim x As Byte
        d = GetCheckLen()
        nBufferCount = 0
        t = False
        KDataLen = 0

        Do Until t = True

            ' A refill always loads into offset 0, so a repeat run never spans two refills.
            If CurrBufHead >= FileBufSize Then
                FileBufSize = KReadFile(0, 4096)
                If FileBufSize = 0 Then
                    bEOF = True
                    ' When bEOF is set, any bytes already encoded in this call stay in Buffer,
                    ' counted by nBufferCount.
                    Return
                Else
                    CurrBufHead = 0
                End If
            End If

            b = FileBuf(CurrBufHead)
            KDataLen = KDataLen + 1
            ' Counts how many bytes from the current one are equal, up to the end of the loaded
            ' buffer. Example: A A A A A B gives i = 5, so RepeatPrefix, ToChar(5) and one encoded
            ' A are emitted and KDataLen grows by 5. CurrBufHead is left on the last A so the step
            ' at Continue1 lands on B.
            If bUseRepeat = True Then
                i = 1
                Dim TmpBufHead As Integer
                TmpBufHead = CurrBufHead
                CurrBufHead = CurrBufHead + 1
                Dim IsThis As Boolean = True
                While i <= 94 And IsThis = True And CurrBufHead < FileBufSize
                    If FileBuf(CurrBufHead) = b Then
                        i = i + 1
                        CurrBufHead = CurrBufHead + 1
                    Else
                        IsThis = False
                    End If
                End While
                ' Runs shorter than 4 are sent byte by byte: CurrBufHead returns to the first byte
                ' and later passes handle the rest.
                If i >= 4 And i <= 94 Then
                    Buffer(nBufferCount) = RepeatPrefix
                    nBufferCount = nBufferCount + 1
                    Buffer(nBufferCount) = ToChar(i)
                    nBufferCount = nBufferCount + 1
                    KDataLen = KDataLen + i - 1
                    CurrBufHead = CurrBufHead - 1
                Else
                    CurrBufHead = TmpBufHead
                End If
            End If

            p = b And 127
            x = b And &H80
            '   **** bUseHiBit past
            If bUseHiBit = True Then
                ' The high-bit prefix character itself, with or without bit 7, is escaped as
                ' CtrlPrefix then HibitPrefix. HibitPrefix comes first when bit 7 was set, and the
                ' control handling below is skipped.
                If b = HibitPrefix Or b = (HibitPrefix Or 128) Then
                    If x > 0 Then
                        Buffer(nBufferCount) = HibitPrefix
                        nBufferCount = nBufferCount + 1
                    End If
                    Buffer(nBufferCount) = CtrlPrefix
                    nBufferCount = nBufferCount + 1
                    Buffer(nBufferCount) = HibitPrefix
                    nBufferCount = nBufferCount + 1
                    GoTo Continue1
                End If
                ' Other bytes with bit 7 set get HibitPrefix and continue as their low seven bits,
                ' so 141 becomes HibitPrefix followed by the handling of 13.
                If x > 0 Then
                    Buffer(nBufferCount) = HibitPrefix
                    nBufferCount = nBufferCount + 1
                    b = p
                End If
            End If
            ' Control codes and DEL, judged on the low seven bits, become CtrlPrefix plus Ctrl(b),
            ' so 13 is sent as CtrlPrefix and 77. Without high-bit prefixing, 141 keeps bit 7 and
            ' is sent as CtrlPrefix and 205.
            If p < 32 Or p = 127 Then
                Buffer(nBufferCount) = CtrlPrefix
                nBufferCount = nBufferCount + 1
                b = Ctrl(b)
            ElseIf b = CtrlPrefix Or b = (CtrlPrefix Or 128) Then
                Buffer(nBufferCount) = CtrlPrefix
                nBufferCount = nBufferCount + 1

            ElseIf bUseRepeat = True And b = RepeatPrefix Or b = (RepeatPrefix Or 128) Then
                Buffer(nBufferCount) = CtrlPrefix
                nBufferCount = nBufferCount + 1
            End If
            Buffer(nBufferCount) = b
            nBufferCount = nBufferCount + 1
Continue1:
            CurrBufHead = CurrBufHead + 1
            ' One pass can add up to five bytes: the repeat pair, the high-bit prefix, the control
            ' prefix and the character. Example: MaxPacketLen 80 with check type 1 gives a limit
            ' of 80 - 3 - 6 = 71, so Buffer ends holding 72 to 76 bytes.
            If nBufferCount > (MaxPacketLen - d - 6) Then t = True
        Loop


    End Sub

    ''' <summary>
    ''' Decodes the data of the last packet read (Buffer from BufStart for nRxCount bytes) and
    ''' appends the result to lFileHandle through FileBuf. Each item is an optional RepeatPrefix and
    ''' count, an optional HibitPrefix, an optional CtrlPrefix, and the character. lXferCurrBytes
    ''' grows by the bytes written.
    ''' </summary>
    Public Sub SaveData()
        Dim i As Integer
        Dim nRepeat As Byte
        Dim HiBit As Byte
        Dim b As Byte, x As Byte, p As Integer
        Dim nWritten As Integer
        i = BufStart
        CurrBufHead = 0
        While i < BufStart + nRxCount   'nRxCount is set in ReadPacket
            b = Buffer(i)
            nRepeat = 1
            ' Example: RepeatPrefix, ToChar(5) and A decode to five A bytes.
            If bUseRepeat = True And b = RepeatPrefix Then
                i = i + 1
                b = Buffer(i)
                nRepeat = UnChar(b)
                i = i + 1
                b = Buffer(i)
            End If
            HiBit = 0
            If bUseHiBit = True And b = HibitPrefix Then
                HiBit = 128
                i = i + 1
                b = Buffer(i)
            End If
            ' Only low seven bits from 63 to 95 are turned back with Ctrl, so CtrlPrefix followed
            ' by 77 gives 13, while a prefixed prefix character stays literal.
            If b = CtrlPrefix Then
                i = i + 1
                b = Buffer(i)
                x = b And 127
                If x > 62 And x < 96 Then b = Ctrl(b)
            End If
            b = b Or HiBit
            ' Flushes before a run would push CurrBufHead past 4000. nRepeat is a Byte, so even a
            ' full run after a flush stays within FileBuf's 4097 elements.
            If (nRepeat + CurrBufHead) > 4000 Then
                WriteFile(lFileHandle, FileBuf, CurrBufHead, nWritten, 0)
                lXferCurrBytes = lXferCurrBytes + CurrBufHead
                CurrBufHead = 0
            End If
            For p = 1 To nRepeat
                FileBuf(CurrBufHead) = b
                CurrBufHead = CurrBufHead + 1
            Next
            i = i + 1
        End While
        ' The remainder is written at the end of every call, so FileBuf holds nothing pending
        ' between packets.
        WriteFile(lFileHandle, FileBuf, CurrBufHead, nWritten, 0)
        lXferCurrBytes = lXferCurrBytes + CurrBufHead
    End Sub

    ''' <summary>
    ''' Sets the values this side proposes in its init packet. GetInitPara later overwrites the same
    ''' fields with the peer's, so this must run before PrepInitPara when sending the first init.
    ''' </summary>
    Public Sub LocalPrefs()
        MaxPacketLen = 80
        MaxTimeout = 5
        PadCount = 0
        PadChar = 0
        Terminator = CR
        CtrlPrefix = Asc("#")
        HibitPrefix = Asc("&")
        CheckType = 49
        RepeatPrefix = 126
        CapabilitiesMask = 0
        WindowSize = 0
        MaxLongPacketLen = 1024
    End Sub

    ''' <summary>
    ''' Encodes the current negotiation fields into Buffer(0) to Buffer(9) for an init packet,
    ''' always offering check type 1. The three extra fields are added only when the last received
    ''' packet had 13 data bytes, and the DataLen passed to SendPacket must match.
    ''' </summary>
    Public Sub PrepInitPara()
        Buffer(0) = ToChar(MaxPacketLen)
        Buffer(1) = ToChar(MaxTimeout)
        Buffer(2) = ToChar(PadCount)
        Buffer(3) = Ctrl(PadChar)       'PadChar xor 64
        Buffer(4) = ToChar(Terminator)   'make char 13 toChar(13)+ 32 chr(45)="-"
        Buffer(5) = CtrlPrefix
        Buffer(6) = HibitPrefix
        Buffer(7) = 49
        Buffer(8) = RepeatPrefix
        Buffer(9) = ToChar(CapabilitiesMask)
        If RxPacketLen = 13 Then
            Buffer(10) = ToChar(WindowSize)
            ' 1024 is sent as ToChar(10) and ToChar(74), since 10 * 95 + 74 = 1024.
            Buffer(11) = ToChar(MaxLongPacketLen \ 95)
            Buffer(12) = ToChar(MaxLongPacketLen Mod 95)
        End If
    End Sub

    ''' <summary>
    ''' Reads the peer's init fields from the last received packet at BufStart, taking later fields
    ''' only when RxPacketLen shows they were sent. Fields not sent keep their previous values, and
    ''' the prefix flags are cleared when their fields are absent. NegoPara then settles the
    ''' prefixes.
    ''' </summary>
    Public Sub GetInitPara()
        MaxPacketLen = UnChar(Buffer(BufStart + 0))

        MaxTimeout = UnChar(Buffer(BufStart + 1))
        PadCount = UnChar(Buffer(BufStart + 2))
        PadChar = Ctrl(Buffer(BufStart + 3)) 'PadChar xor 64
        Terminator = UnChar(Buffer(BufStart + 4))
        CtrlPrefix = Buffer(BufStart + 5)
        If RxPacketLen >= 7 Then
            HibitPrefix = Buffer(BufStart + 6)
        Else
            bUseHiBit = False
        End If
        ' PrepInitPara offers check type 1 only, and two sides that differ use type 1.
        CheckType = 49
        If RxPacketLen >= 9 Then
            RepeatPrefix = Buffer(BufStart + 8)
        Else
            bUseRepeat = False
        End If
        If RxPacketLen >= 10 Then
            CapabilitiesMask = UnChar(Buffer(BufStart + 9))
        End If
        ' Window size and long length are read at fixed positions 10 to 12 when the mask bits are
        ' set. Example: ToChar(10) and ToChar(74) at 11 and 12 give 1024.
        If (CapabilitiesMask And 4) Then
            WindowSize = UnChar(Buffer(BufStart + 10))
        End If

        If CapabilitiesMask And 2 Then
            MaxLongPacketLen = 95 * UnChar(Buffer(BufStart + 11))
            MaxLongPacketLen = MaxLongPacketLen + UnChar(Buffer(BufStart + 12))
        End If
    End Sub

    ''' <summary>
    ''' Turns the peer's values from GetInitPara into the settings used for data. It decides whether
    ''' high-bit and repeat prefixing are on, and clears CapabilitiesMask.
    ''' </summary>
    Public Sub NegoPara()
        Dim TmpCap As Byte
        ' The peer's "Y" or "&" agrees to this side's "&", whatever an earlier transfer agreed.
        If HibitPrefix = Asc("Y") Or HibitPrefix = Asc("&") Then
            HibitPrefix = Asc("&")
            bUseHiBit = True
        Else
            HibitPrefix = Asc(" ")
            bUseHiBit = False
        End If
        ' A repeat prefix is accepted only in 33 to 62 or 96 to 126. Otherwise it becomes a space
        ' and repeat counting is off in ReadData and SaveData.
        If (RepeatPrefix > 32 And RepeatPrefix < 63) Or (RepeatPrefix > 95 And RepeatPrefix < 127) Then
            bUseRepeat = True
        Else
            RepeatPrefix = Asc(" ")
            bUseRepeat = False
        End If
        TmpCap = 0
        ' Long packets are not agreed to.
        If (CapabilitiesMask And 2) > 0 Then
            ' MaxLongPacketLen is still capped, so a peer offer of 9024 becomes 1024.
            If MaxLongPacketLen > 1024 And Not CapabilitiesMask = 0 Then
                MaxLongPacketLen = 1024
            End If
        End If
        CapabilitiesMask = TmpCap
    End Sub

    ''' <summary>
    ''' Opens the source file at FileIndexVal for reading, resets the transfer counters, and builds
    ''' the file attribute data in Buffer, leaving its length in nTxCount. Returns False, leaving
    ''' the counters untouched, when the file cannot be opened.
    ''' </summary>
    Public Function CreateFileInfo(ByVal FileIndexVal As Integer) As Boolean
        Dim TmpLen As Integer
        Dim i As Integer
        Dim strTmp As String
        Dim lRtn As Integer
        sFileName = sWorkDir & "\" & aSrcFileName(FileIndexVal)

        ' Share mode 0 keeps other opens out while the transfer reads the file.
        lFileHandle = CreateFile(sFileName, GENERIC_READ, 0, 0, OPEN_EXISTING, FILE_ATTRIBUTE_NORMAL, 0)

        If lFileHandle.ToInt32() = INVALID_HANDLE_VALUE Then
            CreateFileInfo = False
            Return False
        End If
        ' Only the low 32 bits of the size are used; lRtn receives the high part.
        lFileSize = GetFileSize(lFileHandle, lRtn)
        lXferCurrFileSize = lFileSize
        sXferCurrFileName = aSrcFileName(FileIndexVal)
        lXferCurrBytes = 0
        ' Counts 1024-byte blocks rounded up, so a 2500-byte file gives 3.
        lTotalBlocks = lFileSize \ 1024
        If lFileSize Mod 1024 <> 0 Then
            lTotalBlocks = lTotalBlocks + 1
        End If

        nTxCount = 0
        sFileName = aSrcFileName(FileIndexVal)
        ''filename transform
        TmpLen = Len(sFileName)
        For i = 1 To TmpLen
            If Asc(Mid(sFileName, i, 1)) >= 65 And Asc(Mid(sFileName, i, 1)) <= 90 Then
                Buffer(nTxCount) = Asc(Mid(sFileName, i, 1)) - 65 + 97  'upper case to lower case
            ElseIf Asc(Mid(sFileName, i, 1)) = 92 Then
                Buffer(nTxCount) = Asc("/")
            Else
                Buffer(nTxCount) = Asc(Mid(sFileName, i, 1))
            End If
            nTxCount = nTxCount + 1
        Next i
        Buffer(nTxCount) = 0
        nTxCount = nTxCount + 1
        '''''filesize transform
        strTmp = "" & lFileSize
        TmpLen = Len(strTmp)
        For i = 1 To TmpLen
            Buffer(nTxCount) = Asc(Mid(strTmp, i, 1))
            nTxCount = nTxCount + 1
        Next
        Buffer(nTxCount) = 0
        nTxCount = nTxCount + 1
        CreateFileInfo = True
    End Function

    ''' <summary>
    ''' Parses a received file attribute packet. The name runs up to the first 0 or space and skips
    ''' colons and backslashes. The size is built from the decimal digits that follow, up to the
    ''' next 0 or space, and other characters there are ignored. Example: a:b\c.txt, 0, 12x3, 0
    ''' gives the name abc.txt and size 123.
    ''' </summary>
    Public Sub GetFileInfo()
        lFileSize = 0
        Dim bIsFileName As Boolean = True
        Dim i As Integer
        sFileName = ""
        For i = BufStart To (BufStart + nRxCount - 1)
            If Buffer(i) <> Asc(":") And Buffer(i) <> Asc("\") And bIsFileName And Buffer(i) <> 0 Then
                sFileName = sFileName + Chr(Buffer(i)) '-----get  file name
            ElseIf bIsFileName And (Buffer(i) = 0 Or Buffer(i) = Asc(" ")) Then  '0x20 
                bIsFileName = False
            ElseIf Not bIsFileName And Buffer(i) >= Asc("0") And Buffer(i) <= Asc("9") Then
                lFileSize = 10 * lFileSize + Buffer(i) - Asc("0")    '----- get the file size
            ElseIf Not bIsFileName And (Buffer(i) = 0 Or Buffer(i) = Asc(" ")) Then
                Exit For
            End If
        Next
        ' Removes empty and dot-only path segments before the name is stored in sXferCurrFileName.
        sFileName = DropDotSegments(sFileName)
        sXferCurrFileName = sFileName
        lXferCurrFileSize = lFileSize
        lXferCurrBytes = 0
    End Sub

    ''' <summary>
    ''' Splits on slashes, keeps only segments that contain something besides dots, and rejoins them
    ''' with slashes. Example: ../x/./y gives x/y and a//b gives a/b, while .a stays .a because only
    ''' all-dot segments are dropped.
    ''' </summary>
    Private Function DropDotSegments(ByVal name As String) As String
        Dim parts As New List(Of String)
        For Each part As String In name.Split("/"c)
            If part.Trim("."c).Length > 0 Then
                parts.Add(part)
            End If
        Next
        Return String.Join("/", parts)
    End Function

End Module
