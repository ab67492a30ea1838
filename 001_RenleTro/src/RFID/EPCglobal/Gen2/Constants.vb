Namespace RFID.EPCglobal.Gen2
<CLSCompliant(False)> _
<HideModuleName()> _
Public Module Constants

#Region "General"

    ''' <summary>
    ''' NumBitsToNumWords uses this to round bit counts up to whole words.
    ''' </summary>
    Public Const NumBitsPerWord As Integer = 16

#End Region

#Region "Tag Identification (TID) Memory Bank"
    'Allocation Class Identifier:
    Public Const TIDAllocClassId As Byte = &HE2
    Public Const TIDAllocClassIdData As UInteger = &HE2000000UI
    ''' <summary>
    ''' Selects the top byte of a 32-bit TID, the same byte GetAllocClassIdFromTID returns.
    ''' </summary>
    Public Const TIDAllocClassIdMask As UInteger = &HFF000000UI


    'Tag Mask Designer Identifier:


    'Tag Model Number:


    Public Const TIDTagMaskDesignerIdMask As UInteger = &HFFF000
    ''' <summary>
    ''' Bits 23..12 hold the mask designer ID and bits 11..0 hold the model number. These match the
    ''' shifts in Functions.
    ''' </summary>
    Public Const TIDTagModelNumberMask As UInteger = &HFFF
#End Region

#Region "Lock Payload Masks"

    'Kill Password Mask
    Public Const LockKillMaskPwdReadWrite As UInteger = &H80000
    ''' <summary>
    ''' Each mask constant equals its action constant shifted left by 10. For example, &amp;H80000 =
    ''' &amp;H200 &lt;&lt; 10. Mask bits sit in 19..10 and action bits in 9..0.
    ''' </summary>
    Public Const LockKillMaskPermaLock As UInteger = &H40000

    'Access Password Mask
    Public Const LockAccessMaskPwdReadWrite As UInteger = &H20000
    Public Const LockAccessMaskPermaLock As UInteger = &H10000

    'EPC Memory Bank Mask
    Public Const LockEPCMemoryMaskPwdWrite As UInteger = &H8000
    Public Const LockEPCMemoryMaskPermaLock As UInteger = &H4000

    'TID Memory Bank Mask
    Public Const LockTIDMemoryMaskPwdWrite As UInteger = &H2000
    Public Const LockTIDMemoryMaskPermaLock As UInteger = &H1000

    'User Memory Bank Mask
    Public Const LockUserMemoryMaskPwdWrite As UInteger = &H800
    Public Const LockUserMemoryMaskPermaLock As UInteger = &H400

#End Region

#Region "Lock Payload Action"
    'Kill Password Lock Action
    Public Const LockKillActionPwdReadWrite As UInteger = &H200
    ''' <summary>
    ''' For a given field, OR the action bit together with its mask bit from the section above.
    ''' </summary>
    Public Const LockKillActionPermaLock As UInteger = &H100

    'Access Password Lock Action
    Public Const LockAccessActionPwdReadWrite As UInteger = &H80
    Public Const LockAccessActionPermaLock As UInteger = &H40

    'EPC Memory Bank Lock Action
    Public Const LockEPCMemoryActionPwdWrite As UInteger = &H20
    Public Const LockEPCMemoryActionPermaLock As UInteger = &H10

    'TID Memory Bank Lock Action
    Public Const LockTIDMemoryActionPwdWrite As UInteger = &H8
    Public Const LockTIDMemoryActionPermaLock As UInteger = &H4

    'User Memory Bank Action
    Public Const LockUserMemoryActionPwdWrite As UInteger = &H2
    Public Const LockUserMemoryActionPermaLock As UInteger = &H1
#End Region

End Module
End Namespace
