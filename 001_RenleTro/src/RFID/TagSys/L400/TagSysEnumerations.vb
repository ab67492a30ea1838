' Names the codes of the L-400 reader protocol: access levels, addressing modes, serial baud-rate
' codes, 16-bit command and error identifiers, and per-tag-type parameter indexes. Command
' identifiers fall into ranges: &H0 to &HD0 for reader-level settings, &H100 upward for SMode,
' &H3FFD to &H4105 for radio, I/O, channel, multiplexer, event and read control, and &H5000 upward
' with one high byte per tag family. The Get and Set variants of a setting share one identifier,
' so the identifier alone does not tell a read from a write.
Namespace RFID.TagSys.L400

#Region "L-400"

    Public Enum AccessLevel As Byte
        Anonymous = &H0
        PublicPassword = &H1
        PrivatePassword = &H2
    End Enum

    ''' <summary>
    ''' Selected = 1 and Addressed = 2, the reverse of RenleTro.RFID.FEIG.LR200.ISOMode, so never
    ''' convert between the two by value.
    ''' </summary>
    Public Enum AddressMode As Byte
        ''' <summary>
        ''' <c>No addressing:</c> The command is sent to all transponders.
        ''' </summary>
        NoAddressing = &H0

        ''' <summary>
        ''' <c>Selected mode:</c> The command is sent to the previously selected transponder
        ''' </summary>
        SelectedCommand = &H1

        ''' <summary>
        ''' <c>Addressed mode:</c> The command is sent to the specific transponder
        ''' </summary>
        AddressedCommand = &H2

    End Enum

    ''' <summary>
    ''' The byte is a code, not a rate: BAUD_57600 is &amp;H4, and the rates do not grow by a fixed
    ''' factor per step (38400 to 57600 is ×1.5, 57600 to 115200 is ×2), so turning a code into a
    ''' rate needs a lookup.
    ''' </summary>
    Public Enum BaudRates As Byte
        ''' <summary>
        ''' Baud Rate 4,800
        ''' </summary>
        BAUD_4800 = &H0
        ''' <summary>
        ''' Baud Rate 9,600
        ''' </summary>
        BAUD_9600 = &H1
        ''' <summary>
        ''' Baud Rate 19,200
        ''' </summary>
        BAUD_19200 = &H2
        ''' <summary>
        ''' Baud Rate 38,400
        ''' </summary>
        BAUD_38400 = &H3
        ''' <summary>
        ''' Baud Rate 57,600
        ''' </summary>
        BAUD_57600 = &H4
        ''' <summary>
        ''' Baud Rate 115200
        ''' </summary>
        BAUD_115200 = &H5
    End Enum

    ''' <summary>
    ''' Pairs such as SystemGetInfo and SystemSetInfo share a value, so turning a value back into a
    ''' name with ToString yields only one of the pair and which one is not fixed; compare values,
    ''' not names.
    ''' </summary>
    Public Enum CommandId As UInt16
        SystemGetInfo = &H0
        SystemSetInfo = &H0
        SerialGetConfig = &H10
        SerialSetConfig = &H10
        SerialGetStatus = &H11
        UsbGetStatus = &H20
        EthGetConfig = &H30
        EthSetConfig = &H30
        EthGetStatus = &H31
        HeartbeatGetConfig = &H50
        HeartbeatSetConfig = &H50
        StxNGGetConfig = &H60
        StxNGSetConfig = &H60
        StxNGGetStatus = &H61
        LcdGetBacklight = &H80
        LcdSetBacklight = &H80
        LcdGetMode = &H81
        LcdSetMode = &H81
        LcdDisplayMessage = &H82
        KeypadRead = &H90
        RTCGetConfig = &HA0
        RTCSetConfig = &HA0
        PwdCheckGetConfig = &HB0
        PwdCheckSetConfig = &HB0
        PwdCheckGetStatus = &HB1
        PwdSet = &HB2
        PwdLogin = &HB3
        PwdLogout = &HB4
        SpeedBench = &HC0
        Loopback = &HC1
        Reboot = &HD0
        ''' <summary>
        ''' RadioGetCount, EventsGetOverflow and EventsPoll take the three values just below
        ''' &amp;H4000 (&amp;H3FFD, &amp;H3FFE, &amp;H3FFF), ahead of the &amp;H4000 radio block.
        ''' </summary>
        RadioGetCount = &H3FFD
        RadioGetInfo = &H4000
        RadioSaveConfig = &H4010
        RadioLoadConfig = &H4011
        RadioRestoreFactoryConfig = &H4012
        IOGetInfo = &H4020
        IOGetStatus = &H4021
        IOGetDigitalInputs = &H4022
        IOGetDigitalOutputs = &H4023
        IOSetDigitalOutputs = &H4024
        IOGetDigitalOutputsOverload = &H4025
        ChannelGetInfo = &H4030
        ChannelGetStatus = &H4031
        RFGetConfig = &H4032
        RFSetConfig = &H4032
        RFOn = &H4033
        RFOff = &H4034
        RFIsOn = &H4035
        ''' <summary>
        ''' The multiplexer ids are declared out of order: MuxClearPatterns &amp;H4040,
        ''' MuxAddPattern &amp;H4041, MuxGetPattern &amp;H4042, MuxGetNbPatterns &amp;H4043.
        ''' </summary>
        MuxClearPatterns = &H4040
        MuxGetNbPatterns = &H4043
        MuxGetPattern = &H4042
        MuxAddPattern = &H4041
        TagGetParam = &H4050
        TagSetParam = &H4050
        EventGetSupportedMask = &H4060
        EventGetMask = &H4061
        EventSetMask = &H4061
        EventGetParam = &H4062
        EventSetParam = &H4062
        EventsPoll = &H3FFF
        EventsGetOverflow = &H3FFE
        ReadGetSupportedModeMask = &H4103
        ReadGetModeMask = &H4104
        ReadSetModeMask = &H4104
        ReadGetModeParam = &H4105
        ReadSetModeParam = &H4105
        ReadStart = &H4100
        ReadStop = &H4101
        ReadIsReading = &H4102
        ''' <summary>
        ''' From here the high byte names the tag family (&amp;H50 ICode, &amp;H51 Epc, &amp;H52
        ''' UID, &amp;H53 ISO15693, &amp;H54 SLI) and the low byte numbers the command within it,
        ''' e.g. ISO15693Select is &amp;H5306.
        ''' </summary>
        ICodeAnticollSelect = &H5000
        ICodeSelectedRead = &H5001
        ICodeSelectedWrite = &H5002
        ICodeHalt = &H5003
        ICodeResetQuietBit = &H5004
        EpcWriteAll = &H5100
        EpcWriteDestroyCode = &H5101
        EpcDestroy = &H5102
        UIDWriteAll = &H5200
        UIDWriteDestroyCode = &H5201
        UIDDestroy = &H5202
        ISO15693StayQuiet = &H5300
        ISO15693ReadSingleBlock = &H5301
        ISO15693WriteSingleBlock = &H5302
        ISO15693LockBlock = &H5303
        ISO15693ReadMultipleBlocks = &H5304
        ISO15693WriteMultipleBlocks = &H5305
        ISO15693Select = &H5306
        ISO15693ResetToReady = &H5307
        ISO15693WriteAFI = &H5308
        ISO15693LockAFI = &H5309
        ISO15693WriteDSFID = &H530A
        ISO15693LockDSFID = &H530B
        ISO15693GetSystemInfo = &H530C
        ISO15693GetMultipleBlockStatus = &H530D
        ISO15693CmdExec = &H530E
        SLIWriteEAS = &H5400
        SLILockEAS = &H5401
        SLICheckEAS = &H5402
        SModeGetState = &H100
        SModeSetState = &H100
        SModeGetFrameFormat = &H101
        SModeSetFrameFormat = &H101
        SModeGetHeader = &H102
        SModeSetHeader = &H102
        SModeGetTimestampSuffix = &H103
        SModeSetTimestampSuffix = &H103
        SModeGetRadioSuffix = &H104
        SModeSetRadioSuffix = &H104
        SModeGetEventDescription = &H105
        SModeSetEventDescription = &H105
        SModeGetChannelSuffix = &H106
        SModeSetChannelSuffix = &H106
        SModeGetTagDescription = &H107
        SModeSetTagDescription = &H107
        ''' <summary>
        ''' NoReadDescription (&amp;H109) is declared before NbDataDigits (&amp;H108); the SMode
        ''' values still cover &amp;H100 to &amp;H10C without gaps.
        ''' </summary>
        SModeGetNoReadDescription = &H109
        SModeSetNoReadDescription = &H109
        SModeGetNbDataDigits = &H108
        SModeSetNbDataDigits = &H108
        SModeGetFooter = &H10A
        SModeSetFooter = &H10A
        SModeGetWatchdogFrame = &H10B
        SModeSetWatchdogFrame = &H10B
        SModeGetWatchdogPeriod = &H10C
        SModeSetWatchdogPeriod = &H10C
    End Enum

    ''' <summary>
    ''' Every error id has bit &amp;H8000 set. The top nibble groups them: &amp;H8 for command and
    ''' access errors, &amp;HA for the radio subsystem, &amp;HC for hardware and feature errors;
    ''' within &amp;HC the high byte picks the area: &amp;HC0 NVRAM, &amp;HC1 front end, &amp;HC2
    ''' events and tag sorting, &amp;HC3 RF, &amp;HC4 multiplexer, &amp;HC5 firmware upgrade.
    ''' </summary>
    Public Enum ErrorId As UInt16
        UnknownCommand = &H8000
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

    ''' <summary>
    ''' Each tag type numbers its own parameters, so one index means different things: 0 is
    ''' BitCoding here, FirstBlock in ICodeSLI_TagParams and NumberOfSlots in ICode_UID_TagParams,
    ''' and SignalLevelThreshold is 7, 4 and 9 in turn.
    ''' </summary>
    Public Enum ICode1_TagParams As Byte
        BitCoding = &H0
        NumberOfTimeslots = &H1
        FamilyCode = &H2
        ApplicationID = &H3
        FirstBlock = &H4
        NumberOfBlocks = &H5
        FieldsMask = &H6
        SignalLevelThreshold = &H7
    End Enum

    Public Enum ICodeSLI_TagParams As Byte
        FirstBlock = &H0
        NumberOfBlocks = &H1
        UIDReading = &H2
        FastMode = &H3
        SignalLevelThreshold = &H4
    End Enum

    Public Enum ICode_UID_TagParams As Byte
        NumberOfSlots = &H0
        MaskLength = &H1
        ''' <summary>
        ''' Six 16-bit words make up a 96-bit mask, most significant first: index 2 holds b95 to b80
        ''' and index 7 holds b15 to b0.
        ''' </summary>
        Mask_b95_to_b80 = &H2
        Mask_b79_to_b64 = &H3
        Mask_b63_to_b48 = &H4
        Mask_b47_to_b32 = &H5
        Mask_b31_to_b16 = &H6
        Mask_b15_to_b0 = &H7
        QuietOnceRead = &H8
        SignalLevelThreshold = &H9
    End Enum

#End Region

End Namespace
