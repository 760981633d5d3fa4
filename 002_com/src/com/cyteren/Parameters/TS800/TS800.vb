Imports com.cyteren.Parameters

Namespace com.cyteren.Parameters.TS800
#Region "Enums"
    ''' <summary>
    ''' Byte-based, unlike the Int32 copies for the other readers, so a value converts to a single
    ''' byte without narrowing.
    ''' </summary>
    Public Enum Session As Byte
        S0 = &H0
        S1 = &H1
        S2 = &H2
        S3 = &H3
        SL = &H4
    End Enum
    Public Enum Target As Byte
        A = &H0
        B = &H1
        A_B = &H2
        deSL = &H0
        SL = &H1
        SL_deSL = &H2
    End Enum

    ''' <summary>
    ''' The codes run from −90 to −54, as in the other readers.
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

    Public Enum RxDecodeType As Byte
        FM0 = &H0
        Miller_2 = &H1
        Miller_4 = &H2
        Miller_8 = &H3
    End Enum

    Public Enum LinkFrequencyType As Byte
        [LF_40kHz] = &H0
        [LF_80kHz] = &H3
        [LF_160kHz] = &H6
        [LF_213_3kHz] = &H8
        [LF_256kHz] = &H9
        [LF_320kHz] = &HC
        [LF_640kHz] = &HF
    End Enum

    ''' <summary>
    ''' TCP_Server is &amp;H4 here, while TS100 uses &amp;H40 for the same name, so the two enums
    ''' cannot be converted by a plain cast.
    ''' </summary>
    Public Enum OutputInterface As Int32
        [TCP_Server] = &H4
        [Default] = &HFF
    End Enum

    Public Enum ActiveMode As Int32
        READ = &H0
        [COMMAND] = &H1
    End Enum

    Public Enum State As Int32
        OFF = &H0
        [ON] = &H1
    End Enum

    Public Enum BuzzerOperationMode As Int32
        OFF = &H0
        [On] = &HFF 'Default
    End Enum

    ''' <summary>
    ''' The same four codes as TS100's BuzzerAction, including Disable at &amp;HFE and Auto at
    ''' &amp;HFF.
    ''' </summary>
    Public Enum BuzzerAction As Int32
        Success = &H0
        Failure = &H1
        Disable = &HFE
        Auto = &HFF
    End Enum

    ''' <summary>
    ''' The output pins are 0 to 2 and the input pin is 4, leaving 3 unused.
    ''' </summary>
    Public Enum IONumber As Int32
        Output_Pin_0 = &H0
        Output_Pin_1 = &H1
        Output_Pin_2 = &H2
        Input_Pin_0 = &H4
    End Enum

    ''' <summary>
    ''' Unlike SR5, this table has no trigger mode with an off delay.
    ''' </summary>
    Public Enum ScanMode As Byte
        [Trigger_A_LevelControl] = &H0
        AlwaysScan = &HFF
    End Enum

    ''' <summary>
    ''' The same single-bit codes 1, 2 and 4 as SR5's TriggerType.
    ''' </summary>
    Public Enum TriggerType As Int32
        Command = &H1
        DigitalInput = &H2
        Sensor = &H4
    End Enum
#End Region

    ''' <summary>
    ''' Names address &amp;HA BuzzerMode, where other readers call it BuzzerOperationMode, and puts
    ''' DecodedRawDataItems at &amp;H18. Session and Target share &amp;H3, and Profile and ProfileID
    ''' share &amp;H1E.
    ''' </summary>
    Friend Enum TS800Address As Int32
        RfPower = &H0
        RfSensitivity = &H1
        RxDecode = &H2
        Session = &H3
        Target = &H3
        LinkFrequency = &H4
        TriggerType = &H5
        QValue = &H8
        BuzzerMode = &HA
        EventType = &HE
        DeviceAddress = &H11
        InventoryActiveMode = &H12
        TagRemovedThreshold = &H13
        TagPresentedRepeatInterval = &H14
        InventoryRoundInterval = &H15
        OutputInterface = &H16
        DecodedRawDataItems = &H18
        ScanMode = &H19
        Profile = &H1E

        ProfileID = &H1E
        ProfileNumberOfFrequencies = &H1F '31
        ProfileFirstFrequency = &H28 '40
    End Enum
End Namespace
