Namespace com.cyteren.Parameters.UR0250

    ''' <summary>
    ''' Link Frequency Types
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum LinkFrequencyType As Byte
        ''' <summary>
        ''' The values are the same as in the TS800_60 LinkFrequencyType. The leading zeros in
        ''' &amp;H0C and &amp;H0F change nothing; they are still 12 and 15.
        ''' </summary>
        LF_40kHz = &H0
        LF_80kHz = &H3
        LF_160kHz = &H6
        LF_213_3kHz = &H8
        LF_256kHz = &H9
        LF_320kHz = &H0C
        LF_640kHz = &H0F
    End Enum

    ''' <summary>
    ''' Rx Decode Types
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum RxDecodeType As Byte
        FM0 = &H0
        Miller_2 = &H1
        Miller_4 = &H2
        Miller_8 = &H3
    End Enum

    ''' <summary>
    ''' Mode Trigger 
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ActiveMode
        ''' <summary>
        ''' READ is 0, so an ActiveMode variable left unassigned reads as READ.
        ''' </summary>
        READ = &H0
        COMMAND = &H1
    End Enum

    ''' <summary>
    ''' Tag Session
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum Session As Byte
        ''' <summary>
        ''' This Session is Public, unlike the Friend Session in the TS800_60 namespace, so code
        ''' outside the assembly can use it.
        ''' </summary>
        S0 = &H0
        S1 = &H1
        S2 = &H2
        S3 = &H3
        SL = &H4
    End Enum

    ''' <summary>
    ''' Tag Target
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum Target As Byte
        ''' <summary>
        ''' The pairs share values: A and deSL are 0, B and SL are 1, A_B and SL_deSL are 2.
        ''' Converting to text gives only one name for each value.
        ''' </summary>
        A = &H0
        B = &H1
        A_B = &H2
        deSL = &H0
        SL = &H1
        SL_deSL = &H2
    End Enum

    ''' <summary>
    ''' RF Sensitivity Levels
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum RfSensitivityLevel As SByte
        ''' <summary>
        ''' Declared As SByte, so the whole range -90 to -54 fits in one signed byte, the same as in
        ''' TS800_60.
        ''' </summary>
        LEVEL_14_HIGHEST = -90
        LEVEL_13 = -87
        LEVEL_12 = -84
        LEVEL_11 = -81
        LEVEL_10 = -80
        LEVEL_9 = -77
        LEVEL_8 = -74
        LEVEL_7 = -71
        LEVEL_6 = -68
        LEVEL_5 = -65
        LEVEL_4 = -63
        LEVEL_3 = -60
        LEVEL_2 = -57
        LEVEL_1_LOWEST = -54
    End Enum

#Region "System Settings"

    Public Enum BuzzerAction
        Success = &H0
        Failure = &H1
        Disable = &HFE
        Auto = &HFF
    End Enum

    Public Enum BuzzerOperationMode
        OFF = &H0
        ''' <summary>
        ''' On and Default are reserved words in Visual Basic, so they must be written in brackets
        ''' to be used as member names.
        ''' </summary>
        [On] = &HFF
    End Enum

    Public Enum IONumber
        Output_Pin_0 = &H0
        Output_Pin_1 = &H1
        Output_Pin_2 = &H2
        Input_Pin_0 = &H4
    End Enum

    Public Enum KeyboardSimulation
        Disable = &H0
        HID = &H3
        BLE = &H5
    End Enum

    Public Enum OutputInterface
        ''' <summary>
        ''' Keyboard (3) and BleKeyboard (5) have the same numbers as HID and BLE in
        ''' KeyboardSimulation. [Default] takes the top byte value, 255.
        ''' </summary>
        Keyboard = &H3
        TCP_Server = &H4
        BleKeyboard = &H5
        [Default] = &HFF
    End Enum

    Public Enum ScanMode As Byte
        Trigger_A_LevelControl = &H0
        AlwaysScan = &HFF
    End Enum

    Public Enum State
        OFF = &H0
        [ON] = &H1
    End Enum

    Public Enum TriggerType
        Command = &H1
        DigitalInput = &H2
        Sensor = &H4
    End Enum

    Public Enum TextOutputOptions
        ''' <summary>
        ''' The values run 0 to 3 one after another rather than as single bits. 3 is EPC Or PC_EPC
        ''' (1 Or 2), so an And test against EPC matches both EPC and PC_EPC_with_Tag_Removal.
        ''' </summary>
        NO_PC_EPC = &H0
        EPC = &H1
        PC_EPC = &H2
        PC_EPC_with_Tag_Removal = &H3
    End Enum

    Public Enum TextEPCBase
        ''' <summary>
        ''' Both bases sit at the top of the byte range, 255 and 254.
        ''' </summary>
        HexadecimalDigits = &HFF
        DecimalDigits = &HFE
    End Enum

#End Region

#Region "Internal Global Variable"

    ''' <summary>
    ''' UR0250 Memory Address
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum UR0250Address
        ''' <summary>
        ''' Some names share one address: Session and Target are both 3, Profile and ProfileID are
        ''' both &amp;H1E, and Trim and Padding are both &amp;H128. Converting such a value to text
        ''' gives only one of its names.
        ''' </summary>
        RfPower = &H0
        RfSensitivity = &H1
        RxDecode = &H2
        Session = &H3
        Target = &H3
        LinkFrequency = &H4
        TriggerType = &H5
        QValue = &H8
        BuzzerMode = &H0A
        EventType = &H0E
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
        ProfileNumberOfFrequencies = &H1F
        ProfileFirstFrequency = &H28

        'Reserved Space from 0xFA -  0xFF

        KeyboardPrefix = &H100
        KeyboardSuffix = &H110
        ''' <summary>
        ''' From &amp;H120 to &amp;H122 the addresses step by 1, EpcBitStart to EpcBitLength steps
        ''' by 2, and from &amp;H124 to &amp;H128 the addresses step by 1 again.
        ''' </summary>
        TextEpcOutputBase = &H120
        FieldDelimiter = &H121
        EpcBitStart = &H122
        EpcBitLength = &H124
        TrimCharStart = &H126
        TrimCharLength = &H127
        Trim = &H128
        Padding = &H128
    End Enum


#End Region

End Namespace
