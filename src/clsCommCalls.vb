' Moves bytes between the serial port handle hPort, the file handle lFileHandle and the shared
' buffers RxBuf, TxBuf and Buffer through the kernel32 calls declared below, and computes CRC-16
' and CRC-32 values over those buffers. Each bulk transfer splits its count into pieces of at most
' 1200 bytes staged in the shared MidBuf, so transfers must not overlap one another. Both handles
' must already be open and stored in the globals before any read or write is called. CRC-32 work
' runs in order: InitCrc32 fills the table and returns the start value, AddCrc32 folds in bytes
' from Buffer and can be chained across calls, and GetCrc32 inverts the running value.
Option Strict Off
Option Explicit On 
Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic
Module clsCommCalls
	
	''' <summary>
	''' Move methods for SetFilePointer: FILE_BEGIN measures from the start of the file,
	''' FILE_CURRENT from the present position.
	''' </summary>
	Private Const FILE_BEGIN As Integer = 0 'for SetFilePointer
	Private Const FILE_CURRENT As Integer = 1 'for SetFilePointer
	
	''' <summary>
	''' Instances of this module's OVERLAPPED layout. GoodReadFile and GoodWriteFile keep a running
	''' offset in OvlR and OvlW, but the read and write calls receive 0 in place of an OVERLAPPED
	''' pointer.
	''' </summary>
	Private OvlE As OVERLAPPED
	Private OvlW As OVERLAPPED
	Private OvlR As OVERLAPPED
	
	''' <summary>
	''' Results of CRC16, overwritten on every call. Callers read the high and low bytes after
	''' calling it.
	''' </summary>
	Public nCRC16 As Integer
	Public CRC16Lo As Byte
	Public CRC16Hi As Byte
	
	Private ol As OVERLAPPED
	
	''' <summary>
	''' Inside this module an unqualified Crc32Table resolves to this array, not the one in
	''' GlobalVars, so InitCrc32 fills the same table that AddCrc32 reads.
	''' </summary>
	Public Crc32Table(255) As Integer
	
	''' <summary>
	''' The Win32 functions below return nonzero (or True) on success. Their structure parameters
	''' use the layouts declared at the end of this module, which take precedence here over the
	''' private ones in GlobalVars.
	''' </summary>
	<DllImport("kernel32.dll", EntryPoint:="SetCommState", SetLastError:=True)> _
	Private Function SetCommState(ByVal hCommDev As IntPtr, ByRef lpDCB As DCB) As Integer
	End Function

	<DllImport("kernel32.dll", EntryPoint:="GetCommState", SetLastError:=True)> _
	Private Function GetCommState(ByVal hCommDev As IntPtr, ByRef lpDCB As DCB) As Integer
	End Function

	<DllImport("kernel32.dll", EntryPoint:="BuildCommDCB", CharSet:=CharSet.Auto, SetLastError:=True)> _
	Private Function BuildCommDCB(ByVal lpDef As String, ByRef lpDCB As DCB) As Integer
	End Function

	<DllImport("kernel32.dll", EntryPoint:="SetupComm", SetLastError:=True)> _
	Private Function SetupComm(ByVal hFile As IntPtr, ByVal dwInQueue As Integer, ByVal dwOutQueue As Integer) As Integer
	End Function
	
	<DllImport("kernel32.dll", EntryPoint:="SetCommTimeouts", SetLastError:=True)> _
	Private Function SetCommTimeouts(ByVal hFile As IntPtr, ByRef lpCommTimeouts As COMMTIMEOUTS) As Integer
	End Function

	<DllImport("kernel32.dll", EntryPoint:="GetCommTimeouts", SetLastError:=True)> _
	Private Function GetCommTimeouts(ByVal hFile As IntPtr, ByRef lpCommTimeouts As COMMTIMEOUTS) As Integer
	End Function
	
	<DllImport("kernel32.dll", EntryPoint:="ClearCommError", SetLastError:=True)> _
	Private Function ClearCommError(ByVal hFile As IntPtr, ByRef lpErrors As Integer, ByRef lpComStat As COMSTAT) As Integer
	End Function
	
	<DllImport("kernel32.dll", EntryPoint:="PurgeComm", SetLastError:=True)> _
	Private Function PurgeComm(ByVal hFile As IntPtr, ByVal dwFlags As Integer) As Integer
	End Function
	
	<DllImport("kernel32.dll", EntryPoint:="EscapeCommFunction", SetLastError:=True)> _
	Private Function EscapeCommFunction(ByVal hFile As IntPtr, ByVal ifunc As Integer) As Boolean
	End Function
	
	''' <summary>
	''' lpOverlapped is typed as Integer so that callers can pass 0, which reaches the API as a null
	''' pointer, and the write goes through without an OVERLAPPED structure.
	''' </summary>
	<DllImport("kernel32.dll", EntryPoint:="WriteFile", SetLastError:=True)> _
	Private Function WriteFile(ByVal hFile As IntPtr, ByVal Buffer() As Byte, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As Integer) As Integer
	End Function

	''' <summary>
	''' &lt;Out()&gt; makes the marshaller copy the bytes that the API filled back into the managed
	''' array. lpNumberOfBytesRead may come back smaller than requested.
	''' </summary>
	<DllImport("kernel32.dll", EntryPoint:="ReadFile", SetLastError:=True)> _
	Private Function ReadFile(ByVal hFile As IntPtr, <Out()> ByVal Buffer() As Byte, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As Integer) As Integer
	End Function

	<DllImport("kernel32.dll", EntryPoint:="CreateFile", CharSet:=CharSet.Auto, SetLastError:=True)> _
	Private Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As IntPtr
	End Function
	
	<DllImport("kernel32.dll", EntryPoint:="CloseHandle", SetLastError:=True)> _
	Private Function CloseHandle(ByVal hObject As IntPtr) As Boolean
	End Function

	<DllImport("kernel32.dll", EntryPoint:="GetCommModemStatus", SetLastError:=True)> _
	Public Function GetCommModemStatus(ByVal hFile As IntPtr, ByRef lpModemStatus As Integer) As Boolean
	End Function

	<DllImport("kernel32.dll", EntryPoint:="SetEvent", SetLastError:=True)> _
	Private Function SetEvent(ByVal hEvent As IntPtr) As Boolean
	End Function

	<DllImport("kernel32.dll", EntryPoint:="WaitForSingleObject", SetLastError:=True)> _
	Private Function WaitForSingleObject(ByVal hHandle As IntPtr, ByVal dwMilliseconds As Integer) As Integer
	End Function

	<DllImport("kernel32.dll", EntryPoint:="GetOverlappedResult", SetLastError:=True)> _
	Private Function GetOverlappedResult(ByVal hFile As IntPtr, ByVal lpOverlapped As Integer, ByRef lpNumberOfBytesTransferred As Integer, ByVal bWait As Integer) As Integer
	End Function

	<DllImport("kernel32.dll", EntryPoint:="SetCommMask", SetLastError:=True)> _
	Private Function SetCommMask(ByVal hFile As IntPtr, ByVal lpEvtMask As Integer) As Integer
	End Function

	<DllImport("kernel32.dll", EntryPoint:="SetCommBreak", SetLastError:=True)> _
	Private Function SetCommBreak(ByVal hFile As IntPtr) As Boolean
	End Function

	<DllImport("kernel32.dll", EntryPoint:="ClearCommBreak", SetLastError:=True)> _
	Private Function ClearCommBreak(ByVal hFile As IntPtr) As Boolean
	End Function

	<DllImport("kernel32.dll", EntryPoint:="CreateEvent", CharSet:=CharSet.Auto, SetLastError:=True)> _
	Private Function CreateEvent(ByVal lpEventAttributes As IntPtr, ByVal bManualReset As Integer, ByVal bInitialState As Integer, ByVal lpName As String) As IntPtr
	End Function
	
	<DllImport("kernel32.dll", EntryPoint:="GetFileSize", SetLastError:=True)> _
	Private Function GetFileSize(ByVal hFile As Integer, ByRef lpFileSizeHigh As Integer) As Integer
	End Function

	<DllImport("kernel32.dll", EntryPoint:="Sleep", SetLastError:=True)> _
	Private Sub Sleep(ByVal dwMilliseconds As Integer)
	End Sub

	<DllImport("kernel32.dll", EntryPoint:="SetFilePointer", SetLastError:=True)> _
	Private Function SetFilePointer(ByVal hFile As Integer, ByVal lDistanceToMove As Integer, ByVal lpDistanceToMoveHigh As Integer, ByVal dwMoveMethod As Integer) As Integer
	End Function
	
	Sub ClearInput()
		' Discards whatever the driver holds in its receive queue, so stale bytes are not taken as
		' part of the next reply.
		PurgeComm(hPort, PURGE_RXCLEAR)
	End Sub
	
	Public Function GetAvailDataCount() As Integer
		Dim StatBuf As COMSTAT
		
		' ClearCommError both clears the port's error state and fills StatBuf. cbInQue is the
		' number of received bytes waiting to be read.
		Call ClearCommError(hPort, 0, StatBuf)
		
		GetAvailDataCount = 0
		If StatBuf.cbInQue = 0 Then Exit Function
		
		GetAvailDataCount = StatBuf.cbInQue
	End Function
	
	Public Sub ReadData(ByVal length As Integer)
		Dim lpNumberOfBytesRead As Integer
		Dim result As Integer
		Dim i, LastBlockLen As Integer
		
		Dim ReadBlock As Integer
		ReadBlock = ReadBlockConst
		Dim BlockCount As Integer
		
		If length = 0 Then Exit Sub
		' BlockCount is length divided by 1200, rounded up. The loop reads every chunk but the
		' last, and the tail read below takes 1 to 1200 bytes. Its condition holds for any length
		' above 0, so an exact multiple such as 2400 ends with a full 1200-byte read there.
		BlockCount = length \ ReadBlock
		If (length Mod ReadBlock) <> 0 Then BlockCount = BlockCount + 1
		
		' MidBuf is sized for one full chunk for the loop. The tail step reallocates it to the
		' exact remainder, so ReadFile never asks for more than is wanted.
		ReDim MidBuf(ReadBlock - 1)
		For i = 1 To BlockCount - 1
			result = ReadFile(hPort, MidBuf, ReadBlock, lpNumberOfBytesRead, 0)
			' Only the bytes that were actually read are copied, each at its chunk's fixed offset
			' in RxBuf. A short read therefore leaves the rest of that chunk's slot unchanged.
			Array.Copy(MidBuf, 0, RxBuf, (i - 1) * ReadBlock, lpNumberOfBytesRead)
			Sleep(1)
		Next 
		
		If (BlockCount - 1) * ReadBlock < length Then
			LastBlockLen = length - (BlockCount - 1) * ReadBlock
			ReDim MidBuf(LastBlockLen - 1)
			result = ReadFile(hPort, MidBuf, LastBlockLen, lpNumberOfBytesRead, 0)
			Array.Copy(MidBuf, 0, RxBuf, (BlockCount - 1) * ReadBlock, lpNumberOfBytesRead)
			Sleep(1)
		End If
	End Sub

    ''' <summary>
    ''' Reads count bytes from lFileHandle at its current position into TxBuf (flag False) or Buffer
    ''' (flag True), starting at StartPos, and returns the number of bytes read. Example: count 2048
    ''' reads 1200 bytes into StartPos and 848 into StartPos+1200. If only 500 bytes remain in the
    ''' file, it returns 500.
    ''' </summary>
    Public Function GoodReadFile(ByVal StartPos As Integer, ByVal count As Integer, ByVal flag As Boolean) As Integer
		Dim lpNumberOfBytesRead As Integer
		Dim result As Integer
		Dim i, TotalReadCount, LastBlockLen As Integer
		
		Dim ReadBlock As Integer
		ReadBlock = ReadBlockConst
		Dim BlockCount As Integer
		If count = 0 Then
			GoodReadFile = 0
			Exit Function
		End If
		
		BlockCount = count \ ReadBlock
		If (count Mod ReadBlock) <> 0 Then BlockCount = BlockCount + 1
		TotalReadCount = 0
		
		' invoke read file, modify overlappy
		
		OvlR.Offset = lCurrOffset
		ReDim MidBuf(ReadBlock - 1)
		For i = 1 To BlockCount - 1
			result = ReadFile(lFileHandle, MidBuf, ReadBlock, _
				lpNumberOfBytesRead, 0)
			OvlR.Offset = OvlR.Offset + lpNumberOfBytesRead
			If Not flag Then
                ' Each full chunk lands at StartPos plus 1200 times its zero-based chunk number.
                Array.Copy(MidBuf, 0, TxBuf, StartPos + (i - 1) * ReadBlock, lpNumberOfBytesRead)
			Else
                Array.Copy(MidBuf, 0, Buffer, StartPos + (i - 1) * ReadBlock, lpNumberOfBytesRead)
			End If
			Sleep(1)
			
			TotalReadCount = TotalReadCount + lpNumberOfBytesRead
		Next 
        ' This holds for any count above 0, so the last piece, 1 to 1200 bytes, is always read
        ' here. An exact multiple such as 1200 makes BlockCount 1, skips the loop and reads
        ' everything in this step.
        If (BlockCount - 1) * ReadBlock < count Then
			LastBlockLen = count - (BlockCount - 1) * ReadBlock
			
			ReDim MidBuf(LastBlockLen - 1)
			result = ReadFile(lFileHandle, MidBuf, LastBlockLen, lpNumberOfBytesRead, 0)
			If Not flag Then
                Array.Copy(MidBuf, 0, TxBuf, StartPos + (BlockCount - 1) * ReadBlock, lpNumberOfBytesRead)
			Else
                Array.Copy(MidBuf, 0, Buffer, StartPos + (BlockCount - 1) * ReadBlock, lpNumberOfBytesRead)
			End If
			Sleep(1)
			
			TotalReadCount = TotalReadCount + lpNumberOfBytesRead
		End If
		
		GoodReadFile = TotalReadCount
	End Function

    ''' <summary>
    ''' Writes Buffer(StartPos) through Buffer(StartPos + count - 1), where the receivers hold a
    ''' received block, to lFileHandle at its current position, in 1200-byte calls. A count of 2048
    ''' is written as 1200 bytes and then 848.
    ''' </summary>
    Public Sub GoodWriteFile(ByVal StartPos As Integer, ByVal count As Integer)
		Dim lpNumberOfByteswritten As Integer
		Dim result As Integer
		Dim i, LastBlockLen As Integer
		
		Dim WriteBlock As Integer
		WriteBlock = WriteBlockConst
		Dim BlockCount As Integer
		If count = 0 Then Exit Sub
		
		BlockCount = count \ WriteBlock
		If (count Mod WriteBlock) <> 0 Then BlockCount = BlockCount + 1
		ReDim MidBuf(WriteBlock - 1)
		
		' invoke write file , movidy overlappy
		
		OvlW.Offset = lCurrOffset
		' Every chunk except the last copies exactly 1200 bytes out of Buffer before writing it.
		' The loop runs BlockCount-1 times, which is 0 for counts up to 1200.
		For i = 1 To BlockCount - 1
			Sleep(1)
            Array.Copy(Buffer, StartPos + (i - 1) * WriteBlock, MidBuf, 0, WriteBlock)
			result = WriteFile(lFileHandle, MidBuf, WriteBlock, _
				lpNumberOfByteswritten, 0)
			OvlW.Offset = OvlW.Offset + lpNumberOfByteswritten
		Next 
		
        If (BlockCount - 1) * WriteBlock < count Then
			' The remainder is between 1 and 1200 bytes, and MidBuf is resized to it so that the
			' whole staging array is written.
			LastBlockLen = count - (BlockCount - 1) * WriteBlock
			ReDim MidBuf(LastBlockLen - 1)
            Array.Copy(Buffer, StartPos + (BlockCount - 1) * WriteBlock, MidBuf, 0, LastBlockLen)
			result = WriteFile(lFileHandle, MidBuf, LastBlockLen, _
				lpNumberOfByteswritten, 0)
			Sleep(1)
		End If
	End Sub
	
	''' <summary>
	''' Returns an array of length+1 elements, because ReDim takes an upper bound. ReadFile fills at
	''' most the first length of them and the final element stays 0. Example: length 10 gives an
	''' 11-byte array whose index 10 is always 0.
	''' </summary>
	Public Function ReadDataVar(ByVal length As Integer) As Byte()
		Dim result As Integer
        Dim lpNumberOfBytesRead As Integer
        Dim ret() As Byte
		ReDim ret(length)
		
		result = ReadFile(hPort, ret, length, lpNumberOfBytesRead, 0)
		ReadDataVar = ret
	End Function

    ''' <summary>
    ''' Sends the late-bound array vOutputData to the port in 1200-byte writes. The late binding
    ''' depends on Option Strict Off.
    ''' </summary>
    Public Sub WriteData()
		Dim i, j, k, totalchrs, BlockCount, LastBlockLen, WriteBlock As Integer
		Dim result As Integer
        Dim lpNumberOfByteswritten As Integer
        Dim outdata() As Byte
		' outdata holds 1201 bytes, but only the first WriteBlock or LastBlockLen bytes are passed
		' to WriteFile.
		ReDim outdata(WriteBlockConst)
		
        ' totalchrs is UBound minus LBound, one less than the element count. An array indexed 0 to
        ' 9 gives 9, so elements 0 through 8 are sent, and a single-element array gives 0 and
        ' sends nothing.
        totalchrs = UBound(vOutputData) - LBound(vOutputData)
        If totalchrs = 0 Then Exit Sub
		
		WriteBlock = WriteBlockConst
		BlockCount = totalchrs \ WriteBlock
		If (totalchrs Mod WriteBlock) <> 0 Then BlockCount = BlockCount + 1
		
		' k counts elements already copied, across all chunks. It is offset by LBound, so arrays
		' that do not start at 0 are read from their first element.
		k = 0
		For i = 1 To BlockCount - 1
			For j = 0 To WriteBlock - 1
                outdata(j) = vOutputData(k + LBound(vOutputData))
				k = k + 1
			Next 
			result = WriteFile(hPort, outdata, WriteBlock, lpNumberOfByteswritten, 0)
			Sleep(1)
		Next 
		
        ' Example: totalchrs 2500 gives BlockCount 3. The loop writes two 1200-byte blocks and
        ' leaves k at 2400, so this step writes the last 100.
        If k < totalchrs Then
            LastBlockLen = totalchrs - k
            For j = 0 To totalchrs - k - 1
                outdata(j) = vOutputData(k + LBound(vOutputData))
				k = k + 1
			Next 
			result = WriteFile(hPort, outdata, LastBlockLen, lpNumberOfByteswritten, 0)
			Sleep(1)
		End If
	End Sub
	
	''' <summary>
	''' Sends TxBuf(start_index) through TxBuf(start_index+length-1) to the port. Example: length
	''' 1500 goes out as 1200 bytes and then 300. start_index+length must stay within TxBuf's 2049
	''' bytes or Array.Copy throws.
	''' </summary>
	Public Sub TxData(ByVal start_index As Integer, ByVal length As Integer)
        Dim lpNumberOfByteswritten As Integer
        Dim result As Integer
        Dim BlockCount As Integer
        Dim i, LastBlockLen As Integer, WriteBlock As Integer

        If length = 0 Then Exit Sub

        WriteBlock = WriteBlockConst

        BlockCount = length \ WriteBlock
        If (length Mod WriteBlock) <> 0 Then BlockCount = BlockCount + 1

        ReDim MidBuf(WriteBlock - 1)

        For i = 1 To BlockCount - 1
            Array.Copy(TxBuf, start_index + (i - 1) * WriteBlock, MidBuf, 0, WriteBlock)
            result = WriteFile(hPort, MidBuf, WriteBlock, lpNumberOfByteswritten, 0)
            Sleep(1)
        Next i

        If (BlockCount - 1) * WriteBlock < length Then
            LastBlockLen = length - (BlockCount - 1) * WriteBlock
            ReDim MidBuf(LastBlockLen - 1)
            Array.Copy(TxBuf, start_index + (BlockCount - 1) * WriteBlock, MidBuf, 0, LastBlockLen)
            result = WriteFile(hPort, MidBuf, LastBlockLen, lpNumberOfByteswritten, 0)
            Sleep(1)
        End If

    End Sub
	
    ''' <summary>
    ''' Byte-at-a-time CRC-16 using the CCITT polynomial &amp;H1021, starting from 0, over TxBuf
    ''' (InCRC False) or Buffer (InCRC True). Worked example: the single byte 1 gives &amp;H1021, so
    ''' CRC16Hi is &amp;H10 and CRC16Lo is &amp;H21. A length of 0 leaves both bytes 0.
    ''' </summary>
    Public Sub CRC16(ByVal start_index As Integer, ByVal length As Integer, ByVal InCRC As Boolean)
        Dim i As Integer

        nCRC16 = 0

        For i = 0 To length - 1
            ' Swaps the two low bytes of the running value. The &HFFFF mask keeps the value at 16
            ' bits inside the 32-bit Integer.
            nCRC16 = RightShift(nCRC16 And &HFF00, 8) Or _
                (LeftShift(nCRC16 And &HFF, 8) And &HFFFF)
            If Not InCRC Then
                nCRC16 = nCRC16 Xor TxBuf(start_index + i)
            Else
                nCRC16 = nCRC16 Xor Buffer(start_index + i)
            End If
            ' These three XORs fold in the polynomial terms. Each input is masked to 8 bits or
            ' fewer before shifting, so LeftShift never leaves Integer range: the largest result
            ' is &HFF00.
            nCRC16 = nCRC16 Xor RightShift(nCRC16 And &HF0S, 4)
            nCRC16 = nCRC16 Xor (LeftShift(nCRC16 And &HFS, 12) And &HFFFF)
            nCRC16 = nCRC16 Xor (LeftShift(nCRC16 And &HFF, 5) And &HFFFF)
        Next i

        CRC16Hi = RightShift(nCRC16, 8) And &HFFS
        CRC16Lo = nCRC16 And &HFFS
    End Sub
	
    ''' <summary>
    ''' Builds the 256-entry reflected table for Seed, whose default is the standard CRC-32
    ''' polynomial. Each entry is its index shifted right eight times, with Seed XORed in whenever a
    ''' 1 bit drops out. Example: entry 0 is 0, and entry 128 reaches 1 after seven shifts and then
    ''' equals Seed. The Precondition returned, -1 by default, is the start value to pass to
    ''' AddCrc32.
    ''' </summary>
    Public Function InitCrc32(Optional ByVal Seed As Integer = &HEDB88320, Optional ByVal Precondition As Integer = &HFFFFFFFF) As Integer
		Dim k, i As Integer
		Dim j As Integer
		On Error Resume Next
		' Called once during initialization.  Builds CRC table.

		For i = 0 To 255
			j = i
			For k = 0 To 7
				' VAX formula says to XOR with &HEDB88320
				If (j And &H1) <> 0 Then
					' Clearing bit 0 makes the division by 2 exact even for negative values, and
					' the &H7FFFFFFF mask then clears the sign. Together they act as an unsigned
					' shift right by one.
					j = ((j And &HFFFFFFFE) \ 2 And &H7FFFFFFF) Xor Seed 'shift right one bit, sign bit cleared
				Else
					j = (j And &HFFFFFFFE) \ 2 And &H7FFFFFFF 'shift right one bit, sign bit cleared
				End If
			Next 
			Crc32Table(i) = j
		Next 
		' Return original checksum so it can be preserved across calls.
		InitCrc32 = Precondition
	End Function
	
	''' <summary>
	''' Folds Buffer(start_index) through Buffer(start_index+length-1) into the running value Crc32
	''' and returns it. Passing one call's result into the next continues the same checksum across
	''' several blocks. InitCrc32 must have filled the table first.
	''' </summary>
	Public Function AddCrc32(ByVal start_index As Integer, ByVal length As Integer, ByVal Crc32 As Integer) As Integer
		Dim i As Integer
		Dim j, k As Integer
        Dim b As Byte
		On Error Resume Next
		' Assumes CRC table is initialized
		
		' Processes bytes one at a time

        For i = 0 To length - 1
            b = Buffer(start_index + i)
			
			' These three steps shift Crc32 right 8 bits unsigned. Dropping the low byte makes the
			' division exact, and the mask clears the copies of the sign bit. Example: &HFFFFFFFF
			' becomes &H00FFFFFF.
			j = Crc32 And &HFFFFFF00
			j = j \ &H100 'shift right 8 bits
			j = j And &HFFFFFF 'wipe out top 8 bits
			
			' The table index is the low byte of the running value XORed with the data byte.
			k = Crc32 And &HFF
            k = k Xor b
			
			Crc32 = j Xor Crc32Table(k)
		Next 
		AddCrc32 = Crc32
	End Function
	
	''' <summary>
	''' Inverting all 32 bits finalises the checksum. If no bytes were added, InitCrc32's -1 comes
	''' back as 0.
	''' </summary>
	Public Function GetCrc32(ByVal Crc32 As Integer) As Integer
		On Error Resume Next
		' Reverse all the bits
		GetCrc32 = Crc32 Xor &HFFFFFFFF
	End Function
	
	''' <summary>
	''' Divides by 2 offset times. \ truncates toward zero, so the result matches a bit shift only
	''' for non-negative v, for example RightShift(&amp;H1200, 8) gives &amp;H12. CRC16 masks its
	''' arguments to non-negative values before calling.
	''' </summary>
	Public Function RightShift(ByVal v As Integer, ByVal offset As Integer) As Integer
		Dim i, rtn As Integer
		rtn = v
		For i = 1 To offset
			rtn = rtn \ &H2S
		Next 
        RightShift = rtn
	End Function
	''' <summary>
	''' Doubles v offset times. The caller must keep the result within Integer range, which CRC16
	''' ensures by masking before each call.
	''' </summary>
	Public Function LeftShift(ByVal v As Integer, ByVal offset As Integer) As Integer
		Dim i, rtn As Integer
		rtn = v
		For i = 1 To offset
			rtn = rtn * &H2S
		Next 
		LeftShift = rtn
	End Function
	
	''' <summary>
	''' Structure layouts used by this module's API declarations. Field order follows the
	''' corresponding Win32 structures.
	''' </summary>
	Public Structure COMMTIMEOUTS
	    Dim ReadIntervalTimeout As Integer
	    Dim ReadTotalTimeoutMultiplier As Integer
	    Dim ReadTotalTimeoutConstant As Integer
	    Dim WriteTotalTimeoutMultiplier As Integer
	    Dim WriteTotalTimeoutConstant As Integer
	End Structure
	
	Public Structure COMSTAT
	    Dim fBitMask As Integer
	    Dim cbInQue As Integer
	    Dim cbOutQue As Integer
	End Structure
	
	Public Structure DCB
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
	
	Public Structure OVERLAPPED
	    Dim Internal As Integer
	    Dim InternalHigh As Integer
	    Dim offset As Integer
	    Dim OffsetHigh As Integer
	    Dim hEvent As Integer
	End Structure
End Module
