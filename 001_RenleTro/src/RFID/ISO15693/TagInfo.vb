' Decodes a response payload into tag identity and memory layout. The payload is read as a flag
' byte, then the UID, then optional DSFID, AFI, memory size and IC reference, each present only
' when its bit is set in the flag byte.
Imports RenleTro.RFID.ISO15693

Namespace RFID.ISO15693
  <CLSCompliant(False)>
  Public Class TagInfo
    Public InformationFlag As InfoFlag
    Public DSFID As Byte
    Public AFI As Byte
    Public ICRef As Byte
    Public UID As UInt64

    Public NumBlocks As Integer
    Public BlockSize As Integer

    Public Sub New()
    End Sub

    Public Sub New(TagUID As UInt64)
      UID = TagUID
    End Sub

    ''' <summary>
    ''' The stored counts are one less than the real ones. For example, BlockSize 3 and NumBlocks 27
    ''' give 4-byte blocks, 28 blocks and a TotalMemory of 112 bytes.
    ''' </summary>
    Public ReadOnly Property ActualBlockSize() As Integer
      Get
        Return BlockSize + 1
      End Get
    End Property

    Public ReadOnly Property ActualNumBlocks() As Integer
      Get
        Return NumBlocks + 1
      End Get
    End Property

    Public ReadOnly Property TotalMemory() As Integer
      Get
        Return ActualBlockSize * ActualNumBlocks
      End Get
    End Property

    Public Overrides Function ToString() As String
      ' The X8 format pads to at least eight hex digits; a larger 64-bit UID prints up to sixteen.
      Return UID.ToString("X8")
    End Function

#Region "Parse"

    Friend Shared Function TryParse(Rsp As ISO15693Response) As TagInfo
      Try
        Return Parse(Rsp)
      Catch ex As Exception
        ' Ignore
      End Try

      Return Nothing
    End Function

    Friend Shared Function Parse(Rsp As ISO15693Response) As TagInfo
      Dim Info As New TagInfo()
      Dim reader As New Utility.ByteReader(Rsp.Data, True)
      Info.InformationFlag = CType(reader.ReadByte(), InfoFlag)

      Info.UID = reader.ReadUInt64()

      ' Fields are read one after another, so this order must match the payload; absent fields
      ' stay 0.
      If (Info.InformationFlag And InfoFlag.DSFIDPresent) <> 0 Then
        Info.DSFID = reader.ReadByte()
      End If

      If (Info.InformationFlag And InfoFlag.AFIPresent) <> 0 Then
        Info.AFI = reader.ReadByte()
      End If

      If (Info.InformationFlag And InfoFlag.VICCMemorySizePresent) <> 0 Then
        Info.NumBlocks = reader.ReadByte()
        Info.BlockSize = reader.ReadByte()
      End If

      If (Info.InformationFlag And InfoFlag.ICReferencePresent) <> 0 Then
        Info.ICRef = reader.ReadByte()
      End If

      Return Info
    End Function

#End Region

  End Class
End Namespace
