Namespace com.cyteren.Parameters.TS800_60

#Region "System Settings"
    ''' <summary>
    ''' TS800 Buzzer Actions
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum BuzzerAction
        ''' <summary>
        ''' All four values fit in one byte even though the enum is Integer-backed; Disable and Auto
        ''' take the top two byte values, 254 and 255.
        ''' </summary>
        Success = &H0
        Failure = &H1
        Disable = &HFE
        Auto = &HFF
    End Enum

    ''' <summary>
    ''' TS800 Buzzer Operation Modes
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum BuzzerOperationMode
        OFF = &H0
        ONCE = &H7F
        REPEAT = &HFF
    End Enum

    ''' <summary>
    ''' TS800 Keyboard Simulation Modes
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum KeyboardSimulation
        Disable = &H0
        HID = &H3
        BLE = &H5
    End Enum

    ''' <summary>
    ''' TS800 USB interface modes
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum UsbInterface
        VirtualComPort = &H0
        HID = &H1
    End Enum

    ''' <summary>
    ''' TS800 External Interface
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum OutputInterface
        ''' <summary>
        ''' Each member is a single distinct bit (8, 16, 32, 64), so a value can be tested with And.
        ''' There is no zero member, so an OutputInterface variable left at its default holds no
        ''' named value.
        ''' </summary>
        HIDnVCOM = &H8
        BLE = &H10
        TCP_Client = &H20
        TCP_Server = &H40
    End Enum

    Public Enum Delimiter
        ''' <summary>
        ''' Members use only the high nibble, and CrLf is Cr Or Lf: &amp;H10 Or &amp;H20 = &amp;H30.
        ''' </summary>
        None = &H0
        Cr = &H10
        Lf = &H20
        CrLf = &H30
        Tab = &H40
    End Enum

    ''' <summary>
    ''' TS800 Scan Mode
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ScanMode As Byte
        ''' <summary>
        ''' Declared As Byte, so AlwaysScan's &amp;HFF is 255, the largest value the type can hold.
        ''' </summary>
        Trigger_A_LevelControl = &H0
        AlwaysScan = &HFF
    End Enum

    ''' <summary>
    ''' TS800 Tag Data Encode Setting Format
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TagDataEncodeType
        ''' <summary>
        ''' The values are the single bits 1, 2, 4 and 8, so each setting can be tested with And.
        ''' </summary>
        UDC = &H1
        EAN_UPC_EAS = &H2
        EAN_UPC = &H4
        RAW_DATA = &H8
    End Enum

    ''' <summary>
    ''' TS800 Tag Protection Level 
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TagProtection
        ''' <summary>
        ''' No member is 0, so a TagProtection variable left at its default matches none of the
        ''' named levels.
        ''' </summary>
        Disabled = &H3
        DynamicPassword = &H2
        SpecifiedPassword = &H1
    End Enum

    ''' <summary>
    ''' TS800 GTIN Formats
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum GTINFormats
        GTINOnly = &HFF
        AI01_GTIN_AI21_SerialNumber = &H1
    End Enum

    ''' <summary>
    ''' TS800 IO Pins
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum IONumber
        ''' <summary>
        ''' Output pins are numbered 0 to 2 and the input pin is 4, so 3 is not a member.
        ''' </summary>
        Output_Pin_0 = &H0
        Output_Pin_1 = &H1
        Output_Pin_2 = &H2
        Input_Pin_0 = &H4
    End Enum

    ''' <summary>
    ''' TS800 Link Frequency Types
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum LinkFrequencyType As Byte
        ''' <summary>
        ''' The values are not consecutive (0, 3, 6, 8, 9, 12, 15), so a frequency cannot be worked
        ''' out from its position in the list; use the named member.
        ''' </summary>
        LF_40kHz = &H0
        LF_80kHz = &H3
        LF_160kHz = &H6
        LF_213_3kHz = &H8
        LF_256kHz = &H9
        LF_320kHz = &HC
        LF_640kHz = &HF
    End Enum

    ''' <summary>
    ''' TS800 Memory Bank Selection
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum MemoryBankSelection
        PC = &H1
        EPC = &H2
        TID = &H4
        EPC_ASCII = &H8
    End Enum

    ''' <summary>
    ''' TS800 RF Sensitivity Levels
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum RfSensitivityLevel As SByte
        ''' <summary>
        ''' Declared As SByte, so -90 to -54 fits in one signed byte. Most steps are 3, but some are
        ''' not (-81 to -80, -65 to -63), so a level cannot be computed from its number and has to
        ''' be taken by name.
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

    ''' <summary>
    ''' On / Off State
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum State
        OFF = &H0
        [ON] = &H1
    End Enum

    ''' <summary>
    ''' TS800 Trigger Types
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TriggerType
        Command = &H1
        DigitalInput = &H2
        Sensor = &H4
    End Enum

#End Region

#Region "Internal Global Variable"

    ''' <summary>
    ''' TS800 Memory Address
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum TS800_60Address
        ''' <summary>
        ''' Several names share one address: Session and Target are both 3; BarcodeType,
        ''' TransformEpcState, TagProtection and EncodeType are all &amp;HC; MemoryBankSelection and
        ''' PostDataDelimiter are both &amp;H18; Profile and ProfileID are both &amp;H1E. Converting
        ''' such a value to text gives only one of its names.
        ''' </summary>
        RfPower = &H0
        RfSensitivity = &H1
        RxDecode = &H2
        Session = &H3
        Target = &H3
        LinkFrequency = &H4
        TriggerType = &H5
        USBMode = &H6
        QValue = &H8
        OutputFormat = &H9
        BuzzerOperationMode = &HA
        FieldSeparator = &HB
        BarcodeType = &HC
        TransformEpcState = &HC
        TagProtection = &HC
        EncodeType = &HC
        EventType = &HE
        DeviceAddress = &H11
        InventoryActiveMode = &H12
        TagRemovedThreshold = &H13
        TagPresentedRepeatInterval = &H14
        InventoryRoundInterval = &H15
        OutputInterface = &H16
        Filter = &H17
        MemoryBankSelection = &H18
        PostDataDelimiter = &H18
        ScanMode = &H19

        ''' <summary>
        ''' ProfileNumberOfFrequencies comes straight after ProfileID, while ProfileFirstFrequency
        ''' starts 9 addresses later, at &amp;H28.
        ''' </summary>
        Profile = &H1E
        ProfileID = &H1E
        ProfileNumberOfFrequencies = &H1F
        ProfileFirstFrequency = &H28

        'Reserved Space from 0xFA -  0x10E
        DeactivateEpcPrefix = &HFA
        ''' <summary>
        ''' The three EPC prefix addresses are two apart (&amp;HFA, &amp;HFC, &amp;HFE), and
        ''' KeyboardSuffix is 16 above KeyboardPrefix.
        ''' </summary>
        ReactivateEpcPrefix = &HFC
        TransformEpcPrefix = &HFE
        KeyboardPrefix = &H100
        KeyboardSuffix = &H110

    End Enum

    ''' <summary>
    ''' Defines TS800's Rx Decode Type
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum RxDecodeType As Byte
        FM0 = &H0
        Miller_2 = &H1
        Miller_4 = &H2
        Miller_8 = &H3
    End Enum

    ''' <summary>
    ''' Defines Tag's Session
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum Session As Byte
        ''' <summary>
        ''' Declared Friend, so this Session can be used only inside its own assembly.
        ''' </summary>
        S0 = &H0
        S1 = &H1
        S2 = &H2
        S3 = &H3
        SL = &H4
    End Enum


    ''' <summary>
    ''' Defines Tag's Target
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum Target As Byte
        ''' <summary>
        ''' The A/B names and the SL/deSL names reuse the same values 0, 1 and 2. A Target value
        ''' alone does not tell which naming is meant, and converting it to text yields only one
        ''' name per value.
        ''' </summary>
        A = &H0
        B = &H1
        A_B = &H2
        deSL = &H0
        SL = &H1
        SL_deSL = &H2
    End Enum

    Public Enum TransformEpcState
        ''' <summary>
        ''' CustomizedRead is 0, so a TransformEpcState variable holds it before anything is
        ''' assigned.
        ''' </summary>
        Disabled = &H1
        CustomizedRead = &H0
    End Enum

#End Region

End Namespace
