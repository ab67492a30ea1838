' Helpers for Gen2 tag memory words: they round bit counts up to 16-bit words, extract the
' allocation class, mask designer and model fields from the first 32 TID bits, and pack or unpack
' the protocol control word from a word count, a toggle bit and an 8-bit AFI.
Namespace RFID.EPCglobal.Gen2
<HideModuleName()> _
<CLSCompliant(False)> _
Public Module Functions

    Public Function NumBitsToNumWords(ByVal NumBits As Integer) As Integer
        ' Rounds up: 96 bits give 6 words and 97 give 7.
        Return (NumBits + NumBitsPerWord - 1) \ NumBitsPerWord
    End Function

#Region "Tag Identification (TID) Memory Bank"

    Public Function GetAllocClassIdFromTID(ByVal TID As UInteger) As Byte
        Return CByte((TID >> 24) And &HFF)
    End Function
    Public Function GetAllocClassIdFromTID(ByVal TID16 As UShort()) As Byte
        ' Word 0 becomes the high 16 bits, so the array needs at least two elements.
        Dim TID As UInteger = CType(TID16(0), UInteger) << 16 Or TID16(1)
        Return GetAllocClassIdFromTID(TID)
    End Function
    'Tag Mask Designer Identifier:
    Public Function GetTagMaskDesignerIdFromTID(ByVal TID As UInteger) As UShort
        ' The designer id is bits 23..12; the model number below is bits 11..0.
        Return CUShort((TID >> 12) And &HFFF)
    End Function
    Public Function GetTagMaskDesignerIdFromTID(ByVal TID16 As UShort()) As UShort
        Dim TID As UInteger = CType(TID16(0), UInteger) << 16 Or TID16(1)
        Return GetTagMaskDesignerIdFromTID(TID)
    End Function

    'Tag Model Number:
    Public Function GetTagModelNumberTID(ByVal TID As UInteger) As UShort
        Return CUShort((TID >> 00) And &HFFF)
    End Function
    Public Function GetTagModelNumberTID(ByVal TID16 As UShort()) As UShort
        Dim TID As UInteger = CType(TID16(0), UInteger) << 16 Or TID16(1)
        Return GetTagModelNumberTID(TID)
    End Function

#End Region

#Region "Protocol Control (PC) Bits"

    <CLSCompliant(False)> _
    Public Function EncodeProtocolControl(ByVal NumWords As Integer) As UInt16
        Return EncodeProtocolControl(NumWords, False, 0)
    End Function

    <CLSCompliant(False)> _
    Public Function EncodeProtocolControl(ByVal NumWords As Integer, ByVal AFI As Byte) As UShort
        ' Passing an AFI sets the toggle bit; the one-argument form clears it and uses an AFI of
        ' 0.
        Return EncodeProtocolControl(NumWords, True, AFI)
    End Function

    <CLSCompliant(False)> _
    Public Function GetNumWordsFromProtocolControl(ByVal PC As UShort) As Integer
        Return PC >> 11
    End Function

    <CLSCompliant(False)> _
    Public Function GetNSIToggleBitFromProtocolControl(ByVal PC As UShort) As Boolean
        Return ((PC And &H100) <> 0)
    End Function

    <CLSCompliant(False)> _
    Public Function GetAFIFromProtocolControl(ByVal PC As UShort) As Byte
        Return CByte(PC And &HFF)
    End Function

#End Region

#Region "Encode / Decode Helper Functions"

    Friend Function EncodeProtocolControl(ByVal NumWords As Integer, ByVal NSIToggleBit As Boolean, ByVal NSIReservedAFI As Byte) As UShort
        ' The word count goes in bits 15..11, the toggle in bit 8 and the AFI in bits 7..0, with
        ' bits 10..9 left zero. Six words with no AFI give 0x3000, which
        ' GetNumWordsFromProtocolControl shifts back to 6.
        Dim ns As UShort = CUShort(NumWords) << 11
        Dim t, rp As UShort
        rp = 0
        t = CUShort(IIf(NSIToggleBit, 1, 0)) << 8
        Return ns Or rp Or t Or NSIReservedAFI
    End Function


#End Region


End Module
End Namespace
