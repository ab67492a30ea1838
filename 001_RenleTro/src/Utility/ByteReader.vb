Imports System.IO

Namespace Utility
''' <summary>
''' Reads values from a byte array in order. Multi-byte values are big-endian unless the reader
''' is made little-endian.
''' </summary>
<CLSCompliant(False)> Public Class ByteReader
    Inherits BinaryReader

    ''' <summary>
    ''' When False, multi-byte values are read with the first byte as the most significant.
    ''' </summary>
    Private mLittleEndian As Boolean

    Public Sub New(ByVal Data() As Byte, Optional ByVal LittleEndian As Boolean = False)
        ' The MemoryStream is read-only and wraps Data itself, so the array is not copied and
        ' later changes to it are seen by the reader.
        MyBase.New(New MemoryStream(Data, False))
        mLittleEndian = LittleEndian
    End Sub

    Public ReadOnly Property EndOfData() As Boolean
        Get
            ' True once every byte has been read, and at once for an empty array.
            Return BaseStream.Position >= BaseStream.Length
        End Get
    End Property

    ''' <summary>The next byte without moving on; False at the end of the data.</summary>
    Public Function PeekByte(ByRef Value As Byte) As Boolean
        If EndOfData Then Return False
        Value = ReadByte()
        ' Steps back over the byte just read, so the next read returns it again.
        BaseStream.Position -= 1
        Return True
    End Function

    Private Function ReadOrdered(ByVal Count As Integer) As Byte()
        Dim Bytes() As Byte = ReadBytes(Count)
        ' ReadBytes returns fewer bytes at the end of the stream rather than failing, so a short
        ' read becomes EndOfStreamException, with the position already past the partial bytes.
        If Bytes.Length < Count Then Throw New EndOfStreamException()
        ' BitConverter uses the machine's byte order, so bytes are reversed only when the wanted
        ' order differs. For example, big-endian 01 02 on a little-endian machine becomes 02 01,
        ' and ReadUInt16 gives 258.
        If mLittleEndian <> BitConverter.IsLittleEndian Then System.Array.Reverse(Bytes)
        Return Bytes
    End Function

    Public Overrides Function ReadInt16() As Short
        Return BitConverter.ToInt16(ReadOrdered(2), 0)
    End Function
    Public Overrides Function ReadUInt16() As UShort
        Return BitConverter.ToUInt16(ReadOrdered(2), 0)
    End Function
    Public Overrides Function ReadInt32() As Integer
        Return BitConverter.ToInt32(ReadOrdered(4), 0)
    End Function
    Public Overrides Function ReadUInt32() As UInteger
        Return BitConverter.ToUInt32(ReadOrdered(4), 0)
    End Function
    Public Overrides Function ReadInt64() As Long
        Return BitConverter.ToInt64(ReadOrdered(8), 0)
    End Function
    Public Overrides Function ReadUInt64() As ULong
        Return BitConverter.ToUInt64(ReadOrdered(8), 0)
    End Function

    Public Function ReadUInt16Array(ByVal Count As Integer) As UShort()
        ' Count 0 gives an empty array. Each element goes through the overridden ReadUInt16, so it
        ' follows the reader's byte order.
        Dim Values(Count - 1) As UShort
        For Index As Integer = 0 To Count - 1
            Values(Index) = ReadUInt16()
        Next
        Return Values
    End Function

    Public Function ReadUInt64Array(ByVal Count As Integer) As ULong()
        Dim Values(Count - 1) As ULong
        For Index As Integer = 0 To Count - 1
            Values(Index) = ReadUInt64()
        Next
        Return Values
    End Function
End Class
End Namespace
