Module XYModem
    Sub XYPadWithCtrlZ(ByVal start_index As Integer, ByVal length As Integer)
        Dim i As Integer
        For i = 0 To (length - 1)
            TxBuf(start_index + i) = 26
        Next
    End Sub

    Function XYGetLengthWithoutPadding(ByVal virtual_len As Integer)
        Dim i As Integer
        For i = 0 To virtual_len - 1
            ' Packet data starts at Buffer(3), so this walks back from the last data byte,
            ' Buffer(2 + virtual_len). For example, with virtual_len 128 and only Buffer(130)
            ' equal to &H1A, it returns 127 at i = 1.
            If (Buffer(2 + virtual_len - i) <> &H1A) Then
                XYGetLengthWithoutPadding = virtual_len - i
                Exit Function
            End If
        Next
    End Function
    Sub SendEmptyPacket()
        Dim i As Short
        TxBuf(0) = SOH
        TxBuf(1) = 0
        TxBuf(2) = &HFF
        For i = 0 To 127
            TxBuf(3 + i) = &H0
        Next
        ' The CRC covers only the 128 data bytes from TxBuf(3), and the high byte is stored before
        ' the low byte, giving a 133-byte frame.
        clsCommCalls.CRC16(3, 128, False)
        TxBuf(128 + 3) = clsCommCalls.CRC16Hi
        TxBuf(128 + 4) = clsCommCalls.CRC16Lo
        clsCommCalls.TxData(0, 128 + 5)
    End Sub
    Function GetCheckSum(ByVal start_index As Integer, ByVal length As Integer, ByVal IsBuffer As Boolean) As Byte
        Dim checksum As Integer = 0
        Dim i As Integer
        For i = 0 To length - 1
            If (IsBuffer = False) Then
                checksum = checksum + TxBuf(start_index + i)
            Else
                checksum = checksum + Buffer(start_index + i)
            End If
        Next
        ' The sum accumulates in an Integer, so Mod 256 keeps the low byte; for example, 200 + 100
        ' = 300 gives 44.
        GetCheckSum = checksum Mod 256
    End Function
    Sub SendAbort()
        Dim i As Integer
        ' The six bytes sent are three CAN bytes followed by three bytes of 8.
        For i = 0 To 2
            TxBuf(i) = CAN
        Next
        For i = 0 To 2
            TxBuf(3 + i) = 8
        Next
        clsCommCalls.TxData(0, 6)
    End Sub
End Module
