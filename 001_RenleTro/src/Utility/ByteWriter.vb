Imports System.IO

Namespace Utility
''' <summary>
''' Builds a byte array from values written in order. Multi-byte values are big-endian unless the
''' writer is made little-endian.
''' </summary>
<CLSCompliant(False)> Public Class ByteWriter
    Inherits BinaryWriter

    ''' <summary>
    ''' When False, multi-byte values are written most significant byte first.
    ''' </summary>
    Private mLittleEndian As Boolean

    Public Sub New(Optional ByVal LittleEndian As Boolean = False)
        MyBase.New(New MemoryStream())
        mLittleEndian = LittleEndian
    End Sub

    Public ReadOnly Property Data() As Byte()
        Get
            ' ToArray copies everything written so far, so each read of Data returns a new array.
            Return CType(OutStream, MemoryStream).ToArray()
        End Get
    End Property

    Private Sub WriteOrdered(ByVal Bytes() As Byte)
        ' BitConverter's bytes are in machine order and are reversed in place only when that
        ' differs from the wanted order. For example, big-endian Write(CUShort(258)) emits 01 02.
        If mLittleEndian <> BitConverter.IsLittleEndian Then System.Array.Reverse(Bytes)
        ' The Byte() overload writes the bytes as they are, with no length prefix, and does not
        ' come back into these overrides.
        MyBase.Write(Bytes)
    End Sub

    Public Overrides Sub Write(ByVal Value As Short)
        WriteOrdered(BitConverter.GetBytes(Value))
    End Sub
    Public Overrides Sub Write(ByVal Value As UShort)
        WriteOrdered(BitConverter.GetBytes(Value))
    End Sub
    Public Overrides Sub Write(ByVal Value As Integer)
        WriteOrdered(BitConverter.GetBytes(Value))
    End Sub
    Public Overrides Sub Write(ByVal Value As UInteger)
        WriteOrdered(BitConverter.GetBytes(Value))
    End Sub
    Public Overrides Sub Write(ByVal Value As Long)
        WriteOrdered(BitConverter.GetBytes(Value))
    End Sub
    Public Overrides Sub Write(ByVal Value As ULong)
        WriteOrdered(BitConverter.GetBytes(Value))
    End Sub

    Public Overloads Sub Write(ByVal Values() As UShort)
        ' Each value goes through the UShort override, two bytes in the writer's order. No count
        ' is written, and an empty array writes nothing.
        For Each Value As UShort In Values
            Write(Value)
        Next
    End Sub
End Class
End Namespace
