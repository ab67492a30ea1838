' Names the codes used in this namespace: status results and their byte-sized error subset, two
' separate tag-kind numberings, command bytes, stand-alone parameter indexes, ISO request flags, a
' record of tag version fields, and reader model numbers. StatusCodes and ErrorId share names and
' numbers from &H80 upward. RFTagType and TagType, however, give different numbers to some of the
' same names, so values move between those two by name and not by numeric cast.
Namespace RFID.TagSys.S002
    'Status codes returned by any of the RF commands. 
    Public Enum StatusCodes As Integer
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

        NoTagReplied = 1
        CRCError = 3
        ''' <summary>
        ''' From &amp;H80 up, names and numbers match ErrorId member for member, so widening an
        ''' ErrorId to StatusCodes keeps both the number and the name ToString returns.
        ''' </summary>
        UnknownTag = &H80
        IncorrectNumberOfPages = &H81
        InvalidNumberOfPagesBlocks = &H82
        IncompatibleNumberOfPages = &H83
        EitherPassword = &H85
        IncorrectChipConfiguration = &H86
        SynchronizationTimeOut = &H87
        RFIsNotOn = &H88
        StandaloneModeCommandError = &H8A
        StandaloneModeIOError = &H8B
        CommandFailedBecauseTheEEPROMIsFaulty = &H8C
        RFIsInLowPower = &H8D
        CommandNotAllowed = &H8E
        NoChipToScan = &H8F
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
        ErrorWithWriteChecking = &HC8
        ImpossibleWriteDataBlock7Page3 = &HC9
        LockedAccessC240 = &HCA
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

    Public Enum ErrorId As Byte
        UnknownTag = &H80
        IncorrectNumberOfPages = &H81
        InvalidNumberOfPagesBlocks = &H82
        IncompatibleNumberOfPages = &H83
        EitherPassword = &H85
        IncorrectChipConfiguration = &H86
        SynchronizationTimeOut = &H87
        RFIsNotOn = &H88
        StandaloneModeCommandError = &H8A
        StandaloneModeIOError = &H8B
        CommandFailedBecauseTheEEPROMIsFaulty = &H8C
        RFIsInLowPower = &H8D
        CommandNotAllowed = &H8E
        NoChipToScan = &H8F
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
        ErrorWithWriteChecking = &HC8
        ImpossibleWriteDataBlock7Page3 = &HC9
        LockedAccessC240 = &HCA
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

    ' tag code identifiers
    Public Enum RFTagType As Byte
        ''' <summary>
        ''' NoTag, C210, C240, CAuto and TAGIT have the same numbers here as in TagType, but C220,
        ''' C320, C270 and ISO15693 do not. For example, C270 is &amp;HD here and 64 (&amp;H40) in
        ''' TagType, so a numeric cast of RFTagType.C270 gives a TagType value that has no member.
        ''' </summary>
        NoTag = 0
        C210 = 7
        C240 = 8
        CAuto = &H10
        C220 = &HB
        C320 = &HC
        C270 = &HD
        ''' <summary>
        ''' TAGIT = &amp;H80 is listed out of order, between C270 = &amp;HD and ISO15693 = &amp;HE.
        ''' </summary>
        TAGIT = &H80
        ISO15693 = &HE
        ICODEUID = &HF
        ICODEEPC = &H12
    End Enum

    Public Enum TagType As Byte
        ''' <summary>
        ''' This numbering adds ALLTags = &amp;HFF, with every bit set, and mixes decimal (C220 =
        ''' 32, C270 = 64) with hex (C320 = &amp;H21).
        ''' </summary>
        NoTag = 0
        C210 = &H7
        C240 = &H8
        CAuto = &H10
        C220 = 32
        C320 = &H21
        C270 = 64
        TagIT = &H80
        ISO15693 = &HC0
        ALLTags = &HFF
    End Enum

    Public Enum C270ReadType As Integer
        SelectedRW = 1
        UnselectedRW = 2
    End Enum

    Public Enum C240Password As Integer
        Password0 = 0
        Password1 = 1
    End Enum

    Public Enum CommandId As Byte
        ''' <summary>
        ''' Many names share a byte, including across groups. ISOLockBlock and C270WriteBlock are
        ''' both &amp;H22. ISOWriteDSFID (41) equals both AirProtocol names (&amp;H29). ISOLockDSFID
        ''' and both Timings names are 42. ISOWriteAFI (39) equals ScanRF (&amp;H27), and ISOLockAFI
        ''' (40) equals ISOGeneric (&amp;H28). A received byte therefore cannot be mapped back to
        ''' one name.
        ''' </summary>
        RFOn = &HC
        RFOff = &HD
        VersionQuery = &HB
        IdentifyReader = &H60
        Idle = &HA
        SetReaderAddress = &H16
        GetReaderAddress = &H16
        SerialCommSelect = &H17
        SetIO = &H7
        GetIO = &H7
        BoardStatus = 6
        ResetReader = &HF
        DefineChipType = 0
        ScanRF = &H27
        SetStandAloneMode = &HE
        GetStandAloneMode = &HE
        ''' <summary>
        ''' C210Read and C240ReadBlock are both 1, and C240CheckPassword, C240WritePage and
        ''' C240TempInhibition take 2 to 4.
        ''' </summary>
        C210Read = 1
        C220ReadChip = &H1C
        C220WriteChip = &H1D
        C240ReadBlock = 1
        C240CheckPassword = 2
        C240WritePage = 3
        C240TempInhibition = 4
        C240ReadDefaultMessage = &H12
        C320ReadBlock = &H54
        C320WritePage = &H55
        C270Select = &H20
        C270Refresh = &H21
        C270ReadBlock = &H1F
        C270WriteBlock = &H22
        C270ResetQuiet = &H24
        C270Halt = &H23
        ISOSetAirProtocol = &H29
        ISOGetAirProtocol = &H29
        ISOSetTimings = 42
        ISOGetTimings = 42
        ISOGeneric = &H28
        ISOSecurityStatus = &H2C
        ISOLockBlock = &H22
        ISOWriteDSFID = 41
        ISOLockDSFID = 42
        ISOWriteAFI = 39
        ISOLockAFI = 40
    End Enum

    Public Enum StandaloneModeParameter As Byte
        ''' <summary>
        ''' Implicit values 0 to 9, in the order listed.
        ''' </summary>
        GeneralSettings
        HeaderString
        C210ChipDetectString
        C240ChipDetectString
        C220ChipDetectString
        C270ChipDetectString
        TagItChipDetectString
        ISO15693ChipDetectString
        EOFMessageString
        NoReadMessageString
    End Enum

    <Flags()> _
    Public Enum S002ISO15693RequestType As Byte
        AlikeWritingRequest = 1
        UseSavedAirProtocol = &H2
        RequestModulationType = &H10
        EOFModulationType = &H20
        DataCodingMode = &H40
    End Enum

    ''' <summary>
    ''' As a Structure it is copied field by field on assignment. TagID starts as Nothing and the
    ''' numeric fields start at 0 until they are set.
    ''' </summary>
    Public Structure TagITVersion
        Public TagID As String
        Public ManufactureCode As Byte
        Public ManufactureCodeVersion As Byte
        Public BlockSize As Integer
        Public TotalBlocks As Integer
    End Structure

    Public Enum S00xReader As Byte
        ''' <summary>
        ''' No member has the value 1.
        ''' </summary>
        S001 = 0
        S002 = 2
        S003 = 3
    End Enum

End Namespace
