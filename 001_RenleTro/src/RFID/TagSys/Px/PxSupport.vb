Namespace RFID.TagSys.Px
Public Module PxSupport
    ''' <summary>
    ''' An id missing from CommandId is shown as its number, because Enum.ToObject keeps undefined
    ''' values.
    ''' </summary>
    Public Function CommandIdToString(ByVal CmdId As Byte) As String
        Dim TmpStr As String = [Enum].ToObject(GetType(CommandId), CmdId).ToString
        ' When a Get name and its Set name have the same value, one id serves both and the label
        ' becomes "Get/Set...". The match is case-sensitive and replaces every "Get" in the name.
        ' A missing Set name throws inside the Try and the original name is kept.
        If TmpStr.Contains("Get") Then
            'Needs to be converted to GetSet
            Try
                Dim SetCmd As CommandId
                Dim TmpStr2 As String = TmpStr.Replace("Get", "Set")
                SetCmd = CByte([Enum].Parse(GetType(CommandId), TmpStr2))
                If SetCmd = CmdId Then
                    'we need to convert it
                    TmpStr = TmpStr.Replace("Get", "Get/Set")
                End If
            Catch ex As Exception
            End Try
        End If
        Return TmpStr
    End Function

    ''' <summary>
    ''' Error ids are the frame ids above 7Fh. An unlisted id is shown in decimal; for example,
    ''' &amp;H84 gives "Unknown Error Id: 132".
    ''' </summary>
    Public Function ErrorIdToString(ByVal ErrId As Byte) As String
        Select Case ErrId
            Case &H80
                '	Unknown Tag
                Return "Unknown Tag"
            Case &H81
                '	Read Buffer Full
                Return "Read Buffer Full"
            Case &H82
                '	Invalid Number of Pages and/or Number of Blocks
                Return "Invalid Number of Pages and/or Number of Blocks"
            Case &H83
                '	Incompatible number of pages to be returned with the origin
                Return "Incompatible Number Of Pages To Be Returned With The Origin"
            Case &H85
                '	Either Password 0 or 1 - NOT Used
                Return "Either Password 0 or 1"
            Case &H86
                '	Incorrect Chip Configuration for this command
                Return "Incorrect Chip Configuration for this Command"
            Case &H87
                '	Synchronization Time Out: RF is not turned On!
                Return "Synchronization Time Out: RF Is Not Turned On!"
            Case &H88
                '	RF is NOT On
                Return "RF is NOT On"
            Case &H89
                '	Unstable Reader
                Return "Unstable Reader"
            Case &H8A
                '	Standalone Mode Command Setting error
                Return "Standalone Mode Command Setting Error"
            Case &H8B
                '	Standalone Mode IO Setting error
                Return "Standalone Mode IO Setting Error"
            Case &H8C
                '	Command failed because the EEPROM is faulty
                Return "Command Failed Because The EEPROM Is Faulty"
            Case &H8D
                '	RF is in LOW Power
                Return "RF is in LOW Power"
            Case &H8E
                '	Command not allowed in a Network Configuration
                Return "Command Not Allowed in a Network Configuration"
            Case &H8F
                '	No chip to scan
                Return "No Chip to Scan"
            Case &H90
                '	No Converter Value Available
                Return "No Converter Value Available"
            Case &H91
                '	C240 Password not set.
                Return "C240 Password not Set"
            Case &H96
                '	No pins allocated!
                Return "No Pins Allocated!"

            Case &HA0
                '	Unknown Command
                Return "Unknown Command"
            Case &HA2
                '	Incorrect Setup
                Return "Incorrect Setup"
            Case &HA3
                '	Impossible in Trigger Mode
                Return "Impossible In Trigger Mode"
            Case &HA4
                '	Incorrect Number of Data
                Return "Incorrect Number of Data"
            Case &HAB
                '	Missing LED Control Operand Field
                Return "Missing LED Control Operand Field"
            Case &HAF
                '	EEPROM Failure
                Return "EEPROM Failure"
            Case &HC0
                '	Non Valid Tag ATR: Memory Size Bits ms[2..0] Not Supported!
                Return "Non Valid Tag ATR: Memory Size Bits ms[2..0] Not Supported!"
            Case &HC1
                '	No Tag Detected
                Return "No Tag Detected"
            Case &HC2
                '	2 to Miller Period Superior to the Maximum Value
                Return "2 To Miller Period Superior To The Maximum Value"
            Case &HC3
                '	2 to Miller Period Superior to the Minimum Value
                Return "2 To Miller Period Superior To The Minimum Value"
            Case &HC4
                '	No Chip Found in the field
                Return "No Chip Found In The Field"
            Case &HC5
                '	Can NOT Read the chip
                Return "Can NOT Read the Chip"
            Case &HC6
                '	Frame disappeared.
                Return "Frame Disappeared"
            Case &HC7
                '	Incorrect Password
                Return "Incorrect Password"
            Case &HC8
                '	Write Error
                Return "Write Error"
            Case &HC9
                '	Impossible to Write Data in Block 7 Page 3 (C240)
                Return "Impossible to Write Data in Block 7 Page 3 (C240)"
            Case &HCA
                '	Locked Access to a tag
                Return "Locked Access to a tag"
            Case &HCB
                '	Error in Temporary Inhibition Wake Up (C240)
                Return "Error in Temporary Inhibition Wake Up (C240)"
            Case &HCC
                '	Collision
                Return "Collision"
            Case &HCD
                '	Impossible Read After Write
                Return "Impossible Read After Write"
            Case &HCE
                '	Incorrect location number (C270)
                Return "Incorrect Location Number (C270)"
            Case &HE0
                '	Too Many C220 Chips in the Field to Write
                Return "Too Many C220 Chips in the Field to Write"
            Case &HE3
                '	Failed Security Check
                Return "Failed Security Check"
            Case &HFA
                Return "Login Failed!"
            Case &HFB
                Return "Clear Access Rights Failed!"
            Case Else
                Return ("Unknown Error Id: " & ErrId)
        End Select
    End Function

End Module
End Namespace
