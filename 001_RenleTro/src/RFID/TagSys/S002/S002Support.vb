' Turns raw S002 frame ids into readable text for the ToString methods of S002Command and
' S002Response. CommandIdToString names a command from the CommandId enum and marks ids that a Get
' and a Set member share. ErrorIdToString maps each listed error byte to a fixed message and falls
' back to the decimal value for any other byte.
Imports System.IO.Ports
Imports System.Threading
Imports RenleTro.Threading
Imports System.Linq
Imports System.Reflection
Imports RenleTro.Utility
Imports RenleTro.Logger
Imports RenleTro.RFID.ISO15693
Imports RenleTro.Communications

Namespace RFID.TagSys.S002

#Region "S002Support module"
    ''' <summary>
    ''' Provides helper functions used by the S002 TagSys command interface.
    ''' </summary>
    Public Module S002Support

        ''' <summary>
        ''' The byte is cast to CommandId, so a value with no named member comes out as its number
        ''' in text. When several members share a value, Enum.ToString returns one of them without a
        ''' defined choice. So if the name contains Get, the matching Set name is looked up, and
        ''' when both have the same byte the text becomes Get/Set; a name GetX whose SetX has the
        ''' same value reads Get/SetX.
        ''' </summary>
        Public Function CommandIdToString(ByVal CmdId As Byte) As String
            Dim sRet As String = CType(CmdId, CommandId).ToString
            If sRet.Contains("Get") Then
                Try
                    Dim sSetName As String = sRet.Replace("Get", "Set")
                    Dim CmdIdSet As CommandId = CType(CType(System.Enum.Parse(GetType(CommandId), sSetName), Byte), CommandId)

                    If CByte(CmdIdSet) = CmdId Then
                        sRet = sRet.Replace("Get", "Get/Set")
                    End If
                Catch ex As Exception

                End Try
            End If
            Return sRet
        End Function

        ''' <summary>
        ''' Only the listed bytes have messages. Gaps in the sequence, such as 84h, 89h or 90h, fall
        ''' to Case Else.
        ''' </summary>
        Public Function ErrorIdToString(ByVal ErrId As Byte) As String
            Select Case ErrId
                Case &H80 : Return "Unknown Tag"
                Case &H81 : Return "Incorrect Number Of Pages!"
                Case &H82 : Return "Invalid Number of Pages and/or Number of Blocks"
                Case &H83 : Return "Incompatible Number Of Pages To Be Returned With The Origin"
                Case &H85 : Return "Either Password 0 or 1"
                Case &H86 : Return "Incorrect Chip Configuration for this Command"
                Case &H87 : Return "Synchronization Time Out: RF Is Not Turned On!"
                Case &H88 : Return "RF is NOT On"
                Case &H8A : Return "Standalone Mode Command Setting Error"
                Case &H8B : Return "Standalone Mode IO Setting Error"
                Case &H8C : Return "Command Failed Because The EEPROM Is Faulty"
                Case &H8D : Return "RF is in LOW Power"
                Case &H8E : Return "Command Not Allowed in a Network Configuration"
                Case &H8F : Return "No Chip to Scan"
                Case &H96 : Return "No Pins Allocated!"
                Case &HA0 : Return "Unknown Command"
                Case &HA2 : Return "Incorrect Setup"
                Case &HA3 : Return "Impossible In Trigger Mode"
                Case &HA4 : Return "Incorrect Number of Data"
                Case &HAB : Return "Missing LED Control Operand Field"
                Case &HAF : Return "EEPROM Failure"
                Case &HC0 : Return "Non Valid Tag ATR: Memory Size Bits ms[2..0] Not Supported!"
                Case &HC1 : Return "No Tag Detected"
                Case &HC2 : Return "2 To Miller Period Superior To The Maximum Value"
                Case &HC3 : Return "2 To Miller Period Superior To The Minimum Value"
                Case &HC4 : Return "No Chip Found In The Field"
                Case &HC5 : Return "Can NOT Read the Chip"
                Case &HC6 : Return "Frame Disappeared"
                Case &HC7 : Return "Incorrect Password"
                Case &HC8 : Return "Error with Write Checking"
                Case &HC9 : Return "Impossible to Write Data in Block 7 Page 3 (C240)"
                Case &HCA : Return "Locked Access or Temporary Inhibition Chip (C240)"
                Case &HCB : Return "Error in Temporary Inhibition Wake Up (C240)"
                Case &HCC : Return "Collision"
                Case &HCD : Return "Impossible Read After Write"
                Case &HCE : Return "Incorrect Location Number (C270)"
                Case &HD0 : Return "Tag-IT™ Command Unavailable"
                Case &HD1 : Return "Tag-IT™ Block Can NOT be Accessed"
                Case &HD2 : Return "Tag-IT™ Block is Write Protected"
                Case &HD3 : Return "Failure During Tag-IT™ Block Lock"
                Case &HE0 : Return "Too Many C220 Chips in the Field to Write"
                Case &HE3 : Return "Failed Security Check"
                Case &HFA : Return "Login Failed!"
                Case &HFB : Return "Clear Access Rights Failed!"
                Case &HFC : Return "TagIT Get Chip Version Command Failed"
                ' CStr writes the byte in decimal, so 84h gives "Unknown Error Id: 132" rather
                ' than a hex form.
                Case Else
                    Return "Unknown Error Id: " & CStr(ErrId)
            End Select
        End Function

    End Module
#End Region

End Namespace
