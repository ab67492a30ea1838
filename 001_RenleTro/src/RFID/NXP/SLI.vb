Imports RenleTro.Utility

Namespace RFID.NXP
''' <summary>
''' Shared builders and parsers for the SLI custom commands. Each builder returns an ISO15693Command
''' whose data starts with the manufacturer code. Each parser reduces an ISO15693Response to a
''' Boolean plus ByRef outputs.
''' </summary>
Public Class SLI

    ' Every SLI Command shall have Flags as low level protocol starting on page 30
    ' PassWord flag = 1 , UID FLag ( 0x20 ) = 2 , Advanced Flag = 7

    Public Const ICMFGCode As Byte = &H4

    Public Enum CommandId As Byte
        ' (1 Octet) Command ID (B0 - 2nd Octet)
        GetRandomNumber = &HB2
        ''' <summary>
        ''' Members without a value count on from the one above: SetPassword is B3, up to
        ''' PasswordProtection64Bit at BB. Inserting a member here shifts every later id sent to the
        ''' tag.
        ''' </summary>
        SetPassword
        WritePassword
        LockPassword
        ProtectPage
        LockPageProtectionCondition
        GetMultipleBlockProtectionStatus
        DestroySLI_S_L
        EnablePrivacy
        PasswordProtection64Bit
        InventoryPageRead = &HB0
        FastInventoryPageRead = &HB1
        ' Standard ISO15693 Commands have ID < 0xB0
        InventoryRead = &HA0
        ''' <summary>
        ''' Counts on from A0: FastInventoryRead is A1, up to ReadEPC at A8. The EAS builders use
        ''' these values as literals.
        ''' </summary>
        FastInventoryRead
        SetEAS
        ResetEAS
        LockEAS
        EASAlarm
        PasswordProtectEAS
        WriteEASID
        ReadEPC
    End Enum

    Function CommandIdToString(CmdId As CommandId) As String

        Select Case CmdId

            Case CommandId.GetRandomNumber
                Return "Get Random Number"
            Case CommandId.SetPassword
                Return "Set Password"
            Case CommandId.WritePassword
                Return "Write Password"
            Case CommandId.LockPassword
                Return "Lock Password"
            Case CommandId.ProtectPage
                Return "Protect Page"
            Case CommandId.LockPageProtectionCondition
                Return "Lock Page Protection Condition"
            Case CommandId.GetMultipleBlockProtectionStatus
                Return "Get Multiple Block Protection Status"
            Case CommandId.DestroySLI_S_L
                Return "Destroy SLI-S/L"
            Case CommandId.EnablePrivacy
                Return "Enable Privacy"
            Case CommandId.PasswordProtection64Bit
                Return "64 Bit Password Protection"
            Case CommandId.InventoryPageRead
                Return "Inventory Page Read"
            Case CommandId.FastInventoryPageRead
                Return "Fast Inventory Page Read"
            Case CommandId.InventoryRead
                Return "Inventory Read"
            Case CommandId.FastInventoryRead
                Return "Fast Inventory Read"
            Case CommandId.SetEAS
                Return "Set EAS"
            Case CommandId.ResetEAS
                Return "Reset EAS"
            Case CommandId.LockEAS
                Return "Lock EAS"
            Case CommandId.EASAlarm
                Return "EAS Alarm"
            Case CommandId.PasswordProtectEAS
                Return "Password Protect EAS"
            Case CommandId.WriteEASID
                Return "Write EAS Id"
            Case CommandId.ReadEPC
                Return "Read EPC"
            Case Else
                ' The & operator turns the enum into its decimal number, so an unlisted &HC0 shows
                ' as 192.
                Return "Unknown NXP SLI CommandId: " & CmdId

        End Select

    End Function

    Enum TagType As Byte
        SLI = 1
        SLI_S
        SLI_L
    End Enum

    Enum ProtectionStatus As Byte
        [Public] = 0
        ReadPassword
        WritePassword
        ''' <summary>
        ''' 3 is ReadPassword (1) Or WritePassword (2). The value is written unchanged as the
        ''' protection byte of Protect Page.
        ''' </summary>
        ReadPasswordWritePassword
    End Enum

    Enum PageProtectionStatus As Byte
        OK = 0
        [ERROR] = 15
    End Enum

    ''' <summary>
    ''' Each identifier is a single bit value, 1 through 16.
    ''' </summary>
    Enum PasswordIdentifier As Byte
        Read = 1
        Write = 2
        Privacy = 4
        DestroySLI = 8
        EAS = 16
    End Enum

#Region "Build Commands"

    ' Get_Random_Number
    ' Set_Password
    ' Write_Password
    ' Lock_Password
    ' Protect_Page
    ' Lock_Page_Protection_Condition
#Region "Commands to Quiet Tags"

    Public Shared Function BuildSetEAS(UID As ULong) As ISO15693.ISO15693Command
        Return BuildSetEAS(UID, True)
    End Function

    Public Shared Function BuildSetEAS() As ISO15693.ISO15693Command
        ' The 0 UID never reaches the frame. With WithUID False, neither the UID nor the Addressed
        ' flag is added, so the request is not aimed at one tag.
        Return BuildSetEAS(0UL, False)
    End Function

    Private Shared Function BuildSetEAS(UID As ULong, WithUID As Boolean) As ISO15693.ISO15693Command
        '5.3.2.5 Command: Set EAS
        '5.3.2.11 Low level protocol depiction of Set EAS Command

        ' Part 3 TagIT HF-I Standard Settings for EPC 
        ' Datasheet Section 4.1.2.6, Section 7.1.2.1

        ' Page 61

        Dim Cmd As New ISO15693.ISO15693Command(&H3)

        ' &HA2 equals CommandId.SetEAS, so the literal and the enum must change together.
        Cmd.CmdId = &HA2

        Dim dw As New ByteWriter(True)
        dw.Write(ICMFGCode)

        ' The UID must come right after the manufacturer code and before any parameters. Writing
        ' it and setting Addressed in the same branch keeps the flag in step with the frame
        ' contents.
        If WithUID Then
            dw.Write(UID)
            Cmd.Flags = Cmd.Flags Or ISO15693.RequestFlags.Addressed
        End If

        Cmd.SetData(dw.Data)

        Return Cmd

    End Function

    Public Shared Function BuildResetEAS(UID As ULong) As ISO15693.ISO15693Command
        Return BuildResetEAS(UID, True)
    End Function

    Public Shared Function BuildResetEAS() As ISO15693.ISO15693Command
        Return BuildResetEAS(0UL, False)
    End Function

    Private Shared Function BuildResetEAS(UID As ULong, WithUID As Boolean) As ISO15693.ISO15693Command
        '5.3.2.6 Command: Reset EAS
        '5.3.2.11 Low level protocol depiction of Reset EAS Command

        ' Part 3 TagIT HF-I Standard Settings for EPC 
        ' Datasheet Section 4.1.2.7, Section 7.1.2.1

        Dim Cmd As New ISO15693.ISO15693Command(&H3)

        ' &HA3 equals CommandId.ResetEAS.
        Cmd.CmdId = &HA3

        Dim dw As New ByteWriter(True)
        dw.Write(ICMFGCode)

        If WithUID Then
            dw.Write(UID)
            Cmd.Flags = Cmd.Flags Or ISO15693.RequestFlags.Addressed
        End If

        Cmd.SetData(dw.Data)

        Return Cmd

    End Function

    Public Shared Function BuildLockEAS(UID As ULong) As ISO15693.ISO15693Command
        Return BuildLockEAS(UID, True)
    End Function

    Public Shared Function BuildLockEAS() As ISO15693.ISO15693Command
        Return BuildLockEAS(0UL, False)
    End Function


    Private Shared Function BuildLockEAS(UID As ULong, WithUID As Boolean) As ISO15693.ISO15693Command
        '5.3.2.7 Command; Lock EAS 
        '5.3.2.11 Low level protocol depiction of Lock EAS Command

        ' Part 3 TagIT HF-I Standard Settings for EPC 
        ' Datasheet Section 4.1.2.8

        Dim Cmd As New ISO15693.ISO15693Command(&H3)
        ' &HA4 equals CommandId.LockEAS.
        Cmd.CmdId = &HA4

        Dim dw As New ByteWriter(True)
        dw.Write(ICMFGCode)

        If WithUID Then
            dw.Write(UID)
            Cmd.Flags = Cmd.Flags Or ISO15693.RequestFlags.Addressed
        End If

        Cmd.SetData(dw.Data)

        Return Cmd

    End Function

#End Region

    Public Shared Function BuildGetRandomNumber(UID As ULong) As ISO15693.ISO15693Command
        Return BuildGetRandomNumber(UID, True)
    End Function

    Public Shared Function BuildGetRandomNumber() As ISO15693.ISO15693Command
        Return BuildGetRandomNumber(0UL, False)
    End Function

    Private Shared Function BuildGetRandomNumber(UID As ULong, WithUID As Boolean) As ISO15693.ISO15693Command
        '5.3.2.1 Command: Get Random Number
        '5.3.2.11 Low level protocol depiction of a Get Random Number Command

        ' Part 3 TagIT HF-I Standard Settings for EPC 
        ' Datasheet Section 4.1.2.1, Section 7.1.2.1

        Dim Cmd As New ISO15693.ISO15693Command(&H3)

        Cmd.CmdId = CommandId.GetRandomNumber

        Dim dw As New ByteWriter(True)
        dw.Write(ICMFGCode)

        If WithUID Then
            dw.Write(UID)
            Cmd.Flags = Cmd.Flags Or ISO15693.RequestFlags.Addressed
        End If

        Cmd.SetData(dw.Data)

        Return Cmd

    End Function

    Public Shared Function BuildSetPassword(UID As ULong, PasswordId As PasswordIdentifier, XORPassword As UInt32) As ISO15693.ISO15693Command
        Return BuildSetPassword(UID, True, PasswordId, XORPassword)
    End Function

    Public Shared Function BuildSetPassword(XORPassword As UInt32) As ISO15693.ISO15693Command
        ' The unaddressed form always targets the Privacy password. Other password ids need the
        ' UID overload.
        Return BuildSetPassword(0UL, False, PasswordIdentifier.Privacy, XORPassword)
    End Function

    Private Shared Function BuildSetPassword(UID As ULong, WithUID As Boolean, PasswordId As PasswordIdentifier, XORPassword As UInt32) As ISO15693.ISO15693Command
        ' Part 3 Section 5.3.2.2 Set Password Command
        ' Part 3 Section 5.11 for a low level depiction of a Set Password Command

        ' Tag Does not support Initially Set Passwords, Must use Set Password

        Dim Cmd As New ISO15693.ISO15693Command(&H3)

        Cmd.CmdId = CommandId.SetPassword

        Dim dw As New ByteWriter(True)
        dw.Write(ICMFGCode)

        If WithUID Then
            dw.Write(UID)
            Cmd.Flags = Cmd.Flags Or ISO15693.RequestFlags.Addressed
        End If

        dw.Write(PasswordId)
        ' The password id is followed by the XOR password value given by the caller. No XOR is
        ' applied here.
        dw.Write(XORPassword)

        Cmd.SetData(dw.Data)

        Return Cmd

    End Function

    Public Shared Function BuildWritePassword(UID As ULong, PasswordId As PasswordIdentifier, Password As UInt32) As ISO15693.ISO15693Command
        ' Part 3 Section 5.3.2.3 Write Password Command
        ' Part 3 Section 5.11 for Low Level Depiction of the Write Password Command

        ' Part 1 3.2.2.3 Write Password Command
        ' Tag is placed into the Quiet State

        Dim Cmd As New ISO15693.ISO15693Command(&H23)
        ' Flags commonly 0x23 - Option,Addressed,High Data Rate

        Cmd.CmdId = CommandId.WritePassword

        Dim dw As New ByteWriter(True)
        dw.Write(ICMFGCode)
        ' There is no unaddressed form. The UID is always written, and the constructor value 0x23
        ' is used instead of 0x3 plus a flag added afterwards.
        dw.Write(UID)
        dw.Write(PasswordId)
        dw.Write(Password)

        Cmd.SetData(dw.Data)

        Return Cmd

    End Function

    Public Shared Function BuildLockPassword(UID As ULong, PasswordId As PasswordIdentifier) As ISO15693.ISO15693Command
        ' Part 3 Section 5.3.2.4 Lock Password Command
        ' Part 3 Section 5.11 for low level depiction of a Lock Password Command

        ' Part 1 3.2.2.4 Lock Password Command
        ' Tag is placed into the Quiet State (later able to take action after receiving UID)

        ' Command is done after Write Password is accepted by the Tag

        ' Response is sent with Option Flag set to 1

        Dim Cmd As New ISO15693.ISO15693Command(&H23)

        Cmd.CmdId = CommandId.LockPassword

        Dim dw As New ByteWriter(True)
        dw.Write(ICMFGCode)
        dw.Write(UID)
        ' Only the identifier follows the UID. No password value is sent with a lock.
        dw.Write(PasswordId)

        Cmd.SetData(dw.Data)

        Return Cmd
    End Function

    Public Shared Function Build64bitPasswordProtection(UID As ULong) As ISO15693.ISO15693Command
        ' Part 3 Section 5.3.9.2 Command

        ' Set Option Bit | Address Bit | HighDataRate

        Dim Cmd As New ISO15693.ISO15693Command(&H23)

        Cmd.CmdId = CommandId.PasswordProtection64Bit

        Dim dw As New ByteWriter(True)
        dw.Write(ICMFGCode)
        dw.Write(UID)

        Cmd.SetData(dw.Data)

        Return Cmd

    End Function

    Public Shared Function BuildProtectPage(UID As ULong, PageNumber As Byte, Protection As ProtectionStatus) As ISO15693.ISO15693Command
        Return BuildProtectPage(UID, True, PageNumber, Protection)
    End Function

    Public Shared Function BuildProtectPage(PageNumber As Byte, Protection As ProtectionStatus) As ISO15693.ISO15693Command
        Return BuildProtectPage(0UL, False, PageNumber, Protection)
    End Function

    Private Shared Function BuildProtectPage(UID As ULong, WithUID As Boolean, PageNumber As Byte, Protection As ProtectionStatus) As ISO15693.ISO15693Command
        '5.3.2.8 Protect Page Command
        '5.3.2.11 Low level protocol depiction of a Protect Page Command

        ' Part 3 TagIT HF-I Standard Settings for EPC 
        ' Datasheet Section 4.1.2.2, Section 7.1.2.1

        Dim Cmd As New ISO15693.ISO15693Command(&H3)

        ' &HB6 equals CommandId.ProtectPage.
        Cmd.CmdId = &HB6

        Dim dw As New ByteWriter(True)
        dw.Write(ICMFGCode)

        If WithUID Then
            dw.Write(UID)
            Cmd.Flags = Cmd.Flags Or ISO15693.RequestFlags.Addressed
        End If

        dw.Write(PageNumber)
        ' Page number, then protection byte; the tag reads them in this order.
        dw.Write(Protection)

        Cmd.SetData(dw.Data)

        Return Cmd

    End Function

    Public Shared Function BuildLockPageProtection(UID As ULong, PageNumber As Byte) As ISO15693.ISO15693Command
        Return BuildLockPageProtection(UID, True, PageNumber)
    End Function

    Public Shared Function BuildLockPageProtection(PageNumber As Byte) As ISO15693.ISO15693Command
        Return BuildLockPageProtection(0UL, False, PageNumber)
    End Function

    Private Shared Function BuildLockPageProtection(UID As ULong, WithUID As Boolean, PageNumber As Byte) As ISO15693.ISO15693Command
        '5.3.2.8 Command: Lock Page Protection Condition
        '5.3.2.11 Low level protocol depiction of Lock Page Protection Condition

        ' Part 3 TagIT HF-I Standard Settings for EPC 
        ' Datasheet Section 4.1.2.3, Section 7.1.2.1

        Dim Cmd As New ISO15693.ISO15693Command(&H3)

        ' &HB7 equals CommandId.LockPageProtectionCondition.
        Cmd.CmdId = &HB7

        Dim dw As New ByteWriter(True)
        dw.Write(ICMFGCode)

        If WithUID Then
            dw.Write(UID)
            Cmd.Flags = Cmd.Flags Or ISO15693.RequestFlags.Addressed
        End If

        dw.Write(PageNumber)

        Cmd.SetData(dw.Data)

        Return Cmd

    End Function

    Public Shared Function BuildGetMultipleBlockProtectionStatus(UID As ULong, FirstBlock As Byte, NumberOfBlocks As Byte) As ISO15693.ISO15693Command
        Return BuildGetMultipleBlockProtectionStatus(UID, True, FirstBlock, NumberOfBlocks)
    End Function

    Public Shared Function BuildGetMultipleBlockProtectionStatus(FirstBlock As Byte, NumberOfBlocks As Byte) As ISO15693.ISO15693Command
        Return BuildGetMultipleBlockProtectionStatus(0UL, False, FirstBlock, NumberOfBlocks)
    End Function

    Private Shared Function BuildGetMultipleBlockProtectionStatus(UID As ULong, WithUID As Boolean, FirstBlock As Byte, NumberOfBlocks As Byte) As ISO15693.ISO15693Command
        '5.3.2.10 Command: Get Multiple Block Protection Status
        '5.3.2.11 Low level protocol depiction of Get Multiple Block Protection Status

        Dim Cmd As New ISO15693.ISO15693Command(&H3)

        ' &HB8 equals CommandId.GetMultipleBlockProtectionStatus.
        Cmd.CmdId = &HB8

        Dim dw As New ByteWriter(True)
        dw.Write(ICMFGCode)

        If WithUID Then
            dw.Write(UID)
            Cmd.Flags = Cmd.Flags Or ISO15693.RequestFlags.Addressed
        End If

        dw.Write(FirstBlock)
        ' The block count goes after the first block number and is sent as given, with no
        ' minus-one adjustment.
        dw.Write(NumberOfBlocks)

        Cmd.SetData(dw.Data)

        Return Cmd

    End Function

    ' Destroy_SLI_L, Enable_Privacy
    Public Shared Function BuildInventoryPageRead(FirstPage As Byte, NumberOfPages As Byte) As ISO15693.ISO15693Command
        Return BuildInventoryPageRead(0, FirstPage, NumberOfPages, False)
    End Function

    Public Shared Function BuildInventoryPageRead(AFI As Byte, FirstPage As Byte, NumberOfPages As Byte) As ISO15693.ISO15693Command
        Return BuildInventoryPageRead(AFI, FirstPage, NumberOfPages, True)
    End Function

    Private Shared Function BuildInventoryPageRead(AFI As Byte, FirstPage As Byte, NumberOfPages As Byte, UseAFI As Boolean) As ISO15693.ISO15693Command
        ' 5.3.2.11 Low level protocol depiction of the Inventory Page Read Command

        ' SLI Systems will send out the Inventory Page Read Command when Option is set

        'If OptionFlag Is set Then
        'Response pending (Anticollision sequence)
        'Else
        'Response to request (Inventory)

        ' NumberOfPages count starts with zero (1 means two blocks will actually be read)

        Dim Cmd As New ISO15693.ISO15693Command(&H7)

        Cmd.CmdId = CommandId.InventoryPageRead

        Dim dw As New ByteWriter(True)
        dw.Write(ICMFGCode)

        ' The AFI byte sits between the manufacturer code and the mask length, and only the AFI
        ' overload writes it. The two-argument overload's 0 is dropped, not sent.
        If UseAFI Then
            dw.Write(AFI)
            Cmd.Flags = Cmd.Flags Or ISO15693.RequestFlags.AFIFieldPresent
        End If

        ' With mask length 0 no mask bytes follow, so FirstPage comes directly after it.
        dw.Write(CType(0, Byte)) ' Mask Length 0 No UID 
        dw.Write(FirstPage)
        ' NumberOfPages is the real page count, and the frame carries it minus one. Passing 2
        ' sends 1, which the tag reads as two pages. The subtraction is done as Integer, so 0
        ' gives -1 and CByte throws OverflowException under default overflow checking. Callers
        ' must pass 1 to 255.
        dw.Write(CByte(NumberOfPages - 1))

        Cmd.SetData(dw.Data)
        Return Cmd

    End Function

    ' Check https://www.nxp.com/docs/en/application-note/AN10783.pdf for below NXP states uses Flags as 07 | 28 when Inventory Page Read InventoryCommand

    Public Shared Function BuildFastInventoryPageRead(FirstPage As Byte, NumberOfPages As Byte) As ISO15693.ISO15693Command
        Return BuildFastInventoryPageRead(0, FirstPage, NumberOfPages, False)
    End Function

    Public Shared Function BuildFastInventoryPageRead(AFI As Byte, FirstPage As Byte, NumberOfPages As Byte) As ISO15693.ISO15693Command
        Return BuildFastInventoryPageRead(AFI, FirstPage, NumberOfPages, True)
    End Function

    Private Shared Function BuildFastInventoryPageRead(AFI As Byte, FirstPage As Byte, NumberOfPages As Byte, UseAFI As Boolean) As ISO15693.ISO15693Command
        '5.3.2.11 Low level protocol depiction of the Fast Inventory Page Read Command

        '5.3.2.14 Anticollision sequence

        '5.2.2.10 Answer to an FastInventory Page Read Command
        'Tag will respond normally when Fast Inventory Page Read is issued (with Option flag set)
        'Then Anticollision Sequence Ensues

        ' If Option Flag is set then Choose Fast Inventory Response (Anticollision) Format
        ' is set Then Response pending (Anticollision sequence)
        'Else
        'Response to request (Inventory)

        ' NumberOfPages count starts with zero (1 means two pages will actually be read)

        Dim Cmd As New ISO15693.ISO15693Command(&H7)

        Cmd.CmdId = CommandId.FastInventoryPageRead

        Dim dw As New ByteWriter(True)
        dw.Write(ICMFGCode)

        If UseAFI Then
            dw.Write(AFI)
            Cmd.Flags = Cmd.Flags Or ISO15693.RequestFlags.AFIFieldPresent
        End If

        dw.Write(CByte(0)) ' Masklength 0 No Mask UID
        dw.Write(FirstPage)
        ' Same rule as Inventory Page Read: the count minus one is sent, so 4 pages sends 3, and 0
        ' is out of range.
        dw.Write(CByte(NumberOfPages - 1))

        Cmd.SetData(dw.Data)
        Return Cmd

    End Function

#End Region

#Region "Helper Methods"

#Region "Parse Responses"

    ' Set Response Option | Address = 2 Binary 0
    ' Inventory RFU = 0 Binary 0000 000?
    ' Write Password, Lock Password, 64 Bit Password protection = 0 or 4 - Binary 0X00 0X00
    ' EAS = 0b XX0 XX0
    ' Get Random Number (Option Addressed) = 0b 1X00 0X00
    ' Lock Page Protection = 0b 0000 000?

    ' Standard ISO15693 Responses


    Public Shared Function ParseSetEAS(Rsp As ISO15693.ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean
        Return ParseGeneric(Rsp, ErrorCode)
    End Function

    Public Shared Function ParseResetEAS(Rsp As ISO15693.ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean
        Return ParseGeneric(Rsp, ErrorCode)
    End Function

    Public Shared Function ParseLockEAS(Rsp As ISO15693.ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean
        Return ParseGeneric(Rsp, ErrorCode)
    End Function

#Region "Parse Responses"

    ' Get_Random_Number
    Public Shared Function ParseGetRandomNumber(Rsp As ISO15693.ISO15693Response, ByRef RandomNumber As UInt16, Optional ByRef Errorcode As Byte = 0) As Boolean

        Dim b As Boolean = False

        If Not Rsp.IsError Then
            ' Only an exact two-byte payload counts. Any other length returns False and leaves
            ' both RandomNumber and Errorcode untouched.
            If Rsp.DataLength = 2 Then
                ' BitConverter uses the machine's byte order. On little-endian hardware the first
                ' byte received is the low byte, so data 34 12 gives 0x1234.
                RandomNumber = BitConverter.ToUInt16(Rsp.Data, 0)
                b = True
            End If
        Else
            Errorcode = Rsp.ErrId
        End If

        Return b

    End Function

    ' Set_Password
    Public Shared Function ParseSetPassword(Rsp As ISO15693.ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean
        Return ParseGeneric(Rsp, ErrorCode)
    End Function

    ' Write_Password
    Public Shared Function ParseWritePassword(Rsp As ISO15693.ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean
        Return ParseGeneric(Rsp, ErrorCode)
    End Function

    ' Lock_Password
    Public Shared Function ParseLockPassword(Rsp As ISO15693.ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean
        Return ParseGeneric(Rsp, ErrorCode)
    End Function

    Public Shared Function Parse64bitPasswordProtection(Rsp As ISO15693.ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean
        Return ParseGeneric(Rsp, ErrorCode)
    End Function

    ' Protect_Page
    Public Shared Function ParseProtectPage(Rsp As ISO15693.ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean
        Return ParseGeneric(Rsp, ErrorCode)
    End Function

    'Lock_Page_Protection_Condition
    Public Shared Function ParseLockPageProtection(Rsp As ISO15693.ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean
        Return ParseGeneric(Rsp, ErrorCode)
    End Function

    Public Shared Function ParseGetMultipleBlockProtectionStatus(Rsp As ISO15693.ISO15693Response,
                                                                 ByRef BlockProtectionStatus As Byte(),
                                                                 Optional ByRef ErrorCode As Byte = 0) As Boolean

        Dim b As Boolean = False
        ' Cleared first so every False return leaves Nothing, never a stale array from an earlier
        ' call.
        BlockProtectionStatus = Nothing

        If Not Rsp.IsError Then
            ' A non-error reply with no data also returns False, with ErrorCode left unchanged.
            If Rsp.DataLength > 0 Then

                ' One status byte per returned block. The new array holds exactly DataLength bytes
                ' and does not share storage with Rsp.Data.
                BlockProtectionStatus = New Byte(Rsp.DataLength - 1) {}
                Array.Copy(Rsp.Data, 0, BlockProtectionStatus, 0, Rsp.DataLength)
                b = True
            End If
        Else
            ErrorCode = Rsp.ErrId
        End If

        Return b

    End Function

    ' Destroy_SLI_L
    ' Enable_Privacy

    ' Inventory and Fast Inventory Commands get organized and parsed elsewhere as they are
    '  EPCGlobal Commands and are StandardISO Commands

    Public Shared Function ParseInventoryPageRead(Rsp As ISO15693.ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean

        Dim b As Boolean = False

        ' Returns True for any non-error reply carrying at least one byte. The page bytes are not
        ' handed back to the caller.
        If Not Rsp.IsError Then
            If Rsp.DataLength > 0 Then

                Dim PageData = New Byte(Rsp.DataLength - 1) {}
                Array.Copy(Rsp.Data, 0, PageData, 0, Rsp.DataLength)
                b = True

            End If
        Else
            ErrorCode = Rsp.ErrId
        End If

        Return b

    End Function

#End Region

#End Region

#End Region

#Region "Parse Response Helper Methods"

    '5.3.2.Identification PDU Structure
    '11.3.2 Identifier PDU Structure
    '5.3.1 RESPONSE PDU STRUCTURE
    '5.4.1 RESPONSE PDU STRUCTURE

    'NXP/Philips Interpretation of the ISO15693 Responses
    'Flags/Error Code Only Responses

    Private Shared Function ParseGeneric(Rsp As ISO15693.ISO15693Response, ByRef ErrorCode As Byte) As Boolean
        Dim b As Boolean = False

        If Not Rsp.IsError Then
            b = True
        Else
            ' ErrorCode is written only on failure, so a variable reused across calls keeps its
            ' earlier value after a success.
            ErrorCode = Rsp.ErrId
        End If
        Return b
    End Function

#End Region

End Class
End Namespace
