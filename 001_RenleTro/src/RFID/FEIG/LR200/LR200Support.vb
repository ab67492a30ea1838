' Turns LR200 control and status byte values into display text. ControlByteToString returns the
' ControlByte member name, relabelled Get/Set when a Set member with the same byte exists, and the
' command and response ToString methods use it. ErrorIdToString maps a status byte to a fixed
' English message.
Namespace RFID.FEIG.LR200
Public Module LR200Support
    Public Function ControlByteToString(ByVal CmdId As Byte) As String
        ' Casting a byte to ControlByte and calling ToString yields the member name, or decimal
        ' digits when no member has that value; digits contain no "Get", so they come back
        ' unchanged.
        Dim Str As String = CType(CmdId, ControlByte).ToString

        If Str.Contains("Get") Then
            Try
                ' if its a Get command, make sure there is a likewise Set command
                Dim SetStr As String = Str.Replace("Get", "Set")
                Dim GetSetVal As ControlByte

                ' Enum.Parse throws when no member carries the Set name; the empty Catch then
                ' keeps the plain Get name.
                GetSetVal = CType([Enum].Parse(GetType(ControlByte), SetStr), ControlByte)

                ' A name GetX becomes Get/SetX only when SetX exists and has the same byte as
                ' CmdId; a SetX with another value leaves the text as GetX.
                If CType(GetSetVal, Byte) = CmdId Then
                    Str = Str.Replace("Get", "Get/Set")
                End If
            Catch ex As Exception
            End Try
        End If

        Return Str
    End Function

    Public Function ErrorIdToString(ByVal ErrId As Byte) As String
        Dim Err As StatusCode

        ' The cast does no range check, so any byte becomes a StatusCode value and unmatched ones
        ' reach Case Else.
        Err = CType(ErrId, StatusCode)

        Select Case Err
            Case RenleTro.RFID.FEIG.LR200.StatusCode.NoTransponder
                Return "No Transponder"
            Case RenleTro.RFID.FEIG.LR200.StatusCode.DataFalse
                Return "CRC16 data error at received data."
            Case RenleTro.RFID.FEIG.LR200.StatusCode.WriteError
                Return "Write Error"
            Case RenleTro.RFID.FEIG.LR200.StatusCode.AddressError
                Return "Address Error"
            Case RenleTro.RFID.FEIG.LR200.StatusCode.WrongTransponderType
                Return "Wrong Transponder Type for Command"
            Case RenleTro.RFID.FEIG.LR200.StatusCode.EEPROMFailer
                Return "EEPROM Write Failure"
            Case RenleTro.RFID.FEIG.LR200.StatusCode.ParameterRangeError
                Return "Parameter is out of Range"
            Case RenleTro.RFID.FEIG.LR200.StatusCode.LoginRequest
                Return "Login Requested"
            Case RenleTro.RFID.FEIG.LR200.StatusCode.LoginError
                Return "Login Error"
            Case RenleTro.RFID.FEIG.LR200.StatusCode.ReadProtect
                Return "Config Block is Read Protected"
            Case RenleTro.RFID.FEIG.LR200.StatusCode.WriteProtect
                Return "Config Block is Write Protected"
            Case RenleTro.RFID.FEIG.LR200.StatusCode.UnknownCommand
                Return "Unknown Command"
            Case RenleTro.RFID.FEIG.LR200.StatusCode.LengthError
                Return "Wrong Number of Parameters"
            Case RenleTro.RFID.FEIG.LR200.StatusCode.CommandNotAvailable
                Return "ISO15683 Command Sent to the Reader in Buffered Read or Scan Mode"
            Case RenleTro.RFID.FEIG.LR200.StatusCode.RFCommunicationError
                Return "RF Communication Error"
            Case RenleTro.RFID.FEIG.LR200.StatusCode.RFWarning
                Return "RF Warning"
            Case RenleTro.RFID.FEIG.LR200.StatusCode.SynchronizationError
                Return "Synchronization Error"
            Case RenleTro.RFID.FEIG.LR200.StatusCode.NoValidData
                Return "No Valid Data"
            Case RenleTro.RFID.FEIG.LR200.StatusCode.DataBufferOverflow
                Return "Data Buffer Overflow"
            Case RenleTro.RFID.FEIG.LR200.StatusCode.MoreData
                Return "More Data"
            Case RenleTro.RFID.FEIG.LR200.StatusCode.ISO15693Error
                Return "ISO15693 Error"
            Case RenleTro.RFID.FEIG.LR200.StatusCode.InternalClassError
                Return "Internacl Class Error"
            ' Any byte not matched above lands here, with the byte appended in decimal digits, not
            ' hex.
            Case Else
                Return "Unknown Error Id: " & ErrId
        End Select
    End Function
End Module
End Namespace
