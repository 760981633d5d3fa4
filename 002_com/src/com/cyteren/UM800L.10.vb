Imports System.ComponentModel
Imports System.Threading

Namespace com.cyteren
Partial Friend Class UM800L
    Inherits Component

    Partial Friend Class BlockWriteBufferData
        Inherits Gen2.MemBankData

        ''' <summary>
        ''' Describes a block by location and length only, with no data bytes of its own; the data
        ''' is taken from the buffer starting at iBufferWordOffset words.
        ''' </summary>
        Public Sub New(bMemBank As Gen2.MemBank, iStartWordAddress As Integer, iWordLength As Integer, iBufferWordOffset As Integer)
            MyBase.New(bMemBank, iStartWordAddress, iWordLength)
            BufferWordOffset = iBufferWordOffset
        End Sub

        ''' <summary>
        ''' Carries its own bytes, so BufferWordOffset is fixed at -1, and IsUseBlockBuffer is
        ''' always False for blocks built this way.
        ''' </summary>
        Public Sub New(bMemBank As Gen2.MemBank, iStartWordAddress As Integer, bBankDatas As Byte())
            MyBase.New(bMemBank, iStartWordAddress, bBankDatas)
            BufferWordOffset = -1
        End Sub

        ''' <summary>
        ''' Converts the word offset to bytes by shifting left one bit, because each word is two
        ''' bytes: an offset of 5 words gives 10 bytes, and the -1 marker gives -2.
        ''' </summary>
        Public ReadOnly Property BufferByteOffset As Integer
            Get
                Return BufferWordOffset << 1
            End Get
        End Property

        ''' <summary>
        ''' True only when the block has no data bytes of its own and has a real buffer offset; both
        ''' conditions must hold.
        ''' </summary>
        Public ReadOnly Property IsUseBlockBuffer As Boolean
            Get
                Return BankDatas Is Nothing AndAlso Not (-1 = BufferWordOffset)
            End Get
        End Property
    End Class

    <DebuggerNonUserCode>
    <DebuggerDisplay("Error: {ErrorCode}, Index: {WriteDataIndex}, MemBank: {MemBank}, Start: {StartWordAddress}, Words: {WordLength}")>
    Friend Class BlockWriteResult
        ''' <summary>
        ''' Index of the write data this result belongs to; -1 when the result carries only an error
        ''' code.
        ''' </summary>
        Public ReadOnly WriteDataIndex As Integer
        Public ReadOnly MemBank As Gen2.MemBank
        Public ReadOnly StartWordAddress As Integer
        Public ReadOnly WordLength As Integer
        Public ReadOnly ErrorCode As UM800LErrorCode

        Public Sub New(iErrorCode As UM800LErrorCode, iWriteDataIndex As Integer, bMemBank As Gen2.MemBank, iStartWordAddress As Integer, iWordLength As Integer)
            ErrorCode = iErrorCode
            MemBank = bMemBank
            WriteDataIndex = iWriteDataIndex
            StartWordAddress = iStartWordAddress
            WordLength = iWordLength
        End Sub

        Public Sub New(iWriteDataIndex As Integer, bMemBank As Gen2.MemBank, iStartWordAddress As Integer, iWordLength As Integer)
            ' Shortcut for a successful write, passing UM800LErrorCode.SUCCESS to the full
            ' constructor.
            Me.New(UM800LErrorCode.SUCCESS, iWriteDataIndex, bMemBank, iStartWordAddress, iWordLength)
        End Sub

        ''' <summary>
        ''' Used when a failure is not tied to one block: the index and addresses are set to -1 and
        ''' the bank to Reserved, so these fields hold no location.
        ''' </summary>
        Public Sub New(iErrorCode As UM800LErrorCode)
            Me.New(iErrorCode, -1, Gen2.MemBank.Reserved, -1, -1)
        End Sub

        Public ReadOnly Property IsSuccess As Boolean
            Get
                ' Only SUCCESS (0) counts as success; every other code, positive or negative, is a
                ' failure.
                Return ErrorCode = UM800LErrorCode.SUCCESS
            End Get
        End Property
    End Class

    <DebuggerNonUserCode>
    <DebuggerDisplay("MemBank: {MemBank}, Start: {StartWordAddress}, Words: {WordLength}")>
    Friend MustInherit Class CustomizedBlockWriteData
        Inherits Gen2.MemBankData

        ''' <summary>
        ''' Each subclass builds its own payload here; the memory bank location passed to the base
        ''' is fixed.
        ''' </summary>
        Public MustOverride Function ToArray() As Byte()

        Public Sub New()
            ' Always targets the User bank at word 0 with zero length; the actual bytes come from
            ' ToArray.
            MyBase.New(Gen2.MemBank.User, 0, 0)
        End Sub
    End Class

    ''' <summary>
    ''' Numbered implicitly, so Firmware is 0 and Hardware is 1.
    ''' </summary>
    Private Enum DeviceVersionIndexConstants As Byte
        Firmware
        Hardware
    End Enum

    ''' <summary>
    ''' This enumeration defines the options for reviewing or changing the minimal time that we must wait before sending next write data block to the tag. 
    ''' </summary>
    Public Enum BlockWriteSpacingTimeConstants As Byte
        ''' <summary>
        ''' Send the next write block to tag without waiting.
        ''' </summary>
        Immediately
        ''' <summary>
        ''' We must wait at least 10ms before sending next write block.
        ''' </summary>
        Spacing_10_ms
        ''' <summary>
        ''' We must wait at least 20ms before sending next write block.
        ''' </summary>
        Spacing_20_ms
        ''' <summary>
        ''' We must wait at least 30ms before sending next write block.
        ''' </summary>
        Spacing_30_ms
        ''' <summary>
        ''' We must wait at least 40ms before sending next write block.
        ''' </summary>
        Spacing_40_ms
        ''' <summary>
        ''' We must wait at least 50ms before sending next write block.
        ''' </summary>
        Spacing_50_ms
        ''' <summary>
        ''' We must wait at least 60ms before sending next write block.
        ''' </summary>
        Spacing_60_ms
        ''' <summary>
        ''' We must wait at least 70ms before sending next write block.
        ''' </summary>
        Spacing_70_ms
        ''' <summary>
        ''' We must wait at least 80ms before sending next write block.
        ''' </summary>
        Spacing_80_ms
        ''' <summary>
        ''' We must wait at least 90ms before sending next write block.
        ''' </summary>
        Spacing_90_ms
        ''' <summary>
        ''' We must wait at least 100ms before sending next write block.
        ''' </summary>
        Spacing_100_ms
        ''' <summary>
        ''' We must wait at least 110ms before sending next write block.
        ''' </summary>
        Spacing_110_ms
        ''' <summary>
        ''' We must wait at least 120ms before sending next write block.
        ''' </summary>
        Spacing_120_ms
        ''' <summary>
        ''' We must wait at least 130ms before sending next write block.
        ''' </summary>
        Spacing_130_ms
        ''' <summary>
        ''' We must wait at least 140ms before sending next write block.
        ''' </summary>
        Spacing_140_ms
        ''' <summary>
        ''' We must wait at least 150ms before sending next write block.
        ''' </summary>
        Spacing_150_ms
    End Enum

    ''' <summary>
    ''' AES is the only member, with the implicit value 0.
    ''' </summary>
    Public Enum EncryptTypeConstants As Byte
        AES
    End Enum

#Region "For Device Data Interface"

    ''' <summary>
    ''' Numbered implicitly from 0: GetData 0, SetData 1, Unlock 2.
    ''' </summary>
    Private Enum DeviceDataCmdSubCmdConstants As Byte
        GetData
        SetData
        Unlock
    End Enum

    Public Enum DeviceDataEncryptionTypeConstants As Byte
        Unencrypted
        ''' <summary>
        ''' 255 is set explicitly, leaving a gap after Unencrypted (0).
        ''' </summary>
        DefaultEncryption = 255
    End Enum

    ''' <summary>
    ''' Numbered implicitly from 0 to 3, ending with Key.
    ''' </summary>
    Private Enum DeviceDataIndexConstants As Byte
        ManufacturerName
        ProductName
        ProductSerialNumber
        Key
    End Enum

#End Region

#Region "For Customized layback testing"
    ''' <summary>
    ''' Numbered implicitly: WiFi 0, BLE 1.
    ''' </summary>
    Public Enum ExtraIdConstants As Byte
        WiFi
        BLE
    End Enum
    Public Enum ExtraCommandType As Byte
        DirectCommand

    End Enum

#End Region

    Public Enum ActiveMode As Integer
        Auto = 0
        Command = 1
    End Enum

    Public Enum BuzzerControlTypeConstants As Integer
        DefaultBeeps = 0
    End Enum

    ''' <summary>
    ''' Success and Failure use 0 and 1, while Disable and Auto use the top byte values 254 and 255.
    ''' </summary>
    Public Enum DefaultBeepActionConstants As Byte
        Success = 0
        Failure = 1
        Disable = 254
        Auto = 255
    End Enum

    Public Enum DirectGen2CommandCode As Byte
        CommandWithCRC = 144
        CommandWithCRCExpectingHeaderBit = 145
        CommandWithoutCRC = 146
    End Enum

    ''' <summary>
    ''' The values are not contiguous; GetFrequencyHoppingParameters (17) is one more than
    ''' SetFrequencyHoppingParameters (16).
    ''' </summary>
    Private Enum FrequencyOperationContstants As Byte
        RSSIScan = 1
        ReflectedPowerScan = 2
        AddToFrequencyList = 4
        CreateFrequencyList = 8
        SetFrequencyHoppingParameters = 16
        GetFrequencyHoppingParameters = 17
    End Enum

    Public Enum GPIOActionConstants As Byte
        Low = 0
        High = 1
        ''' <summary>
        ''' Toggle uses 33 rather than 2, leaving a gap after the two level values.
        ''' </summary>
        Toggle = 33
    End Enum

    ''' <summary>
    ''' The names share values in pairs: InputFloating and OutputPushPull are both 0, and
    ''' InputPullUp and OutputOpenDrain are both 1. A stored number can only be read correctly once
    ''' the pin direction is known, and converting the number back to a name cannot tell the pair
    ''' apart.
    ''' </summary>
    Public Enum GPIOCircuitOptionConstants As Byte
        InputFloating = 0
        InputPullUp = 1
        OutputPushPull = 0
        OutputOpenDrain = 1
    End Enum

    ''' <summary>
    ''' Uses the same numbering as TriggerConfigModeConstants: 0 and 1 set values, 2 and 3 read them
    ''' back.
    ''' </summary>
    Public Enum GPIOConfigModeConstants As Byte
        SetToRegister = 0
        SetToRegisterAndEEPROM = 1
        GetFromRegister = 2
        GetFromEEPROM = 3
    End Enum

    Public Enum GPIODirectionConstants As Byte
        Output = 0
        Input = 1
    End Enum

    Public Enum GPIOFeatureConstants As Byte
        PowerLED = 0
        AutoModeLED = 1
        Buzzer = 2
        PWMBuzzer = 3
        RXLED = 4
        TXLED = 5
        ReadLED = 6
        WriteLED = 7
        ''' <summary>
        ''' The antenna select lines come in two groups of four bits: values 8 to 11 for L0 and 12
        ''' to 15 for L1.
        ''' </summary>
        AntennaL0SelBit0 = 8
        AntennaL0SelBit1 = 9
        AntennaL0SelBit2 = 10
        AntennaL0SelBit3 = 11
        AntennaL1SelBit0 = 12
        AntennaL1SelBit1 = 13
        AntennaL1SelBit2 = 14
        AntennaL1SelBit3 = 15
        RS485TxEn = 16
        IRLED = 17
        IRSensor = 18
        TriggerA = 19
        TriggerB = 20
        TriggerC = 21
        TriggerD = 22
        TriggerE = 23
        ''' <summary>
        ''' The generic modes sit apart from the named features, at 61 to 63.
        ''' </summary>
        GPIOOutput = 61
        GPIOInput = 62
        Disable = 63
    End Enum

    ''' <summary>
    ''' Gives the input-side meanings of GPIOCircuitOptionConstants separately, with the same
    ''' numbers 0 and 1.
    ''' </summary>
    Public Enum GPIOInputCircuitOptionConstants As Byte
        Floating = 0
        PullUp = 1
    End Enum

    ''' <summary>
    ''' Gives the output-side meanings of GPIOCircuitOptionConstants separately, with the same
    ''' numbers 0 and 1.
    ''' </summary>
    Public Enum GPIOOutputCircuitOptionConstants As Byte
        PushPull = 0
        OpenDrain = 1
    End Enum

    Public Enum GPIOPinNoConstants As Byte
        GPIO0 = 0
        GPIO1 = 1
        GPIO2 = 2
        GPIO3 = 3
        GPIO4 = 4
        GPIO5 = 5
        GPIO6 = 6
        GPIO7 = 7
        GPIO8 = 8
        GPIO9 = 9
        GPIO10 = 10
        GPIO11 = 11
        GPIO12 = 12
        GPIO13 = 13
        GPIO14 = 14
        GPIO15 = 15
    End Enum

    Public Enum GPIOStatusConstants As Byte
        Low = 0
        High = 1
    End Enum

    Public Enum HoppingModeConstaints As Integer
        Normal = 0
        FixedFrequency = 1
        FixedFoundTagFrequency = 2
    End Enum

    Public Enum InventoryInfoTypeConstants As Byte
        TagCount = 0
    End Enum

    ''' <summary>
    ''' The values combine as bit flags: XEPC is 3 (EPC 1 Or TID 2), EPC_DATA is 5 (1 Or 4),
    ''' TID_DATA is 6 (2 Or 4), and XEPC_DATA is 7 (all three bits).
    ''' </summary>
    Public Enum InvetoryTagModeConstants As Byte
        EPC = 1
        TID = 2
        DATA = 4
        XEPC = 3
        EPC_DATA = 5
        TID_DATA = 6
        XEPC_DATA = 7
    End Enum

    ''' <summary>
    ''' All five notification delegates follow the sender-plus-argument pattern used by .NET events,
    ''' with the specific data in the second parameter.
    ''' </summary>
    Public Delegate Sub OnDeviceEventHandler(sender As Object, oDeviceEvent As DeviceEventArgsBase)
    Public Delegate Sub OnInventoryInfoHandler(sender As Object, oInfo As InventoryInfoBase)
    Public Delegate Sub OnNewTagHandler(sender As Object, oTagInfo As TagInfo)
    Public Delegate Sub OnRemoveTagHandler(sender As Object, oTagInfo As TagInfo)
    Public Delegate Sub OnSensorEventHandler(sender As Object, oSersorEvent As SersorEventArgsBase)

    ''' <summary>
    ''' Numbered implicitly as 0 and 1: BitLength and ByteLength.
    ''' </summary>
    Private Enum ReplyLengthTypeConstants As Integer
        BitLength = 0
        ByteLength = 1
    End Enum

    Public Enum ResultMemBank As Byte
        ''' <summary>
        ''' Invalid is 255, outside the 0 to 5 range used by the real banks.
        ''' </summary>
        Invalid = 255
        Reserved = 0
        EPC = 1
        TID = 2
        User = 3
        KillPassword = 4
        AccessPassword = 5
    End Enum

    ''' <summary>
    ''' Each member carries a DescriptionAttribute, so the readable text can be read through
    ''' System.ComponentModel. SearchStatus uses 255, apart from the 0 to 3 commands.
    ''' </summary>
    Public Enum SearchTagCommand As Byte
        <Description("Stop Search")>
        StopSearch = 0
        <Description("Start Search")>
        StartSearch = 1
        <Description("New Search")>
        NewSearch = 2
        <Description("Add Search")>
        AddSearch = 3
        <Description("Search Status")>
        SearchStatus = 255
    End Enum

    ''' <summary>
    ''' Shares the values 0 and 1 and the descriptions with the first two SearchTagCommand members.
    ''' </summary>
    Public Enum SearchTagMode As Byte
        <Description("Stop Search")>
        StopSearch = 0
        <Description("Start Search")>
        StartSearch = 1
    End Enum

    ''' <summary>
    ''' The public values 0 to 2 match the first three members of the private SelectAntennaModes, so
    ''' they convert directly.
    ''' </summary>
    Public Enum SelectAntennaModeConstants As Integer
        Auto = 0
        FirstAntenna = 1
        NextAntenna = 2
    End Enum

    Private Enum SelectAntennaModes As Byte
        Auto = 0
        FirstAntenna = 1
        NextAntenna = 2
        ''' <summary>
        ''' SetAntenna (3) and SetAntennaWithAuto (4) exist only in this private enum and are not
        ''' offered through SelectAntennaModeConstants.
        ''' </summary>
        SetAntenna = 3
        SetAntennaWithAuto = 4
    End Enum

    Public Enum StoreInMemoryConstants As Integer
        InRegister = 0
        InEEPROM = 1
        InEEPROMAndRegister = 2
    End Enum

    Public Enum TagDataTypeConstants As Byte
        Barcode = 0
        DataWithHeader = 1
    End Enum

    Public Enum TagEventTypeConstants As Integer
        ''' <summary>
        ''' -1 lies outside the event values, which count down from 255 to 252.
        ''' </summary>
        Unsupported = -1
        GNetPlus = 255
        GNetPlusWithTID = 254
        GNetPlusWithTagData = 253
        GNetPlusWithTIDAndData = 252
    End Enum

    Private Enum TestCommandConstants As Byte
        SupportDevice = 0
        RadioReguation = 1
    End Enum

    Public Enum TriggerActionConstants As Byte
        Clear = 0
        [Set] = 1
    End Enum

    Public Enum TriggerConfigModeConstants As Byte
        SetToRegister = 0
        SetToRegisterAndEEPROM = 1
        GetFromRegister = 2
        GetFromEEPROM = 3
    End Enum

    Public Enum TriggerIDConstants As Byte
        TriggerA = 0
        TriggerB = 1
    End Enum

    Public Enum TriggerSourceIDConstants As Byte
        Command = 0
        TriggerPin = 1
        CoverSensor = 2
    End Enum

    Public Enum UM800LErrorCode As Integer
        ''' <summary>
        ''' Zero is the only success value. The chip, Gen2 and SLR900 errors are negative, while the
        ''' GNETPLUS errors are positive, from 512 upward.
        ''' </summary>
        SUCCESS = 0
        UNKNOWN = -1
        NO_MEMORY = -2
        BUSY = -3
        IO_ERROR = -4
        TIMEOUT = -5
        REQUEST = -6
        NO_MESSAGE = -7
        PARAMETER = -8
        PROTOCOL = -9
        PROTOCOL_CRC = -10
        CHIP_NO_RESPONSE = -16
        CHIP_HEADER = -17
        CHIP_PREAMBLE = -18
        CHIP_RX_COUNT = -19
        CHIP_CRC = -20
        CHIP_FIFO = -21
        CHIP_REFLECTED_POWER = -22
        CHIP_BUS_PINS = -23
        CHIP_ENABLE_PIN = -24
        CHIP_CRYSTAL = -25
        CHIP_LOCK_PLL = -26
        CHIP_RF_POWER_OFF = -27
        ''' <summary>
        ''' GEN2_REQUEST shares the value -6 with REQUEST, and GEN2_PARAM shares -8 with PARAMETER.
        ''' Each pair compares equal, so a numeric code cannot tell the two names apart.
        ''' </summary>
        GEN2_REQUEST = -6
        GEN2_PARAM = -8
        GEN2_SELECT = -33
        GEN2_ACCESS = -34
        GEN2_REQRN = -35
        GEN2_CHANNEL_TIMEOUT = -36
        GEN2_PC_LENGTH_ERROR = -37
        GEN2_WRITE_CHECK_ERROR = -38
        GEN2_HANDLE_ERROR = -39
        GEN2_ACK_NO_EPC = -40
        GEN2_CANNOT_ACCESS_TAG = -41
        GEN2_NOT_COVERED = -128
        GEN2_NO_SUPPORTED = -127
        GEN2_PRIVILEGES = -126
        GEN2_MEMOORY_OVERRUN = -125
        GEN2_MEMORY_LOCK = -124
        GEN2_CRYPTO = -123
        GEN2_NOT_ENCAPSULATED = -122
        GEN2_BUFFER_OVERFLOW = -121
        GEN2_SECUREITY_TIMEOUT = -120
        GEN2_ERROR_NO_POWER = -117
        GEN2_ERROR_UNKNOWN = -113
        SLR900_INVALID_PASSWORD = -112
        SLR900_BATTERY = -110
        SLR900_INVALID_COMMAND = -109
        SLR900_EEPROM_BUSY = -106
        GNETPLUS_UNKNOWN = 512
        GNETPLUS_PORTCLOSE = 513
        GNETPLUS_TIMEOUT = 514
        GNETPLUS_LOSTBYTE = 515
        GNETPLUS_OUTOFSIZE = 516
        GNETPLUS_GNETCHKERR = 517
        GNETPLUS_WAITCMDDONE = 518
        GNETPLUS_USERCANCEL = 519
    End Enum

    ''' <summary>
    ''' All is 0 and ExcludeActiveMode is 1.
    ''' </summary>
    Public Enum UpdateEEPRomOptions As Byte
        All = 0
        ExcludeActiveMode = 1
    End Enum

    ''' <summary>
    ''' None is 0 and ReplyWithTID is 1, so a nonzero value asks for the TID in the reply.
    ''' </summary>
    Private Enum XEPCExternFlagConstants As Byte
        None = 0
        ReplyWithTID = 1
    End Enum

End Class

End Namespace
