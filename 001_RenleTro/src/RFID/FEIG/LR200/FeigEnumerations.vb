Namespace RFID.FEIG.LR200

#Region "Feig LR-200"

    ''' <summary>
    ''' EEPROM uses only bit 7 and CfgMode.AllBlocks only bit 2, so as bytes the two can share one
    ''' value without overlap: &amp;H80 Or &amp;H4 = &amp;H84. RAM is zero and adds nothing when
    ''' Or-ed.
    ''' </summary>
    Public Enum CfgLocation As Byte
        ''' <summary>
        ''' <c>Configuration Location RAM.</c>
        ''' </summary>
        RAM = &H0

        ''' <summary>
        ''' <c>Configuration Location EEPROM.</c>
        ''' </summary>
        EEPROM = &H80
    End Enum

    ''' <summary>
    ''' Specified is zero, so bit 2 alone tells the two modes apart.
    ''' </summary>
    Public Enum CfgMode As Byte
        ''' <summary>
        ''' <c>Specified Addressed Block(s)</c>
        ''' </summary>
        Specified = &H0

        ''' <summary>
        ''' <c>All Addressed Block(s)</c>
        ''' </summary>
        AllBlocks = &H4

    End Enum

    ''' <summary>
    ''' The codes are not contiguous: gaps such as &amp;H22 to &amp;H30 have no member. CType of an
    ''' unlisted byte still yields a ControlByte without error, so Enum.IsDefined is needed to tell
    ''' a known command from an unknown one.
    ''' </summary>
    Public Enum ControlByte As Byte
        ''' <summary>
        ''' <c>Resets the quiet bit for ISO command "Stay Quiet"</c>.
        ''' </summary>
        ResetQuietBit = &H1B
        ''' <summary>
        ''' <c>Handles Electronic Article Surveillance Messages.</c>
        ''' </summary>
        EAS = &H1C
        ''' <summary>
        ''' <c>Reads Dats from the Readers Databuffer.</c>
        ''' </summary>
        ReadBuffer = &H21
        ''' <summary>
        ''' <c>Reads the Dataqbuffer Information.</c>
        ''' </summary>
        ReadDataBufferInfo = &H31
        ''' <summary>
        ''' <c>Clears the Databuffer.</c>
        ''' </summary>
        ClearDataBuffer = &H32
        ''' <summary>
        ''' <c>Sets the Databuffer Operationmode.</c>
        ''' </summary>
        InitializeBuffer = &H33
        ''' <summary>
        ''' <c>Detects the baudrate of the reader.</c>
        ''' </summary>
        BaudRateDetection = &H52
        ''' <summary>
        ''' <c>Makes a CPU reset.</c>
        ''' </summary>
        CPUReset = &H63
        ''' <summary>
        ''' <c> Reads the Softwareversion.</c>
        ''' </summary>
        GetSoftwareVerion = &H65
        ''' <summary>
        ''' <c>Makes a RF reset</c>.
        ''' </summary>
        RFReset = &H69
        ''' <summary>
        ''' <c>Sets the RF On or Off.</c>
        ''' </summary>
        RFOnOff = &H6A
        ''' <summary>
        ''' <c>Sets the noise level.</c>
        ''' </summary>
        SetNoiseLevel = &H6C
        ''' <summary>
        ''' <c>Reads the noise level.</c>
        ''' </summary>
        GetNoiseLevel = &H6D
        ''' <summary>
        ''' <c>Sets the Reader Diagnostic Interface.</c>
        ''' </summary>
        ReaderDiagnostic = &H6E
        ''' <summary>
        ''' <c>Sets the Antennas Tuning Frequency.</c>
        ''' </summary>
        BaseAntennaTuning = &H6F
        ''' <summary>
        ''' <c>Sets a digital output for controlling of peripheral devices.</c>
        ''' </summary>
        SetOutput = &H71
        ''' <summary>
        ''' <c>Reads the state of the digital input.</c>
        ''' </summary>
        GetInput = &H72
        ''' <summary>
        ''' <c>Reads the Readers Configuration.</c>
        ''' </summary>
        ReadConfiguraton = &H80
        ''' <summary>
        ''' <c>Writes the Readers Configuration.</c>
        ''' </summary>
        WriteConfiguration = &H81
        ''' <summary>
        ''' <c>Loads the Readers Configuration from RAM to EEPROM.</c>
        ''' </summary>
        SaveConfigurationToEEPROM = &H82
        ''' <summary>
        ''' <c>Sets the Configuration back to the factory default settings.</c>
        ''' </summary>
        SetDefaultConfiguration = &H83
        ''' <summary>
        ''' <c>Sets the systime interval.</c>
        ''' </summary>
        SetSystemTimer = &H85
        ''' <summary>
        ''' <c>Reads the current systemtime.</c>
        ''' </summary>
        GetSystemTimer = &H86
        ''' <summary>
        ''' <c>Login for authentication as a reader-admin.</c>
        ''' </summary>
        ReaderLogin = &HA0
        ''' <summary>
        ''' <c>Executes an ISO15693-Command.</c>
        ''' </summary>
        ISO15693Command = &HB0
        ''' <summary>
        ''' <c>Executes an ISO15693-Custom-Command.</c>
        ''' </summary>
        ISO15693CustomCommand = &HB1
        ''' <summary>
        ''' <c>Transmits an ISO15693-Command and waits for the transponder to respond.</c>
        ''' </summary>
        ISO15693TransparentCommand = &HB2
    End Enum


    ''' <summary>
    ''' Same byte values as the matching members of RenleTro.RFID.ISO15693.CommandId; &amp;H22 is
    ''' named LockMultipleBlocks here and LockBlock there.
    ''' </summary>
    Public Enum ISOCommandCode As Byte
        ''' <summary>
        ''' Finds all transponders in the field and provides their <c>Tag Unique Identifiers (TUID)</c>.
        ''' </summary>
        Inventory = 1

        ''' <summary>
        ''' Silences a transponder until an external action resets it.
        ''' </summary>
        StayQuiet = 2

        ''' <summary>
        ''' Protect settings by locking data blocks as read-only (one-time only).
        ''' </summary>
        LockMultipleBlocks = &H22

        '''<summary>
        ''' Reads back contents of multiple data blocks.
        ''' </summary>
        ReadMultipleBlocks = &H23

        ''' <summary>
        '''  Writes new data to multiple data blocks.
        ''' </summary>
        WriteMultipleBlocks = &H24

        ''' <summary>
        ''' Reduces the number of possible TUIDs, giving a higher probablity 
        ''' of a secific numbered transponder existing in the field.
        ''' </summary>
        [Select] = &H25

        ''' <summary>
        ''' Returns the specificed transponder to the non-selected,
        ''' non-quiet, default state, allowing normal operations to resume.
        ''' </summary>
        ResetToReady = &H26

        ''' <summary>
        ''' Writes a leave-one byte, <c>Application Family Identifier (AIF)</c> 
        ''' identifying products that contain the transponder.
        ''' </summary>
        WriteAFI = &H27

        ''' <summary>
        ''' Locks the current AFI value (one-time only)
        ''' </summary>
        LockAFI = &H28

        ''' <summary>
        ''' Writes a byte storage location.
        ''' </summary>
        WriteDSFID = &H29

        ''' <summary>
        ''' Locks the current DSFID value (one-time only).
        ''' </summary>
        LockDSFID = &H2A

        ''' <summary>
        ''' Gets Tag source information
        ''' </summary>
        GetSystemInformation = &H2B

        ''' <summary>
        ''' Retrieves the security status of multiple data blocks.
        ''' </summary>
        GetMultipleBlockSecurityStatus = &H2C

    End Enum

    ''' <summary>
    ''' Values match RenleTro.RFID.ISO15693.ErrorId one for one. The custom range
    ''' FirstCustomErrorCode to LastCustomErrorCode is inclusive at both ends. Bytes strictly
    ''' between those two ends have no name, so Enum.IsDefined returns False for them and a range
    ''' check is needed instead.
    ''' </summary>
    Public Enum ISOErrorCode As Byte
        ''' <summary>
        ''' No Error has been reaported for the Transponder Response Message.
        ''' </summary>
        NoError = &H0

        ''' <summary>
        '''  The Transponder did not recognized the request because the specificed 
        ''' command is not supported (e.g., Virtucal Collision Detector).
        ''' </summary>
        CommandNotSupported = &H1

        ''' <summary>
        ''' The transponder did not recognize the request because that 
        ''' command code is not defined in ISO 15693.
        ''' </summary>
        CommandNotRecognized = &H2

        ''' <summary>
        ''' The transponder did not recognize the contents of the request field.
        ''' </summary>
        OptionNotSupported = &H3

        ''' <summary>
        ''' The command was unrecognized, but transponder specific.
        ''' </summary>
        UnknownError = &HF

        ''' <summary>
        ''' The data block specified in the request is not available.
        ''' </summary>
        BlockNotAvailable = &H10

        ''' <summary>
        ''' Attempted to lock a block already locked.  The previous error 
        ''' response is not issued.
        ''' </summary>
        BlockAlreadyLocked = &H11

        ''' <summary>
        ''' Attempted to write to a block already locked.
        ''' </summary>
        BlockIsLocked = &H12

        ''' <summary>
        ''' The data block marked for the Lock Multiple Block(s) command 
        ''' was not successfully programmed as read-only (locked).
        ''' </summary>
        BlockProgFailed = &H13

        ''' <summary>
        ''' The data block marked for the Lock Multiple Block(s) command 
        ''' was unable to verify failure in determining the read-only state of a byte block.
        ''' </summary>
        BlockLockFailed = &H14

        ''' <summary>
        ''' The beginning point of a range of values not defined as a standard 
        ''' error condition.
        ''' </summary>
        FirstCustomErrorCode = &HA0

        ''' <summary>
        ''' The end point (in conjunction with <c>FirstCustomErrorCode = 0xA0</c>) 
        ''' of a range of values not defined as a standard error condition.
        ''' </summary>
        LastCustomErrorCode = &HDF
    End Enum

    ''' <summary>
    ''' Do not convert to or from RenleTro.RFID.TagSys.L400.AddressMode by value: Addressed is 1
    ''' here but 2 there, and Selected is 2 here but 1 there.
    ''' </summary>
    Public Enum ISOMode As Byte
        ''' <summary>
        ''' <c>Non-addressed Command</c>
        ''' </summary>
        NonAddressed = &H0

        ''' <summary>
        ''' <c>Addressed Command</c>
        ''' </summary>
        Addressed = &H1

        ''' <summary>
        ''' <c>Selected Command</c>
        ''' </summary>
        Selected = &H2

    End Enum

    ''' <summary>
    ''' Many byte values have no member, for example &amp;H6 to &amp;HF, &amp;H12, &amp;H86 to
    ''' &amp;H91 and &amp;H96 to &amp;HFE. A cast from any of them succeeds silently, so check
    ''' Enum.IsDefined before relying on ToString.
    ''' </summary>
    Public Enum StatusCode As Byte
        ''' <summary>
        ''' OK is zero, which is also the default of an unassigned StatusCode, so a variable never
        ''' set from a reply reads as success.
        ''' </summary>
        OK = &H0
        NoTransponder = &H1
        DataFalse = &H2
        WriteError = &H3
        AddressError = &H4
        WrongTransponderType = &H5
        EEPROMFailer = &H10
        ParameterRangeError = &H11
        LoginRequest = &H13
        LoginError = &H14
        ReadProtect = &H15
        WriteProtect = &H16
        UnknownCommand = &H80
        LengthError = &H81
        CommandNotAvailable = &H82
        RFCommunicationError = &H83
        RFWarning = &H84
        SynchronizationError = &H85
        NoValidData = &H92
        DataBufferOverflow = &H93
        MoreData = &H94
        ISO15693Error = &H95
        ''' <summary>
        ''' &amp;HFF is the largest Byte value, so this is the highest code the enum can hold.
        ''' </summary>
        InternalClassError = &HFF
    End Enum

    ''' <summary>
    ''' Codes 2, 4 and 5 have no member, yet a byte holding one of them still casts without error,
    ''' so check Enum.IsDefined before relying on a name.
    ''' </summary>
    Public Enum TransponderType As Byte
        ''' <summary>
        ''' ICODE1 is zero, which is also the default of an uninitialised TransponderType field, so
        ''' an unset value cannot be told from a real ICODE1 reading.
        ''' </summary>
        ICODE1 = &H0
        TagIt = &H1
        ISO15693 = &H3
        EPC = &H6
    End Enum

#End Region

End Namespace
