' Holds one RFID tag read: a private copy of its UID bytes, the tag type, and its first and last
' read times. The ISO15693Tag subclass adds the system information fields of an ISO 15693 tag. UID
' bytes are copied in and out, so callers never share the internal array, and ToString prints them
' reversed as hex.
Imports RenleTro.RFID.TagSys.Px

Namespace RFID.TagSys.Px
Public Class RFIDTag
    Private mUID() As Byte
    Private mTagIDString As String = ""

    Private mTagType As TagType
    Private mFirstRead As DateTime
    Private mLastRead As DateTime

    Public ReadOnly Property FirstRead() As DateTime
        Get
            Return mFirstRead
        End Get
    End Property

    Public Property LastRead() As DateTime
        Get
            Return mLastRead
        End Get
        Set(ByVal value As DateTime)
            mLastRead = value
        End Set
    End Property

    Public ReadOnly Property RFTagType() As TagType
        Get
            Return mTagType
        End Get
    End Property

    ''' <summary>
    ''' The getter returns a new copy. The setter ignores Nothing; otherwise it resizes the array to
    ''' the new length before copying, so a shorter value leaves no old bytes behind.
    ''' </summary>
    Public Property UIDByteArray() As Byte()
        Get
            If mUID Is Nothing Then Return Nothing
            Dim tmp(mUID.Length - 1) As Byte
            Array.Copy(mUID, 0, tmp, 0, mUID.Length)
            Return tmp
        End Get
        Set(ByVal value() As Byte)
            If value Is Nothing Then Exit Property
            ReDim Preserve mUID(value.Length - 1)
            Array.Copy(value, 0, mUID, 0, value.Length)
        End Set
    End Property

    ''' <summary>
    ''' Leaves mUID as Nothing, so ToString returns an empty string and UIDByteArray returns Nothing
    ''' until the setter is used.
    ''' </summary>
    Public Sub New()
        'nothing needed here
    End Sub

    ''' <summary>
    ''' A Nothing tagID returns early with the dates and type at their defaults. Otherwise both read
    ''' times are set from the current clock and the bytes are copied.
    ''' </summary>
    Public Sub New(ByVal tagID() As Byte, ByVal protocol As TagType)
        If tagID Is Nothing Then Exit Sub
        mFirstRead = DateTime.Now
        mLastRead = DateTime.Now

        ReDim mUID(tagID.Length - 1)
        Array.Copy(tagID, 0, mUID, 0, tagID.Length)

        mTagType = protocol
    End Sub

    ''' <summary>
    ''' Reverses a copy so the last stored byte prints first. Example: UID bytes 01 02 AB give
    ''' "AB0201".
    ''' </summary>
    Public Overrides Function ToString() As String
        If mUID Is Nothing Then Return String.Empty
        Dim temp(mUID.Length - 1) As Byte
        Array.Copy(mUID, 0, temp, 0, mUID.Length)
        Array.Reverse(temp)
        Return BitConverter.ToString(temp).Replace("-", "")
    End Function

    ''' <summary>
    ''' Same effect as the LastRead setter; FirstRead keeps the time set at construction.
    ''' </summary>
    Public Sub ReRead(ByVal lastread As DateTime)
        mLastRead = lastread
    End Sub
End Class

Public Class ISO15693Tag
    Inherits RFIDTag

    Private mInfoFlags As ISO15693.InfoFlag
    Private mDSFID As Byte
    Private mAFI As Byte
    Private mICRef As Byte
    Private mNumBlocks As Byte
    Private mBlockSize As Byte

    ''' <summary>
    ''' The stored values are one less than the actual ones. BlockSize 3 means 4-byte blocks,
    ''' NumBlocks 27 means 28 blocks, and TotalMemory is then 112. A stored 255 means 256 blocks.
    ''' </summary>
    Public ReadOnly Property ActualBlockSize() As Byte
        Get
            Return CByte(mBlockSize + 1)
        End Get
    End Property
    Public ReadOnly Property ActualNumBlocks() As Integer
        Get
            Return mNumBlocks + 1
        End Get
    End Property

    ''' <summary>
    ''' Both factors are widened to Integer before multiplying. Example: BlockSize 7 and NumBlocks
    ''' 63 give 8 × 64 = 512.
    ''' </summary>
    Public ReadOnly Property TotalMemory() As Integer
        Get
            Return (CInt(ActualBlockSize) * CInt(ActualNumBlocks))
        End Get
    End Property

    Public Property InformationFlag() As ISO15693.InfoFlag
        Get
            Return mInfoFlags
        End Get
        Set(ByVal Value As ISO15693.InfoFlag)
            mInfoFlags = Value
        End Set
    End Property

    Public Property DSFID() As Byte
        Get
            Return mDSFID
        End Get
        Set(ByVal Value As Byte)
            mDSFID = Value
        End Set
    End Property

    Public Property AFI() As Byte
        Get
            Return mAFI
        End Get
        Set(ByVal Value As Byte)
            mAFI = Value
        End Set
    End Property

    Public Property ICRef() As Byte
        Get
            Return mICRef
        End Get
        Set(ByVal Value As Byte)
            mICRef = Value
        End Set
    End Property

    Public Property NumBlocks() As Byte
        Get
            Return mNumBlocks
        End Get
        Set(ByVal Value As Byte)
            mNumBlocks = Value
        End Set
    End Property

    Public Property BlockSize() As Byte
        Get
            Return mBlockSize
        End Get
        Set(ByVal Value As Byte)
            mBlockSize = Value
        End Set
    End Property
End Class
End Namespace
