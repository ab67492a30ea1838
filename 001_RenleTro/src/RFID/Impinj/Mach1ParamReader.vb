' Decodes the parameter section of a Mach1 message by wrapping a ByteReader around the payload and
' offering one read method for each field kind and numeric type. Mandatory fixed fields (ManFix)
' are read raw. Mandatory variable fields (ManVar) carry a UInt16 byte length followed by the
' elements. Optional fields (Opt) add a leading one-byte parameter id in front of the same
' layouts. Callers read the mandatory fields in order, then loop while EndOfData is false, using
' PeekOptParamId to choose the matching ReadOpt method, which consumes the id itself.
Imports RenleTro.Utility

Namespace RFID.Impinj
    <CLSCompliant(False)> _
    Public Class Mach1ParamReader
        ''' <summary>
        ''' Single cursor shared by every read method; each call advances it, so the order of calls
        ''' must match the order of fields in the payload.
        ''' </summary>
        Private br As ByteReader

        Public Sub New(ByVal Data() As Byte)
            br = New ByteReader(Data, False)
        End Sub
        ''' <summary>
        ''' True once the cursor sits exactly at the end of the underlying stream; the notification
        ''' parsers use it as the loop condition for optional parameters.
        ''' </summary>
        Public ReadOnly Property EndOfData() As Boolean
            Get
                Return br.BaseStream.Position = br.BaseStream.Length
            End Get
        End Property
        ''' <summary>
        ''' Looks at the next byte without consuming it, so the following ReadOpt call still finds
        ''' the id and skips it; returns 0 when PeekByte reports that no byte is available.
        ''' </summary>
        Public Function PeekOptParamId() As Byte
            Dim NextByte As Byte

            If br.PeekByte(NextByte) Then
                Return NextByte
            Else
                Return 0
            End If
        End Function


        ''' <summary>
        ''' Mandatory fixed fields have no id and no length, so each read takes exactly the size of
        ''' its type from the cursor.
        ''' </summary>
        Public Function ReadManFixBoolean() As Boolean
            Return br.ReadBoolean
        End Function
        Public Function ReadManFixUInt8() As Byte
            Return br.ReadByte
        End Function
        Public Function ReadManFixUInt16() As UInt16
            Return br.ReadUInt16
        End Function
        Public Function ReadManFixUInt32() As UInt32
            Return br.ReadUInt32
        End Function
        Public Function ReadManFixUint64() As UInt64
            Return br.ReadUInt64
        End Function
        Public Function ReadManFixInt8() As SByte
            Return br.ReadSByte
        End Function
        Public Function ReadManFixInt16() As Int16
            Return br.ReadInt16
        End Function
        Public Function ReadManFixInt32() As Int32
            Return br.ReadInt32
        End Function
        Public Function ReadManFixInt64() As Int64
            Return br.ReadInt64
        End Function

        ''' <summary>
        ''' Reads a UInt16 byte count, then that many bytes; a count of 0 declares rv(-1), which in
        ''' VB is an empty array, and the loop then runs zero times.
        ''' </summary>
        Public Function ReadManVarUInt8() As Byte()
            Dim dl As UInt16 = br.ReadUInt16
            Dim rv(dl \ 1 - 1) As Byte

            For ctr As Integer = 0 To dl \ 1 - 1
                rv(ctr) = br.ReadByte
            Next

            Return rv
        End Function
        Public Function ReadManVarUInt16() As UInt16()
            Dim dl As UInt16 = br.ReadUInt16
            ' The count is in bytes, so the element count is dl \ 2. For dl = 6 this gives three
            ' UInt16 values; for an odd dl such as 5 it gives two, and the last byte is left
            ' unread.
            Dim rv(dl \ 2 - 1) As UInt16

            For ctr As Integer = 0 To dl \ 2 - 1
                rv(ctr) = br.ReadUInt16
            Next

            Return rv
        End Function
        Public Function ReadManVarUInt32() As UInt32()
            Dim dl As UInt16 = br.ReadUInt16
            ' Elements are 4 bytes each, so there are dl \ 4 of them; dl = 8 yields two values.
            Dim rv(dl \ 4 - 1) As UInt32

            For ctr As Integer = 0 To dl \ 4 - 1
                rv(ctr) = br.ReadUInt32
            Next

            Return rv
        End Function
        Public Function ReadManVarUInt64() As UInt64()
            Dim dl As UInt16 = br.ReadUInt16
            ' Elements are 8 bytes each, so there are dl \ 8 of them; dl = 16 yields two values
            ' and dl = 0 an empty array.
            Dim rv(dl \ 8 - 1) As UInt64

            For ctr As Integer = 0 To dl \ 8 - 1
                rv(ctr) = br.ReadUInt64
            Next

            Return rv
        End Function
        Public Function ReadManVarSByte() As SByte()
            Dim dl As UInt16 = br.ReadUInt16
            Dim rv(dl \ 1 - 1) As SByte

            For ctr As Integer = 0 To dl \ 1 - 1
                rv(ctr) = br.ReadSByte
            Next

            Return rv
        End Function
        Public Function ReadManVarInt16() As Int16()
            Dim dl As UInt16 = br.ReadUInt16
            Dim rv(dl \ 2 - 1) As Int16

            For ctr As Integer = 0 To dl \ 2 - 1
                rv(ctr) = br.ReadInt16
            Next

            Return rv
        End Function
        Public Function ReadManVarInt32() As Int32()
            Dim dl As UInt16 = br.ReadUInt16
            Dim rv(dl \ 4 - 1) As Int32

            For ctr As Integer = 0 To dl \ 4 - 1
                rv(ctr) = br.ReadInt32
            Next

            Return rv
        End Function
        Public Function ReadManVarInt64() As Int64()
            Dim dl As UInt16 = br.ReadUInt16
            Dim rv(dl \ 8 - 1) As Int64

            For ctr As Integer = 0 To dl \ 8 - 1
                rv(ctr) = br.ReadInt64
            Next

            Return rv
        End Function

        ''' <summary>
        ''' Discards the parameter id byte that the caller already inspected with PeekOptParamId,
        ''' then reads the value at its fixed size.
        ''' </summary>
        Public Function ReadOptFixUInt8() As Byte
            br.ReadByte()
            Return br.ReadByte()
        End Function
        Public Function ReadOptFixUInt16() As UInt16
            br.ReadByte()
            Return br.ReadUInt16()
        End Function
        Public Function ReadOptFixUInt32() As UInt32
            br.ReadByte()
            Return br.ReadUInt32()
        End Function
        Public Function ReadOptFixUInt64() As UInt64
            br.ReadByte()
            Return br.ReadUInt64()
        End Function

        Public Function ReadOptFixInt8() As SByte
            br.ReadByte()
            Return br.ReadSByte()
        End Function
        Public Function ReadOptFixInt16() As Int16
            br.ReadByte()
            Return br.ReadInt16()
        End Function
        Public Function ReadOptFixInt32() As Int32
            br.ReadByte()
            Return br.ReadInt32()
        End Function
        Public Function ReadOptFixInt64() As Int64
            br.ReadByte()
            Return br.ReadInt64()
        End Function

        ''' <summary>
        ''' An optional variable field is the id byte followed by the same UInt16 byte length and
        ''' run of elements as ReadManVarUInt8. For example, id 2 with a length of 3 takes 1 + 2 + 3
        ''' = 6 bytes.
        ''' </summary>
        Public Function ReadOptVarUInt8() As Byte()
            br.ReadByte()
            Dim dl As UInt16 = br.ReadUInt16
            Dim rv(dl \ 1 - 1) As Byte

            For ctr As Integer = 0 To dl \ 1 - 1
                rv(ctr) = br.ReadByte
            Next

            Return rv
        End Function
        ''' <summary>
        ''' Works like ReadManVarUInt16 once the id byte is skipped; the length is still in bytes,
        ''' so a length of 4 means two elements.
        ''' </summary>
        Public Function ReadOptVarUInt16() As UInt16()
            br.ReadByte()
            Dim dl As UInt16 = br.ReadUInt16
            Dim rv(dl \ 2 - 1) As UInt16

            For ctr As Integer = 0 To dl \ 2 - 1
                rv(ctr) = br.ReadUInt16
            Next

            Return rv
        End Function
        Public Function ReadOptVarUInt32() As UInt32()
            br.ReadByte()
            Dim dl As UInt16 = br.ReadUInt16
            Dim rv(dl \ 4 - 1) As UInt32

            For ctr As Integer = 0 To dl \ 4 - 1
                rv(ctr) = br.ReadUInt32
            Next

            Return rv
        End Function
        Public Function ReadOptVarUInt64() As UInt64()
            br.ReadByte()
            Dim dl As UInt16 = br.ReadUInt16
            Dim rv(dl \ 8 - 1) As UInt64

            For ctr As Integer = 0 To dl \ 8 - 1
                rv(ctr) = br.ReadUInt64
            Next

            Return rv
        End Function

        Public Function ReadOptVarInt8() As SByte()
            br.ReadByte()
            Dim dl As UInt16 = br.ReadUInt16
            Dim rv(dl \ 1 - 1) As SByte

            For ctr As Integer = 0 To dl \ 1 - 1
                rv(ctr) = br.ReadSByte
            Next

            Return rv
        End Function
        Public Function ReadOptVarInt16() As Int16()
            br.ReadByte()
            Dim dl As UInt16 = br.ReadUInt16
            Dim rv(dl \ 2 - 1) As Int16

            For ctr As Integer = 0 To dl \ 2 - 1
                rv(ctr) = br.ReadInt16
            Next

            Return rv
        End Function
        Public Function ReadOptVarInt32() As Int32()
            br.ReadByte()
            Dim dl As UInt16 = br.ReadUInt16
            Dim rv(dl \ 4 - 1) As Int32

            For ctr As Integer = 0 To dl \ 4 - 1
                rv(ctr) = br.ReadInt32
            Next

            Return rv
        End Function
        ''' <summary>
        ''' Same layout with 8-byte elements, so a length of 24 yields three Int64 values.
        ''' </summary>
        Public Function ReadOptVarInt64() As Int64()
            br.ReadByte()
            Dim dl As UInt16 = br.ReadUInt16
            Dim rv(dl \ 8 - 1) As Int64

            For ctr As Integer = 0 To dl \ 8 - 1
                rv(ctr) = br.ReadInt64
            Next

            Return rv
        End Function


    End Class
End Namespace
