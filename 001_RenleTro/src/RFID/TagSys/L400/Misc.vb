' Turns L400 command and error ids into readable text for ToString output. CommandIdToString works
' only from enum names and values: when a "Get" member and its matching "Set" member share one
' numeric id, that id is labelled "Get/Set". ErrorIdToString maps each known error id to a fixed
' English sentence and falls back to the numeric value for anything else.
Namespace RFID.TagSys.L400

    Public Module Misc

        Public Function CommandIdToString(ByVal CmdId As CommandId) As String
            ' An id with no named member gives its digits, which contain no "Get" and are returned
            ' unchanged. When two members share a value, Enum.ToString may return either name; if
            ' it returns the Set name, this branch is skipped.
            Dim Str As String = CmdId.ToString
            If Str.Contains("Get") = True Then
                Try
                    ' Replace swaps every "Get" in the name, not just a prefix.
                    Dim CmdSetStr As String = Str.Replace("Get", "Set")
                    ' Enum.Parse throws when no member has the Set name, and the empty Catch then
                    ' leaves Str as the plain name.
                    Dim CmdSetId As CommandId = CType(CUShort([Enum].Parse(GetType(CommandId), CmdSetStr)), CommandId)
                    ' Suppose GetX and SetX both equal 5 and CmdId is 5: the name found is GetX,
                    ' SetX parses to 5, the values match, and the result is "Get/SetX". If SetX
                    ' were 6, the result would stay "GetX".
                    If CmdSetId = CmdId Then
                        Str = Str.Replace("Get", "Get/Set")
                    End If
                Catch ex As Exception
                End Try
            End If
            Return Str
        End Function

        Public Function ErrorIdToString(ByVal ErrId As ErrorId) As String
            Select Case ErrId
                Case ErrorId.UnknownCommand : Return "Unknown command."
                Case ErrorId.WrongNumberOfParameters : Return "Wrong number of command parameters."
                Case ErrorId.CommandParameterOutOfRange : Return "Command parameter is out of range."
                Case ErrorId.CommandNotExecutableInContext : Return "Command is not executable in this context."
                Case ErrorId.AccessDenied : Return "Access denied. Please log in."
                Case ErrorId.WrongPassword : Return "Wrong password."
                Case ErrorId.RadioSubsystemStopped : Return "Radio subsystem stopped. Contact RenleTro."
                Case ErrorId.RadioSubsystemIsBusy : Return "Radio subsystem is busy. Try executing command again later."
                Case ErrorId.TooManyParameters : Return "Too many parameters for radio subsystem to handle."
                Case ErrorId.RadioSubsystemTimeout : Return "Radio subsystem timeout. Contact RenleTro."
                Case ErrorId.UnknownRadioSubsystem : Return "Unknown radio subsystem (Radio ID)."
                Case ErrorId.ErrorWritingReadingNVRAM : Return "Error writing/reading parameters to/from NVRAM."
                Case ErrorId.FrontEndError0 : Return "Front end error 0. Contact RenleTro."
                Case ErrorId.FrontEndError1 : Return "Front end error 1. Contact RenleTro."
                Case ErrorId.FrontEndError2 : Return "Front end error 2. Contact RenleTro."
                Case ErrorId.NoEventSelected : Return "No event selected for asynchronous read."
                Case ErrorId.TagNewSortingDepth : Return """Tag New"" sorting depth too high."
                Case ErrorId.TagInOutSortingDepth : Return """Tag In/Out"" sorting depth too high."
                Case ErrorId.RFFieldIsOFF : Return "RF field is OFF."
                Case ErrorId.CanNotReceiveEmittingChannel : Return "Can not receive on a channel that is not emitting."
                Case ErrorId.TagNotSupported : Return "Tag not supported."
                Case ErrorId.RFSynchronizationClockLost : Return "RF synchronization clock lost. Contact RenleTro."
                Case ErrorId.MultiplexerIsEmpty : Return "Multiplexer is empty."
                Case ErrorId.MultiplexerIsFull : Return "Multiplexer is full."
                Case ErrorId.TooManyReceivers : Return "Too many receivers in multiplexer pattern."
                Case ErrorId.TooManyEmitters : Return "Too many emitters in multiplexer pattern."
                Case ErrorId.FirmwareUpgradeError0 : Return "Firmware upgrade error 0. Contact RenleTro."
                Case ErrorId.FirmwareUpgradeError1 : Return "Firmware upgrade error 1. Contact RenleTro."
                Case ErrorId.FirmwareUpgradeError2 : Return "Firmware upgrade error 2. Contact RenleTro."
                Case ErrorId.FirmwareUpgradeError3 : Return "Firmware upgrade error 3. Contact RenleTro."
                ' Unknown ids are written in decimal, so 40000 gives "Unknown Error Id: 40000".
                Case Else : Return "Unknown Error Id: " & CUInt(ErrId)
            End Select
        End Function

    End Module

End Namespace
