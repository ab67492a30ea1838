' Names the byte and 16-bit codes exchanged with an Impinj reader modem: command-set categories,
' the command and notification codes within each set, modem states, regulatory regions and radio
' link parameters. Command codes and notification codes are separate numbering spaces, so the
' value of an operation's command says nothing about the value of its notification.
Namespace RFID.Impinj

#Region " Impinj Enumerations"

    Public Enum AccumulationStatus As Byte

        BufferHasJustEmptied = &H0

        BufferHasJustFilled = &H1

    End Enum

    ''' <summary>
    ''' Each antenna port has its own bit, so a set of ports is their Or: Antenna1 Or Antenna3 gives
    ''' &amp;H5, and None (&amp;H0) means no port.
    ''' </summary>
    <Flags()> _
    Public Enum Antenna As Byte

        None = &H0

        Antenna1 = &H1

        Antenna2 = &H2

        Antenna3 = &H4

        Antenna4 = &H8

    End Enum

    ''' <summary>
    ''' Only &amp;H1 and &amp;H3 are named; &amp;H2 and every other byte have no member.
    ''' </summary>
    Public Enum AntennaStatus As Byte

        Ready = &H1

        Disconnected = &H3

    End Enum

    Public Enum AutoSetCode As Byte

        SentByApplication = &H0

        SelfConfiguredByModem = &H1

        UseModeIdFromApplication = &H2

        SelfConfigureWithSingleInterrogatorFW = &H3

    End Enum

    ''' <summary>
    ''' Each category has its own code enumeration, so the same byte means different commands in
    ''' different sets: &amp;H1 is LoadFromProfile in OperatingCmdCodes but GetReaderInfo in
    ''' ManagementCmdCodes.
    ''' </summary>
    Public Enum CommandSetCodes As Byte

        Mach1ProtocolError = &H0
        OperatingCmdSet = &H1
        ManagementCmdSet = &H2
        HardwareCmdSet = &H3
        ProductionCmdSet = &H4
        LoggingCmdSet = &H5
        TestCmdSet = &H6
        EvaluationCmdSet = &H7

    End Enum

    ''' <summary>
    ''' Declared as Integer rather than Byte like its neighbours; Success is 0 and each failure code
    ''' is non-zero.
    ''' </summary>
    Public Enum CommandStatusCodes As Integer

        Success = 0
        CommandFailed = 1
        InvalidCommand = 2
        ResponseTimeout = 3
        InvalidResponse = 4
        CommandNtfNotReceived = 5

    End Enum

    Public Enum DivideRatioCode As Byte

        R_64_3 = &H0

        R_8 = &H1

    End Enum

    Public Enum HandleReportingCode As Byte

        DontReportTagHandle = &H0

        ReportTagHandle = &H1

    End Enum

    Public Enum InventorySearchModeCode As Byte

        DualTargetInventory = &H0

        SingleTargetInventory = &H1

        SingleTargetInventory2 = &H2

    End Enum

    Public Enum Mach1ProtocolErrorNtfCodes As Byte

        InvalidCommand = &H0

    End Enum

    Public Enum ManagementCmdCodes As Byte

        GetMCSVersion = &H0

        GetReaderInfo = &H1

        GetState = &H2

        BootModem = &H4

        ShutdownModem = &H5

        SetTemperatureAlert = &H7

        GetTemperatureAlert = &H8

        SetGPO = &H9

        SetGPI = &HA

        GetGPI = &HB

        SetStatusReport = &HC

        SetTCPConnectionOptionsCmd = &HD

        GetTCPConnectionOptionsCmd = &HE

    End Enum

    Public Enum ManagementNtfCodes As Byte

        SocketConnectionStatus = &H0

        SystemError = &H1

        ''' <summary>
        ''' BootModem is &amp;H2 here but &amp;H4 in ManagementCmdCodes, so the two must not be cast
        ''' into each other.
        ''' </summary>
        BootModem = &H2

        TemperatureAlert = &H4

        GPIAlert = &H5

        StatusReport = &H6

    End Enum

    ''' <summary>
    ''' UInt16 is not a CLS type, which is why this enumeration and RegulatoryRegion are marked
    ''' CLSCompliant(False).
    ''' </summary>
    <CLSCompliant(False)> _
    Public Enum ModeIdCode As UInt16

        MaxThroughput = &H0
        HybridMode = &H1
        DenseReader_M4 = &H2
        DenseReader_M8 = &H3
        MaxMiller = &H4

    End Enum

    Public Enum ModemModulationCode As Byte

        PR_ASK = &H0

        DSB_ASK = &H1

    End Enum

    Public Enum ModemStates As Byte

        Off = &H0

        Upgrade = &H1

        Init = &H2

        Idle = &H3

        Active = &H4

        Halt = &H5

        Test = &H6

        Access = &H7

    End Enum

    ''' <summary>
    ''' Values are not in declaration order and skip &amp;H3, &amp;H4 and &amp;HF to &amp;H12;
    ''' Inventory is &amp;H13 although it is declared after GetLBTParams (&amp;H20).
    ''' </summary>
    Public Enum OperatingCmdCodes As Byte

        GetOCSVersion = &H0

        LoadFromProfile = &H1

        StoreToProfile = &H2

        SetTxower = &H5

        GetTxPower = &H6

        SetAntenna = &H7

        GetAntenna = &H8

        SetRegulatoryRegion = &H9

        GetCapability = &HA

        SetTxFrequency = &HB

        GetTxFrequency = &HC

        SetGen2Params = &HD

        GetGen2Params = &HE

        GetSupportedGen2Params = &H1C

        CheckAntenna = &H1D

        SetInventoryReport = &H1E

        SetLBTParams = &H1F

        GetLBTParams = &H20

        Inventory = &H13

        InventoryContinue = &H15

        ModemStop = &H16

        RFSurvey = &H14

        TagRead = &H17

        TagWrite = &H18

        TagLock = &H19

        TagKill = &H1A

        TagCustom = &H1B

        SetRxConfig = &H22

        GetRxConfig = &H23

        ReportInventory = &H21

    End Enum

    ''' <summary>
    ''' Notification numbers differ from the command numbers of the same operation: TagRead is
    ''' &amp;H5 here but &amp;H17 in OperatingCmdCodes, so never convert one to the other by value.
    ''' </summary>
    Public Enum OperationNtfCodes As Byte

        AntennaAlert = &H0
        SetRegulatoryRegion = &HA
        Inventory = &H1
        TagCustom = &H9
        TagKill = &H8
        TagLock = &H7
        TagWrite = &H6
        TagRead = &H5
        RFSurvey = &H3
        ModemStopped = &H4
        InventoryStatus = &H2
        CheckAntenna = &HB
        AccumulationStatus = &HC

    End Enum

    Public Enum PIECode As Byte

        P_1_5_vs_1 = &H0

        P_1_67_vs_1 = &H1

        P_2_0_vs_1 = &H2

    End Enum

    Public Enum PWCode As Byte

        [Short] = &H0

        [Long] = &H1

    End Enum

    <CLSCompliant(False)> _
    Public Enum RegulatoryRegion As UInt16

        FCCPart_15_247 = &H0

        ETSI_EN_300_220 = &H1

        ETSI_EN_302_208_LBT = &H2

        HongKong_920_925 = &H3

        Taiwan_922_928 = &H4

        Japan_952_954 = &H5

        Japan_952_955 = &H6

        ETSI_EN_302_208 = &H7

        Korea_910_914 = &H8

        Malaysia_919_923 = &H9

        China_920_925 = &HA

    End Enum

    Public Enum ReportInventoryResult As Byte

        SuccessBufferFlush = &H0

        SuccessFlushInProgress = &H1

        SuccessBufferEmpty = &H2

        ErrorAccumulationDisabled = &H3

    End Enum

    Public Enum SessionCode As Byte

        Session0 = &H0

        Session1 = &H1

        Session2 = &H2

        Session3 = &H3

    End Enum

    Public Enum TariCode As Byte

        US_6_25 = &H0

        US_7_14 = &H1

        US_8_33 = &H2

        US_10_0 = &H3

        US_12_5 = &H4

        US_16_67 = &H5

        US_20_0 = &H6

        US_25_0 = &H7

    End Enum

    ''' <summary>
    ''' Code order does not follow frequency order: HZ_640K is &amp;H8, HZ_480K is &amp;H9 and
    ''' HZ_72K is &amp;HA, so comparing two codes does not rank their frequencies.
    ''' </summary>
    Public Enum TtoRLinkFreqCode As Byte

        HZ_40K = &H0

        HZ_64K = &H1

        HZ_80K = &H2

        HZ_128K = &H3

        HZ_160K = &H4

        HZ_213_3K = &H5

        HZ_256K = &H6

        HZ_320K = &H7

        HZ_640K = &H8

        HZ_480K = &H9

        HZ_72K = &HA

        HZ_436K = &HB

    End Enum

    Public Enum TtoRLinkModCode As Byte

        FM0 = &H0

        Miller_M2 = &H1

        Miller_M4 = &H2

        Miller_M8 = &H3

    End Enum

#End Region

End Namespace
