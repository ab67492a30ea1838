' Turns S004 command and error ids into readable text for the ToString methods of S004Command and
' S004Response. Command names come from the CommandId enum. A Get command that shares its value
' with a matching Set name is shown as Get/Set. Error ids map to fixed phrases.
Namespace RFID.TagSys.S004

Public Module S004Support

    Public Function CommandIdToString(ByVal CmdId As Byte) As String

        ' A value with no enum member converts to its decimal digits. These contain no "Get", so
        ' they are returned unchanged.
        Dim CmdStr As String = CType(CmdId, CommandId).ToString()

        'Look for complimentary Get/Set commands...

        If CmdStr.Contains("Get") = True Then

            ' If no Set name exists, Parse throws, and the swallowed exception leaves the plain
            ' Get name as the result.
            Try

                'Substitue Set for Get in command string and parse to CommandId enum...

                Dim SetEnum As CommandId = CByte([Enum].Parse(GetType(CommandId), CmdStr.Replace("Get", "Set")))

                'Change Get commands to Get/Set...

                If SetEnum = CmdId Then CmdStr = CmdStr.Replace("Get", "Get/Set")

            Catch ex As Exception

            End Try

        End If

        Return CmdStr

    End Function

    Public Function ErrorIdToString(ByVal ErrId As Byte) As String

        Select Case CType(ErrId, ErrorId)

            Case ErrorId.ReaderBufferFull : Return "Reader Buffer is Full"
            Case ErrorId.RFIsOff : Return "RF is NOT On"
            Case ErrorId.UnstableReceiver : Return "Unstable Receiver"
            Case ErrorId.IncorrectChipConfiguration : Return "Incorrect Chip Configuration for this Command"
            Case ErrorId.UnknownTag : Return "Unknown Tag"
            Case ErrorId.InvalidNumberOfPagesBlocks : Return "Invalid Number of Pages and/or Number of Blocks"
            Case ErrorId.WriteError : Return "Write Error"
            Case ErrorId.NoChipFoundInField : Return "No Chip Found In The Field"
            Case ErrorId.CanNotReadTheChip : Return "Can NOT Read the Chip"
            Case ErrorId.IncorrectPassword : Return "Incorrect Password"
            Case ErrorId.Collision : Return "Collision"
            Case ErrorId.ImpossibleReadAfterWrite : Return "Impossible Read After Write"
            Case ErrorId.LockedAccessToATag : Return "Locked Access To A Tag"
            Case ErrorId.UnknownCommand : Return "Unknown Command"
            Case ErrorId.IncorrectNumberOfData : Return "Incorrect Number of Data"
            Case ErrorId.EepromFailure : Return "EEPROM Failure"
            ' The & operator turns the byte into decimal text, so 200 yields "Unknown Error Id:
            ' 200".
            Case Else : Return "Unknown Error Id: " & ErrId

        End Select

    End Function

End Module

End Namespace
