''' <summary>
''' Reads and writes 16- and 32-bit integers in big-endian byte order, most significant byte first,
''' inside an array the caller supplies. Signed values go through BitConverter on a copy with the
''' bytes reversed, while unsigned values are built and split with shifts and masks. No method
''' checks bounds, so the array must hold offset plus the value's width.
''' </summary>
Friend Class BigEndianBitConverter

    Public Shared Function ToInt16(ByVal bytes() As Byte, ByVal offset As Integer) As Int16
        Return BitConverter.ToInt16(New Byte() {bytes(offset + 1), bytes(offset)}, 0)
    End Function

    Public Shared Function ToUInt16(ByVal bytes() As Byte, ByVal offset As Integer) As UInt16
        ' Example: bytes &H01, &H02 give &H0102 = 258. The high byte is shifted as a UShort, so it
        ' stays within 16 bits.
        Return CUShort(CUShort(bytes(offset)) << 8 Or bytes(offset + 1))
    End Function

    Public Shared Function ToInt32(ByVal bytes() As Byte, ByVal offset As Integer) As Integer
        Return BitConverter.ToInt32(New Byte() {bytes(offset + 3), bytes(offset + 2), bytes(offset + 1), bytes(offset)}, 0)
    End Function

    Public Shared Function ToUInt32(ByVal bytes() As Byte, ByVal offset As Integer) As UInt32
        Return CUInt(bytes(offset)) << 24 Or CUInt(bytes(offset + 1)) << 16 Or CUInt(bytes(offset + 2)) << 8 Or CUInt(bytes(offset + 3))
    End Function

    ''' <summary>
    ''' Overloads without an offset always write from index 0, so the target array needs at least
    ''' two bytes, or four for 32-bit values.
    ''' </summary>
    Public Overloads Shared Sub GetBytes(ByVal value As Int16, ByVal bytes() As Byte)
        Dim b = BitConverter.GetBytes(value)
        bytes(0) = b(1)
        bytes(1) = b(0)
    End Sub

    Public Overloads Shared Sub GetBytes(ByVal value As Int16, ByVal bytes() As Byte, ByVal offset As Integer)
        Dim b = BitConverter.GetBytes(value)
        bytes(offset) = b(1)
        bytes(offset + 1) = b(0)
    End Sub

    Public Overloads Shared Sub GetBytes(ByVal value As UInt16, ByVal bytes() As Byte)
        bytes(0) = CByte(value >> 8)
        bytes(1) = CByte(value And &HFF)
    End Sub

    Public Overloads Shared Sub GetBytes(ByVal value As UInt16, ByVal bytes() As Byte, ByVal offset As Integer)
        bytes(offset) = CByte(value >> 8)
        bytes(offset + 1) = CByte(value And &HFF)
    End Sub

    Public Overloads Shared Sub GetBytes(ByVal value As Int32, ByVal bytes() As Byte)
        Dim b = BitConverter.GetBytes(value)
        bytes(0) = b(3)
        bytes(1) = b(2)
        bytes(2) = b(1)
        bytes(3) = b(0)
    End Sub

    Public Overloads Shared Sub GetBytes(ByVal value As Int32, ByVal bytes() As Byte, ByVal offset As Integer)
        Dim b = BitConverter.GetBytes(value)
        bytes(offset) = b(3)
        bytes(offset + 1) = b(2)
        bytes(offset + 2) = b(1)
        bytes(offset + 3) = b(0)
    End Sub

    Public Overloads Shared Sub GetBytes(ByVal value As UInt32, ByVal bytes() As Byte)
        ' Example: &H01020304UI is written as 01, 02, 03, 04. Masking before each shift keeps
        ' every CByte argument within 0 to 255.
        bytes(0) = CByte(value >> 24)
        bytes(1) = CByte((value And &HFF0000UI) >> 16)
        bytes(2) = CByte((value And &HFF00UI) >> 8)
        bytes(3) = CByte(value And &HFFUI)
    End Sub

    ''' <summary>
    ''' Offset counterpart of the UInt32 GetBytes overload, with the same byte layout.
    ''' </summary>
    Public Shared Sub FromUInteger(ByVal value As UInt32, ByVal bytes() As Byte, ByVal offset As Integer)
        bytes(offset) = CByte(value >> 24)
        bytes(offset + 1) = CByte((value And &HFF0000UI) >> 16)
        bytes(offset + 2) = CByte((value And &HFF00UI) >> 8)
        bytes(offset + 3) = CByte(value And &HFFUI)
    End Sub

End Class
