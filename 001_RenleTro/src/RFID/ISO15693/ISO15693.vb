' Names the byte values used in ISO 15693 frames: command codes with their reserved, custom and
' proprietary ranges, response error codes, and the flag bits of requests, responses and
' system-information replies. Each range is named only by its first and last members, so a byte is
' placed in a range by comparing it with both ends inclusively.
Namespace RFID.ISO15693

#Region " ISO15693 Enumerations"


    Public Enum CommandId As Byte

        Inventory = &H1

        StayQuiet = &H2

        ''' <summary>
        ''' Bytes &amp;H3 through &amp;H1F form one reserved range, and only its two ends have
        ''' members, so &amp;H10 is a valid byte with no name here.
        ''' </summary>
        FirstMandatoryRFUCommandId = &H3

        LastMandatoryRFUCommandId = &H1F

        ReadSingleBlock = &H20

        WriteSingleBlock = &H21

        LockBlock = &H22

        ReadMultipleBlocks = &H23

        WriteMultipleBlocks = &H24

        [Select] = &H25

        ResetToReadey = &H26

        WriteAFI = &H27

        LockAFI = &H28

        WriteDSFID = &H29

        LockDSFID = &H2A

        GetSystemInformation = &H2B

        GetMultipleBlockSecurityStatus = &H2C

        FirstOptionalRFUCommandId = &H2D

        LastOptionalRFUCommandId = &H9F

        FirstCustomCommandId = &HA0

        LastCustomCommandId = &HDF

        FirstProprietaryCommandId = &HE0

        LastProprietaryCommandId = &HE0

    End Enum

    Public Enum ErrorId As Byte

        NoError = &H0

        CommandNotSupported = &H1

        CommandNotRecognized = &H2

        OptionNotSupported = &H3

        UnknownError = &HF

        BlockNotAvailable = &H10

        BlockAlreadyLocked = &H11

        BlockIsLocked = &H12

        BlockProgFailed = &H13

        BlockLockFailed = &H14

        FirstCustomErrorCode = &HA0

        LastCustomErrorCode = &HDF

    End Enum

    <Flags()> _
    Public Enum InfoFlag As Byte
        DSFIDPresent = &H1
        AFIPresent = &H2
        VICCMemorySizePresent = &H4
        ICReferencePresent = &H8
    End Enum

    ''' <summary>
    ''' Two bits carry two names each: &amp;H10 is Select or AFIFieldPresent, and &amp;H20 is
    ''' Addressed or OneSlot. As ISO 15693 defines, the first name applies when Inventory (&amp;H4)
    ''' is clear and the second when it is set, so Inventory Or AFIFieldPresent Or OneSlot gives
    ''' &amp;H34.
    ''' </summary>
    <Flags()> _
    Public Enum RequestFlags As Byte
        ''' <summary>
        ''' The zero-valued members only name a cleared bit, so Or-ing them adds nothing and HasFlag
        ''' with any of them returns True.
        ''' </summary>
        OneSubCarrier = &H0
        TwoSubCarriers = &H1
        LowDataRate = &H0
        HighDataRate = &H2
        NonInventory = &H0
        Inventory = &H4
        NoProtocolFormatExtension = &H0
        ProtocolFormatExtended = &H8
        NoSelect = &H0
        [Select] = &H10
        AFIFieldNotPresent = &H0
        AFIFieldPresent = &H10
        NotAddressed = &H0
        Addressed = &H20
        SixteenSlots = &H0
        OneSlot = &H20
        OptionFlagNotSet = &H0
        OptionFlagSet = &H40
        FlagDefault = &H0
    End Enum

    <Flags()> _
    Public Enum ResponseFlags As Byte
        [Error] = &H1
        Extension = &H8
    End Enum

#End Region

End Namespace
