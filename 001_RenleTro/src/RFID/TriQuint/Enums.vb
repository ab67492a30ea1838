' Names the byte and integer codes used in this namespace: antennas, Class0 pages and
' sub-commands, command identifiers, error and status results, Gen2 sub-commands and results,
' option bit sets for lock, write and program, memory banks, protocols, and tag sizes. The Flags
' enums combine with Or; the others hold a single value.
Namespace RFID.TriQuint
    Public Enum Antenna As Byte
        AntennaA = 0
        AntennaB = 1
    End Enum

    Public Enum Class0Page As Byte
        ''' <summary>
        ''' Values start at 2, so a zero byte is not a named page.
        ''' </summary>
        TagID = 2
        TagData = 3
    End Enum

    Public Enum Class0Singulation As Byte
        FIELD_ID0 = 0
        FIELD_ID1 = 1
        FIELD_ID2 = 2
    End Enum

    Public Enum Class0ZumaSubcommands As Byte
        ''' <summary>
        ''' No member has the value 4.
        ''' </summary>
        WriteRow = 0
        ReadRow = 1
        INIT = 2
        WriteAck = 3
        ProgramEPC = 5
    End Enum

    Public Enum CmdId As Byte
        ''' <summary>
        ''' Class0 commands lie from &amp;H11 to &amp;H1F and Class1 commands from &amp;H21 to
        ''' &amp;H28, so the upper four bits separate the two families. GPIO = &amp;H45 is listed
        ''' after Gen2Command = &amp;H60.
        ''' </summary>
        ReaderInfo = &H1
        EnterBootloader = &H5
        Class0Read = &H11
        Class0Kill = &H12
        Class0ZumaCommands = &H18
        Class0PlusLockPage = &H1A
        Class0PlusErasePage = &H1B
        Class0PlusRead = &H1C
        Class0PlusWrite = &H1D
        Class0PlusGlobalRead = &H1E
        Class0PlusProgram = &H1F
        Class1Read = &H21
        Class1Kill = &H22
        Class1Write = &H23
        Class1IDVerify = &H24
        Class1IDErase = &H25
        Class1ReadSingleTag = &H26
        Class1ReadTagsWP = &H27
        Class1ProgramID = &H28
        Gen2Command = &H60
        GPIO = &H45
    End Enum

    Public Enum ErrorCode As Byte
        ''' <summary>
        ''' Apart from NoError = 0, the named codes lie between &amp;HA1 and &amp;HFF.
        ''' </summary>
        NoError = &H0
        Gen2SelectListFull = &HA1
        Gen2UnknownSelectRecord = &HA2
        PingMaskOverflow = &HDA
        PingMaskNegativeShift = &HDB
        PingJobOverflow = &HDC
        CurrentOutOfRange = &HDD
        VoltageOutOfRange = &HDE
        AppHeaderAccessError = &HDF
        Class0PlusErrorErasingPage = &HE0
        Class0PlusErrorProgrammingPage = &HE1
        Class0PlusErrorProgrammingTIB = &HE2
        Class0PlusErrorLockingPage = &HE3
        Class0PlusErrorPageLocked = &HE4
        Class0PlusErrorVerifyFailed = &HE5
        Class0PlusErrorReadingPage = &HE6
        Class0PlusErrorNoTagSingulated = &HE7
        InvalidParams = &HF0
        InsufficientData = &HF1
        UnsupportedCommand = &HF2
        UnsupportedPowerLevel = &HF3
        PLLLockFail = &HF4
        AntennaFault = &HF5
        UnsupportedSubcommand = &HF6
        InvalidSubCommandParameter = &HF7
        InvalidNVSTable = &HF8
        NVSAlignError = &HF9
        NVSProtectionViolation = &HFA
        NVSAccessError = &HFB
        NVSWriteVerifyFail = &HFC
        IncorrectPasscode = &HFD
        InvalidCommand = &HFE
        UndefinedError = &HFF
    End Enum

    Public Enum Gen2AccessStatus As Byte
        OK = 0
        TagLost = 1
        ResponseCRCError = 2
        TagError = 3
    End Enum

    Public Enum Gen2ErrorCodes As Byte
        Other = &H0
        MemoryOverrun = &H3
        MemoryLocked = &H4
        InsufficientPower = &HB
        NonSpecific = &HF
    End Enum

    Public Enum Gen2Subcommands As Byte
        Inventory = &H1
        SelectAdd = &H10
        SelectRemove = &H11
        SelectRead = &H12
        Read = &H20
        Write = &H21
        G2Erase = &H22
        Lock = &H23
        Kill = &H24
    End Enum

    Public Enum Gen2WriteResultCode As Byte
        OK = 0
        NotVerified = 1
        EraseError = 2
        LockError = 3
    End Enum

    <Flags()> _
    Public Enum LockOptions As Byte
        NONE = &H0
        PERMA_LOCK_MEMORY_BANK_1 = &H1
        USE_PERMA_LOCK_BIT_1 = &H2
        PWD_WRITE_MEMORY_BANK_1 = &H4
        USE_PWD_WRITE_BIT_1 = &H8
        PERMA_LOCK_MEMORY_BANK_2 = &H10
        USE_PERMA_LOCK_BIT_2 = &H20
        PWD_WRITE_MEMORY_BANK_2 = &H40
        USE_PWD_WRITE_BIT_2 = &H80
    End Enum

    Public Enum MemoryBank As Byte
        ''' <summary>
        ''' Values 0 to 3 fit in two bits.
        ''' </summary>
        RESERVED = 0
        EPC = 1
        TID = 2
        USER = 3
    End Enum

    Public Enum RFIDProtocol As Integer
        EPCClass0 = 0
        EPCClass1 = 1
        EPCGen2 = 2
        ISO180006B = 3
        Unknown = 4
    End Enum

    Public Enum SL As Byte
        ''' <summary>
        ''' No member has the value 1.
        ''' </summary>
        AllTags = 0
        SLNOTSET = 2
        SLSET = 3
    End Enum

    Public Enum Session As Byte
        S0 = 0
        S1 = 1
        S2 = 2
        S3 = 3
    End Enum

    Public Enum StatusCode As Byte
        ''' <summary>
        ''' Error is a Visual Basic keyword, so the name is bracketed. Its value &amp;HFF sits at
        ''' the top of the byte, far from the progress values 0 to 2.
        ''' </summary>
        [Error] = &HFF
        Complete = 0
        InProgress = 1
        unknown = 2
    End Enum

    Public Enum TagType As Byte
        ''' <summary>
        ''' Each value is the number in its name, so dividing by 8 gives 8 or 12.
        ''' </summary>
        BIT_64 = 64
        BIT_96 = 96
    End Enum

    Public Enum Target As Byte
        A = 0
        B = 1
    End Enum

    <Flags()> _
    Public Enum WriteOptions As Byte
        NONE = &H0
        USE_BLOCK_WRITE = &H1
        BLOCK_ERASE_FIRST = &H2
    End Enum

    <Flags()> _
    Public Enum ZumaProgramOptions As Byte
        None = &H0
        CheckEPC = &H1
        LockFP = &H2
        LockEPC = &H4
        ProgramKill = &H8
        LockKill = &H10
    End Enum
End Namespace
