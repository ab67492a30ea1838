' Represents one Mach1 frame and converts it to and from raw bytes. A frame is a start byte, a
' 16-bit header, a 16-bit data length, an eight-byte timestamp when header bit 4000h is set, the
' data, and a one-byte CRC over everything before it. The public constructors build frames with
' direction 0, written with start byte EEh and never timestamped. Parse accepts EEh or EFh, marks
' the frame direction 1, and uses header bit 2000h to tell a response from a notification. Parse
' takes frames off the front of a receive buffer and leaves the rest for the next call; both
' directions share CalculateCRC and CRCTable.
Imports RenleTro.Logger
Imports RenleTro.Utility

Namespace RFID.Impinj
<CLSCompliant(False)> _
Public Class Mach1Frame
    'From the manual:
    '   Timestamps are a cumulative counter of the total time since the first reader start-up. 
    '   Maximum time before the counter rolls over is: 136 years.

    Public Shared ReadOnly DateEpoch As DateTime
    Public Const MAX_DATA_LENGTH As Integer = 1023
    Public Const MIN_FRAME_LENGTH As Integer = 6
    ''' <summary>
    ''' 1037 is the 14 framing bytes of a timestamped frame plus MAX_DATA_LENGTH 1023.
    ''' </summary>
    Public Const MAX_FRAME_LENGTH As Integer = 1037

    Protected mDirectionFlag As Byte
    Protected mHeader As UInt16
    Protected mTimestampSeconds As UInt32
    Protected mTimestampMicroseconds As UInt32
    Protected mData() As Byte = New Byte() {}

    ''' <summary>
    ''' Lookup table for CalculateCRC, indexed by the running CRC XOR the next byte. The Mach1 CRC is
    ''' CRC-8 with polynomial x^8 + x^5 + x^4 + 1 (31h), most significant bit first, preset 0.
    ''' </summary>
    Protected Shared ReadOnly CRCTable() As Byte = BuildCRCTable(&H31)

    ''' <summary>
    ''' Each entry is the CRC of one byte, shifted left eight times with the polynomial XORed in
    ''' whenever the top bit falls out; for example, entry 1 runs 02h, 04h up to 80h, then becomes
    ''' 31h.
    ''' </summary>
    Private Shared Function BuildCRCTable(ByVal Polynomial As Integer) As Byte()
        Dim Table(255) As Byte
        For I As Integer = 0 To 255
            Dim CRC As Integer = I
            For Bit As Integer = 1 To 8
                CRC = If((CRC And &H80) <> 0, (CRC << 1) Xor Polynomial, CRC << 1) And &HFF
            Next
            Table(I) = CByte(CRC)
        Next
        Return Table
    End Function

    Public Sub New(ByVal Category As CommandSetCodes, ByVal MID As Byte)
        Me.New(Mach1Misc.BuildFrameHeader(Category, MID), Nothing)
    End Sub
    Public Sub New(ByVal Category As CommandSetCodes, ByVal MID As Byte, _
                   ByVal Data() As Byte)
        Me.New(Mach1Misc.BuildFrameHeader(Category, MID), Data)
    End Sub
    Public Sub New(ByVal MessageId As UInt16)
        Me.New(MessageId, Nothing)
    End Sub
    Public Sub New(ByVal MessageId As UInt16, _
                   ByVal Data() As Byte)
        mDirectionFlag = 0
        ' Masking to 12 bits clears the timestamp and notification bits, so constructed frames
        ' never carry a timestamp.
        mHeader = CType(MessageId And &HFFF, UInt16)
        mTimestampSeconds = 0
        mTimestampMicroseconds = 0
        SetData(Data)
    End Sub

#Region " Properties "
    Public ReadOnly Property IsCommand() As Boolean
        Get
            Return (mDirectionFlag = 0)
        End Get
    End Property
    Public ReadOnly Property IsResponse() As Boolean
        Get
            Return (mDirectionFlag = 1) And _
                ((mHeader And &H2000) = 0)
        End Get
    End Property
    Public ReadOnly Property IsNotification() As Boolean
        Get
            Return (mDirectionFlag = 1) And _
                ((mHeader And &H2000) <> 0)
        End Get
    End Property


    Public ReadOnly Property Header() As UInt16
        Get
            Return mHeader
        End Get
    End Property
    Public ReadOnly Property Category() As CommandSetCodes
        Get
            ' Category reads header bits 8 to 11, MID bits 0 to 7, and MessageId both together.
            Return CType((Header >> 8) And &HF, CommandSetCodes)
        End Get
    End Property
    Public ReadOnly Property MessageId() As UInt16
        Get
            Return CType(Header And &HFFF, UInt16)
        End Get
    End Property
    Public ReadOnly Property MID() As Byte
        Get
            Return CType(Header And &HFF, Byte)
        End Get
    End Property
    Public ReadOnly Property HasTimestamp() As Boolean
        Get
            Return (Header And &H4000) <> 0
        End Get
    End Property
    Public ReadOnly Property TimestampSeconds() As UInt32
        Get
            Return mTimestampSeconds
        End Get
    End Property
    Public ReadOnly Property TimestampMicroseconds() As UInt32
        Get
            Return mTimestampMicroseconds
        End Get
    End Property


    Public ReadOnly Property Data() As Byte()
        Get
            Return Me.mData
        End Get
    End Property
    Public ReadOnly Property DataLength() As UInt16
        Get
            Return CType(Me.Data.Length, UInt16)
        End Get
    End Property
    Public ReadOnly Property FrameLength() As Integer
        Get
            If (mHeader And &H4000) = 0 Then
                ' 6 counts the start byte, 2 header bytes, 2 length bytes and the CRC byte; a
                ' timestamp adds 8 more.
                Return 6 + Me.Data.Length
            Else
                Return 14 + Me.Data.Length
            End If
        End Get
    End Property
#End Region

#Region " Operators and Methods "
    Public Function GetFrameBytes() As Byte()
        Dim BW As New Utility.ByteWriter()

        BW.Write(CByte(&HEE Or mDirectionFlag))
        BW.Write(mHeader)
        BW.Write(CType(mData.Length, UInt16))

        If HasTimestamp Then
            BW.Write(mTimestampSeconds)
            BW.Write(mTimestampMicroseconds)
        End If

        BW.Write(mData)
        ' Reserves the last byte so the CRC can be computed over all bytes before it and then
        ' written in place.
        BW.Write(CByte(0))  'CRC place holder

        Dim CRC As Byte
        Dim Frame() As Byte

        Frame = BW.Data

        CRC = CalculateCRC(Frame, Frame.Length - 1)
        Frame(Frame.Length - 1) = CRC

        Return Frame
    End Function
    Public Overrides Function ToString() As String
        Dim Str As String = ""

        If IsCommand Then
            Str = "Cmd: "
        ElseIf IsResponse Then
            Str = "Rsp: "
        Else
            Str = "Ntf: "
        End If

        Str &= String.Format("{0:X4}h {1:##0}: ", mHeader And &HFFF, DataLength)
        Str &= DataString()

        Return Str
    End Function

    Public Function DataString() As String
        Return RenleTro.Utility.ArrayEx.AsString(mData, "X2", " ")
    End Function

    Public Shared Function TryParse(ByRef Bytes() As Byte) As Mach1Frame
        Try
            Return Parse(Bytes)
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    Public Shared Function Parse(ByRef Bytes() As Byte) As Mach1Frame
        If (Bytes Is Nothing) OrElse (Bytes.Length = 0) Then Return Nothing

        ' A buffer that does not begin with a start byte is discarded whole rather than rescanned.
        If Not IsStartFrameByte(Bytes(0)) Then
            Bytes = New Byte(-1) {}
            Return Nothing
        End If

        Dim Frame As Mach1Frame
        Dim CRC As Byte
        Dim DataLen As Integer
        Dim FrameLen As Integer
        Dim Idx As Integer

        ' Fewer than 6 bytes cannot hold even an empty frame, so the bytes stay for the next call.
        If Bytes.Length < 6 Then Return Nothing

        Frame = New Mach1Frame()
        ' Every parsed frame is marked as coming from the reader, whatever the low bit of its
        ' start byte.
        Frame.mDirectionFlag = 1
        Idx = 1
        ' The two bytes are reversed before BitConverter, so on a little-endian host the field is
        ' read most significant byte first.
        Frame.mHeader = BitConverter.ToUInt16(ArrayEx.GetInReverse(Bytes, Idx, 2), 0) : Idx += 2
        DataLen = BitConverter.ToUInt16(ArrayEx.GetInReverse(Bytes, Idx, 2), 0) : Idx += 2
        FrameLen = 6

        If Frame.HasTimestamp Then FrameLen += 8
        FrameLen += DataLen

        ' For example, no timestamp and DataLen 3 give FrameLen 9; with only 8 bytes buffered the
        ' frame is logged as unfinished and Bytes is kept.
        If Bytes.Length < FrameLen Then
            AppLogger.LogMsg(LogLevel.Error, "Frame Not Finished")
            Return Nothing
        End If

        If Frame.HasTimestamp Then
            Frame.mTimestampSeconds = BitConverter.ToUInt32(ArrayEx.GetInReverse(Bytes, Idx, 4), 0) : Idx += 4
            Frame.mTimestampMicroseconds = BitConverter.ToUInt32(ArrayEx.GetInReverse(Bytes, Idx, 4), 0) : Idx += 4
        End If

        Frame.SetData(Bytes, Idx, DataLen) : Idx += DataLen
        CRC = Bytes(Idx) : Idx += 1
        ' Idx - 1 is the CRC byte's own index, so the check covers every byte before it.
        Dim CRCValid As Boolean = (CRC = CalculateCRC(Bytes, Idx - 1))

        'read remaining hold over data
        Dim HoldBuffLen As Integer = Bytes.Length - Frame.FrameLength
        ' Frame.FrameLength equals FrameLen here because it is recomputed from the same header and
        ' data.
        Dim HoldBuff(HoldBuffLen - 1) As Byte

        Array.Copy(Bytes, Frame.FrameLength, HoldBuff, 0, HoldBuffLen)
        Bytes = HoldBuff

        ' A bad CRC drops the frame, already removed from Bytes above, and parsing carries on with
        ' the bytes after it.
        If Not CRCValid Then Return Parse(Bytes)

        Return Frame
    End Function

    Public Shared Function IsStartFrameByte(ByVal b As Byte) As Boolean
        ' The low bit is ignored, so both EEh and EFh pass.
        Return ((b And &HFE) = &HEE)
    End Function
    Public Shared Function CalculateCRC(ByVal Data() As Byte) As Byte
        Return CalculateCRC(Data, 0, Data.Length)
    End Function
    Public Shared Function CalculateCRC(ByVal Data() As Byte, ByVal Length As Integer) As Byte
        Return CalculateCRC(Data, 0, Length)
    End Function
    Public Shared Function CalculateCRC(ByVal Data() As Byte, ByVal Index As Integer, ByVal Length As Integer) As Byte
        Dim CRC As Byte = 0

        ' Every caller shown passes Index 0, so Length is the number of leading bytes covered.
        For I As Integer = Index To Length - 1
            CRC = CRCTable((CRC Xor Data(I)) And &HFF)
        Next

        Return CRC
    End Function
#End Region

#Region " Methods "
    ''' <summary>
    ''' Used by Parse, which fills the fields itself.
    ''' </summary>
    Protected Sub New()
    End Sub
    Protected Sub SetData(ByVal Data() As Byte)
        If Data IsNot Nothing Then
            SetData(Data, 0, Data.Length)
        Else
            ' Nothing becomes an empty array, so Data, DataLength and FrameLength never meet
            ' Nothing.
            mData = New Byte() {}
        End If
    End Sub
    Protected Sub SetData(ByVal Data() As Byte, ByVal Index As Integer, ByVal Length As Integer)
        If Data IsNot Nothing Then
            ReDim mData(Length - 1)
            Array.Copy(Data, Index, mData, 0, Length)
        Else
            mData = New Byte() {}
        End If
    End Sub

#End Region

End Class
End Namespace
