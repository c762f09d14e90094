''' <summary>
''' Reads and writes 16-, 32- and 64-bit integers stored most-significant byte first inside byte
''' arrays. EditDialog shows one sync device for editing, and SourcePair pairs an artwork source
''' with a path. The signed helpers reorder bytes around BitConverter, which works in the machine's
''' byte order, so they produce big-endian only on a little-endian host. The unsigned helpers build
''' and split values with shifts and masks, which does not depend on host order. No method checks
''' bounds, so the caller must supply enough bytes past offset.
''' </summary>
Friend NotInheritable Class BigEndianConverter
    Public Shared Function ReadInt16BigEndian(ByVal data() As Byte, ByVal offset As Integer) As Short
        Return System.BitConverter.ToInt16(New Byte() {data(offset + 1), data(offset)}, 0)
    End Function
    Public Shared Function ReadUInt16BigEndian(ByVal data() As Byte, ByVal offset As Integer) As UShort
        ' Shifts bind tighter than Or, and the first byte is widened to UShort before shifting so
        ' it survives. For example, {&HAB, &HCD} gives &HABCD.
        Return CUShort(data(offset)) << 8 Or data(offset + 1)
    End Function
    Public Shared Function ReadInt32BigEndian(ByVal data() As Byte, ByVal offset As Integer) As Integer
        Return System.BitConverter.ToInt32(New Byte() {data(offset + 3), data(offset + 2), data(offset + 1), data(offset)}, 0)
    End Function
    Public Shared Function ReadInt64BigEndian(ByVal data() As Byte, ByVal offset As Integer) As Long
        Dim bytes(7) As Byte
        ' Copying into a scratch array keeps the caller's data from being reversed.
        System.Array.Copy(data, offset, bytes, 0, 8)
        System.Array.Reverse(bytes)
        Return System.BitConverter.ToInt64(bytes, 0)
    End Function
    Public Shared Function ReadUInt32BigEndian(ByVal data() As Byte, ByVal offset As Integer) As UInteger
        Return CUInt(data(offset)) << 24 Or CUInt(data(offset + 1)) << 16 Or CUInt(data(offset + 2)) << 8 Or data(offset + 3)
    End Function
    Public Shared Sub WriteInt16BigEndian(ByVal value As Short, ByVal target() As Byte, ByVal offset As Integer)
        Dim bytes() As Byte = System.BitConverter.GetBytes(value)
        target(offset) = bytes(1)
        target(offset + 1) = bytes(0)
    End Sub
    ''' <summary>
    ''' This always writes indexes 0 to 3; WriteInt32BigEndianAt is the variant that takes an
    ''' offset.
    ''' </summary>
    Public Shared Sub WriteInt32BigEndian(ByVal value As Integer, ByVal target() As Byte)
        Dim bytes() As Byte = System.BitConverter.GetBytes(value)
        target(0) = bytes(3)
        target(1) = bytes(2)
        target(2) = bytes(1)
        target(3) = bytes(0)
    End Sub
    Public Shared Sub WriteInt32BigEndianAt(ByVal value As Integer, ByVal target() As Byte, ByVal offset As Integer)
        Dim bytes() As Byte = System.BitConverter.GetBytes(value)
        target(offset) = bytes(3)
        target(offset + 1) = bytes(2)
        target(offset + 2) = bytes(1)
        target(offset + 3) = bytes(0)
    End Sub
    Public Shared Sub WriteUInt32BigEndianAt(ByVal value As UInteger, ByVal target() As Byte, ByVal offset As Integer)
        target(offset) = CByte(value >> 24)
        ' Each byte is masked before narrowing so CByte never sees a value over 255. For example,
        ' &H11223344 writes &H11, &H22, &H33, &H44 in that order.
        target(offset + 1) = CByte((value And &HFF0000) >> 16)
        target(offset + 2) = CByte((value And &HFF00) >> 8)
        target(offset + 3) = CByte(value And &HFFUI)
    End Sub
    Public Shared Sub WriteInt64BigEndianAt(ByVal value As Long, ByVal target() As Byte, ByVal offset As Integer)
        Dim bytes() As Byte = System.BitConverter.GetBytes(value)
        For index As Integer = 0 To 7
            target(offset + index) = bytes(7 - index)
        Next
    End Sub
End Class
Friend NotInheritable Class EditDialog
    Inherits DialogFormBase

    Private ReadOnly _scrollHost As ScrollHost
    Private ReadOnly _syncPanel As DeviceSyncPanel
    Private ReadOnly _firstButton As MessageButton
    Private ReadOnly _secondButton As MessageButton
    Public Sub ShowItem(ByVal device As SyncDevice)
        Me.Text = device._rootPath
        Me._syncPanel.zdt(device, device._syncOptions.abmn())
    End Sub
    Private Sub OnCancelClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.DialogResult = DialogResult.Cancel
    End Sub
    Private Sub OnOkClick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The panel call runs first, so if it throws, DialogResult is never set to OK.
        Me._syncPanel.__n65d06add8a1d88026296d23c()
        Me.DialogResult = DialogResult.OK
    End Sub
End Class
Friend Structure SourcePair
    Public Source As ArtworkSource2
    Public Path As FilePath2

    Public Sub New(ByVal artSource As ArtworkSource2, ByVal filePath As FilePath2)
        Me.Source = artSource
        Me.Path = filePath
    End Sub
End Structure
