Option Strict Off
Option Explicit On 
Imports System.Runtime.InteropServices
''' <summary>
''' Process-wide transfer state: every field is a single module-level copy, so two transfers running
''' at once would share them.
''' </summary>
Module GlobalVars
	
	''' <summary>
	''' Scratch array that every block routine in clsCommCalls resizes with ReDim, so its contents
	''' do not survive a call.
	''' </summary>
	Public MidBuf() As Byte
	Public lXferCurrFileSize As Integer 'current file size
	Public lXferCurrBytes As Integer 'current bytes xferred
	Public sXferCurrFileName As String 'current file name
	Public lCurrOffset As Integer 'current offset
	''' <summary>
	''' Chunk size for port and file I/O. A request of n bytes takes n \ 1200 calls, plus one if
	''' there is a remainder, and the last call carries 1 to 1200 bytes. For example, 2048 bytes go
	''' as 1200 and then 848.
	''' </summary>
	Public Const ReadBlockConst As Integer = 1200
	Public Const WriteBlockConst As Integer = 1200
	Public KDataLen As Integer
	
	' -----------------------------------------------------------------------------
	'                                 Types and Constants
	' -----------------------------------------------------------------------------
	
	<StructLayout(LayoutKind.Sequential, Pack:=1)> _
	Private Structure COMMTIMEOUTS
		Public ReadIntervalTimeout As Integer
		Public ReadTotalTimeoutMultiplier As Integer
		Public ReadTotalTimeoutConstant As Integer
		Public WriteTotalTimeoutMultiplier As Integer
		Public WriteTotalTimeoutConstant As Integer
	End Structure
	
	''' <summary>
	''' Private to this module, like COMMTIMEOUTS and COMSTAT. The kernel32 declarations in
	''' clsCommCalls bind to that module's own structures of these names.
	''' </summary>
	<StructLayout(LayoutKind.Sequential, Pack:=1)> _
	Private Structure DCB
		Public DCBlength As Integer
		Public BaudRate As Integer
		Public Bits1 As Integer '(the Bits could be broken down into separate
		'Integers are only there to hold the bits making up
		'Bits1)
		Public wReserved As Short
		Public XonLim As Short
		Public XoffLim As Short
		Public ByteSize As Byte
		Public Parity As Byte
		Public StopBits As Byte
		Public XonChar As Char
		Public XoffChar As Char
		Public ErrorChar As Char
		Public EofChar As Char
		Public EvtChar As Char
		Public wReserved2 As Short
	End Structure
	
	<StructLayout(LayoutKind.Sequential, Pack:=1)> _
	Private Structure COMSTAT
		Public fBitFields As Integer
		Public cbInQue As Integer
		Public cbOutQue As Integer
	End Structure
	
	<StructLayout(LayoutKind.Sequential, Pack:=8)> _
	Private Structure COMMCONFIG
		Public dwSize As Integer
		Public wVersion As Short
		Public wReserved As Short
		Public dcbx As DCB
		Public dwProviderSubType As Integer
		Public dwProviderOffset As Integer
		Public dwProviderSize As Integer
		Public wcProviderData As Short
	End Structure
	
	''' <summary>
	''' clsCommCalls declares its own OVERLAPPED, and inside that module the name binds to that one,
	''' whose hEvent is an Integer.
	''' </summary>
	<StructLayout(LayoutKind.Sequential, Pack:=1)> _
	Public Structure OVERLAPPED
		Public Internal As Integer
		Public InternalHigh As Integer
		Public Offset As Integer
		Public OffsetHigh As Integer
		Public hEvent As IntPtr
	End Structure
	
	''' <summary>
	''' Error bits reported by ClearCommError. Several can be set in one mask, so test each one with
	''' And.
	''' </summary>
	Public Const CE_RXOVER As Integer = &H1
	Public Const CE_OVERRUN As Integer = &H2
	Public Const CE_RXPARITY As Integer = &H4
	Public Const CE_FRAME As Integer = &H8
	Public Const CE_BREAK As Integer = &H10
	Public Const CE_TXFULL As Integer = &H100
	
	' Measured in milliseconds
	' IntervalTimeOut = maximum time between receipt of two characters
	' TotalTimeoutMultiplier = multiplier used to calculate maximum total time
	'                          for a character
	' TotalTimeoutConstant    = constant used to calculate maximum total time
	'                           for a character
	' Combining the variables gives the formula for the maximum time for a
	'           "ReadTotalTimeoutMultiplier" (characters read)
	'           + "ReadTotalTimeoutConstant"
	
	Public Const EV_RXCHAR As Integer = &H1
	
	' Dtr and Rts control values for dcb.Bits1
	Public Const dcb_Binary As Integer = 1
	Public Const dcb_Parity As Integer = 2 ' Dcb.parity checking
	Public Const dcb_OutxCTSFlow As Integer = 4 ' CTS flow control
	Public Const dcb_OutxDSRFlow As Integer = 8 ' DSR flow control
	''' <summary>
	''' fDtrControl is a two-bit field at bits 4 and 5, so its values are the DTR_CONTROL_ codes
	''' shifted left 4: 1 gives 16 and 2 gives 32.
	''' </summary>
	Public Const dcb_DTRBit1 As Integer = 16 ' Two values (Rts1 bit 4 and Rts2
	Public Const dcb_DTRBit2 As Integer = 32 ' bit 5 together make a 4 way value
	Public Const dcb_DsrSensitivity As Integer = 64 ' DSR sensitivity
	Public Const dcb_TxContinueOnXoff As Integer = 128 ' Tx Waiting for Xoff Char
	Public Const dcb_OutX As Integer = 256 ' Xon/Xoff Tx flow control
	
	Public Const dcb_InX As Integer = 512 ' Xon/Xoff Rx flow control
	Public Const dcb_ErrorChar As Integer = 1024 ' Replace bad chars (during Parity errors)
	Public Const dcb_Null As Integer = 2048 ' Strip Null bytes from input
	''' <summary>
	''' fRtsControl sits at bits 12 and 13 the same way: 1 gives 4096 and 2 gives 8192.
	''' </summary>
	Public Const dcb_RTSBit1 As Integer = 4096 ' Two values (Rts1 bit 4 and Rts2 bit 5
	Public Const dcb_RTSBit2 As Integer = 8192 ' together give a 4 way value
	Public Const dcb_AbortOnError As Integer = 16384
	' However, using the DCB to set these bits results in a small control line voltage
	' being negative! For example, when we "turn on" one line, the other goes a little
	' negative.  For this reason, we don't use the dcb to initialize the port when
	' we don't need to. This had me baffled for some time until we determined that
	' there is a small "glitch" in the line while the DCB is being set.
	Public Const dcb_DTR_CONTROL_ENABLE As Integer = 16
	Public Const dcb_DTR_CONTROL_HANDSHAKE As Integer = 32
	Public Const dcb_DTR_CONTROL_TOGGLE As Integer = 48 ' Both enable and handshake bits set.
	Public Const dcb_RTS_CONTROL_ENABLE As Integer = 4096
	Public Const dcb_RTS_CONTROL_HANDSHAKE As Integer = 8192
	
	''' <summary>
	''' Function codes for EscapeCommFunction, not bit masks like the dcb_ values.
	''' </summary>
	Public Const SETRTS As Integer = 3
	Public Const SETDTR As Integer = 5
	Public Const DTR_CONTROL_DISABLE As Integer = 0
	Public Const DTR_CONTROL_ENABLE As Integer = 1
	Public Const RTS_CONTROL_DISABLE As Integer = 0
	Public Const RTS_CONTROL_HANDSHAKE As Integer = 2
	Public Const PURGE_TXCLEAR As Integer = &H4
	Public Const PURGE_RXCLEAR As Integer = &H8
	Public Const FILE_ATTRIBUTE_NORMAL As Integer = &H80
	Public Const FILE_FLAG_OVERLAPPED As Integer = &H40000000
	
    Public nTryTimes As Integer
    Public nSubTimes As Integer
	
	' Misc Variables
	Public sWorkDir As String
	Public vInputData As Object
	''' <summary>
	''' WriteData sends elements LBound to UBound - 1 of this array, so the last element is never
	''' sent.
	''' </summary>
	Public vOutputData As Object
	''' <summary>
	''' Serial port handle used by every port routine in clsCommCalls.
	''' </summary>
	Public hPort As IntPtr
	Public bConnected As Boolean
	Public nTotalFiles As Integer
	Public sDstFileName As String
	Public bAbort As Boolean
	''' <summary>
	''' Local file handle that GoodReadFile and GoodWriteFile use at its current position.
	''' </summary>
	Public lFileHandle As IntPtr
	Public StatusMsg As String
	''' <summary>
	''' As a hex literal this is a negative Integer (-2147483648); only its 32-bit pattern matters.
	''' </summary>
	Public Const HKEY_CLASSES_ROOT As Integer = &H80000000
	Public Const ERROR_SUCCESS As Integer = 0
	Public Const REG_SZ As Integer = 1
	Public Const READ_CONTROL As Integer = &H20000
	Public Const KEY_QUERY_VALUE As Integer = &H1
	Public Const KEY_SET_VALUE As Integer = &H2
	Public Const KEY_CREATE_SUB_KEY As Integer = &H4
	Public Const KEY_ENUMERATE_SUB_KEYS As Integer = &H8
	Public Const KEY_NOTIFY As Integer = &H10
	Public Const KEY_CREATE_LINK As Integer = &H20
	''' <summary>
	''' Evaluates to &amp;H2003F.
	''' </summary>
	Public Const KEY_ALL_ACCESS As Integer = (KEY_QUERY_VALUE Or KEY_SET_VALUE Or KEY_CREATE_SUB_KEY Or KEY_ENUMERATE_SUB_KEYS Or KEY_NOTIFY Or KEY_CREATE_LINK Or READ_CONTROL)
	
	' Array to hold several input files
	Public aSrcFileName(100) As String
	
	' File Xfer Globals
	Public Const FILE_UPLOAD As Integer = 1
	Public Const FILE_DOWNLOAD As Integer = 2
	Public Const AllowedTrys As Integer = 6
	Public XModemFlag As Byte
	Public nBlockSize As Integer
	Public CheckSum As Integer
	
    ''' <summary>
    ''' Each holds 2049 bytes (indices 0 to 2048). The block routines index them directly, so a
    ''' start index plus count beyond 2049 makes Array.Copy throw. TxBuf feeds TxData and CRC16 with
    ''' InCRC False; Buffer feeds GoodWriteFile, CRC16 with InCRC True and AddCrc32.
    ''' </summary>
    Public RxBuf(2048) As Byte
    Public TxBuf(2048) As Byte
    Public Buffer(2048) As Byte
	
	' X/Y Modem Bytes
	Public Const SOH As Integer = 1
	Public Const STX As Integer = 2
	Public Const EOT As Integer = 4
	Public Const ACK As Integer = 6
	Public Const NAK As Integer = 21
	Public Const CAN As Integer = 24
	
	' Constants used for the kermit and Zmodem protocols
	' ==================================================
	
	
	Public Const ZPAD As Integer = 42 ' ZPAD Character "*"
	''' <summary>
	''' Same value as CAN (24).
	''' </summary>
	Public Const ZDLE As Integer = 24 ' ZDLE Character (Ctrl-X)
	Public Const ZDLEE As Integer = 88
	Public Const ZBIN As Integer = 65 ' Binary Frame Marker "A"
	Public Const ZHEX As Integer = 66 ' Hex Frame Marker "B"
	Public Const ZBIN32 As Integer = 67 ' Binary Frame Marker "C"
	Public Const ZBINR32 As Integer = 68 ' Binary Frame Marker "D"
	
	' Zmodem Header Frame Types used by PIP for YMODEM-g and ZMODEM PROTOCOLS
	Public Const ZRQINIT As Integer = 0 ' Request Receiver Information
	Public Const ZRINIT As Integer = 1 ' Receiver Information CAN/+ACO/RO/RW/nobody/UL/MR/B7-B0
	Public Const ZSINIT As Integer = 2 ' Senders Attention String CRC's
	Public Const ZACK As Integer = 3 ' Acknoledge to above Bytes 0 - 3
	Public Const ZFILE As Integer = 4 ' File Name From Sender Block 1, Options
	Public Const ZSKIP As Integer = 5 ' To Sender, Skip this file Bytes0-3
	Public Const ZNAK As Integer = 6 ' Last Packet was garbled
	Public Const ZABORT As Integer = 7 ' Abort batch transfers
	Public Const ZFIN As Integer = 8 ' Finish Session
	Public Const ZRPOS As Integer = 9 ' Resume data transmission here Bytes0-3
	Public Const ZDATA As Integer = 10 ' File Data Follow
	Public Const ZEOF As Integer = 11 ' End of file reached Bytes 0 - 3
	Public Const ZFERR As Integer = 12 ' Error writing file Bytes 0 - 3
	Public Const ZCRC As Integer = 13 ' Request for File CRC and response
	Public Const ZCHALLENGE As Integer = 14 ' Security challenge (Not Implemented)
	Public Const ZCOMPL As Integer = 15 ' Complete
	Public Const ZCAN As Integer = 16 ' Cancelled
	Public Const ZFREECNT As Integer = 17
	Public Const ZCOMMAND As Integer = 18
	Public Const ZSTDERR As Integer = 19 ' Reserved for file STDERR data (not implemented)
	
	Public Const ZCRCE As Integer = 104 ' CRC next, frame ends, header follows
	Public Const ZCRCG As Integer = 105 ' CRC next, frame continues nonstop
	Public Const ZCRCQ As Integer = 106 ' CRC next, frame continuous, ZACK expected
	Public Const ZCRCW As Integer = 107 ' CRC next, frame ends, ZACK expected
	Public Const ZRUB0 As Integer = 108 ' Translate to rubout 0177
	Public Const ZRUB1 As Integer = 109 ' Translate to rubout 0377
	
	'Error messages & useful Constants
	Public Const GOTOR As Integer = 256
	
	''' <summary>
	''' Setting bit 8 (256) keeps these results apart from any received byte 0 to 255. GOTCRCE is
	''' 360 and GOTCAN is 272.
	''' </summary>
	Public Const GOTCRCE As Integer = 256 Or ZCRCE
	Public Const GOTCRCG As Integer = 256 Or ZCRCG
	Public Const GOTCRCQ As Integer = 256 Or ZCRCQ
	Public Const GOTCRCW As Integer = 256 Or ZCRCW
	Public Const GOTCAN As Integer = 256 Or 16
	
	''' <summary>
	''' Negative, so they cannot collide with a byte value or a GOT code.
	''' </summary>
	Public Const ZOK As Integer = 0
	Public Const ZERROR As Integer = (-1)
	Public Const ZTIMEOUT As Integer = (-2)
	Public Const RCDO As Integer = (-3)
	
	' Frame Types
	
	Public Const ZF0 As Integer = 3 ' First frame type
	Public Const ZF1 As Integer = 2 ' 2Nd frame type
	Public Const ZF2 As Integer = 1 ' 3rd frame type
	Public Const ZF3 As Integer = 0 ' 4Th frame type
	
	' Header Position Constants
	
	Public Const ZP0 As Integer = 0
	Public Const ZP1 As Integer = 1
	Public Const ZP2 As Integer = 2
	Public Const ZP3 As Integer = 3
	
	' ZRPOS sub packets
	Public Const ZRPXWN As Integer = 8 ' receiver window size
	Public Const ZRPXQQ As Integer = 9 ' ZMODEM Escape Quoted Character
	
	' ZCAN & ZSINT Message Bits
	Public Const CANFDX As Integer = &H1 ' Must Send and Receive Simultaneously
	Public Const CANOVIO As Integer = &H2 ' Can Receive files do disk I/O during Character Reception
	Public Const CANBRK As Integer = &H4 ' Can Send a Break Character
	Public Const CANRLE As Integer = &H8 ' Can run length encoding (not implemented)
	Public Const CANLZW As Integer = &H10 ' Can Reveive a file as compressed data streams (not implemented)
	Public Const CANFC32 As Integer = &H20 ' Can use 32 Bit CRC on File Data Blocks (not implemented)
	Public Const ESCCTL As Integer = &H40 ' Must Receives characters using the ZMODEM Escape Sequence
	Public Const ESC8 As Integer = &H80 ' Must Receives characters using the 8th Bit Escape Sequence (Not Implemented)
	Public bCtrlEsc As Boolean
	Public bCRC32 As Boolean
	Public b8thEsc As Boolean
	
	' ZOPT Message Bytes
	Public Attn() As Byte ' Receiver command line ( Not Implemented )
	Public AttnLen As Integer ' Length of Attention Data
	Public nFrameEnd As Integer ' Frame End Indicator (ZCRCx) socket
	Public nTxHeaderType As Integer ' Transmit Header Type Specified by ZRQINIT
	Public lCrc32Value As Integer ' Actual Calculated 32 Bit CRC value for Header
	Public nRxHeaderType As Integer ' Received Header Type
	Public FileDataCRC32 As Boolean ' Transmit and Received file data indicates 32 Bit CRC is in use
	Public HeaderFormat As Integer ' Transmit Hex, Binary, Binary32
	Public lBlockNum As Integer ' Data Block Number
	Public nRxCount As Integer
	Public nTxCount As Integer
	Public sFileName As String ' Filename length terminated by null
	Public lFileSize As Integer ' Filesize in bytes  length terminated by null
	Public lTotalBlocks As Integer ' Number of Blocks in this file
	' ZMODEM Global Variables
	Public PadChar As Byte ' Character Used to Pad File Data
	Public nPadCount As Integer ' Number of Pad Chars to Send
	Public nBufferCount As Integer ' Number of Chars to send
	Public KState As Integer
	Public nDataErrors As Integer
	Public nOldTryTimes As Integer
	Public LocalPacketNo As Integer
	Public FileIndex As Integer
	Public Const MYTIME As Integer = 100
	''' <summary>
	''' Kermit sends a length as the printable character n + SP (32), so 94 is the largest length
	''' that stays at or below "~" (126).
	''' </summary>
	Public Const MAXPACKSIZ As Integer = 94
	Public Const CR As Integer = &HD
	Public Const SP As Integer = &H20
	Public Const DEL As Integer = &H7F
	Public Const XON As Integer = &H11
	Public Const MAXTRY As Integer = 10
	
	
	Public Const MYQUOTE As Integer = &H23
	' Older versions of Kermit used the Quote characters as the characters to denote
	' ignored space in between characters, tabs and the like . . .
	' The tilde is the only thing around that looks distinctive and no body likes it
	' . . .  SOOOO, in a fit of anguish (and all too often . . . ) the role of the
	' tilde was changed from being the quote character to being the character that
	' ignores the high order bit of a byte, and the role of quote was assumed by
	' function keys . . .  Now the # is uglier than the tilde . . .  :-)
	Public Const MYPAD As Integer = 0
	Public Const MYPCHAR As Integer = 0
	Public EOL As Integer
	Public Quote As Integer
	Public TxPacketSize As Integer
	Public MYEOL As Integer
	Public TimeOut As Integer
	Public PadCount As Integer
	Public RxPacketLen As Integer
	Public RxPacketType As Integer
	Public RxPacketNo As Integer
	Public bEOF As Integer
	Public nBlockNum As Integer
	Public nCheckType As Integer
	Public zLastChar As Byte
	Public FileBufSize As Integer
	Public CurrBufHead As Integer
	
	' File Open Types
	Public Const CREATE_NEW As Integer = 1
	Public Const CREATE_ALWAYS As Integer = 2
	Public Const OPEN_EXISTING As Integer = 3
	
	' ZMODEM File Transfer Options Mask
	Public Const CANVHDR As Integer = 1
	Public Const ZRRQWN As Integer = 8
	Public Const ZRRQQQ As Integer = 16
	Public Const ZRQNVH As Integer = 24 ' No Attention String Included in Header
	Public Const ZATTNLEN As Integer = 32 ' Attention String Length
	Public Const ALTCOFF As Integer = 2 ' Offset for Alternate Message in ZRQNST Header
	Public Const TESCCTL As Integer = &H40 ' Must Read Characters in ZMODEM Control Sequence Form
	Public Const TESC8 As Integer = &H80 ' Must Read Characters in 8th Bit Escape Sequence Form
	
	' ZMODEM File Transfer Management Options
	'---------------------------------------
	Public Const ZCBIN As Integer = 1 ' Binary Transfer Type
	Public Const ZCNL As Integer = 2 ' Newline character Translation Flags
	Public Const ZCRESUM As Integer = 3 ' Allows the recovery of partially transmitted files
	
	' Necessary for compatibility with DSZ.COM which is used to talk to UNIX ZMODEM
	Public Const zWriteNewerLonger As Integer = 1
	Public Const zWriteCrc As Integer = 2
	Public Const zWriteAppend As Integer = 3
	Public Const zWriteClobber As Integer = 4
	Public Const zWriteNewer As Integer = 5
	Public Const zWriteDifferent As Integer = 6
	Public Const zWriteProtect As Integer = 7
	
	''' <summary>
	''' Like HKEY_CLASSES_ROOT, this is a negative Integer holding the required bit pattern.
	''' </summary>
	Public Const GENERIC_READ As Integer = &H80000000
	Public Const GENERIC_WRITE As Integer = &H40000000
	Public Const INVALID_HANDLE_VALUE As Integer = -1
	Public Const MAXDWORD As Integer = &HFFFFFFFF
	
	Public Const lUnixDaysBase As Integer = 719163
	Public Const lSecsPerDay As Integer = 86400
	
	''' <summary>
	''' This is a separate array from the Crc32Table in clsCommCalls. InitCrc32 fills that one, not
	''' this one.
	''' </summary>
	Public Crc32Table(255) As Integer
	''' <summary>
	''' Indices run from 0 to 4; the header positions ZP0 to ZP3 use 0 to 3.
	''' </summary>
	Public HeaderData(4) As Byte
	
	
End Module
