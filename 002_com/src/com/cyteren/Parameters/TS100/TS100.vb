Imports System.ComponentModel

Namespace com.cyteren.Parameters.TS100
    Public Enum RxDecodeType As Int32
        FM0 = &H0
        Miller_2 = &H1
        Miller_4 = &H2
        Miller_8 = &H3
    End Enum
    ''' <summary>
    ''' Several settings share one address. &amp;H6 carries USBMode, BleEnabled and Locked. &amp;HC
    ''' carries BarcodeType, TransformEpcState and TagProtection. &amp;H18 carries
    ''' MemoryBankSelection and PostDataDelimiter. The enum value alone therefore does not tell
    ''' which of these settings a read targets.
    ''' </summary>
    Friend Enum TS100Address As Int32
        ' Common Parameters Start
        RfPower = &H0
        RfSensitivity = &H1
        RxDecode = &H2
        Session = &H3
        Target = &H3
        LinkFrequency = &H4
        USBMode = &H6 '[Obsolete] = Replaced with BleEnabled. Device will return error code "0x0201", which indicate the option is no longer supported after FW01_26.
        BleEnabled = &H6
        Locked = &H6 'To read current status of device
        QValue = &H8
        OutputFormat = &H9
        BuzzerOperationMode = &HA
        FieldSeparator = &HB
        BarcodeType = &HC
        TransformEpcState = &HC
        TagProtection = &HC 'Read only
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
        Profile = &H1E
        ProfileID = &H1E
        ProfileNumberOfFrequencies = &H1F '31
        ProfileFirstFrequency = &H28 '40
        ' Common Parameters End..
        DeactivateEpcPrefix = &HFA 'byte array
        ReactivateEpcPrefix = &HFC 'byte array
        TransformEpcPrefix = &HFE 'byte array
        KeyboardPrefix = &H100
        KeyboardSuffix = &H110
    End Enum

    ''' <summary>
    ''' ONCE is &amp;H7F, between OFF at zero and REPEAT at &amp;HFF.
    ''' </summary>
    Public Enum BuzzerOperationMode As Int32
        [OFF] = &H0
        [ONCE] = &H7F
        [REPEAT] = &HFF
    End Enum
    ''' <summary>
    ''' GTINOnly is &amp;HFF and the AI01 option is 1, while TS50's BarcodeType gives the same AI01
    ''' name the value &amp;H63.
    ''' </summary>
    Public Enum GTINFormats As Int32
        GTINOnly = &HFF
        [AI01_GTIN_AI21_SerialNumber] = &H1
    End Enum

    Public Enum LinkFrequencyType
        [LF_40kHz] = &H0
        [LF_80kHz] = &H3
        [LF_160kHz] = &H6
        [LF_213_3kHz] = &H8
        [LF_256kHz] = &H9
        [LF_320kHz] = &HC
        [LF_640kHz] = &HF
    End Enum

    ''' <summary>
    ''' Disabled has the highest code, 3, and SpecifiedPassword the lowest, 1.
    ''' </summary>
    Public Enum TagProtection As Int32
        <DescriptionAttribute("Disabled")> Disabled = &H3
        <DescriptionAttribute("Dynamic Password")> DynamicPassword = &H2
        <DescriptionAttribute("Specified Password")> SpecifiedPassword = &H1
    End Enum

    Public Enum UsbInterface As Int32
        VirtualComPort = &H0
        HID = &H1
    End Enum

    ''' <summary>
    ''' Each interface is one bit, from &amp;H8 to &amp;H40, so an Or of several stays distinct from
    ''' any single value.
    ''' </summary>
    Public Enum OutputInterface As Int32
        HIDnVCOM = &H8
        BLE = &H10
        TCP_Client = &H20
        TCP_Server = &H40
    End Enum

    ''' <summary>
    ''' One bit per encoding: 1, 2, 4 and 8.
    ''' </summary>
    Public Enum TagDataEncodeType As Int32
        UDC = &H1
        EAN_UPC_EAS = &H2
        EAN_UPC = &H4
        RAW_DATA = &H8
    End Enum

    Public Enum BarcodeType As Int32
        GTIN14 = &H3
        GTIN13 = &H2
        GTIN12 = &H1
        GTIN8 = &H0
    End Enum

    ''' <summary>
    ''' Here zero means CustomizedRead, not Disabled.
    ''' </summary>
    Public Enum TransformEpcState As Int32
        Disabled = &H1
        CustomizedRead = &H0
    End Enum

    Public Enum KeyboardSimulation As Int32
        Disable = &H0
        HID = &H3
        BLE = &H5
    End Enum

    Public Enum Target As Int32
        A = &H0
        B = &H1
        A_B = &H2
        deSL = &H0
        SL = &H1
        SL_deSL = &H2
    End Enum

    Public Enum Session As Int32
        S0 = &H0
        S1 = &H1
        S2 = &H2
        S3 = &H3
        SL = &H4
    End Enum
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
    ''' The values use the upper nibble, and CrLf at &amp;H30 equals Cr Or Lf (&amp;H10 Or
    ''' &amp;H20).
    ''' </summary>
    Public Enum Delimiter As Int32
        None = &H0
        Cr = &H10
        Lf = &H20
        CrLf = &H30
        Tab = &H40 '&H10 (Space)
    End Enum

    Public Enum ActiveMode As Int32
        READ = &H0
        [COMMAND] = &H1
        TAG_ANALYSIS = &H4
        CUSTOMIZED_READ = &H7
        DEACTIVATE = &H8
        REACTIVATE = &H9
        ''' <summary>
        ''' The Obsolete attribute makes every use of these values produce a compiler warning.
        ''' TS100A keeps the same two values without the attribute.
        ''' </summary>
        <Obsolete()>
        DEACTIVATE_USER_BANK = &HA
        <Obsolete()>
        REACTIVATE_USER_BANK = &HB
    End Enum

    ''' <summary>
    ''' Adds Disable at &amp;HFE and Auto at &amp;HFF to the Success and Failure codes that SLR810
    ''' also uses.
    ''' </summary>
    Public Enum BuzzerAction As Int32
        Success = &H0
        Failure = &H1
        Disable = &HFE
        Auto = &HFF
    End Enum

    ''' <summary>
    ''' Each value is a single bit, so PC Or EPC gives 3 and all four together give &amp;HF.
    ''' </summary>
    Public Enum MemoryBankSelection As Int32
        PC = &H1
        EPC = &H2
        TID = &H4
        EPC_ASCII = &H8
    End Enum
End Namespace
