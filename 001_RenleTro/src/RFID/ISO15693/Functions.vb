' Turns ISO15693 error and command codes into readable text for logs and messages. Each function
' first matches the named enum members. It then falls back to range checks on the raw numeric
' value, so an unnamed code still gets a label with its decimal number instead of failing.
Namespace RFID.ISO15693
  <HideModuleName>
  Public Module Functions

    ''' <summary>
    ''' Named codes return before the range test, so a named member whose value lies in 160..223
    ''' keeps its own text.
    ''' </summary>
    Public Function ErrorIdToString(ErrId As ErrorId) As String
      Select Case ErrId
        Case ErrorId.NoError : Return "No Error"
        Case ErrorId.CommandNotSupported : Return "The command is not supported, i.e. the request code is not recognised."
        Case ErrorId.CommandNotRecognized : Return "The command is not recognized, for example: a format error occurred."
        Case ErrorId.OptionNotSupported : Return "The option is not supported."
        Case ErrorId.UnknownError : Return "Unknown error."
        Case ErrorId.BlockNotAvailable : Return "The specified block is not available (doesn’t exist)."
        Case ErrorId.BlockAlreadyLocked : Return "The specified block is already -locked and thus cannot be locked again"
        Case ErrorId.BlockIsLocked : Return "The specified block is locked and its content cannot be changed."
        Case ErrorId.BlockProgFailed : Return "The specified block was not successfully programmed."
        Case ErrorId.BlockLockFailed : Return "The specified block was not successfully locked."
      End Select

      ' Unmatched values 160 to 223 (A0h to DFh) are labelled custom. For example, 165 yields
      ' "Custom Command Error Code: 165", because concatenating the Byte prints it in decimal.
      If ErrId >= 160 AndAlso ErrId <= 223 Then
        Return "Custom Command Error Code: " & CByte(ErrId)
      End If

      ' Any other unmatched value, for example 240, gets the generic unknown label.
      Return "Unknown ISO15693 Error: " & CByte(ErrId)
    End Function


    Public Function CommandIdToString(CmdCode As CommandId) As String
      Select Case CmdCode
        Case CommandId.Inventory : Return "Inventory"
        Case CommandId.StayQuiet : Return "Stay Quiet"
        Case CommandId.ReadSingleBlock : Return "Read Single Block"
        Case CommandId.WriteSingleBlock : Return "Write Single Block"
        Case CommandId.LockBlock : Return "Lock Block"
        Case CommandId.ReadMultipleBlocks : Return "Read Multiple Blocks"
        Case CommandId.WriteMultipleBlocks : Return "Write Multiple Blocks"
        Case CommandId.Select : Return "Select"
        Case CommandId.ResetToReadey : Return "Reset To Ready"
        Case CommandId.WriteAFI : Return "Write AFI"
        Case CommandId.LockAFI : Return "Lock AFI"
        Case CommandId.WriteDSFID : Return "Write DSFID"
        Case CommandId.LockDSFID : Return "Lock DSFID"
        Case CommandId.GetSystemInformation : Return "Get System Information"
        Case CommandId.GetMultipleBlockSecurityStatus : Return "Get Multiple Block Security Status"
      End Select

      ' Unnamed command values are sorted into bands: 3..31 mandatory RFU, 45..159 optional RFU,
      ' 160..223 custom. For example, an unnamed 50 gives "Optional RFU Command Id: 50". Values
      ' outside the bands, such as 32..44, fall through to the unknown label unless matched below.
      If CmdCode >= 3 AndAlso CmdCode <= 31 Then Return "Mandatory RFU Command Id: " & CByte(CmdCode)
      If CmdCode >= 45 AndAlso CmdCode <= 159 Then Return "Optional RFU Command Id: " & CByte(CmdCode)
      If CmdCode >= 160 AndAlso CmdCode <= 223 Then Return "Custom Command Id: " & CByte(CmdCode)
      If CmdCode >= 224 AndAlso CmdCode <= 224 Then Return "Proprietary Command Id: " & CByte(CmdCode)

      Return "Unknown ISO15693 Command Id: " & CByte(CmdCode)
    End Function

  End Module
End Namespace
