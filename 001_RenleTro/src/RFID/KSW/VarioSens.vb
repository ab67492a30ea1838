' Builds the custom ISO 15693 requests for this tag family and interprets the replies. Each public
' Build method has two overloads that feed one private builder. With a UID, the request gets the
' addressed flag and carries the UID; without one it does not. Every builder writes the ICMFGCode
' byte first, then the optional UID, then the command's own payload. The Parse methods reduce an
' ISO15693Response to success or an error byte, and the state queries copy a fixed-length payload
' into LogState, TimerState or TagState, which decode the tag's 32-bit blocks by bit position.
Imports RenleTro.Utility
Imports RenleTro.RFID
Imports RenleTro.RFID.ISO15693

Namespace RFID.KSW
Public Class VarioSens
    ''' <summary>
    ''' Written as the first payload byte of every request built below, ahead of any UID.
    ''' </summary>
    Public Const ICMFGCode As Byte = &H17

    ''' <summary>
    ''' Only WrongPassword is given a value, so the later members follow as &amp;HA1, &amp;HA2 and
    ''' &amp;HA3. Inserting or reordering members would change the codes they match in Rsp.ErrId.
    ''' </summary>
    Public Enum ErrorId As Byte
        WrongPassword = &HA0
        BlockWriteProtected
        KSWVarioSensIsRunning
        BlocksUnaccesible
    End Enum

    ''' <summary>
    ''' Picks one of three password slots; BuildVerifyPassword and BuildSetPassword write it into
    ''' the payload just before the password itself.
    ''' </summary>
    Public Enum KSWPassword As Byte
        Level1 = 1
        Level2 = 2
        Level3 = 3
    End Enum

    ''' <summary>
    ''' Init is &amp;HB0 and each later member takes the next value, ending with SetPWD at &amp;HBE.
    ''' The member order therefore is the command code sent to the tag, and inserting a member would
    ''' shift every code after it.
    ''' </summary>
    Public Enum CommandId As Byte
        Init = &HB0
        SetLogMode
        SetLogTimer
        SetCustom
        StartLog
        GetLogState
        SetPassive
        GetTimerState
        GetState
        GetOneBlock
        TimerSync
        GetVoltage
        SetCal
        VerifyPWD
        SetPWD
    End Enum

#Region "Helper Function for converting enums to strings"
    ''' <summary>
    ''' Zero is not an ErrorId member but is reported as success. Any value other than zero and the
    ''' four known codes falls through to the generic message with the number appended.
    ''' </summary>
    Public Function ErrorIdToString(ByVal ErrId As ErrorId) As String
        Select Case ErrId
            Case 0 : Return "Success"
            Case ErrorId.WrongPassword : Return "Wrong Password, the ""Verified"" State was Not Changed"
            Case ErrorId.BlockWriteProtected : Return "Block is Write Protected"
            Case ErrorId.KSWVarioSensIsRunning : Return "KSW-VarioSens is Running"
            Case ErrorId.BlocksUnaccesible : Return "Access to Blocks 00h..0Fh is Not Allowed for ISO15693 Commands"
            Case Else : Return "Unkown KSW Error Code: " & ErrId
        End Select
    End Function

    ''' <summary>
    ''' Covers all fifteen CommandId members; only a raw byte cast to CommandId outside &amp;HB0 to
    ''' &amp;HBE reaches the fallback text.
    ''' </summary>
    Public Function CommandIdToString(ByVal CmdId As CommandId) As String
        Select Case CmdId
            Case VarioSens.CommandId.VerifyPWD : Return "Verify Password"
            Case VarioSens.CommandId.Init : Return "Init"
            Case VarioSens.CommandId.SetPWD : Return "Set Password"
            Case VarioSens.CommandId.SetCal : Return "Set Calibration"
            Case VarioSens.CommandId.SetLogMode : Return "Set Log Mode"
            Case VarioSens.CommandId.SetLogTimer : Return "Set Log Timer"
            Case VarioSens.CommandId.StartLog : Return "Start Log"
            Case VarioSens.CommandId.SetPassive : Return "Set Passive"
            Case VarioSens.CommandId.GetLogState : Return "Get Log State"
            Case VarioSens.CommandId.GetTimerState : Return "Get Timer State"
            Case VarioSens.CommandId.GetState : Return "Get State"
            Case VarioSens.CommandId.GetOneBlock : Return "Get One Block"
            Case VarioSens.CommandId.TimerSync : Return "Timer Sync"
            Case VarioSens.CommandId.GetVoltage : Return "Get Voltage"
            Case VarioSens.CommandId.SetCustom : Return "Set Custom"
            Case Else : Return "Unknown KSW VarioSens CommandId: " & CmdId
        End Select
    End Function
#End Region

#Region "Public Methods for Building KSW Commands"
    ''' <summary>
    ''' Addressed form: the UID travels in the payload and the addressed flag is set.
    ''' </summary>
    Public Shared Function BuildInit(ByVal UID As ULong, ByVal NumberCustomerBlocks As Byte) As ISO15693Command
        Return BuildInit(UID, NumberCustomerBlocks, True)
    End Function
    ''' <summary>
    ''' Unaddressed form. The 0UL only fills the parameter and is never written, because WithUID is
    ''' False.
    ''' </summary>
    Public Shared Function BuildInit(ByVal NumberCustomerBlocks As Byte) As ISO15693Command
        Return BuildInit(0UL, NumberCustomerBlocks, False)
    End Function
    ''' <summary>
    ''' Shared builder behind both Init overloads. The payload order is fixed: ICMFGCode, then the
    ''' UID only when WithUID is True, then NumberCustomerBlocks. For example, BuildInit(5) yields
    ''' just ICMFGCode followed by 5, while the UID overload puts the UID's bytes between those two.
    ''' </summary>
    Private Shared Function BuildInit(ByVal UID As ULong, ByVal NumberCustomerBlocks As Byte, ByVal WithUID As Boolean) As ISO15693Command
        ' Select is set on every request; the addressed flag is OR'd in only in the same branch
        ' that writes the UID, so flag and payload stay consistent.
        Dim RetVal As New ISO15693Command(RequestFlags.Select)
        RetVal.CmdId = VarioSens.CommandId.Init

        ' The payload carries no field markers, so the order of the writes below is its layout.
        Dim Data As New ByteWriter(True)
        Call Data.Write(ICMFGCode)
        If WithUID Then
            Call Data.Write(UID)
            RetVal.Flags = RetVal.Flags Or RequestFlags.Addressed
        End If
        Call Data.Write(NumberCustomerBlocks)
        Call RetVal.SetData(Data.Data)

        Return RetVal
    End Function


    ''' <summary>
    ''' Same pattern as Init: the UID overload addresses one tag, the other sends no UID.
    ''' </summary>
    Public Shared Function BuildSetLogMode(ByVal UID As ULong, ByVal ModeField As BitSet) As ISO15693Command
        Return BuildSetLogMode(UID, ModeField, True)
    End Function
    Public Shared Function BuildSetLogMode(ByVal ModeField As BitSet) As ISO15693Command
        Return BuildSetLogMode(0UL, ModeField, False)
    End Function
    ''' <summary>
    ''' ModeField must be exactly 32 bits. Any other size throws ArgumentException before a request
    ''' exists, so the payload after the optional UID is always one 32-bit field.
    ''' </summary>
    Private Shared Function BuildSetLogMode(ByVal UID As ULong, ByVal ModeField As BitSet, ByVal WithUID As Boolean) As ISO15693Command
        If ModeField.Size <> 32 Then
            Throw New ArgumentException("Invalid ModeField Length, Must be 32 bits", "ModeField")
        End If
        Dim RetVal As New ISO15693Command(RequestFlags.Select)
        RetVal.CmdId = VarioSens.CommandId.SetLogMode

        Dim Data As New ByteWriter(True)
        Call Data.Write(ICMFGCode)
        If WithUID Then
            Call Data.Write(UID)
            RetVal.Flags = RetVal.Flags Or RequestFlags.Addressed
        End If
        Call Data.Write(ModeField.GetBytes)
        Call RetVal.SetData(Data.Data)
        Return RetVal
    End Function

    Public Shared Function BuildSetLogTimer(ByVal UID As ULong, ByVal TimerField As BitSet) As ISO15693Command
        Return BuildSetLogTimer(UID, TimerField, True)
    End Function
    Public Shared Function BuildSetLogTimer(ByVal TimerField As BitSet) As ISO15693Command
        Return BuildSetLogTimer(0UL, TimerField, False)
    End Function
    ''' <summary>
    ''' Same 32-bit rule as BuildSetLogMode. Only the command code and the parameter name in the
    ''' exception differ.
    ''' </summary>
    Private Shared Function BuildSetLogTimer(ByVal UID As ULong, ByVal TimerField As BitSet, ByVal WithUID As Boolean) As ISO15693Command
        If TimerField.Size <> 32 Then
            Throw New ArgumentException("Invalid TimerField Length, Must be 32 bits", "TimerField")
        End If
        Dim RetVal As New ISO15693Command(RequestFlags.Select)
        RetVal.CmdId = VarioSens.CommandId.SetLogTimer

        Dim Data As New ByteWriter(True)
        Call Data.Write(ICMFGCode)
        If WithUID Then
            Call Data.Write(UID)
            RetVal.Flags = RetVal.Flags Or RequestFlags.Addressed
        End If
        Call Data.Write(TimerField.GetBytes)
        Call RetVal.SetData(Data.Data)
        Return RetVal
    End Function

    Public Shared Function BuildStartLog(ByVal UID As ULong, ByVal UTCTime As BitSet) As ISO15693Command
        Return BuildStartLog(UID, UTCTime, True)
    End Function
    Public Shared Function BuildStartLog(ByVal UTCTime As BitSet) As ISO15693Command
        Return BuildStartLog(0UL, UTCTime, False)
    End Function
    ''' <summary>
    ''' The start value is passed as a prepared 32-bit BitSet. Its size is checked, but its content
    ''' is not interpreted here.
    ''' </summary>
    Private Shared Function BuildStartLog(ByVal UID As ULong, ByVal UTCTime As BitSet, ByVal WithUID As Boolean) As ISO15693Command
        If UTCTime.Size <> 32 Then
            Throw New ArgumentException("Invalid UTC Time Length, Must be 32 bits", "UTCTime")
        End If
        Dim RetVal As New ISO15693Command(RequestFlags.Select)
        RetVal.CmdId = VarioSens.CommandId.StartLog

        Dim Data As New ByteWriter(True)
        Call Data.Write(ICMFGCode)
        If WithUID Then
            Call Data.Write(UID)
            RetVal.Flags = RetVal.Flags Or RequestFlags.Addressed
        End If
        Call Data.Write(UTCTime.GetBytes)
        Call RetVal.SetData(Data.Data)
        Return RetVal
    End Function

    ''' <summary>
    ''' Pair the reply with ParseGetLogState, which accepts only a 32-byte payload.
    ''' </summary>
    Public Shared Function BuildGetLogState(ByVal UID As ULong) As ISO15693Command
        Return BuildGetLogState(UID, True)
    End Function
    Public Shared Function BuildGetLogState() As ISO15693Command
        Return BuildGetLogState(0UL, False)
    End Function
    ''' <summary>
    ''' Query with no arguments: the payload is just ICMFGCode plus the optional UID.
    ''' </summary>
    Private Shared Function BuildGetLogState(ByVal UID As ULong, ByVal WithUID As Boolean) As ISO15693Command
        Dim RetVal As New ISO15693Command(RequestFlags.Select)
        RetVal.CmdId = VarioSens.CommandId.GetLogState

        Dim Data As New ByteWriter(True)
        Call Data.Write(ICMFGCode)
        If WithUID Then
            Call Data.Write(UID)
            RetVal.Flags = RetVal.Flags Or RequestFlags.Addressed
        End If
        Call RetVal.SetData(Data.Data)
        Return RetVal
    End Function

    Public Shared Function BuildSetPassive(ByVal UID As ULong) As ISO15693Command
        Return BuildSetPassive(UID, True)
    End Function
    Public Shared Function BuildSetPassive() As ISO15693Command
        Return BuildSetPassive(0UL, False)
    End Function
    ''' <summary>
    ''' Builds the same bare payload as the other query builders; only the command code sets it
    ''' apart.
    ''' </summary>
    Private Shared Function BuildSetPassive(ByVal UID As ULong, ByVal WithUID As Boolean) As ISO15693Command
        Dim RetVal As New ISO15693Command(RequestFlags.Select)
        RetVal.CmdId = VarioSens.CommandId.SetPassive

        Dim Data As New ByteWriter(True)
        Call Data.Write(ICMFGCode)
        If WithUID Then
            Call Data.Write(UID)
            RetVal.Flags = RetVal.Flags Or RequestFlags.Addressed
        End If
        Call RetVal.SetData(Data.Data)
        Return RetVal
    End Function

    Public Shared Function BuildGetTimerState(ByVal UID As ULong) As ISO15693Command
        Return BuildGetTimerState(UID, True)
    End Function
    Public Shared Function BuildGetTimerState() As ISO15693Command
        Return BuildGetTimerState(0UL, False)
    End Function
    ''' <summary>
    ''' The reply is decoded by ParseGetTimerState into a TimerState.
    ''' </summary>
    Private Shared Function BuildGetTimerState(ByVal UID As ULong, ByVal WithUID As Boolean) As ISO15693Command
        Dim RetVal As New ISO15693Command(RequestFlags.Select)
        RetVal.CmdId = VarioSens.CommandId.GetTimerState

        Dim Data As New ByteWriter(True)
        Call Data.Write(ICMFGCode)
        If WithUID Then
            Call Data.Write(UID)
            RetVal.Flags = RetVal.Flags Or RequestFlags.Addressed
        End If
        Call RetVal.SetData(Data.Data)
        Return RetVal
    End Function

    Public Shared Function BuildGetState(ByVal UID As ULong) As ISO15693Command
        Return BuildGetState(UID, True)
    End Function
    Public Shared Function BuildGetState() As ISO15693Command
        Return BuildGetState(0UL, False)
    End Function
    ''' <summary>
    ''' The reply is decoded by ParseGetState into a TagState, which needs exactly eight bytes.
    ''' </summary>
    Private Shared Function BuildGetState(ByVal UID As ULong, ByVal WithUID As Boolean) As ISO15693Command
        Dim RetVal As New ISO15693Command(RequestFlags.Select)
        RetVal.CmdId = VarioSens.CommandId.GetState

        Dim Data As New ByteWriter(True)
        Call Data.Write(ICMFGCode)
        If WithUID Then
            Call Data.Write(UID)
            RetVal.Flags = RetVal.Flags Or RequestFlags.Addressed
        End If
        Call RetVal.SetData(Data.Data)
        Return RetVal
    End Function

    Public Shared Function BuildGetOneBlock(ByVal UID As ULong, ByVal BlockNumber As Byte) As ISO15693Command
        Return BuildGetOneBlock(UID, BlockNumber, True)
    End Function
    Public Shared Function BuildGetOneBlock(ByVal BlockNumber As Byte) As ISO15693Command
        Return BuildGetOneBlock(0UL, BlockNumber, False)
    End Function
    ''' <summary>
    ''' Reads one of the tag's sixteen low blocks through the custom command. BlockNumber is written
    ''' as the last payload byte.
    ''' </summary>
    Private Shared Function BuildGetOneBlock(ByVal UID As ULong, ByVal BlockNumber As Byte, ByVal WithUID As Boolean) As ISO15693Command
        ' Blocks 00 to 0F are the range that the BlocksUnaccesible message says ordinary ISO 15693
        ' commands may not reach. Any number above &HF throws before a request is built.
        If BlockNumber > &HF Then
            Throw New ArgumentOutOfRangeException("BlockNumber", BlockNumber, "BlockNumber is Out of Range(Valid: 0x00 - 0x0F)")
        End If

        Dim RetVal As New ISO15693Command(RequestFlags.Select)
        RetVal.CmdId = VarioSens.CommandId.GetOneBlock

        Dim Data As New ByteWriter(True)
        Call Data.Write(ICMFGCode)
        If WithUID Then
            Call Data.Write(UID)
            RetVal.Flags = RetVal.Flags Or RequestFlags.Addressed
        End If
        Call Data.Write(BlockNumber)
        Call RetVal.SetData(Data.Data)
        Return RetVal
    End Function

    Public Shared Function BuildTimerSync(ByVal UID As ULong) As ISO15693Command
        Return BuildTimerSync(UID, True)
    End Function
    Public Shared Function BuildTimerSync() As ISO15693Command
        Return BuildTimerSync(0UL, False)
    End Function
    ''' <summary>
    ''' Carries no parameters beyond ICMFGCode and the optional UID.
    ''' </summary>
    Private Shared Function BuildTimerSync(ByVal UID As ULong, ByVal WithUID As Boolean) As ISO15693Command
        Dim RetVal As New ISO15693Command(RequestFlags.Select)
        RetVal.CmdId = VarioSens.CommandId.TimerSync

        Dim Data As New ByteWriter(True)
        Call Data.Write(ICMFGCode)
        If WithUID Then
            Call Data.Write(UID)
            RetVal.Flags = RetVal.Flags Or RequestFlags.Addressed
        End If
        Call RetVal.SetData(Data.Data)
        Return RetVal
    End Function

    Public Shared Function BuildGetVoltage(ByVal UID As ULong) As ISO15693Command
        Return BuildGetVoltage(UID, True)
    End Function
    Public Shared Function BuildGetVoltage() As ISO15693Command
        Return BuildGetVoltage(0UL, False)
    End Function
    ''' <summary>
    ''' The reply goes through ParseGetVoltage, which returns only the outcome.
    ''' </summary>
    Private Shared Function BuildGetVoltage(ByVal UID As ULong, ByVal WithUID As Boolean) As ISO15693Command
        Dim RetVal As New ISO15693Command(RequestFlags.Select)
        RetVal.CmdId = VarioSens.CommandId.GetVoltage

        Dim Data As New ByteWriter(True)
        Call Data.Write(ICMFGCode)
        If WithUID Then
            Call Data.Write(UID)
            RetVal.Flags = RetVal.Flags Or RequestFlags.Addressed
        End If
        Call RetVal.SetData(Data.Data)
        Return RetVal
    End Function

    Public Shared Function BuildVerifyPassword(ByVal UID As ULong, ByVal PasswordNumber As KSWPassword, ByVal Password As UInt32) As ISO15693Command
        Return BuildVerifyPassword(UID, PasswordNumber, Password, True)
    End Function
    Public Shared Function BuildVerifyPassword(ByVal PasswordNumber As KSWPassword, ByVal Password As UInt32) As ISO15693Command
        Return BuildVerifyPassword(0UL, PasswordNumber, Password, False)
    End Function
    ''' <summary>
    ''' The payload is ICMFGCode, the optional UID, the slot number and then the 32-bit password. A
    ''' rejected password comes back as WrongPassword through ParseVerifyPassword.
    ''' </summary>
    Private Shared Function BuildVerifyPassword(ByVal UID As ULong, ByVal PasswordNumber As KSWPassword, ByVal Password As UInt32, ByVal WithUID As Boolean) As ISO15693Command
        Dim RetVal As New ISO15693Command(RequestFlags.Select)
        RetVal.CmdId = VarioSens.CommandId.VerifyPWD

        Dim Data As New ByteWriter(True)
        Call Data.Write(ICMFGCode)
        If WithUID Then
            Call Data.Write(UID)
            RetVal.Flags = RetVal.Flags Or RequestFlags.Addressed
        End If
        Call Data.Write(PasswordNumber)
        Call Data.Write(Password)
        Call RetVal.SetData(Data.Data)
        Return RetVal
    End Function

    Public Shared Function BuildSetPassword(ByVal UID As ULong, ByVal PasswordNumber As KSWPassword, ByVal Password As UInt32) As ISO15693Command
        Return BuildSetPassword(UID, PasswordNumber, Password, True)
    End Function
    Public Shared Function BuildSetPassword(ByVal PasswordNumber As KSWPassword, ByVal Password As UInt32) As ISO15693Command
        Return BuildSetPassword(0UL, PasswordNumber, Password, False)
    End Function
    ''' <summary>
    ''' Same payload layout as BuildVerifyPassword; only the command code SetPWD differs.
    ''' </summary>
    Private Shared Function BuildSetPassword(ByVal UID As ULong, ByVal PasswordNumber As KSWPassword, ByVal Password As UInt32, ByVal WithUID As Boolean) As ISO15693Command
        Dim RetVal As New ISO15693Command(RequestFlags.Select)
        RetVal.CmdId = VarioSens.CommandId.SetPWD

        Dim Data As New ByteWriter(True)
        Call Data.Write(ICMFGCode)
        If WithUID Then
            Call Data.Write(UID)
            RetVal.Flags = RetVal.Flags Or RequestFlags.Addressed
        End If
        Call Data.Write(PasswordNumber)
        Call Data.Write(Password)
        Call RetVal.SetData(Data.Data)
        Return RetVal
    End Function
#End Region

#Region "Public Methods for Parsing KSW Responses"
    ''' <summary>
    ''' Success is the absence of the reply's error flag. ErrorCode is optional, so callers may omit
    ''' it when only the Boolean matters.
    ''' </summary>
    Public Shared Function ParseVerifyPassword(ByVal Rsp As ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean
        Return ParseGeneric(Rsp, ErrorCode)
    End Function

    Public Shared Function ParseSetPassword(ByVal Rsp As ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean
        Return ParseGeneric(Rsp, ErrorCode)
    End Function

    ''' <summary>
    ''' No reply data is read for Init, only the outcome.
    ''' </summary>
    Public Shared Function ParseInit(ByVal Rsp As ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean
        Return ParseGeneric(Rsp, ErrorCode)
    End Function

    Public Shared Function ParseSetLogMode(ByVal Rsp As ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean
        Return ParseGeneric(Rsp, ErrorCode)
    End Function

    Public Shared Function ParseSetLogTimer(ByVal Rsp As ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean
        Return ParseGeneric(Rsp, ErrorCode)
    End Function

    Public Shared Function ParseStartLog(ByVal Rsp As ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean
        Return ParseGeneric(Rsp, ErrorCode)
    End Function

    ''' <summary>
    ''' Succeeds only on a non-error reply whose payload is exactly 32 bytes. A non-error reply of
    ''' any other length returns False and leaves TagLogState and ErrorCode as the caller passed
    ''' them, so False with an untouched ErrorCode signals a length mismatch.
    ''' </summary>
    Public Shared Function ParseGetLogState(ByVal Rsp As ISO15693Response, ByRef TagLogState As LogState, Optional ByRef ErrorCode As Byte = 0) As Boolean
        Dim RetVal As Boolean
        If Not Rsp.IsError Then
            If Rsp.DataLength = 32 Then
                ' The copy has exactly the 32 bytes the LogState byte-array constructor requires,
                ' whatever the size of Rsp.Data.
                Dim Data(32 - 1) As Byte
                Array.Copy(Rsp.Data, 0, Data, 0, 32)
                TagLogState = New LogState(Data)
                RetVal = True
            End If
        Else
            ErrorCode = Rsp.ErrId
            RetVal = False
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' BlockData is reallocated to four bytes only on success. On a length mismatch or a tag error
    ''' the caller's array is left as it was.
    ''' </summary>
    Public Shared Function ParseGetOneBlock(ByVal Rsp As ISO15693Response, ByRef BlockData As Byte(), Optional ByRef ErrorCode As Byte = 0) As Boolean
        Dim RetVal As Boolean
        If Not Rsp.IsError Then
            If Rsp.DataLength = 4 Then
                ReDim BlockData(4 - 1)
                Array.Copy(Rsp.Data, 0, BlockData, 0, 4)
                RetVal = True
            End If
        Else
            ErrorCode = Rsp.ErrId
            RetVal = False
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Needs exactly four bytes, one 32-bit timer word, matching the length TimerState's
    ''' constructor checks.
    ''' </summary>
    Public Shared Function ParseGetTimerState(ByVal Rsp As ISO15693Response, ByRef TagTimerState As TimerState, Optional ByRef ErrorCode As Byte = 0) As Boolean
        Dim RetVal As Boolean
        If Not Rsp.IsError Then
            If Rsp.DataLength = 4 Then
                Dim Data() As Byte = New Byte(4 - 1) {}
                Array.Copy(Rsp.Data, 0, Data, 0, 4)
                TagTimerState = New TimerState(Data)
                RetVal = True
            End If
        Else
            ErrorCode = Rsp.ErrId
            RetVal = False
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Needs exactly eight bytes; any other length returns False without touching State or
    ''' ErrorCode.
    ''' </summary>
    Public Shared Function ParseGetState(ByVal Rsp As ISO15693Response, ByRef State As TagState, Optional ByRef ErrorCode As Byte = 0) As Boolean
        Dim RetVal As Boolean
        If Not Rsp.IsError Then
            If Rsp.DataLength = 8 Then
                Dim Data As Byte() = New Byte(8 - 1) {}
                Array.Copy(Rsp.Data, 0, Data, 0, 8)
                State = New TagState(Data)
                RetVal = True
            End If
        Else
            ErrorCode = Rsp.ErrId
            RetVal = False
        End If
        Return RetVal
    End Function

    Public Shared Function ParseTimerSync(ByVal Rsp As ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean
        Return ParseGeneric(Rsp, ErrorCode)
    End Function

    Public Shared Function ParseSetPassive(ByVal Rsp As ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean
        Return ParseGeneric(Rsp, ErrorCode)
    End Function

    ''' <summary>
    ''' Returns the outcome through ParseGeneric like the other status-only parsers.
    ''' </summary>
    Public Shared Function ParseGetVoltage(ByVal Rsp As ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean
        Return ParseGeneric(Rsp, ErrorCode)
    End Function

    ''' <summary>
    ''' Returns True when the reply has no error flag. Otherwise it copies Rsp.ErrId into ErrorCode,
    ''' where ErrorIdToString can render it, and returns False. ErrorCode is written only on the
    ''' error path.
    ''' </summary>
    Private Shared Function ParseGeneric(ByVal Rsp As ISO15693Response, ByRef ErrorCode As Byte) As Boolean
        Dim RetVal As Boolean
        If Not Rsp.IsError Then
            RetVal = True
        Else
            ErrorCode = Rsp.ErrId
            RetVal = False
        End If
        Return RetVal
    End Function
#End Region

#Region "Public Classes for several Data Groups"
    ''' <summary>
    ''' Keeps blocks 04 to 0C as raw 32-bit words and decodes each field from them when read, so
    ''' nothing decoded is cached. CLSCompliant(False) is needed because a public constructor takes
    ''' UInt32 arguments.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Class LogState
        Public Sub New()
        End Sub
        ''' <summary>
        ''' The only constructor that sets mBlock04.
        ''' </summary>
        Public Sub New(ByVal Block04 As UInt32, ByVal Block05 As UInt32, ByVal Block06 As UInt32, ByVal Block07 As UInt32, ByVal Block08 As UInt32, ByVal Block09 As UInt32, ByVal Block0A As UInt32, ByVal Block0B As UInt32, ByVal Block0C As UInt32)
            mBlock04 = Block04
            mBlock05 = Block05
            mBlock06 = Block06
            mBlock07 = Block07
            mBlock08 = Block08
            mBlock09 = Block09
            mBlock0A = Block0A
            mBlock0B = Block0B
            mBlock0C = Block0C
        End Sub
        ''' <summary>
        ''' Takes 64 hex characters, two per byte of the 32-byte image that Set splits into blocks
        ''' 05 to 0C. Any other length throws ArithmeticException before parsing.
        ''' </summary>
        Public Sub New(ByVal HexString As String)
            If HexString.Length <> 64 Then
                Throw New System.ArithmeticException("Invalid HexString Length")
            End If
            [Set](New BitSet(HexString))
        End Sub
        ''' <summary>
        ''' Reads the same 32-byte image as the hex constructor. Block04 is not part of that image,
        ''' so it stays zero here.
        ''' </summary>
        Public Sub New(ByVal ByteArray As Byte())
            If ByteArray.Length <> 32 Then
                Throw New System.ArgumentException("Invalid ByteArray Length")
            End If
            [Set](New BitSet(ByteArray))
        End Sub
        ''' <summary>
        ''' Copies through the packed image from Get, so blocks 05 to 0C are duplicated but Block04
        ''' is not.
        ''' </summary>
        Public Sub New(ByVal Value As LogState)
            [Set](Value.[Get]())
        End Sub

        ''' <summary>
        ''' Values 0 to 3 match the two-bit field that LoggingMode reads and the top two bits of a
        ''' MeasurementData word.
        ''' </summary>
        Public Enum LogMode As Byte
            RFU
            AllValues
            OutOfLimits
            ExtremumOutOfLimits
        End Enum


#Region "Data Definition"
        Private mCalTemp1 As Short, mCalTemp2 As Short, mCalTick1 As Short, mCalTick2 As Short
        Private mStartTime As UInt32
        Private mInterval As UInt16
        Private mStandbyTime As UInt32
        Private mMode As Byte
        Private mBatMessung As Byte
        Private mHiLimit As UInt16
        Private mLoLimit As UInt16
        Private mCyclic As Boolean
        Private mDummy1 As Boolean
        Private mLogNumber As UInt16
        Private mOverwrites As Byte
        Private mLogPointer As Byte
        Private mDummy2 As Boolean
        Private mDummy3 As Boolean
        Private mStop As Boolean

        Private mBlock04 As UInt32
        Private mBlock05 As UInt32
        Private mBlock06 As UInt32
        Private mBlock07 As UInt32
        Private mBlock08 As UInt32
        Private mBlock09 As UInt32
        Private mBlock0A As UInt32
        Private mBlock0B As UInt32
        Private mBlock0C As UInt32
#End Region

        ''' <summary>
        ''' Each getter wraps the stored word in a new 32-bit BitSet, so changing the returned set
        ''' never changes this object. The setter keeps bits 31 to 0 of whatever set it is given.
        ''' </summary>
        Public Property Block04() As BitSet
            Get
                Dim Value As New BitSet(32)
                Call Value.SetBits(mBlock04, 31, 0)
                Return Value
            End Get
            Set(ByVal Value As BitSet)
                mBlock04 = Value.GetBits(31, 0)
            End Set
        End Property

        Public Property Block05() As BitSet
            Get
                Dim Value As New BitSet(32)
                Call Value.SetBits(mBlock05, 31, 0)
                Return Value
            End Get
            Set(ByVal Value As BitSet)
                mBlock05 = Value.GetBits(31, 0)
            End Set
        End Property

        Public Property Block06() As BitSet
            Get
                Dim Value As New BitSet(32)
                Call Value.SetBits(mBlock06, 31, 0)
                Return Value
            End Get
            Set(ByVal Value As BitSet)
                mBlock06 = Value.GetBits(31, 0)
            End Set
        End Property

        ''' <summary>
        ''' Read-only: block 07 changes only through the constructors.
        ''' </summary>
        Public ReadOnly Property Block07() As BitSet
            Get
                Dim Value As New BitSet(32)
                Call Value.SetBits(mBlock07, 31, 0)
                Return Value
            End Get
        End Property
        Public Property Block08() As BitSet
            Get
                Dim Value As New BitSet(32)
                Call Value.SetBits(mBlock08, 31, 0)
                Return Value
            End Get
            Set(ByVal Value As BitSet)
                mBlock08 = Value.GetBits(31, 0)
            End Set
        End Property

        Public Property Block09() As BitSet
            Get
                Dim Value As New BitSet(32)
                Call Value.SetBits(mBlock09, 31, 0)
                Return Value
            End Get
            Set(ByVal Value As BitSet)
                mBlock09 = Value.GetBits(31, 0)
            End Set
        End Property

        Public Property Block0A() As BitSet
            Get
                Dim Value As New BitSet(32)
                Call Value.SetBits(mBlock0A, 31, 0)
                Return Value
            End Get
            Set(ByVal Value As BitSet)
                mBlock0A = Value.GetBits(31, 0)
            End Set
        End Property

        Public Property Block0B() As BitSet
            Get
                Dim Value As New BitSet(32)
                Call Value.SetBits(mBlock0B, 31, 0)
                Return Value
            End Get
            Set(ByVal Value As BitSet)
                mBlock0B = Value.GetBits(31, 0)
            End Set
        End Property

        ''' <summary>
        ''' Read-only like Block07; it is filled only by the constructors.
        ''' </summary>
        Public ReadOnly Property Block0C() As BitSet
            Get
                Dim Value As New BitSet(32)
                Call Value.SetBits(mBlock0C, 31, 0)
                Return Value
            End Get
        End Property

        ''' <summary>
        ''' Block05 stores this point as sign and magnitude, not two's complement: bit 10 is the
        ''' sign and bits 9 to 0 the size. For example, a magnitude of 250 with bit 10 set reads as
        ''' -250, and with bit 10 clear as 250.
        ''' </summary>
        Public ReadOnly Property CalTemp1() As Short
            Get
                Dim Value As BitSet = Block05
                If Value.GetBits(10, 10) = 1 Then
                    Return -CShort(Value.GetBits(9, 0))
                Else
                    Return Value.GetBits(9, 0)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same sign-and-magnitude form as CalTemp1, with the sign in bit 21 and the magnitude in
        ''' bits 20 to 11 of Block05.
        ''' </summary>
        Public ReadOnly Property CalTemp2() As Short
            Get
                Dim Value As BitSet = Block05
                If Value.GetBits(21, 21) = 1 Then
                    Return -CShort(Value.GetBits(20, 11))
                Else
                    Return Value.GetBits(20, 11)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Tick count paired with CalTemp1, taken from the top ten bits of Block05, so 0 to 1023.
        ''' </summary>
        Public ReadOnly Property CalTicks1() As UInt16
            Get
                Dim Value As BitSet = Block05
                Return Value.GetBits(31, 22)
            End Get
        End Property

        ''' <summary>
        ''' Tick count paired with CalTemp2, from bits 29 to 20 of Block06. ComputeTemp divides by
        ''' its difference from CalTicks1.
        ''' </summary>
        Public ReadOnly Property CalTicks2() As UInt16
            Get
                Dim Value As BitSet = Block06
                Return Value.GetBits(29, 20)
            End Get
        End Property
        ''' <summary>
        ''' Six-bit level, 0 to 63, that ComputeBatteryVoltage maps to 1.1.
        ''' </summary>
        Public ReadOnly Property CalVoltageLo() As Byte
            Get
                Dim Value As BitSet = Block06
                Return Value.GetBits(5, 0)
            End Get
        End Property
        ''' <summary>
        ''' Six-bit level from bits 19 to 14 of Block06 that ComputeBatteryVoltage maps to 1.5.
        ''' </summary>
        Public ReadOnly Property CalVoltageHi() As Byte
            Get
                Dim Value As BitSet = Block06
                Return Value.GetBits(19, 14)
            End Get
        End Property
        ''' <summary>
        ''' Six bits from the middle of Block06, between the two voltage calibration levels.
        ''' </summary>
        Public ReadOnly Property VoltageTh() As Byte
            Get
                Dim Value As BitSet = Block06
                Return Value.GetBits(13, 8)
            End Get
        End Property
        ''' <summary>
        ''' Low byte of Block04, so it reads 0 unless Block04 came from the nine-block constructor
        ''' or its setter.
        ''' </summary>
        Public ReadOnly Property NumberofUserBlocks() As Integer
            Get
                Dim Value As BitSet = Block04
                Return Value.GetBits(7, 0)
            End Get
        End Property
        ''' <summary>
        ''' Block08 is added as seconds to midnight on 1 January 1970 (&amp;H7B2). The DateTime has
        ''' unspecified Kind, so no time-zone conversion is applied.
        ''' </summary>
        Public ReadOnly Property StartTime() As DateTime
            Get
                Dim Value As New DateTime(&H7B2, 1, 1)
                Value = Value.AddSeconds(mBlock08)
                Return Value
            End Get
        End Property
        ''' <summary>
        ''' Fourteen-bit count from the top of Block0B, at most 16383.
        ''' </summary>
        Public ReadOnly Property NumberOfMeasurements() As UInteger
            Get
                Dim Value As BitSet = Block0B
                Return Value.GetBits(31, 18)
            End Get
        End Property
        ''' <summary>
        ''' Single-bit flag at bit 17 of Block0B.
        ''' </summary>
        Public ReadOnly Property InitSuccess() As Boolean
            Get
                Dim Value As BitSet = Block0B
                Return Value.GetBits(17, 17) = 1
            End Get
        End Property
        ''' <summary>
        ''' Bit 15 of Block0B; bit 16 between this flag and InitSuccess is not decoded.
        ''' </summary>
        Public ReadOnly Property LogStopped() As Boolean
            Get
                Dim Value As BitSet = Block0B
                Return Value.GetBits(15, 15) = 1
            End Get
        End Property
        ''' <summary>
        ''' Top fourteen bits of Block09, at most 16383, so it fits a Short.
        ''' </summary>
        Public ReadOnly Property LogInterval() As Short
            Get
                Dim Value As BitSet = Block09
                Return Value.GetBits(31, 18)
            End Get
        End Property
        ''' <summary>
        ''' Low eighteen bits of Block09, up to 262143, which is why the result is Integer rather
        ''' than Short.
        ''' </summary>
        Public ReadOnly Property StandbyTime() As Integer
            Get
                Dim Value As BitSet = Block09
                Return Value.GetBits(17, 0)
            End Get
        End Property
        ''' <summary>
        ''' Only bits 1 and 0 of Block0A are used, giving a LogMode from 0 (RFU) to 3.
        ''' </summary>
        Public ReadOnly Property LoggingMode() As LogMode
            Get
                Dim Value As BitSet = Block0A
                Return CByte(Value.GetBits(1, 0))
            End Get
        End Property
        ''' <summary>
        ''' Low byte of Block0B, below the flags and the measurement count.
        ''' </summary>
        Public ReadOnly Property NextBlock() As Byte
            Get
                Dim Value As BitSet = Block0B
                Return Value.GetBits(7, 0)
            End Get
        End Property
        ''' <summary>
        ''' Raw ten-bit limit from bits 19 to 10 of Block0A, turned into a temperature by
        ''' ComputeTemp with this object's calibration.
        ''' </summary>
        Public ReadOnly Property UpperLimit() As Double
            Get
                Dim Value As BitSet = Block0A
                Return ComputeTemp(Value.GetBits(19, 10))
            End Get
        End Property
        ''' <summary>
        ''' Bits 29 to 20 of Block0A: the lower limit sits above the upper limit in the word.
        ''' </summary>
        Public ReadOnly Property LowerLimit() As Double
            Get
                Dim Value As BitSet = Block0A
                Return ComputeTemp(Value.GetBits(29, 20))
            End Get
        End Property

        ''' <summary>
        ''' Draws a straight line through the points (CalTicks1, CalTemp1) and (CalTicks2,
        ''' CalTemp2), divides by ten and truncates to one decimal. With CalTemp1 = 0, CalTemp2 =
        ''' 500, CalTicks1 = 100 and CalTicks2 = 600, a value of 351 gives (175500 - 50000) / 5000 =
        ''' 25.1. Equal tick points make the Double division yield Infinity or NaN instead of an
        ''' exception.
        ''' </summary>
        Public Function ComputeTemp(ByVal MeasurementValue As Short) As Double
            'Following the example of KSW, we won't Round
            Return Math.Truncate((1.0 * (1.0 * MeasurementValue * (CalTemp2 - CalTemp1) + (CalTemp1 * CalTicks2) - (CalTemp2 * CalTicks1)) / (10.0 * (CalTicks2 - CalTicks1))) * 10) / 10
        End Function

        ''' <summary>
        ''' Solves the same line for ticks, but Temperature is on the calibration's own scale, ten
        ''' times what ComputeTemp returns. With the calibration above, 250 gives (125000 + 50000) /
        ''' 500 = 350, and ComputeTemp(350) gives 25.0. CUShort rounds to the nearest whole tick and
        ''' throws OverflowException outside 0 to 65535.
        ''' </summary>
        Public Function ComputeTicks(ByVal Temperature As Short) As UInt16
            Return CUShort(1.0 * (Temperature * (CalTicks2 - CalTicks1) - (CalTemp1 * CalTicks2) + (CalTemp2 * CalTicks1)) / (CalTemp2 - CalTemp1))
        End Function
        ''' <summary>
        ''' Maps a level linearly so that CalVoltageLo gives 1.1 and CalVoltageHi gives 1.5,
        ''' extrapolating beyond them. With VLo = 20 and VHi = 60, level 40 gives (16 + 66 - 30) /
        ''' 40 = 1.3.
        ''' </summary>
        Public Function ComputeBatteryVoltage(ByVal VoltageLevel As Byte) As Double
            Dim VLo = CalVoltageLo, VHi = CalVoltageHi
            Return ((VoltageLevel * (1.5 - 1.1)) + (VHi * 1.1) - (VLo * 1.5)) / (VHi - VLo)
        End Function

        ''' <summary>
        ''' Same layout the byte-array constructor reads, so a round trip keeps blocks 05 to 0C and
        ''' drops Block04.
        ''' </summary>
        Public ReadOnly Property ByteArray() As Byte()
            Get
                Dim Data As BitSet = [Get]()
                Dim RetVal = Data.GetBytes
                Return RetVal
            End Get
        End Property

        ''' <summary>
        ''' Hex form of the image Get packs; ToString returns this, and the hex constructor reads it
        ''' back.
        ''' </summary>
        Public ReadOnly Property HexString() As String
            Get
                Dim Data As BitSet = [Get]()
                Return Data.GetHexString
            End Get
        End Property

        ''' <summary>
        ''' Packs eight words into a 256-bit set: Block05 at bits 0 to 31, each later block 32 bits
        ''' higher, and Block0C at 224 to 255. Set reads the same positions, so any layout change
        ''' has to be made in both.
        ''' </summary>
        Private Function [Get]() As BitSet
            Dim Data As New BitSet(32 * 8)

            Data.SetBits(mBlock05, &H1F, 0)
            Data.SetBits(mBlock06, &H3F, 32)
            Data.SetBits(mBlock07, &H5F, 64)
            Data.SetBits(mBlock08, &H7F, 96)
            Data.SetBits(mBlock09, &H9F, &H80)
            Data.SetBits(mBlock0A, &HBF, 160)
            Data.SetBits(mBlock0B, &HDF, 192)
            Data.SetBits(mBlock0C, &HFF, 224)

            Return Data
        End Function

        ''' <summary>
        ''' Reverses Get position for position. mBlock04 is not written here.
        ''' </summary>
        Private Sub [Set](ByVal data As BitSet)

            mBlock05 = data.GetBits(&H1F, 0)
            mBlock06 = data.GetBits(63, 32)
            mBlock07 = data.GetBits(&H5F, 64)
            mBlock08 = data.GetBits(&H7F, 96)
            mBlock09 = data.GetBits(&H9F, &H80)
            mBlock0A = data.GetBits(&HBF, 160)
            mBlock0B = data.GetBits(&HDF, 192)
            mBlock0C = data.GetBits(&HFF, 224)
        End Sub
        Public Overrides Function ToString() As String
            Return HexString
        End Function
    End Class
    ''' <summary>
    ''' Decodes one 32-bit logged record. Its top two bits give the log mode, which decides how the
    ''' other thirty bits are split.
    ''' </summary>
    Public Class MeasurementData

        Public Sub New()
        End Sub
        ''' <summary>
        ''' Eight hex characters make one 32-bit record. Any other length throws before parsing.
        ''' </summary>
        Public Sub New(ByVal HexString As String)
            If HexString.Length <> 8 Then
                Throw New System.ArithmeticException("Invalid HexString Length")
            End If
            [Set](New BitSet(HexString))
        End Sub
        Public Sub New(ByVal ByteArray As Byte())
            If ByteArray.Length <> 4 Then
                Throw New System.ArgumentException("Invalid ByteArray Length")
            End If
            [Set](New BitSet(ByteArray))
        End Sub
#Region "Data Definition"
        Private mMeasurementData1 As Short
        Private mMeasurementData2 As Short
        Private mMeasurementData3 As Short
        Private mLogCounter As UInt16
        Private mLogMode As LogState.LogMode
#End Region
        Public ReadOnly Property MeasurementData1() As Short
            Get
                Return mMeasurementData1
            End Get
        End Property
        Public ReadOnly Property MeasurementData2() As Short
            Get
                Return mMeasurementData2
            End Get
        End Property
        Public ReadOnly Property MeasurementData3() As Short
            Get
                Return mMeasurementData3
            End Get
        End Property
        Public ReadOnly Property LogCounter() As UInt16
            Get
                Return mLogCounter
            End Get
        End Property
        Public ReadOnly Property LogMode() As LogState.LogMode
            Get
                Return mLogMode
            End Get
        End Property
        Private Function [Get]() As BitSet
            Dim Data As New BitSet(32)
            Select Case mLogMode
                Case LogState.LogMode.AllValues
                    Data.SetBits(CInt(mMeasurementData1), 9, 0)
                    Data.SetBits(CInt(mMeasurementData2), &H13, 10)
                    Data.SetBits(CInt(mMeasurementData3), &H1D, 20)
                Case LogState.LogMode.OutOfLimits
                    Data.SetBits(CInt(mMeasurementData1), 9, 0)
                    Data.SetBits(0, &HF, 10)
                    Data.SetBits(CInt(mLogCounter), &H1D, 16)
            End Select
            Data.SetBits(CByte(mLogMode), &H1F, 30)
            Return Data
        End Function
        ''' <summary>
        ''' Reads the mode first because it chooses the layout. AllValues fills three ten-bit values
        ''' at bits 9-0, 19-10 and 29-20. OutOfLimits fills one value at bits 9-0 and a fourteen-bit
        ''' counter at bits 29-16, leaving bits 15-10 unread. For RFU and ExtremumOutOfLimits only
        ''' the mode is stored, and the other fields keep their default of zero.
        ''' </summary>
        Private Sub [Set](ByVal data As BitSet)
            ' &H1F is bit 31, so bits 31 and 30 give a mode from 0 to 3.
            mLogMode = CByte(data.GetBits(&H1F, 30))
            Select Case mLogMode
                Case LogState.LogMode.AllValues
                    ' Values are unsigned ten-bit counts, 0 to 1023; no sign bit is applied as in
                    ' CalTemp1.
                    mMeasurementData1 = data.GetBits(9, 0)
                    mMeasurementData2 = data.GetBits(&H13, 10)
                    mMeasurementData3 = data.GetBits(&H1D, 20)
                Case LogState.LogMode.OutOfLimits
                    mMeasurementData1 = data.GetBits(9, 0)
                    mLogCounter = data.GetBits(&H1D, 16)
            End Select
        End Sub
    End Class
    ''' <summary>
    ''' Decodes the four-byte GetTimerState reply into a 25-bit timer value, a six-bit battery level
    ''' and a one-bit start flag.
    ''' </summary>
    Public Class TimerState
        Public Sub New()
        End Sub
        Public Sub New(ByVal HexString As String)
            If HexString.Length <> 8 Then
                Throw New System.ArithmeticException("Invalid HexString Length")
            End If
            [Set](New BitSet(HexString))
        End Sub
        Public Sub New(ByVal ByteArray As Byte())
            If ByteArray.Length <> 4 Then
                Throw New System.ArgumentException("Invalid ByteArray Length")
            End If
            [Set](New BitSet(ByteArray))
        End Sub

#Region "Data Definition"
        Private mTimerState As UInt32
        Private mBatteryVoltageLevel As Byte
        Private mStartFlag As Byte
#End Region

        Public Property TimerState() As UInt32
            Get
                Return mTimerState
            End Get
            Set(ByVal Value As UInt32)
                mTimerState = Value
            End Set
        End Property

        Public Property BatteryVoltageLevel() As Byte
            Get
                Return mBatteryVoltageLevel
            End Get
            Set(ByVal Value As Byte)
                mBatteryVoltageLevel = Value
            End Set
        End Property

        Public Property StartFlag() As Byte
            Get
                Return mStartFlag
            End Get
            Set(ByVal Value As Byte)
                mStartFlag = Value
            End Set
        End Property

        Private Function [Get]() As BitSet
            Dim Data As New BitSet(32)

            Data.SetBits(mTimerState, &H18, 0)
            Data.SetBits(mBatteryVoltageLevel, &H1E, 25)
            Data.SetBits(mStartFlag, &H1F, &H1F)

            Return Data
        End Function

        ''' <summary>
        ''' Timer in bits 24 to 0 (&amp;H18 is 24), level in bits 30 to 25, flag in bit 31, so the
        ''' three fields cover all 32 bits without overlap. The level has the same six-bit range as
        ''' LogState's voltage calibration levels.
        ''' </summary>
        Private Sub [Set](ByVal data As BitSet)
            mTimerState = data.GetBits(&H18, 0)
            mBatteryVoltageLevel = data.GetBits(30, 25)
            mStartFlag = data.GetBits(31, 31)
        End Sub
    End Class
    ''' <summary>
    ''' Decodes the eight-byte GetState reply; bits 12 to 31 and 57 to 63 are not read.
    ''' </summary>
    Public Class TagState
        Public Sub New()
        End Sub
        Public Sub New(ByVal HexString As String)
            If HexString.Length <> 16 Then
                Throw New System.ArithmeticException("Invalid HexString Length")
            End If
            [Set](New BitSet(HexString))
        End Sub
        Public Sub New(ByVal ByteArray As Byte())
            If ByteArray.Length <> 8 Then
                Throw New System.ArgumentException("Invalid ByteArray Length")
            End If
            [Set](New BitSet(ByteArray))
        End Sub

#Region "Data Definition"
        Private mChipRevision As Byte
        Private mTimerSyncValue As Byte
        Private mNumUserBlocks As Byte
        Private mTTPValue As Short
        Private mTTPSignFlag As Byte
        Private mOutputState As Byte
#End Region

        Public Property ChipRevision() As Byte
            Get
                Return mChipRevision
            End Get
            Set(ByVal Value As Byte)
                mChipRevision = Value
            End Set
        End Property

        Public Property TimerSyncValue() As Byte
            Get
                Return mTimerSyncValue
            End Get
            Set(ByVal Value As Byte)
                mTimerSyncValue = Value
            End Set
        End Property

        Public Property NumberUserBlocks() As Byte
            Get
                Return mNumUserBlocks
            End Get
            Set(ByVal Value As Byte)
                mNumUserBlocks = Value
            End Set
        End Property

        Public Property TTPValue() As Short
            Get
                Return mTTPValue
            End Get
            Set(ByVal Value As Short)
                mTTPValue = Value
            End Set
        End Property

        Public Property TTPSignFlag() As Byte
            Get
                Return mTTPSignFlag
            End Get
            Set(ByVal Value As Byte)
                mTTPSignFlag = Value
            End Set
        End Property

        Public Property OutputState() As Byte
            Get
                Return mOutputState
            End Get
            Set(ByVal Value As Byte)
                mOutputState = Value
            End Set
        End Property

        Private Function [Get]() As BitSet
            Dim Data As New BitSet(64)
            Data.SetBits(mChipRevision, 7, 0)
            Data.SetBits(mTimerSyncValue, 11, 8)
            Data.SetBits(mNumUserBlocks, &H27, &H20)
            Data.SetBits(CInt(mTTPValue), &H36, 40)
            Data.SetBits(mTTPSignFlag, &H37, &H37)
            Data.SetBits(mOutputState, &H38, &H38)

            Return Data
        End Function

        ''' <summary>
        ''' The low byte is the chip revision and the next four bits the timer sync value; the user
        ''' block count is in bits 39 to 32. TTPValue takes fifteen bits, 54 to 40, so it ranges 0
        ''' to 32767 and is never negative. The bit named as its sign, bit 55, goes to TTPSignFlag
        ''' and is not applied here. Bit 56 is the output state.
        ''' </summary>
        Private Sub [Set](ByVal data As BitSet)
            mChipRevision = data.GetBits(7, 0)
            mTimerSyncValue = data.GetBits(11, 8)
            mNumUserBlocks = data.GetBits(&H27, &H20)
            mTTPValue = data.GetBits(&H36, 40)
            mTTPSignFlag = data.GetBits(&H37, &H37)
            mOutputState = data.GetBits(&H38, &H38)
        End Sub
    End Class
    ''' <summary>
    ''' Holds password blocks 0D, 0E and 0F as raw words. They are packed into a 256-bit image whose
    ''' low 96 bits carry data.
    ''' </summary>
    Public Class PasswordData
        Public Sub New()
        End Sub
#Region "Data Definition"
        Private mBlock0D As UInt32
        Private mBlock0E As UInt32
        Private mBlock0F As UInt32
#End Region

        ''' <summary>
        ''' Like LogState's block properties, the getter returns a fresh copy and the setter keeps
        ''' bits 31 to 0.
        ''' </summary>
        Public Property Block0D() As BitSet
            Get
                Dim Value As New BitSet(32)
                Call Value.SetBits(mBlock0D, 31, 0)
                Return Value
            End Get
            Set(ByVal Value As BitSet)
                mBlock0D = Value.GetBits(31, 0)
            End Set
        End Property

        Public Property Block0E() As BitSet
            Get
                Dim Value As New BitSet(32)
                Call Value.SetBits(mBlock0E, 31, 0)
                Return Value
            End Get
            Set(ByVal Value As BitSet)
                mBlock0E = Value.GetBits(31, 0)
            End Set
        End Property

        Public Property Block0F() As BitSet
            Get
                Dim Value As New BitSet(32)
                Call Value.SetBits(mBlock0F, 31, 0)
                Return Value
            End Get
            Set(ByVal Value As BitSet)
                mBlock0F = Value.GetBits(31, 0)
            End Set
        End Property

        ''' <summary>
        ''' Rebuilt from Get on each read, so it always reflects the current three block values.
        ''' </summary>
        Public ReadOnly Property ByteArray() As Byte()
            Get
                Dim Data As BitSet = [Get]()
                Dim RetVal = Data.GetBytes
                Return RetVal
            End Get
        End Property

        Public ReadOnly Property HexString() As String
            Get
                Dim Data As BitSet = [Get]()
                Return Data.GetHexString
            End Get
        End Property

        ''' <summary>
        ''' The order is the reverse of LogState's: Block0F at bits 0 to 31, Block0E at 32 to 63 and
        ''' Block0D at 64 to 95, with bits 96 to 255 left zero.
        ''' </summary>
        Private Function [Get]() As BitSet
            Dim Data As New BitSet(32 * 8)

            Data.SetBits(mBlock0D, &H5F, &H40)
            Data.SetBits(mBlock0E, &H3F, &H20)
            Data.SetBits(mBlock0F, &H1F, 0)

            Return Data
        End Function

        Private Sub [Set](ByVal data As BitSet)
            mBlock0D = data.GetBits(&H5F, &H40)
            mBlock0E = data.GetBits(63, 32)
            mBlock0F = data.GetBits(&H1F, 0)
        End Sub
    End Class
#End Region
End Class
End Namespace
