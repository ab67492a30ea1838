' Holds a payload id and a growing byte array, and acts as both writer and reader for the fields
' carried in a StxNG frame. The AppendData overloads add fields to the end of the array in call
' order. Numbers pass through the reversing helper in ArrayEx, and strings are written as
' NUL-terminated ASCII. The Get functions read a field at a given offset without moving anything.
' Each Parse function wraps the matching Get and advances a caller-held ByRef index by the field's
' width, so a run of Parse calls walks the fields in the order they were appended.
Namespace RFID.TagSys
  Public Class StxNGPayload
    Public Const MAX_STRING_LENGTH As Integer = 100
    Protected mPayloadId As UShort = 0
    Protected mData As Byte() = New Byte() {}

    Public Sub New()
    End Sub
    Public Sub New(ByVal PayloadId As UShort)
      mPayloadId = PayloadId
    End Sub
    Public Sub New(ByVal Payload As StxNGPayload)
      mPayloadId = Payload.mPayloadId
      ' The new payload shares the source payload's data array rather than copying it.
      mData = Payload.mData
    End Sub
    Public Sub New(ByVal PayloadId As UShort, ByVal Data As Byte())
      mPayloadId = PayloadId
      ' The array is stored as given, not copied, so the caller's array and this payload stay
      ' linked until SetData or ClearData replaces it.
      mData = Data
    End Sub

#Region "Properties"

    Public Property PayloadId As UShort
      Get
        Return mPayloadId
      End Get
      Set(value As UShort)
        mPayloadId = value
      End Set
    End Property

    Public ReadOnly Property Data As Byte()
      Get
        Return mData
      End Get
    End Property

    Public ReadOnly Property DataLength As Integer
      Get
        Return mData.Length
      End Get
    End Property

#End Region

#Region "Methods"

    Public Sub Clear()
      mPayloadId = 0
      ClearData()
    End Sub
    Public Sub ClearData()
      ' Replaces the data with a new zero-length array rather than Nothing, so DataLength and the
      ' append methods keep working.
      ReDim mData(-1)
    End Sub

    Public Sub SetData(ByVal Data As Byte())
      ReDim mData(Data.Length - 1)
      Array.Copy(Data, mData, Data.Length)
    End Sub
    Public Sub SetData(ByVal Data As Byte(), ByVal Length As Integer)
      ReDim mData(Length - 1)
      Array.Copy(Data, mData, Length)
    End Sub
    Public Sub SetData(ByVal Data As Byte(), ByVal Index As Integer, ByVal Length As Integer)
      ReDim mData(Length - 1)
      Array.Copy(Data, Index, mData, 0, Length)
    End Sub

    Public Sub GetData(ByRef Bytes As Byte())
      ReDim Bytes(mData.Length - 1)
      Array.Copy(mData, Bytes, mData.Length)
    End Sub
    Public Sub GetData(ByRef Bytes As Byte(), ByVal Length As Integer)
      ReDim Bytes(Length - 1)
      Array.Copy(mData, Bytes, Length)
    End Sub
    Public Sub GetData(ByRef Bytes As Byte(), ByVal Index As Integer, ByVal Length As Integer)
      ReDim Bytes(Length - 1)
      Array.Copy(mData, Index, Bytes, 0, Length)
    End Sub

#Region "Append"

    Public Sub AppendData(ByVal Value As Byte())
      Dim len As Integer = mData.Length

      ' ReDim Preserve grows the array by Value.Length and keeps the old bytes, and the new bytes
      ' go in from the old length onward; appending {7, 8} to three bytes fills positions 3 and 4.
      ReDim Preserve mData(mData.Length - 1 + Value.Length)
      Array.Copy(Value, 0, mData, len, Value.Length)
    End Sub

    Public Sub AppendData(ByVal Str As String)
      ' Strings are cut to MAX_STRING_LENGTH characters and then get a trailing NUL unless they
      ' already end with one, so at most 101 bytes are written. "AB" becomes 41 42 00, and an
      ' empty string becomes a single 00. The ASCII encoder turns characters outside ASCII into
      ' question marks.
      If Str.Length > MAX_STRING_LENGTH Then Str = Str.Substring(0, MAX_STRING_LENGTH)
      If Str.Length = 0 OrElse Str(Str.Length - 1) <> vbNullChar Then Str &= vbNullChar

      AppendData(System.Text.Encoding.ASCII.GetBytes(Str))
    End Sub

    Public Sub AppendData(ByVal Value As Boolean)
      ' True is written as 1 and false as 0; GetBoolean reads any non-zero byte as true.
      AppendData(CByte(IIf(Value, 1, 0)))
    End Sub
    Public Sub AppendData(ByVal Value As Byte)
      AppendAndReverse({Value})
    End Sub
    Public Sub AppendData(ByVal Value As SByte)
      ' The value takes one byte, its two's complement form. For example, -1 is written as FF.
      AppendAndReverse({CByte(Value And &HFF)})
    End Sub

    Public Sub AppendData(ByVal Value As UShort)
      ' BitConverter produces these multi-byte values and AppendAndReverse adds them; the matching
      ' Get functions read them back through GetBytesInReverse.
      AppendAndReverse(BitConverter.GetBytes(Value))
    End Sub
    Public Sub AppendData(ByVal Value As Short)
      AppendAndReverse(BitConverter.GetBytes(Value))
    End Sub
    Public Sub AppendData(ByVal Value As UInteger)
      AppendAndReverse(BitConverter.GetBytes(Value))
    End Sub
    Public Sub AppendData(ByVal Value As Integer)
      AppendAndReverse(BitConverter.GetBytes(Value))
    End Sub
    Public Sub AppendData(ByVal Value As ULong)
      AppendAndReverse(BitConverter.GetBytes(Value))
    End Sub
    Public Sub AppendData(ByVal Value As Long)
      AppendAndReverse(BitConverter.GetBytes(Value))
    End Sub

#End Region

#Region "Get"

    ''' <summary>
    ''' Returns a new array of Length bytes starting at Index; the two version helpers below are
    ''' this call with widths of three and two.
    ''' </summary>
    Public Function GetBytes(ByVal Index As Integer, ByVal Length As Integer) As Byte()
      Dim v() As Byte

      ReDim v(Length - 1)
      Array.Copy(mData, Index, v, 0, Length)

      Return v
    End Function
    Public Function GetVersionLong(ByVal Index As Integer) As Byte()
      Return GetBytes(Index, 3)
    End Function
    Public Function GetVersionShort(ByVal Index As Integer) As Byte()
      Return GetBytes(Index, 2)
    End Function
    Public Function GetIPAdrs(ByVal Index As Integer) As UInteger
      ' Unlike the other multi-byte readers, this one hands the four bytes straight to
      ' BitConverter without going through GetBytesInReverse.
      Return BitConverter.ToUInt32(mData, Index)
    End Function

    Public Function GetString(ByVal Index As Integer) As String
      ' Finds the first zero byte at or after Index. If there is none, IndexOf returns -1 and the
      ' result is Nothing. A zero right at Index gives an empty string. Otherwise the bytes before
      ' the zero are decoded as ASCII.
      Dim last As Integer = Array.IndexOf(mData, CByte(0), Index)
      If last < Index Then Return Nothing
      If last = Index Then Return ""
      Return System.Text.Encoding.ASCII.GetString(mData, Index, last - Index)
    End Function

    Public Function GetBoolean(ByVal Index As Integer) As Boolean
      Return mData(Index) <> 0
    End Function
    Public Function GetUInt8(ByVal Index As Integer) As Byte
      Return mData(Index)
    End Function
    Public Function GetInt8(ByVal Index As Integer) As SByte
      Return Utility.Misc.ByteToSByte(mData(Index))
    End Function

    Public Function GetUInt16(ByVal Index As Integer) As UShort
      Return BitConverter.ToUInt16(GetBytesInReverse(Index, 2), 0)
    End Function
    Public Function GetInt16(ByVal Index As Integer) As Short
      Return BitConverter.ToInt16(GetBytesInReverse(Index, 2), 0)
    End Function

    Public Function GetUInt24(ByVal Index As Integer) As UInteger
      ' The byte at Index supplies the top eight bits and the next two bytes, read as a UInt16,
      ' the lower sixteen; a 01h at Index contributes 010000h.
      Return (CUInt(GetUInt8(Index)) << 16) Or GetUInt16(Index + 1)
    End Function

    Public Function GetUInt32(ByVal Index As Integer) As UInteger
      Return BitConverter.ToUInt32(GetBytesInReverse(Index, 4), 0)
    End Function
    Public Function GetInt32(ByVal Index As Integer) As Integer
      Return BitConverter.ToInt32(GetBytesInReverse(Index, 4), 0)
    End Function

    Public Function GetUInt48(ByVal Index As Integer) As ULong
      ' Uses the same scheme with wider parts: the two bytes at Index, read as a UInt16, form bits
      ' 32 to 47, and the four bytes after them form the low 32 bits, six bytes in all.
      Return (CULng(GetUInt16(Index)) << 32) Or GetUInt32(Index + 2)
    End Function

    Public Function GetUInt64(ByVal Index As Integer) As ULong
      Return BitConverter.ToUInt64(GetBytesInReverse(Index, 8), 0)
    End Function
    Public Function GetInt64(ByVal Index As Integer) As Long
      Return BitConverter.ToInt64(GetBytesInReverse(Index, 8), 0)
    End Function

#End Region

#Region "Parse"

    ''' <summary>
    ''' Each Parse function reads the same field as its Get counterpart and then moves ParseIndex
    ''' past it; starting at 0, ParseUInt16 then ParseUInt32 read offsets 0 and 2 and leave
    ''' ParseIndex at 6.
    ''' </summary>
    Public Function ParseBytes(ByRef ParseIndex As Integer, ByVal Length As Integer) As Byte()
      Dim v() As Byte

      v = GetBytes(ParseIndex, Length)
      ParseIndex += Length

      Return v
    End Function
    Public Function ParseVersionLong(ByRef ParseIndex As Integer) As Byte()
      Dim v() As Byte

      v = GetVersionLong(ParseIndex)
      ParseIndex += 3

      Return v
    End Function
    Public Function ParseVersionShort(ByRef ParseIndex As Integer) As Byte()
      Dim v() As Byte

      v = GetVersionShort(ParseIndex)
      ParseIndex += 2

      Return v
    End Function
    Public Function ParseIPAdrs(ByRef ParseIndex As Integer) As UInteger
      Dim v As UInteger

      v = GetIPAdrs(ParseIndex)
      ParseIndex += 4

      Return v
    End Function

    Public Function ParseString(ByRef ParseIndex As Integer) As String
      Dim s As String

      s = GetString(ParseIndex)
      ' The extra one skips the NUL terminator; reading "AB" followed by 00 at offset 5 returns
      ' "AB" and leaves ParseIndex at 8.
      ParseIndex += (s.Length + 1)

      Return s
    End Function

    Public Function ParseBoolean(ByRef ParseIndex As Integer) As Boolean
      ParseBoolean = GetBoolean(ParseIndex)
      ParseIndex += 1
    End Function
    Public Function ParseUInt8(ByRef ParseIndex As Integer) As Byte
      ParseUInt8 = GetUInt8(ParseIndex)
      ParseIndex += 1
    End Function
    Public Function ParseInt8(ByRef ParseIndex As Integer) As SByte
      ParseInt8 = GetInt8(ParseIndex)
      ParseIndex += 1
    End Function
    Public Function ParseUInt16(ByRef ParseIndex As Integer) As UShort
      ParseUInt16 = GetUInt16(ParseIndex)
      ParseIndex += 2
    End Function
    Public Function ParseInt16(ByRef ParseIndex As Integer) As Short
      ParseInt16 = GetInt16(ParseIndex)
      ParseIndex += 2
    End Function
    Public Function ParseUInt24(ByRef ParseIndex As Integer) As UInteger
      ParseUInt24 = GetUInt24(ParseIndex)
      ParseIndex += 3
    End Function
    Public Function ParseUInt32(ByRef ParseIndex As Integer) As UInteger
      ParseUInt32 = GetUInt32(ParseIndex)
      ParseIndex += 4
    End Function
    Public Function ParseInt32(ByRef ParseIndex As Integer) As Integer
      ParseInt32 = GetInt32(ParseIndex)
      ParseIndex += 4
    End Function
    Public Function ParseUInt48(ByRef ParseIndex As Integer) As ULong
      ParseUInt48 = GetUInt48(ParseIndex)
      ParseIndex += 6
    End Function
    Public Function ParseUInt64(ByRef ParseIndex As Integer) As ULong
      ParseUInt64 = GetUInt64(ParseIndex)
      ParseIndex += 8
    End Function
    Public Function ParseInt64(ByRef ParseIndex As Integer) As Long
      ParseInt64 = GetInt64(ParseIndex)
      ParseIndex += 8
    End Function

#End Region

    Public Overloads Overrides Function ToString() As String
      Return String.Format("{0:X4}: {1}", PayloadId, Utility.ArrayEx.AsString(mData, "X2", " "))
    End Function

    Protected Sub AppendAndReverse(ByVal Bytes As Byte())
      ' Forwards to ArrayEx with this payload's data array as the target.
      Utility.ArrayEx.AppendAndReverse(Bytes, mData)
    End Sub
    Protected Function GetBytesInReverse(ByVal Index As Integer, ByVal Length As Integer) As Byte()
      Return Utility.ArrayEx.GetInReverse(mData, Index, Length)
    End Function

#End Region

  End Class
End Namespace
