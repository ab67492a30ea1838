Imports RenleTro.Utility

Namespace RFID.TagSys

''' <summary>
''' A reader frame: header byte giving the frame type, an address byte for STANDARD and NOTSECURED
''' only, the frame id, a length byte, the data, and from GetFrameBytes a two-byte CRC in the last
''' two positions, except in a NOTSECURED frame, which carries no CRC.
''' </summary>
Public Class StxE2Frame

#Region "CONSTANTS..."

    ''' <summary>
    ''' Frame lengths with no data. FrameLength adds the data bytes on top, and Parse waits until at
    ''' least this many bytes are buffered.
    ''' </summary>
    Private Const MIN_FRAME_STANDARD_LENGTH As Integer = 6

    Private Const MIN_FRAME_NOTSECURED_LENGTH As Integer = 4
    Private Const MIN_FRAME_NOTADDRESSED_LENGTH As Integer = 5
    Private Const MIN_FRAME_FASTMODE_LENGTH As Integer = 5

    'this value is in the header part of the frame....
    ' we are using an byte in the header to mean "fastmode" and this is what we will use if we are dealing with
    ' fastmode - we will keep this value even though it may be confused with something else
    Public Enum StxE2FrameType As Byte

        ''' <summary>
        ''' Parse treats any first byte outside these four values as garbage and discards the whole
        ''' buffer.
        ''' </summary>
        STANDARD = &H2
        NOTSECURED = &H6
        NOTADDRESSED = &HE
        FASTMODE = &H1E

    End Enum

    Public Const MAX_STRING_LENGTH As Integer = 100

#End Region

#Region "FIELDS..."

    Protected mHeader As Byte
    Protected mAdrs As Byte = 0
    Protected mFrameId As Byte = 0
    Protected mIsVariableLength As Boolean = False

    ''' <summary>
    ''' Data is held as parts; each array is one part, stored by reference.
    ''' </summary>
    Protected mData As List(Of Byte()) = New List(Of Byte())

#End Region

#Region "INITIALIZATION..."

    Public Sub New()

    End Sub

    Public Sub New(ByVal Header As Byte)

        mHeader = Header

    End Sub

    ''' <summary>
    ''' The list is new but its arrays are shared with the source frame. IsVariableLength is not
    ''' copied and stays False.
    ''' </summary>
    Public Sub New(ByVal Frame As StxE2Frame)

        mHeader = Frame.Header
        mAdrs = Frame.Adrs
        mFrameId = Frame.FrameId
        SetData(Frame.Data)

    End Sub

#End Region

#Region "PROPERTIES..."

    'This is the general calculation for the minimum frames length....

    Public ReadOnly Property MinimumFrameLength() As Integer

        Get

            Select Case Me.FrameType

                Case StxE2FrameType.STANDARD : Return MIN_FRAME_STANDARD_LENGTH

                Case StxE2FrameType.NOTSECURED : Return MIN_FRAME_NOTSECURED_LENGTH

                Case StxE2FrameType.NOTADDRESSED : Return MIN_FRAME_NOTADDRESSED_LENGTH

                Case StxE2FrameType.FASTMODE : Return MIN_FRAME_FASTMODE_LENGTH

                Case Else : Return 0

            End Select

        End Get

    End Property

    'This is for the header part of a frame, the header for a "fastmode" frame is an byte type so this 
    ' is a perfect place to look for it...
    ' but the rest of the frame starting with the command(framid) byte will be what is used when packaging
    ' up and sending the data to the reader...

    Public ReadOnly Property HeaderLength() As Integer

        Get

            ' Bytes before the data: header, address where present, id and length.
            Select Case CType(mHeader, StxE2FrameType)

                Case StxE2FrameType.STANDARD : Return 4

                Case StxE2FrameType.NOTSECURED : Return 4

                Case StxE2FrameType.NOTADDRESSED : Return 3

                Case StxE2FrameType.FASTMODE : Return 3

                Case Else : Return 0

            End Select

        End Get

    End Property


    Public Property FrameType() As StxE2FrameType
        Get
            Return CType(mHeader, StxE2FrameType)
        End Get
        Set(ByVal Value As StxE2FrameType)
            mHeader = Value
        End Set
    End Property

    Public Property Header() As Byte
        Get
            Return mHeader
        End Get
        Set(ByVal Value As Byte)
            mHeader = Value
        End Set
    End Property

    Public Property Adrs() As Byte
        Get
            Return mAdrs
        End Get
        Set(ByVal Value As Byte)
            mAdrs = Value
        End Set
    End Property

    Public Property FrameId() As Byte
        Get
            Return mFrameId
        End Get
        Set(ByVal Value As Byte)
            mFrameId = Value
        End Set
    End Property

    Public Property IsVariableLength() As Boolean
        Get
            Return mIsVariableLength
        End Get
        Set(ByVal Value As Boolean)
            mIsVariableLength = Value
        End Set
    End Property

    Public ReadOnly Property Data() As List(Of Byte())
        Get
            Return mData
        End Get
    End Property

    'Calculate data-length from the number of data in the data portion of the frame...
    '  this does not include the framelength , only current data length

    Public ReadOnly Property DataLen() As Byte

        Get

            Dim DataCount As Integer = 0

            If mData IsNot Nothing Then

                Dim Data() As Byte
                For Each Data In mData

                    DataCount += Data.Length

                Next

            End If

            ' CByte throws OverflowException once the parts total more than 255 bytes. A total of
            ' exactly 255 writes FFh, the value Parse reads as the variable-length marker.
            Return CByte(DataCount)

        End Get

    End Property

    Public ReadOnly Property FrameLength() As Integer

        Get

            ' Variable length adds a count byte per part and the FFh terminator. E.g. NOTADDRESSED
            ' with 7 data bytes: 5 + 7 = 12, or 15 as two variable-length parts.
            If mIsVariableLength = True Then Return MinimumFrameLength + DataLen + mData.Count + 1

            Return MinimumFrameLength + DataLen

        End Get

    End Property

#End Region

#Region "METHODS..."

    ''' <summary>
    ''' The array itself is stored, not copied.
    ''' </summary>
    Public Sub SetData(ByVal Data() As Byte)

        mData = New List(Of Byte())
        mData.Add(Data)


    End Sub

    Public Sub SetData(ByVal Data As List(Of Byte()))

        mData = New List(Of Byte())

        mData.AddRange(Data)

    End Sub

    ''' <summary>
    ''' Copies so the frame does not share the caller's buffer.
    ''' </summary>
    Public Sub SetData(ByVal Data() As Byte, ByVal Length As Integer)

        Dim DataCopy() As Byte = New Byte(Length - 1) {}
        Array.Copy(Data, DataCopy, Length)

        SetData(DataCopy)

    End Sub

    Public Sub SetData(ByVal Data() As Byte, ByVal Index As Integer, ByVal Length As Integer)

        Dim DataCopy() As Byte = New Byte(Length - 1) {}
        ' Parse relies on this copy, because the receive buffer is replaced right after.
        Array.Copy(Data, Index, DataCopy, 0, Length)

        SetData(DataCopy)

    End Sub

    ''' <summary>
    ''' The caller gets its own list, so adding or removing parts leaves the frame unchanged; the
    ''' arrays are still shared.
    ''' </summary>
    Public Sub GetData(ByRef Bytes As List(Of Byte()))

        Bytes = New List(Of Byte())
        Bytes.AddRange(mData)


    End Sub

    Public Function GetFrameBytes() As Byte()

        Dim Offset As Integer = 0

        Dim CommandBytes() As Byte = New Byte(FrameLength - 1) {}

        CommandBytes(0) = mHeader

        Select Case FrameType

            Case StxE2FrameType.STANDARD, StxE2FrameType.NOTSECURED

                CommandBytes(1) = mAdrs
                CommandBytes(2) = mFrameId
                CommandBytes(3) = DataLen

                Offset = 4

                For Each DataBytes() As Byte In mData

                    Array.Copy(DataBytes, 0, CommandBytes, Offset, DataBytes.Length)

                    Offset += DataBytes.Length

                Next

                ' put ushort value of CRC into 2 bytes, and reversing the 2 bytes...
                If FrameType = StxE2FrameType.STANDARD Then System.BitConverter.GetBytes(CalcCRC(CommandBytes, 1, CommandBytes.Length - 2)).PutInReverse(CommandBytes, CommandBytes.Length - 2)

            Case StxE2FrameType.NOTADDRESSED, StxE2FrameType.FASTMODE

                CommandBytes(1) = mFrameId
                CommandBytes(2) = DataLen

                Offset = 3

                For Each DataBytes() As Byte In mData

                    Array.Copy(DataBytes, 0, CommandBytes, Offset, DataBytes.Length)

                    Offset += DataBytes.Length

                Next

                ' put ushort value of CRC into 2 bytes, and reversing the 2 bytes...
                System.BitConverter.GetBytes(CalcCRC(CommandBytes, 1, CommandBytes.Length - 2)).PutInReverse(CommandBytes, CommandBytes.Length - 2)

        End Select

        Return CommandBytes

    End Function

    Public Overrides Function ToString() As String

        Dim FrameStr As String = Nothing

        Select Case CType(mHeader, StxE2FrameType)

            Case StxE2FrameType.STANDARD, StxE2FrameType.NOTSECURED

                FrameStr = String.Format("{0:X2}h, {1:X2}h {2:X2}h, {3:X2}h : ", mHeader, mAdrs, FrameId, DataLen)

            Case StxE2FrameType.NOTADDRESSED, StxE2FrameType.FASTMODE

                FrameStr = String.Format("{0:X2}h, {1:X2}h {2:X2}h : ", mHeader, FrameId, DataLen)


            Case Else

                'not sure if needed but for now...
                FrameStr = String.Format("{0:X2}h, {1:X2}h {2:X2}h, {3:X2}h : ", mHeader, mAdrs, FrameId, DataLen)

        End Select

        If mData IsNot Nothing Then

            If mData.Count > 1 Then

                Dim DataBytes() As Byte

                For Each DataBytes In mData

                    FrameStr &= DataBytes.AsString("X2", " ") & "; "

                Next

            ElseIf mData.Count = 1 Then ' only one element of datalist, make it easier to print

                FrameStr &= mData(0).AsString("X2", " ")

            End If

        End If

        Return FrameStr

    End Function

#Region "CRC..."

    Public Shared Function CalcCRC(ByVal Bytes() As Byte) As UShort

        Return CalcCRC(Bytes, 0, Bytes.Length)

    End Function

    Public Shared Function CalcCRC(ByVal Bytes() As Byte, ByVal Length As Integer) As UShort

        Return CalcCRC(Bytes, 0, Length)

    End Function

    ''' <summary>
    ''' Length is an exclusive end position, not a count: the loop runs from Index to Length-1.
    ''' GetFrameBytes passes (1, n-2) for an n-byte frame, so bytes 1 to n-3 are covered, skipping
    ''' the header and the two CRC slots. An 8-byte frame sums bytes 1-5.
    ''' </summary>
    Public Shared Function CalcCRC(ByVal Bytes() As Byte, ByVal Index As Integer, ByVal Length As Integer) As UShort

        ' Reflected CRC-16 using the bit-reversed CCITT polynomial 1021h (8408h), starting at 0
        ' with no final inversion. The value never exceeds FFFFh, so CUShort cannot overflow.
        Dim CRC As Integer = 0

        For BytePos As Integer = Index To Length - 1

            CRC = Bytes(BytePos) Xor CRC

            For BitPos As Integer = 0 To 7

                If Convert.ToBoolean(CRC And &H1) = True Then
                    CRC = (CRC >> 1) Xor &H8408
                Else
                    CRC = CRC >> 1
                End If

            Next

        Next

        Return CUShort(CRC)

    End Function

#End Region

#End Region

#Region "FUNCTIONS..."

    ''' <summary>
    ''' Any exception from Parse gives Nothing and empties Bytes, as an unknown header does, since
    ''' the same bytes would fail again with every later read.
    ''' </summary>
    Public Shared Function TryParse(ByRef Bytes() As Byte) As StxE2Frame

        Try

            Return Parse(Bytes)

        Catch ex As Exception

            Bytes = New Byte(-1) {}

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' On success Bytes is replaced by whatever follows the frame. An unknown header empties it. An
    ''' incomplete frame returns Nothing and leaves it untouched so more bytes can be appended.
    ''' </summary>
    Public Shared Function Parse(ByRef Bytes() As Byte) As StxE2Frame

        Dim Frame As StxE2Frame

        If (Bytes Is Nothing) OrElse (Bytes.Length = 0) Then Return Nothing
        ' IsDefined is given a Byte to match the enum's Byte base type. Clearing here also drops
        ' any frames queued behind the bad byte.
        If Not [Enum].IsDefined(GetType(StxE2FrameType), Bytes(0)) Then

            'Unknown header value in Rx'ed data, clear all current Rx'ed data and
            ' start sequence from scratch...

            Bytes = New Byte(-1) {}

            Return Nothing

        End If

        Frame = New StxE2Frame(Bytes(0))

        ' Too short to hold even an empty frame of this type; wait for more bytes.
        If Bytes.Length < Frame.MinimumFrameLength Then Return Nothing

        Dim DataLength As Integer

        ' Start at beginning of frame after the header.
        Dim DataIndex As Integer = 1

        Select Case Frame.FrameType

            Case StxE2FrameType.STANDARD, StxE2FrameType.NOTSECURED

                Frame.Adrs = Bytes(DataIndex)

                DataIndex += 1

            Case StxE2FrameType.NOTADDRESSED

                ' no address in this frame type.

            Case StxE2FrameType.FASTMODE

                ' neither in this one either...

        End Select

        Frame.FrameId = Bytes(DataIndex)
        DataIndex += 1

        ' A length of FFh means variable length: a run of count-prefixed parts ended by a count of
        ' FFh. E.g. FF 02 AA BB 01 CC FF gives parts {AA BB} and {CC}.
        DataLength = Bytes(DataIndex)
        DataIndex += 1

        'Look for variable length, if so then look for variable-length-terminator...

        If DataLength = &HFF Then

            Frame.IsVariableLength = True

            Dim StartIndex As Integer = DataIndex
            Dim DataByteCount As Integer = 0
            Dim FoundTerminator As Boolean = False
            Dim DataList As New List(Of Byte())

            While (DataIndex <= (Bytes.Length - 1))

                DataByteCount = Bytes(DataIndex)

                'Terminator found...

                If DataByteCount = &HFF Then

                    Frame.SetData(DataList)
                    FoundTerminator = True

                    Exit While

                End If

                ' A part that runs past the buffer means the frame is still arriving.
                If Bytes.Length < (DataIndex + 1 + DataByteCount) Then Return Nothing

                Dim DataPart() As Byte = New Byte(DataByteCount - 1) {}
                Array.Copy(Bytes, DataIndex + 1, DataPart, 0, DataByteCount)

                DataList.Add(DataPart)

                DataIndex += DataByteCount + 1

            End While

            'No data terminator found, leave...

            If FoundTerminator = False Then Return Nothing

        Else

            Frame.IsVariableLength = False

            ' E.g. a 10-byte STANDARD buffer allows at most 4 data bytes.
            If DataLength > Bytes.Length - Frame.MinimumFrameLength Then Return Nothing
            Frame.SetData(Bytes, DataIndex, DataLength)

        End If

        ' Bytes past FrameLength belong to the next frame; e.g. 12 buffered bytes and an 8-byte
        ' frame leave 4.
        Dim RemainderLength As Integer = Bytes.Length - Frame.FrameLength

        Dim RemainderBytes() As Byte = New Byte((RemainderLength) - 1) {}

        Array.Copy(Bytes, Frame.FrameLength, RemainderBytes, 0, RemainderLength)
        Bytes = RemainderBytes

        Return Frame

    End Function

#End Region

End Class

End Namespace
