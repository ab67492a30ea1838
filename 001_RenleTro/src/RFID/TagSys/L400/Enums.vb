' Names the numeric codes used in this namespace: tag kinds, command status results, display line
' and mode choices, read-mode and tag-event bit masks, and parameter indexes for two tag families.
' The Flags enums are combined with Or, and the plain enums hold one value at a time. TagEventMask
' mirrors TagEventType bit by bit, so each event number has its own mask bit.
Namespace RFID.TagSys.L400
    Public Enum TagType As Byte
        C210 = 0
        C220 = 1
        C240 = 2
        C270 = 3
        C320 = 4
        ePC = 5
        UID = 6
        ISO15693 = 7
        ''' <summary>
        ''' C370, C370L and ePCGen2 have no explicit value, so they continue from ISO15693 = 7 and
        ''' take 8, 9 and 10. Inserting a member above them would renumber all three.
        ''' </summary>
        C370
        C370L
        ePCGen2
    End Enum

    'Status codes returned by any of the RF commands.
    Public Enum StatusCodes
        '0 .. 99 = Generic communication 
        OKAY = 0
        ''' <summary>
        ''' The generic members run from -10 to 3, far below the &amp;H8000 reader-specific block,
        ''' so a value's range tells which group it belongs to.
        ''' </summary>
        COMMNOTACTIVE = -1
        COMMBUFFEREMPTY = -2
        COMMFAILEDCRC = -3
        COMMREADERERROR = -4
        COMMPORTERROR = -5
        COMMINVPAR = -7
        ISO15693Error = -8
        UnexpectedReply = -9
        InvalidReplyLength = -10

        NoTagReplied = &H1  '1
        Collision = &H2
        CRCError = &H3 '3

        '0x8000 .. 0x8EFF = Reader specific

        UnknownCommand = &H8000 '32768
        WrongNumberOfParameters = &H8001
        CommandParameterOutOfRange = &H8002
        CommandNotExecutableInContext = &H8003
        AccessDenied = &H8004
        WrongPassword = &H8005

        RadioSubsystemStopped = &HA000
        RadioSubsystemIsBusy = &HA001
        TooManyParameters = &HA002
        RadioSubsystemTimeout = &HA003
        UnknownRadioSubsystem = &HA004

        ErrorWritingReadingNVRAM = &HC000

        FrontEndError0 = &HC100
        FrontEndError1 = &HC101
        FrontEndError2 = &HC102

        NoEventSelected = &HC200
        TagNewSortingDepth = &HC201
        TagInOutSortingDepth = &HC202

        RFFieldIsOFF = &HC300
        CanNotReceiveEmittingChannel = &HC301
        TagNotSupported = &HC302
        RFSynchronizationClockLost = &HC303

        MultiplexerIsEmpty = &HC400
        MultiplexerIsFull = &HC401
        TooManyReceivers = &HC402
        TooManyEmitters = &HC403

        FirmwareUpgradeError0 = &HC500
        FirmwareUpgradeError1 = &HC501
        FirmwareUpgradeError2 = &HC502
        FirmwareUpgradeError3 = &HC503
    End Enum

    Public Enum LCDLine As Byte
        FirstLine = 0
        SecondLine = 1
    End Enum

    Public Enum LCDMode As Byte
        OFF = 0
        ReaderStatus = 1
        UserMessage = 2
    End Enum

    <Flags()> _
    Public Enum ReadModeMask As UShort
        None = &H0
        Multiplexer = &H1
        InputTrigger = &H2
        OutputFeedback = &H4
        Tunnel = &H8
    End Enum

    Public Enum TagEventType As Byte
        TagNoRead = 0
        TagRead = 1
        TagNew = 2
        TagIn = 3
        TagOut = 4
    End Enum

    <Flags()> _
    Public Enum TagEventMask As UInteger
        None = &H0
        TagNoRead = &H1
        TagRead = &H2
        TagNew = &H4
        TagIn = &H8
        TagOut = &H10
    End Enum

    Public Enum ISO15693_TagParams As Byte
        ''' <summary>
        ''' Members take implicit values counting from 0, so SignalLevelThreshold is 12. Reordering
        ''' these lines changes their numbers.
        ''' </summary>
        UplinkModulationCMD
        UplinkModulationEOF
        UplinkDataCoding
        DownlinkModulation
        DownlinkDataRate
        ProtocolExtensionFlag
        BlockLength
        NumberOfBlocks
        AFI
        QuietOnceRead
        WriteOptionFlag
        SingleSlottedRead
        SignalLevelThreshold
    End Enum

    Public Enum ICode_ePC_TagParams As Byte
        ''' <summary>
        ''' Implicit values run from 0 to 9, and the six Mask members take 2 to 7 in the order
        ''' listed, starting with the highest-numbered bit range.
        ''' </summary>
        NumberOfSlots
        MaskLength
        Mask_b95_to_b80
        Mask_b79_to_b64
        Mask_b63_to_b48
        Mask_b47_to_b32
        Mask_b31_to_b16
        Mask_b15_to_b0
        QuietOnceRead
        SignalLevelThreshold
    End Enum
End Namespace
