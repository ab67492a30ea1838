' Builds and parses StxNG frames, each laid out as a start byte, an address byte, a two-byte frame
' id, a two-byte data length, the data, and a one-byte additive checksum. GetFrameBytes assembles
' outgoing frames from the address, the id and the frame's own copy of the data. Parse treats its
' ByRef argument as a receive buffer and removes each complete frame from its front. GetPayload
' and the payload constructors move the id and data between a frame and a StxNGPayload.
Imports RenleTro.Logger
Imports RenleTro.Utility

Namespace RFID.TagSys
  Public Class StxNGFrame
    Public Const SOF As Byte = 1
    ''' <summary>
    ''' The smallest valid frame is the six header bytes plus the checksum, with no data.
    ''' </summary>
    Public Const MIN_FRAME_LENGTH As Integer = 7
    Public Const MAX_STRING_LENGTH As Integer = 100
    Protected mAdrs As Byte = 0
    Protected mFrameId As UShort = 0
    ''' <summary>
    ''' Every SetData overload allocates a new array and copies into it, so later changes to the
    ''' caller's array do not reach the frame.
    ''' </summary>
    Protected mData As Byte() = New Byte() {}

    Public Sub New()
    End Sub
    Public Sub New(ByVal FrameId As UShort, ByVal Data As Byte())
      mFrameId = FrameId
      SetData(Data)
    End Sub
    Public Sub New(ByVal Payload As StxNGPayload)
      mFrameId = Payload.PayloadId
      SetData(Payload.Data)
    End Sub
    Public Sub New(ByVal Adrs As Byte)
      mAdrs = Adrs
    End Sub
    Public Sub New(ByVal Adrs As Byte, ByVal FrameId As UShort, ByVal Data As Byte())
      mAdrs = Adrs
      mFrameId = FrameId
      SetData(Data)
    End Sub
    Public Sub New(ByVal Adrs As Byte, ByVal Payload As StxNGPayload)
      mAdrs = Adrs
      mFrameId = Payload.PayloadId
      SetData(Payload.Data)
    End Sub

#Region "Properties"

    Public Property Adrs As Byte
      Get
        Return mAdrs
      End Get
      Set(value As Byte)
        mAdrs = value
      End Set
    End Property

    Public Property FrameId As UShort
      Get
        Return mFrameId
      End Get
      Set(value As UShort)
        mFrameId = value
      End Set
    End Property

    Public ReadOnly Property DataLen As UShort
      Get
        Return CUShort(mData.Length)
      End Get
    End Property

    Public ReadOnly Property FrameLength As Integer
      Get
        ' Six header bytes, then the data, then one checksum byte; three data bytes give a length
        ' of 10.
        Return 6 + mData.Length + 1
      End Get
    End Property

#End Region

#Region "Methods"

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

    Public Function GetPayload() As StxNGPayload
      ' The payload is built around this frame's data array itself, so changing the payload's
      ' bytes in place also changes the frame's.
      Return New StxNGPayload(mFrameId, mData)
    End Function

    Public Overloads Function GetFrameBytes() As Byte()
      Dim frame As Byte()

      ReDim frame(FrameLength - 1)

      frame(0) = SOF
      frame(1) = mAdrs
      ' The id and the length go in through ArrayEx.PutInReverse at offsets 2 and 4, and Parse
      ' reads them back with GetInReverse from the same offsets.
      ArrayEx.PutInReverse(BitConverter.GetBytes(mFrameId), frame, 2)
      ArrayEx.PutInReverse(BitConverter.GetBytes(DataLen), frame, 4)
      Array.Copy(mData, 0, frame, 6, mData.Length)
      ' The checksum covers every byte before it, including the start byte and the header.
      frame(frame.Length - 1) = CalcChecksum(frame, 0, frame.Length - 1)

      Return frame
    End Function

    Public Overloads Overrides Function ToString() As String
      Return String.Format("SOF: {0:X2}h, {1:X4}h {2:X4}h : {3}", mAdrs, FrameId, DataLen, ArrayEx.AsString(mData, "X2", " "))
    End Function

    Public Overloads Shared Function CalcChecksum(ByVal Bytes As Byte()) As Byte
      Return CalcChecksum(Bytes, 0, Bytes.Length)
    End Function
    Public Overloads Shared Function CalcChecksum(ByVal Bytes As Byte(), ByVal Length As Integer) As Byte
      Return CalcChecksum(Bytes, 0, Length)
    End Function
    Public Overloads Shared Function CalcChecksum(ByVal Bytes As Byte(), ByVal Index As Integer, ByVal Length As Integer) As Byte
      Dim total As Integer = 0

      ' Adds the bytes at positions Index through Length - 1 and keeps only the low eight bits;
      ' for example FFh + 02h gives 101h, so the result is 01h.
      For i As Integer = Index To Length - 1
        total += Bytes(i)
      Next i

      Return CByte(total And &HFF)
    End Function

    ''' <summary>
    ''' Any exception thrown while parsing is swallowed and returned as Nothing, so the caller
    ''' cannot tell a failure from a frame that is still incomplete.
    ''' </summary>
    Public Overloads Shared Function TryParse(ByRef Bytes As Byte()) As StxNGFrame
      Try
        Return Parse(Bytes)
      Catch ex As Exception
      End Try

      Return Nothing
    End Function
    Public Overloads Shared Function Parse(ByRef Bytes As Byte()) As StxNGFrame
      If Bytes Is Nothing OrElse Bytes.Length = 0 Then Return Nothing

      ' A wrong start byte logs a warning and empties the whole buffer, dropping any bytes after
      ' it as well.
      If Bytes(0) <> StxNGFrame.SOF Then
        AppLogger.LogMsg(LogLevel.WARN, "Invalid StxNG Frame Header: {0:X2}", Bytes(0))
        ReDim Bytes(-1)
        Return Nothing
      End If
      ' Too few bytes returns Nothing but leaves the buffer as it is, so the caller can add more
      ' received bytes and try again.
      If Bytes.Length < MIN_FRAME_LENGTH Then Return Nothing

      ' Bytes 4 and 5 give the declared data length; with a length of 2 the frame is 9 bytes long
      ' and its checksum sits at index 8.
      Dim dlen As Integer = BitConverter.ToUInt16(ArrayEx.GetInReverse(Bytes, 4, 2), 0)
      Dim flen As Integer = 6 + 1 + dlen
      If Bytes.Length < flen Then Return Nothing

      ' A checksum mismatch also discards the whole buffer, not just this frame.
      If CalcChecksum(Bytes, 0, flen - 1) <> Bytes(flen - 1) Then
        AppLogger.LogMsg(LogLevel.WARN, "Invalid StxNG Frame Checksum: {0:X2}", Bytes(flen - 1))
        ReDim Bytes(-1)
        Return Nothing
      End If

      Dim frame As New StxNGFrame

      frame.Adrs = Bytes(1)
      frame.FrameId = BitConverter.ToUInt16(ArrayEx.GetInReverse(Bytes, 2, 2), 0)
      frame.SetData(Bytes, 6, dlen)

      ' Only the bytes past the end of the parsed frame stay in Bytes; a 12-byte buffer holding a
      ' 9-byte frame keeps 3 bytes for the next call.
      Dim len As Integer = Bytes.Length - frame.FrameLength
      Dim bytes2(len - 1) As Byte
      Array.Copy(Bytes, frame.FrameLength, bytes2, 0, len)
      Bytes = bytes2

      Return frame
    End Function

#End Region

  End Class
End Namespace
