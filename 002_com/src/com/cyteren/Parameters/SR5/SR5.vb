Namespace com.cyteren.Parameters.SR5
    ''' <summary>
    ''' The same codes as the other readers' sensitivity tables, from −90 for LEVEL_14_HIGHEST to
    ''' −54 for LEVEL_1_LOWEST.
    ''' </summary>
    Public Enum RfSensitivityLevel As SByte
        LEVEL_14_HIGHEST = &HFFFFFFA6
        LEVEL_13 = &HFFFFFFA9
        LEVEL_12 = &HFFFFFFAC
        LEVEL_11 = &HFFFFFFAF
        LEVEL_10 = &HFFFFFFB0
        LEVEL_9 = &HFFFFFFB3
        LEVEL_8 = &HFFFFFFB6
        LEVEL_7 = &HFFFFFFB9
        LEVEL_6 = &HFFFFFFBC
        LEVEL_5 = &HFFFFFFBF
        LEVEL_4 = &HFFFFFFC1
        LEVEL_3 = &HFFFFFFC4
        LEVEL_2 = &HFFFFFFC7
        LEVEL_1_LOWEST = &HFFFFFFCA
    End Enum

    ''' <summary>
    ''' Adds baud rate, Wiegand and trigger addresses to the common ones. TriggerHoldDurationLow at
    ''' &amp;H1A and TriggerHoldDurationHigh at &amp;H1D leave &amp;H1B and &amp;H1C between them.
    ''' </summary>
    Friend Enum SR5Address
        RfPower = &H0
        RfSensitivity = &H1
        TriggerType = &H5 'supprot on SR-5 spec
        BuzzerOperationMode = &HA
        EventType = &HE
        Baudrate = &H10
        DeviceAddress = &H11
        TagRemovedThreshold = &H13
        TagPresentedRepeatInterval = &H14
        OutputInterface = &H16
        WiegandStartBit = &H17
        WiegandBitLength = &H18
        ScanMode = &H19
        TriggerHoldDurationLow = &H1A
        TriggerHoldDurationHigh = &H1D
        Profile = &H1E
        ProfileID = &H1E
        ProfileNumberOfFrequencies = &H1F
        ProfileFirstFrequency = &H28
        TextEpcOutputBase = &H120
        FieldDelimiter = &H121
        EpcBitStart = &H122
        EpcBitLength = &H124
        TrimCharStart = &H126
        TrimCharLength = &H127
        Trim = &H128
        Padding = &H128
    End Enum

    ''' <summary>
    ''' Each value is a single bit (1, 2, 4), so an Or of two values gives a number that is not
    ''' itself a member, such as 3 for Command with DigitalInput.
    ''' </summary>
    Public Enum TriggerType As Int32
        Command = &H1
        DigitalInput = &H2
        Sensor = &H4
    End Enum

    Public Enum OutputInterfaces As Int32
        Wiegand = &H0
        Multi_RS_485 = &H1
        RS_232_RS_485 = &H2
        WiFi = &H4
        ''' <summary>
        ''' Auto at &amp;HFF stands apart from the codes 0, 1, 2 and 4 above.
        ''' </summary>
        Auto = &HFF
    End Enum

    Public Enum ActiveMode As Int32
        READ = &H0
        [COMMAND] = &H1
    End Enum

    Public Enum EventTypePlainTextFeild1Options
        Disabled = &H0
        EPC = &H1
        PCandEPC = &H2
        PCandEPCwithTagRemoveNotify = &H3
    End Enum

    Public Enum BuzzerOperationMode
        OFF = &H0
        [On] = &HFF
    End Enum

    ''' <summary>
    ''' The codes rise by one per listed rate, from 4 for 2400 to 10 for 115200. The underscore
    ''' prefix is needed because a name cannot begin with a digit.
    ''' </summary>
    Public Enum BaudRates As Byte
        _2400 = 4
        _4800 = 5
        _9600 = 6
        _19200 = 7
        _38400 = 8
        _57600 = 9
        _115200 = 10
    End Enum

    Public Enum TextEPCBase
        HexadecimalDigits = &HFF
        DecimalDigits = &HFE
    End Enum

    ''' <summary>
    ''' Byte-based like BaudRates. AlwaysScan sits at &amp;HFF, apart from the trigger modes 0 and
    ''' 1.
    ''' </summary>
    Public Enum ScanMode As Byte
        [Trigger_A_LevelControl] = 0
        Trigger_A_LevelControlAndOffDelay = 1
        AlwaysScan = &HFF
    End Enum
End Namespace
