Namespace com.cyteren.Parameters.TS50
    ''' <summary>
    ''' This reader has no EventType, TagRemovedThreshold, TagPresentedRepeatInterval or
    ''' InventoryRoundInterval address, and &amp;HC and &amp;H18 each carry two settings.
    ''' </summary>
    Friend Enum TS50Address As Int32
        ' Common Parameters Start
        RfPower = &H0
        RfSensitivity = &H1
        RxDecode = &H2
        Session = &H3
        Target = &H3
        LinkFrequency = &H4

        QValue = &H8
        OutputFormat = &H9
        BuzzerOperationMode = &HA
        FieldSeparator = &HB
        BarcodeType = &HC
        TagProtection = &HC 'Read only
        DeviceAddress = &H11
        InventoryActiveMode = &H12
        Filter = &H17
        MemoryBankSelection = &H18
        PostDataDelimiter = &H18

        Profile = &H1E
        ProfileID = &H1E
        ProfileNumberOfFrequencies = &H1F '31
        ProfileFirstFrequency = &H28 '40
                                ' Common Parameters End..
        KeyboardPrefix = &H100
        KeyboardSuffix = &H110
    End Enum

    ' TS-50 Special Case - Start
    Public Enum ActiveMode As Int32
        READ = &H0
        [COMMAND] = &H1
        TAG_ANALYSIS = &H4

        ''' <summary>
        ''' &amp;H63 stands far from the other modes. BarcodeType below reuses &amp;H63 for
        ''' AI01_GTIN_AI21_SerialNumber, and only the enum type keeps the two apart.
        ''' </summary>
        SPECIAL_READ_MODE = &H63  'TS-50 Special Case
    End Enum

    Public Enum BarcodeType As Int32
        GTIN14 = &H3
        GTIN13 = &H2
        GTIN12 = &H1
        GTIN8 = &H0
        AI01_GTIN_AI21_SerialNumber = &H63  'TS-50 Special 
    End Enum
    ' TS-50 Special Case - End

    Public Enum BuzzerAction As Int32
        ''' <summary>
        ''' Only Success and Failure, without the Disable and Auto codes that TS100 adds.
        ''' </summary>
        Success = &H0
        Failure = &H1
    End Enum

    ''' <summary>
    ''' Only on and off here, unlike the three-state TS100 mode.
    ''' </summary>
    Public Enum BuzzerOperationMode As Int32
        [OFF] = &H0
        [On] = &HFF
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
    ''' UserBank takes &amp;H80 where TS100 has EPC_ASCII at &amp;H8. Both are single bits, so Or
    ''' combinations remain distinct.
    ''' </summary>
    Public Enum MemoryBankSelection As Int32
        PC = &H1
        EPC = &H2
        TID = &H4
        UserBank = &H80
    End Enum

    Public Enum TagProtection As Int32
        Disabled = &H3
        DynamicPassword = &H2
        SpecifiedPassword = &H1
    End Enum

    ''' <summary>
    ''' Single-bit codes in the order 1, 4, &amp;H20, 8 and &amp;H10, with 2 unused.
    ''' </summary>
    Public Enum TagDataEncodeType As Int32
        UDC = &H1
        SGTIN_96 = &H4
        SGTIN_198 = &H20
        RAW_DATA = &H8
        ADI = &H10
    End Enum

    Public Enum RxDecodeType As Int32
        FM0 = &H0
        Miller_2 = &H1
        Miller_4 = &H2
        Miller_8 = &H3
    End Enum

    ''' <summary>
    ''' The same table as TS100: CrLf at &amp;H30 is Cr Or Lf.
    ''' </summary>
    Public Enum Delimiter As Int32
        None = &H0
        Cr = &H10
        Lf = &H20
        CrLf = &H30
        Tab = &H40 '&H10 (Space)
    End Enum

    ' End of TS-50 Special Case.
    Public Enum RfSensitivityLevel As SByte
        ''' <summary>
        ''' As in the other readers, the SByte values run from −90 here to −54 at LEVEL_1_LOWEST.
        ''' </summary>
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

#Region "TS-50 Special for Convert GTIN-12 to GTIN-14"
    ''' <summary>
    ''' Friend here, while TS100 exposes the same Target and Session tables as Public.
    ''' </summary>
    Friend Enum Target As Int32
        A = &H0
        B = &H1
        A_B = &H2
        deSL = &H0
        SL = &H1
        SL_deSL = &H2
    End Enum
    Friend Enum Session As Int32
        S0 = &H0
        S1 = &H1
        S2 = &H2
        S3 = &H3
        SL = &H4
    End Enum
#End Region


End Namespace
