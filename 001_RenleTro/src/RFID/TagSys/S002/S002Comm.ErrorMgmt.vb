' Turns numeric status codes into readable text for S002Comm's status properties. ErrorMsg covers
' what mError can hold: the negative COMM constants, reader error bytes and some larger values;
' ISOErrorMsg covers ISO15693 status bytes. Both are shared read-only lookups with no state,
' called with the current mError.
Namespace RFID.TagSys.S002
Partial Public Class S002Comm

#Region "Error Messages"

    ''' <summary>
    ''' Returns a readable message for mError
    ''' </summary>
    ''' <value>Status Message</value>
    ''' <remarks></remarks>
    Private Shared ReadOnly Property ErrorMsg( _
        ByVal ErrCode As Integer) As String
        Get
            ' Codes are matched as plain integers, so the negative constants, single reader bytes
            ' stored through CType(ErrId, Byte) and larger values such as 998 share one Select; a
            ' value with no Case falls to the final message, which ends with the number.
            Select Case ErrCode
                Case COMMSUCCESS
                    Return "Ok"
                ' A port failure and a failed send share one message, so LastStatusMessage cannot
                ' tell them apart while LastStatusCode still can, -1 against -2.
                Case COMMPORTERROR
                    Return "Unable To Communicate With The Tag Reader.  Check Power As Well As All Cables."
                Case COMMBUFFEREMPTY
                    Return "Unable To Communicate With The Tag Reader.  Check Power As Well As All Cables."
                Case COMMFAILEDCRC
                    Return "Failed CRC-16 check"
                Case COMMINVBUFSIZE
                    Return "Invalid Buffer Size. Must Use Buffer Size Of 223."
                Case COMMANDNOTSUPPORTED
                    Return "Command Not Supported by This Reader"
                Case COMMINVPAR
                    Return "Invalid Parameter"
                Case COMMREADERERROR
                    Return "General Reader System Error"

                ' Small positive codes overlap ISO15693 status values, so 1 and 2 read differently
                ' through LastISOStatusMessage.
                Case 1
                    Return "RFID Reader Is Not Active!!!" & _
                        vbLf & vbLf & "Please Call The Function OpenReader"
                Case 2
                    Return "No TagIT ChipAddress!!!" & _
                        vbLf & vbLf & "A TagIT Chip MUST Be Scanned To Write Data"
                Case 55
                    Return "COM Port Already Is In Use. Stop Active Sync."
                    ' SRAD Error Codes. Remap To Constants
                Case &H80
                    Return "Unknown Tag"
                Case &H81
                    Return "Incorrect Number Of Pages!"
                Case &H82
                    Return "Invalid Number of Pages and/or Number of Blocks"
                Case &H83
                    Return "Incompatible Number Of Pages To Be Returned With The Origin"
                Case &H85
                    Return "Either Password 0 or 1"
                Case &H86
                    Return "Incorrect Chip Configuration for this Command"
                Case &H87
                    Return "Synchronization Time Out: RF Is Not Turned On!"
                Case &H88
                    Return "RF is NOT On"
                Case &H8A
                    Return "Standalone Mode Command Setting Error"
                Case &H8B
                    Return "Standalone Mode IO Setting Error"
                Case &H8C
                    Return "Command Failed Because The EEPROM Is Faulty"
                Case &H8D
                    Return "RF is in LOW Power"
                Case &H8E
                    Return "Command Not Allowed in a Network Configuration"
                ' &HF sits out of numeric order, but Select Case matches by value, so its place in
                ' the list has no effect.
                Case &HF
                    Return "No Chip to Scan"
                Case &H96
                    Return "No Pins Allocated!"
                Case &HA0
                    Return "Unknown Command"
                Case &HA2
                    Return "Incorrect Setup"
                Case &HA3
                    Return "Impossible In Trigger Mode"
                Case &HA4
                    Return "Incorrect Number of Data"
                Case &HAB
                    Return "Missing LED Control Operand Field"
                Case &HAF
                    Return "EEPROM Failure"
                Case &HC0
                    Return "Non Valid Tag ATR: Memory Size Bits ms[2..0] Not Supported!"
                Case &HC1
                    Return "No Tag Detected"
                Case &HC2
                    Return "2 To Miller Period Superior To The Maximum Value"
                Case &HC3
                    Return "2 To Miller Period Superior To The Minimum Value"
                Case &HC4
                    Return "No Chip Found In The Field"
                Case &HC5
                    Return "Can NOT Read the Chip"
                Case &HC6
                    Return "Frame Disappeared"
                Case &HC7
                    Return "Incorrect Password"
                Case &HC8
                    Return "Error with Write Checking"
                Case &HC9
                    Return "Impossible to Write Data in Block 7 Page 3 (C240)"
                Case &HCA
                    Return "Locked Access or Temporary Inhibition Chip (C240)"
                Case &HCB
                    Return "Error in Temporary Inhibition Wake Up (C240)"
                Case &HCC
                    Return "Collision"
                Case &HCD
                    Return "Impossible Read After Write"
                Case &HCE
                    Return "Incorrect Location Number (C270)"
                Case &HD0
                    Return "Tag-IT™ Command Unavailable"
                Case &HD1
                    Return "Tag-IT™ Block Can NOT be Accessed"
                Case &HD2
                    Return "Tag-IT™ Block is Write Protected"
                Case &HD3
                    Return "Failure During Tag-IT™ Block Lock"
                Case &HE0
                    Return "Too Many C220 Chips in the Field to Write"
                Case &HE3
                    Return "Failed Security Check"
                Case &HFA
                    Return "Login Failed!"
                Case &HFB
                    Return "Clear Access Rights Failed!"
                Case &HFC
                    Return "TagIT Get Chip Version Command Failed"
                Case &H12D
                    Return "Incorrect Read Type For This Chip - Must Be 1 or 2"
                Case &H12E
                    Return "Not All Time Slot Blocks Were Written"
                Case 998
                    Return "Invalid COM Port"
                Case 999
                    Return "Failed Security Check"
                Case Else
                    Return "Unknown SRAD Error Code: " & ErrCode
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Returns a readable version of ISO15693 status codes
    ''' </summary>
    ''' <value>ISO15693 status message string.</value>
    ''' <remarks></remarks>
    Private Shared ReadOnly Property ISOErrorMsg(ByVal ErrorCode As Integer) As String
        Get
            ' Only 0, 1, 2, 4, 8 and 0x0F have texts; any other value, such as 3 or a reader byte
            ' like 0xC7, falls through to the message ending in the number. This matches the whole
            ' code, whereas ISOInventory tests only the low nibble of a tag's status byte.
            Select Case ErrorCode
                Case &H0 : Return "Success"
                Case &H1 : Return "No Tag"
                Case &H2 : Return "Chip Collision"
                Case &H4 : Return "Bad Framing"
                Case &H8 : Return "Bad CRC"
                Case &HF : Return "Buffer Full"
            End Select
            Return "Unkown ISO Error Code: " & ErrorCode
        End Get
    End Property

#End Region

End Class
End Namespace
