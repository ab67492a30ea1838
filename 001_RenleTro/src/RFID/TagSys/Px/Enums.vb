' Names the codes used in this namespace: status results, tag kinds, command bytes, flag bytes for
' two kinds of ISO request, password slots, a block-select mask and reader error bytes. ErrorId
' repeats the reader-reported part of StatusCodes with the same numbers, so a byte read as ErrorId
' keeps its meaning when widened to StatusCodes. Several CommandId names share one byte, so the
' command byte alone does not select a single name.
Namespace RFID.TagSys.Px
    ''' <summary>
    ''' StatusCodes has no As clause, so it is Integer. That lets it hold the negative communication
    ''' codes next to the byte-sized reader codes from &amp;H80 to &amp;HFC.
    ''' </summary>
    Public Enum StatusCodes
        '0 .. 99 = Generic communication 
        OKAY = 0
        COMMNOTACTIVE = -1
        COMMBUFFEREMPTY = -2
        COMMFAILEDCRC = -3
        COMMREADERERROR = -4
        COMMPORTERROR = -5
        COMMINVPAR = -7
        ISO15693Error = -8
        UnexpectedReply = -9
        InvalidReplyLength = -10

        ''' <summary>
        ''' The small positive codes 1 and 3 sit apart from the &amp;H80 block, and no member has
        ''' the value 2.
        ''' </summary>
        NoTagReplied = &H1  '1
        CRCError = &H3 '3

        ''' <summary>
        ''' From here down, each name and value matches ErrorId, except that &amp;H81 is
        ''' ReaderBufferFull here and ReadBufferFull there. A CType from ErrorId keeps the number.
        ''' </summary>
        UnknownTag = &H80  '128
        ReaderBufferFull = &H81
        InvalidNumberOfPagesBlocks = &H82
        IncompatibleNumberOfPages = &H83
        EitherPassword = &H85
        IncorrectChipConfiguration = &H86
        SynchronizationTimeOut = &H87
        RFIsNotOn = &H88
        UnstableReceiver = &H89
        StandaloneModeCommandError = &H8A
        StandaloneModeIOError = &H8B
        CommandFailedBecauseTheEEPROMIsFaulty = &H8C
        RFIsInLowPower = &H8D
        CommandNotAllowed = &H8E
        NoChipToScan = &H8F
        NoConverterValue = &H90
        C240PasswordNotSet = &H91
        NoPinsAllocated = &H96
        UnknownCommand = &HA0
        IncorrectSetup = &HA2
        ImpossibleInTriggerMode = &HA3
        IncorrectNumberOfData = &HA4
        MissingLEDControlOperandField = &HAB
        EEPROMFailure = &HAF
        NonValidTagATR = &HC0
        NoTagDetected = &HC1
        MillerPeriodSuperiorToTheMaximumValue = &HC2
        MillerPeriodSuperiorToTheMinimumValue = &HC3
        NoChipFoundInField = &HC4
        CanNotReadTheChip = &HC5
        FrameDisappeared = &HC6
        IncorrectPassword = &HC7
        WriteError = &HC8
        ImpossibleWriteDataBlock7Page3 = &HC9
        LockedAccessToTag = &HCA
        ErrorInTemporaryInhibitionWakeUp = &HCB
        Collision = &HCC
        ImpossibleReadAfterWrite = &HCD
        IncorrectLocationNumberC270 = &HCE
        TagITCommandUnavailable = &HD0
        TagITBlockCanNotBeAccessed = &HD1
        TagITBlockIsWriteProtected = &HD2
        FailureDuringTagITBlockLock = &HD3
        TooManyC220ChipsInTheFieldToWrite = &HE0
        FailedSecurityCheck = &HE3
        LoginFailed = &HFA
        ClearAccessRightsFailed = &HFB
        TagITGetChipVersionCommandFailed = &HFC
    End Enum

    Public Enum TagType As Byte
        ''' <summary>
        ''' Values are not in ascending order. C220 is written in decimal as 11 (&amp;HB), which
        ''' falls between C240 = &amp;H8 and C320 = &amp;HC, and CAuto = &amp;H10 is higher than
        ''' ICODEUID = &amp;HF.
        ''' </summary>
        NoTag = 0
        C210 = &H7
        C240 = &H8
        CAuto = &H10
        C220 = 11
        C320 = &HC
        C270 = &HD
        ISO15693 = &HE
        ICODEUID = &HF
        ICODEEPC = &H12
    End Enum

    Public Enum C270ReadType As Byte
        SelectedRW = 1
        UnselectedRW = 2
    End Enum

    Public Enum CommandId As Byte
        ''' <summary>
        ''' Several names share a byte: GetIO and SetIO are both &amp;H7, the two StandAloneMode
        ''' names are both &amp;HE, three C220 names are &amp;H11, and C210Read and C240ReadBlock
        ''' are both 1. Converting such a byte back to CommandId, or calling ToString on it, cannot
        ''' show which name was meant.
        ''' </summary>
        RFOn = &HC
        RFOff = &HD
        IdentifyReader = &H60
        MonitorPowerSupply = &H76
        Reset = &HF
        GetIO = &H7
        SetIO = &H7
        DetectChipType = &H0
        SetStandAloneMode = &HE
        GetStandAloneMode = &HE
        C210Read = 1
        C220ReadChip = &H10
        C220WriteChip = &H11
        C220WriteEAS = &H11
        C220Quiet = &H11
        C240ReadBlock = 1
        C240SetPassword = 2
        C240WritePage = 3
        C270Select = &H30
        C270SelectedRead = &H31
        C270WriteBlock = &H32
        C270Halt = &H33
        C270ResetQuiet = &H34
        C270UnselectedRead = &H35
        ISOInventory = &H20
        ISORawRequest = &H21
        C320Inventory = &H24
        C320ReadNSNT = 4
        C320WritePage = &H25
        EPCInventory = &H26
        EPCWriteBlocks = &H27
        EPCDestroy = &H28
    End Enum

    <Flags()> _
    Public Enum PxISO15693CommandFlags As Byte
        NONE = &H0
        Request_ASKModulation = &H1
        EOF_ASKModulation = &H2
        WaitReply = &H4
        WriteRequest = &H8
        ReplyRate53Kbps = &H40
        ResetRF = &H80
    End Enum

    <Flags()> _
    Public Enum PxISOInventoryCommandFlags As Byte
        NONE = &H0
        Request_ASKModulation = &H1
        EOF_ASKModulation = &H2
        AnswerDataRate2648Kbps = &H4
        SendAFI = &H10
        C370InventoryRead = &H20
        C370InventoryFastRead = &H40
        ResetRF = &H80
    End Enum

    Public Enum C240Password As Byte
        ''' <summary>
        ''' Implicit values 0 and 1.
        ''' </summary>
        Password0
        Password1
    End Enum

    <Flags()> _
    Public Enum C320Blocks As Byte
        Block0 = &H80
        Block1 = &H40
        Block2 = &H20
        Block3 = &H10
    End Enum

    Public Enum ErrorId As Byte
        ''' <summary>
        ''' A byte-sized copy of the reader part of StatusCodes, with the same numbers.
        ''' </summary>
        UnknownTag = &H80
        ReadBufferFull = &H81
        InvalidNumberOfPagesBlocks = &H82
        IncompatibleNumberOfPages = &H83
        EitherPassword = &H85
        IncorrectChipConfiguration = &H86
        SynchronizationTimeOut = &H87
        RFIsNotOn = &H88
        UnstableReceiver = &H89
        StandaloneModeCommandError = &H8A
        StandaloneModeIOError = &H8B
        CommandFailedBecauseTheEEPROMIsFaulty = &H8C
        RFIsInLowPower = &H8D
        CommandNotAllowed = &H8E
        NoChipToScan = &H8F
        NoConverterValue = &H90
        C240PasswordNotSet = &H91
        NoPinsAllocated = &H96
        UnknownCommand = &HA0
        IncorrectSetup = &HA2
        ImpossibleInTriggerMode = &HA3
        IncorrectNumberOfData = &HA4
        MissingLEDControlOperandField = &HAB
        EEPROMFailure = &HAF
        NonValidTagATR = &HC0
        NoTagDetected = &HC1
        MillerPeriodSuperiorToTheMaximumValue = &HC2
        MillerPeriodSuperiorToTheMinimumValue = &HC3
        NoChipFoundInField = &HC4
        CanNotReadTheChip = &HC5
        FrameDisappeared = &HC6
        IncorrectPassword = &HC7
        WriteError = &HC8
        ImpossibleWriteDataBlock7Page3 = &HC9
        LockedAccessToTag = &HCA
        ErrorInTemporaryInhibitionWakeUp = &HCB
        Collision = &HCC
        ImpossibleReadAfterWrite = &HCD
        IncorrectLocationNumberC270 = &HCE
        TagITCommandUnavailable = &HD0
        TagITBlockCanNotBeAccessed = &HD1
        TagITBlockIsWriteProtected = &HD2
        FailureDuringTagITBlockLock = &HD3
        TooManyC220ChipsInTheFieldToWrite = &HE0
        FailedSecurityCheck = &HE3
        LoginFailed = &HFA
        ClearAccessRightsFailed = &HFB
        TagITGetChipVersionCommandFailed = &HFC
    End Enum
End Namespace
