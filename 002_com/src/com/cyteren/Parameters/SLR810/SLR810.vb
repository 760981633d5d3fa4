Namespace com.cyteren.Parameters.SLR810

    ''' <summary>
    ''' Beyond the common addresses, this reader adds vibration, buzzer, tag event interval, output
    ''' interface and scan mode between &amp;H9 and &amp;H19. Keyboard and text output settings
    ''' start at &amp;H100.
    ''' </summary>
    Friend Enum SLR810Address
        ' Common Parameters Start
        RfPower = &H0
        RfSensitivity = &H1
        RxDecode = &H2
        Session = &H3
        ''' <summary>
        ''' Shares &amp;H3 with Session.
        ''' </summary>
        Target = &H3
        LinkFrequency = &H4

        QValue = &H8
        Vibration = &H9
        BuzzerOperationMode = &HA
        TagEventInterval = &HC
        EventType = &HE
        DeviceAddress = &H11
        InventoryActiveMode = &H12
        TagRemovedThreshold = &H13
        TagPresentedRepeatInterval = &H14
        InventoryRoundInterval = &H15
        OutputInterface = &H16
        ScanMode = &H19

        Profile = &H1E
        ProfileID = &H1E
        ProfileNumberOfFrequencies = &H1F '31
        ProfileFirstFrequency = &H28 '40
                        ' Common Parameters End..

        KeyboardPrefix = &H100
        ''' <summary>
        ''' KeyboardPrefix at &amp;H100 and KeyboardSuffix at &amp;H110 are 16 addresses apart, and
        ''' the text output settings start at &amp;H120.
        ''' </summary>
        KeyboardSuffix = &H110
        TextEpcOutputBase = &H120
        FieldDelimiter = &H121
        EpcBitStart = &H122
        ''' <summary>
        ''' EpcBitStart and EpcBitLength are two addresses apart, as are EpcBitLength and
        ''' TrimCharStart.
        ''' </summary>
        EpcBitLength = &H124
        TrimCharStart = &H126
        TrimCharLength = &H127
        Trim = &H128
        ''' <summary>
        ''' Trim and Padding share &amp;H128.
        ''' </summary>
        Padding = &H128
    End Enum

    Public Enum ActiveMode As Int32
        READ = &H0
        [COMMAND] = &H1
    End Enum

    ''' <summary>
    ''' The codes are not consecutive (0, 3, 6, 8, 9, 12, 15), so a value must come from this list,
    ''' not from a position index.
    ''' </summary>
    Public Enum LinkFrequencyType As Int32
        [LF_40kHz] = &H0
        [LF_80kHz] = &H3
        [LF_160kHz] = &H6
        [LF_213_3kHz] = &H8
        [LF_256kHz] = &H9
        [LF_320kHz] = &HC
        [LF_640kHz] = &HF
    End Enum

    Public Enum OutputInterface As Int32
        HidAndKeyboard = &H3
        Hid = &HFF
    End Enum

    Friend Enum Session As Int32
        S0 = &H0
        S1 = &H1
        S2 = &H2
        S3 = &H3
        SL = &H4
    End Enum

    ''' <summary>
    ''' The first three names and the last three are parallel names for the same codes 0, 1 and 2.
    ''' </summary>
    Friend Enum Target As Int32
        A = &H0
        B = &H1
        A_B = &H2
        deSL = &H0
        SL = &H1
        SL_deSL = &H2
    End Enum

    ''' <summary>
    ''' Each hex literal is a 32-bit Integer whose value fits an SByte: &amp;HFFFFFFA6 is −90 and
    ''' &amp;HFFFFFFCA is −54. A higher level number therefore maps to a more negative value.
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
    ''' The default, AlwaysScan, is &amp;HFF, and only zero selects the button mode.
    ''' </summary>
    Public Enum ScanModes As Int32
        AlwaysScan = &HFF 'Default
        ScanWhenButtonPressed = &H0
    End Enum

    Public Enum RxDecodeType As Int32
        FM0 = &H0
        Miller_2 = &H1
        Miller_4 = &H2
        Miller_8 = &H3
    End Enum

    Public Enum BuzzerAction As Int32
        Success = &H0
        Failure = &H1
    End Enum
    Public Enum TextOutputOptions As Int32
        NO_PC_EPC = &H0
        EPC = &H1
        PC_EPC = &H2
        PC_EPC_with_Tag_Removal = &H3
    End Enum
    Public Enum TextEPCBase As Int32
        HexadecimalDigits = &HFF
        DecimalDigits = &HFE
    End Enum
    Public Enum BuzzerOperationMode As Int32
        Off = &H0
        [On] = &HFF 'Default
    End Enum
End Namespace
