' Holds one OBID frame and converts between it and raw bytes. A command goes out as length byte,
' COM address, control byte, data and a two-byte CRC, low byte first. A response has the same
' layout with a status byte before the data, so the lengths are 5 and 6 plus the data length.
' GetFrameBytes builds the command layout and stamps the CRC through SetCRC. Parse takes one
' response off the front of a receive buffer, checks it with the same CalcCRC, and leaves trailing
' bytes in the buffer for the next call.
Namespace RFID.FEIG
Public Class OBIDFrame
    Private Const MIN_FRAME_LENGTH As Integer = 5
    Private Const MIN_RSP_FRAME_LENGTH As Integer = 6
    Public Const MAX_STRING_LENGTH As Integer = 100

    Protected mCOMAdrs As Byte = 0
    Protected mCtrlByte As Byte = 0
    Protected mStatusByte As Byte = 0
    Protected mData() As Byte

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Data is copied only when the source has some, so a frame without data keeps Data = Nothing.
    ''' </summary>
    Public Sub New(ByVal Frame As OBIDFrame)
        mCtrlByte = Frame.ControlId
        mCOMAdrs = Frame.COMAdrs
        mStatusByte = Frame.StatusByte

        If Frame.Data IsNot Nothing Then
            SetData(Frame.Data)
        End If
    End Sub

    Public Property ControlId() As Byte
        Get
            Return mCtrlByte
        End Get
        Set(ByVal Value As Byte)
            mCtrlByte = Value
        End Set
    End Property
    Public Property StatusByte() As Byte
        Get
            Return mStatusByte
        End Get
        Set(ByVal Value As Byte)
            mStatusByte = Value
        End Set
    End Property
    Public Property COMAdrs() As Byte
        Get
            Return mCOMAdrs
        End Get
        Set(ByVal Value As Byte)
            mCOMAdrs = Value
        End Set
    End Property
    Public ReadOnly Property Data() As Byte()
        Get
            Return mData
        End Get
    End Property

    Public ReadOnly Property DataLen() As Byte
        Get
            If mData Is Nothing Then Return 0
            ' Casting to Byte throws OverflowException above 255 data bytes; GetFrameBytes also
            ' needs FrameLength itself to fit in one byte, which caps a command's data at 250
            ' bytes.
            Return CType(mData.Length, Byte)
        End Get
    End Property

    Public ReadOnly Property FrameLength() As Integer
        Get
            Return MIN_FRAME_LENGTH + DataLen
        End Get
    End Property
    Public ReadOnly Property RspFrameLength() As Integer
        Get
            Return MIN_RSP_FRAME_LENGTH + DataLen
        End Get
    End Property
    Public Sub SetData(ByVal Data() As Byte)
        ' ReDim to Length - 1 and then copying gives a separate array; empty input leaves an empty
        ' array that is not Nothing, and Nothing input throws on Data.Length.
        ReDim mData(Data.Length - 1)
        Array.Copy(Data, mData, Data.Length)
    End Sub
    Public Sub SetData(ByVal Data() As Byte, ByVal Length As Integer)
        ' Only the first Length bytes are kept; a Length larger than Data makes Array.Copy throw.
        Dim Temp(Length - 1) As Byte

        Array.Copy(Data, Temp, Length)
        SetData(Temp)
    End Sub
    Public Sub SetData(ByVal Data() As Byte, ByVal Index As Integer, ByVal Length As Integer)
        Dim Temp(Length - 1) As Byte

        Array.Copy(Data, Index, Temp, 0, Length)
        SetData(Temp)
    End Sub
    Public Sub GetData(ByRef Bytes() As Byte)
        ' Needs data to have been set; with mData Nothing this throws.
        ReDim Bytes(mData.Length - 1)

        Array.Copy(mData, Bytes, mData.Length)
    End Sub
    Public Function GetFrameBytes() As Byte()
        Dim Bytes() As Byte
        Dim Idx As Integer = 0

        ' For example, two data bytes give FrameLength 7 and the bytes 07h, address, control, d0,
        ' d1, CRC low, CRC high.
        ReDim Bytes(FrameLength - 1)
        Bytes(0) = CType(FrameLength, Byte)
        Bytes(1) = mCOMAdrs
        Bytes(2) = mCtrlByte

        ' Data starts at index 3 because a command frame has no status byte.
        If mData IsNot Nothing Then Array.Copy(mData, 0, Bytes, 3, mData.Length)

        SetCRC(Bytes)

        Return Bytes
    End Function

    Public Overrides Function ToString() As String
        Dim Str As String = Nothing

        Str = String.Format("{0:X2}h, {1:X2}h {2:X2}h {3:X2}: ", FrameLength, mCOMAdrs, mCtrlByte, mStatusByte)
        If mData IsNot Nothing Then
            Str = Str & Utility.ArrayEx.AsString(mData, "X2", " ")
        End If

        Return Str
    End Function

    Private Shared Sub SetCRC(ByVal Data() As Byte)
        Dim UnCRCData() As Byte
        Dim CRC As UShort

        ' The CRC covers everything except the two trailing CRC slots, which are then overwritten
        ' in place.
        ReDim UnCRCData(Data.Length - 2 - 1)
        Array.ConstrainedCopy(Data, 0, UnCRCData, 0, Data.Length - 2)

        CRC = CalcCRC(UnCRCData)

        Data(Data.Length - 2) = CType(CRC And &HFF, Byte)
        Data(Data.Length - 1) = CType(CRC >> 8, Byte)
    End Sub

    ' Function: CalcCRC
    ' Calculates the checksum of a byte array
    ' --------------------------------------------------------------------
    ' Input parameters:
    ' Data          Byte stream
    ' StartIndex    Index of the first byte
    ' Count         Number of bytes (-1 for the rest of the stream)
    ' --------------------------------------------------------------------
    ' Return value: Checksum
    ' --------------------------------------------------------------------
    Private Shared Function CalcCRC(ByVal Data() As Byte, _
                                    Optional ByVal StartIndex As Integer = 0, _
                                    Optional ByVal Count As Integer = -1) As UShort
        ' Reflected CRC-16 with preset FFFFh. Each byte is XORed into the low end, then shifted
        ' right eight times, XORing 8408h in whenever the bit shifted out was 1, with no final
        ' inversion. For the single byte 00h the result is 0F87h, stored as 87h then 0Fh.
        Dim wCRCWord As UShort = &HFFFF
        Dim EndIndex As Integer


        ' An empty array always fails here, since StartIndex 0 is not below length 0.
        If StartIndex >= Data.Length Then
            Throw New ArgumentOutOfRangeException("StartIndex")
        End If

        If Count = -1 Then Count = Data.Length - StartIndex
        If (StartIndex + Count) > Data.Length Then
            Throw New ArgumentOutOfRangeException("Count")
        End If

        EndIndex = (StartIndex + Count) - 1

        For I As Integer = StartIndex To EndIndex
            ' XOR befehl
            wCRCWord = wCRCWord Xor CType(Data(I), UShort)
            For B As Integer = 0 To 7
                If (wCRCWord And &H1) <> 0 Then
                    wCRCWord = CType((wCRCWord >> 1) Xor &H8408, UShort)
                Else
                    wCRCWord = CType(wCRCWord >> 1, UShort)
                End If
            Next B
        Next I

        Return wCRCWord
    End Function

    ''' <summary>
    ''' Returns Nothing on any exception, with Bytes as Parse last left it.
    ''' </summary>
    Public Shared Function TryParse(ByRef Bytes() As Byte) As OBIDFrame
        Try
            Return Parse(Bytes)
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Reads one response frame from the front of Bytes and replaces Bytes with what follows it.
    ''' A leading byte that cannot start a valid frame is skipped. Returns Nothing, without touching
    ''' the remaining bytes, while the frame is still incomplete.
    ''' </summary>
    Public Shared Function Parse(ByRef Bytes() As Byte) As OBIDFrame
        If (Bytes Is Nothing) OrElse (Bytes.Length = 0) Then Return Nothing

        Dim OBIDFrame As New OBIDFrame()
        Dim DataLen As Integer

        ' Too short to hold even an empty response, so the bytes wait for more data.
        If Bytes.Length < MIN_RSP_FRAME_LENGTH Then Return Nothing

        ' The header fields go into a scratch frame before any check; on failure that frame is
        ' simply dropped.
        OBIDFrame.COMAdrs = Bytes(1)
        OBIDFrame.ControlId = Bytes(2)
        OBIDFrame.StatusByte = Bytes(3)

        ' A length byte below 6 cannot start a response frame, so the front byte is dropped and
        ' parsing restarts one byte later.
        DataLen = Bytes(0) - MIN_RSP_FRAME_LENGTH
        If DataLen < 0 Then Return SkipByte(Bytes)
        ' Same test as FrameLen > Bytes.Length: the declared frame has not fully arrived, so Bytes
        ' is left untouched.
        If DataLen > (Bytes.Length - MIN_RSP_FRAME_LENGTH) Then Return Nothing

        Dim FrameLen As Integer = Bytes(0)
        ' With Bytes(0) = 07h the CRC covers bytes 0 to 4 and is compared with byte 5 (low) and
        ' byte 6 (high). A mismatch drops one byte and retries, so parsing resynchronises byte by
        ' byte.
        Dim CRC As UShort = CalcCRC(Bytes, 0, FrameLen - 2)
        If Bytes(FrameLen - 2) <> CType(CRC And &HFF, Byte) OrElse _
           Bytes(FrameLen - 1) <> CType(CRC >> 8, Byte) Then
            Return SkipByte(Bytes)
        End If

        ' Response data begins after the status byte at index 3.
        OBIDFrame.SetData(Bytes, 4, DataLen)

        ' For a 7-byte frame in a 9-byte buffer, the last 2 bytes become the new Bytes.
        Dim HoldBuffLen As Integer = Bytes.Length - OBIDFrame.RspFrameLength
        Dim HoldBuff(HoldBuffLen - 1) As Byte

        Array.Copy(Bytes, OBIDFrame.RspFrameLength, HoldBuff, 0, HoldBuffLen)
        Bytes = HoldBuff

        Return OBIDFrame
    End Function

    Private Shared Function SkipByte(ByRef Bytes() As Byte) As OBIDFrame
        ' Parse only calls this with at least 6 bytes, so Rest has at least 5 and the recursive
        ' Parse sees the buffer minus its first byte.
        Dim Rest(Bytes.Length - 2) As Byte

        Array.Copy(Bytes, 1, Rest, 0, Rest.Length)
        Bytes = Rest

        Return Parse(Bytes)
    End Function
End Class
End Namespace
