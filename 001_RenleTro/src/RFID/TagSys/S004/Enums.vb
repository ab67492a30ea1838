' Names the codes used in this namespace: status results, the byte-sized reader error subset,
' detection and tag-kind values, command bytes, and two ISO flag sets. Unlike the other
' namespaces, StatusCodes is a Byte here, so its communication codes are 1 to 9 instead of
' negative.
Namespace RFID.TagSys.S004
    Public Enum StatusCodes As Byte
        ''' <summary>
        ''' The communication codes 1 to 9 stay below the reader block that starts at &amp;H80, and
        ''' every ErrorId name and number also appears in this enum.
        ''' </summary>
        OKAY = 0
        COMMNOTACTIVE = 1
        COMMBUFFEREMPTY = 2
        COMMFAILEDCRC = 3
        COMMREADERERROR = 4
        COMMPORTERROR = 5
        COMMINVPAR = 6
        ISO15693Error = 7
        UnexpectedReply = 8
        InvalidReplyLength = 9
        UnknownTag = &H80
        ReaderBufferFull = &H81
        InvalidNumberOfPagesBlocks = &H82
        IncorrectChipConfiguration = &H86
        RFIsOff = &H88
        UnstableReceiver = &H89
        UnknownCommand = &HA0
        IncorrectNumberOfData = &HA4
        EEPROMFailure = &HAF
        NoChipFoundInField = &HC4
        CanNotReadTheChip = &HC5
        IncorrectPassword = &HC7
        WriteError = &HC8
        LockedAccessToATag = &HCA
        Collision = &HCC
        ImpossibleReadAfterWrite = &HCD
    End Enum

    Public Enum ErrorId As Byte
        UnknownTag = &H80
        ReaderBufferFull = &H81
        InvalidNumberOfPagesBlocks = &H82
        IncorrectChipConfiguration = &H86
        RFIsOff = &H88
        UnstableReceiver = &H89
        UnknownCommand = &HA0
        IncorrectNumberOfData = &HA4
        EEPROMFailure = &HAF
        NoChipFoundInField = &HC4
        CanNotReadTheChip = &HC5
        IncorrectPassword = &HC7
        WriteError = &HC8
        LockedAccessToATag = &HCA
        Collision = &HCC
        ImpossibleReadAfterWrite = &HCD
    End Enum

    Public Enum DetectionMode As Byte
        DoNotReadID = 0
        ReadID = 1
    End Enum

    Public Enum TagType As Byte
        ''' <summary>
        ''' Values are not contiguous: MFC = &amp;H10 and MFU = &amp;H11 lie between UID = &amp;HF
        ''' and EPC = &amp;H12, and C270 = &amp;HD is the lowest tag value.
        ''' </summary>
        NoTag = 0
        C270 = &HD
        UID = &HF
        EPC = &H12
        ISO15693 = &HE
        MFC = &H10
        MFU = &H11
    End Enum

    Public Enum C270ReadType As Integer
        SelectedRW = 1
        UnselectedRW = 2
    End Enum

    Public Enum CommandId As Byte
        ''' <summary>
        ''' Reset and SetBaudRate share &amp;H6, and the Get/Set pairs for IO, StandAloneMode and
        ''' EEPROM each share one byte, so the byte alone cannot name the command.
        ''' </summary>
        RFOn = &HC
        RFOff = &HD
        IdentifyReader = &H60
        Reset = &H6
        SetBaudRate = &H6
        GetIO = 7
        SetIO = 7
        DetectChipType = &H0
        SetStandAloneMode = &HE
        GetStandAloneMode = &HE
        WriteEEPROM = &H13
        ReadEEPROM = &H13
        C270AntiCollisionSelect = &H30
        C270SelectedRead = &H31
        C270WriteBlock = &H32
        C270Halt = &H33
        C270ResetQuiet = &H34
        C270UnselectedRead = &H35
        ISO15693Inventory = &H20
        ISO15693RawRequest = &H21
        EPCUIDInventory = &H26
        EPCUIDWriteBlocks = &H27
        EPCUIDDestroy = &H28
    End Enum

    <Flags()> _
    Public Enum S004ISOInventoryCommandFlags As Byte
        NONE = &H0
        Request_ASKModulation = &H1
        AnswerDataRate2648Kbps = &H4
        SendAFI = &H10
        C370InventoryRead = &H20
        C370InventoryFastRead = &H40
        ResetRF = &H80
        GetMultipleResponses = &H10
        LimitNumOfResp = &H20
    End Enum

    <Flags()> _
    Public Enum S004ISO15693CommandFlags As Byte
        NONE = &H0
        Request_ASKModulation = &H1
        WaitReply = &H4
        WriteRequest = &H8
        ReplyRate53Kbps = &H40
        ResetRF = &H80
        GetMultipleResponses = &H10
        LimitNumOfResp = &H20
    End Enum
End Namespace
