Namespace Utility
''' <summary>
''' A fixed number of bits, addressed by index (bit 0 is the least significant). Byte arrays are
''' read and given least significant byte first; hex strings most significant digit first.
''' </summary>
<CLSCompliant(False)> Public Class BitSet
    Private mBits As Byte()
    Private mSize As Integer

    Public Sub New(ByVal NumBits As Integer)
        mSize = NumBits
        ReDim mBits((NumBits + 7) \ 8 - 1)
    End Sub

    Public Sub New(ByVal HexString As String)
        Me.New(HexString.Length * 4)
        For Index As Integer = 0 To HexString.Length - 1
            SetBits(Convert.ToByte(HexString.Substring(HexString.Length - 1 - Index, 1), 16), Index * 4 + 3, Index * 4)
        Next
    End Sub

    Public Sub New(ByVal Bytes() As Byte)
        Me.New(Bytes.Length * 8)
        System.Array.Copy(Bytes, mBits, Bytes.Length)
    End Sub

    Public ReadOnly Property Size() As Integer
        Get
            Return mSize
        End Get
    End Property

    ''' <summary>Bits HighBit down to LowBit (inclusive, at most 64), shifted down to bit 0.</summary>
    Public Function GetBits(ByVal HighBit As Integer, ByVal LowBit As Integer) As ULong
        Dim Value As ULong = 0
        For Bit As Integer = HighBit To LowBit Step -1
            Value = (Value << 1) Or CULng((mBits(Bit \ 8) >> (Bit Mod 8)) And 1)
        Next
        Return Value
    End Function

    ''' <summary>Stores the low bits of Value in HighBit down to LowBit; higher bits of Value are dropped.</summary>
    Public Sub SetBits(ByVal Value As ULong, ByVal HighBit As Integer, ByVal LowBit As Integer)
        For Bit As Integer = LowBit To HighBit
            If (Value And 1UL) <> 0 Then
                mBits(Bit \ 8) = mBits(Bit \ 8) Or CByte(1 << (Bit Mod 8))
            Else
                mBits(Bit \ 8) = mBits(Bit \ 8) And Not CByte(1 << (Bit Mod 8))
            End If
            Value >>= 1
        Next
    End Sub

    Public Sub SetBits(ByVal Value As Long, ByVal HighBit As Integer, ByVal LowBit As Integer)
        SetBits(BitConverter.ToUInt64(BitConverter.GetBytes(Value), 0), HighBit, LowBit)
    End Sub

    Public Function GetHexString() As String
        Dim Hex As New System.Text.StringBuilder
        For Digit As Integer = (mSize + 3) \ 4 - 1 To 0 Step -1
            Hex.Append(GetBits(Math.Min(Digit * 4 + 3, mSize - 1), Digit * 4).ToString("X"))
        Next
        Return Hex.ToString
    End Function

    Public Function GetBytes() As Byte()
        Return CType(mBits.Clone, Byte())
    End Function
End Class
End Namespace
