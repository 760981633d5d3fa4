Namespace com.cyteren.Parameters.TS100A
    ''' <summary>
    ''' Like TS100, but &amp;HC also carries EncodeType. From the frequency settings only Profile at
    ''' &amp;H1E is listed, with no ProfileID, frequency count or first-frequency address.
    ''' </summary>
    Friend Enum TS100AAddress As Int32
        ' Common Parameters Start
        RfPower = &H0
        RfSensitivity = &H1
        RxDecode = &H2
        Session = &H3
        Target = &H3
        LinkFrequency = &H4
        USBMode = &H6 '[Obsolete] = Replaced with BleEnabled. Device will return error code "0x0201", which indicate the option is no longer supported after FW01_26.

        QValue = &H8
        OutputFormat = &H9
        BuzzerOperationMode = &HA
        FieldSeparator = &HB
        BarcodeType = &HC
        TransformEpcState = &HC
        TagProtection = &HC 'Read only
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

        Profile = &H1E
        ' Common Parameters End..

        ' Complex tyoe
        DeactivateEpcPrefix = &HFA 'byte array
        ReactivateEpcPrefix = &HFC 'byte array
        TransformEpcPrefix = &HFE 'byte array
        KeyboardPrefix = &H100
        KeyboardSuffix = &H110
    End Enum

    ' Active Mode Options.
    Public Enum ActiveMode As Int32
        READ = &H0
        [COMMAND] = &H1
        TAG_ANALYSIS = &H4
        ''' <summary>
        ''' VERIFY at &amp;H5 and ENCODE at &amp;H6 fill the gap that TS100's modes leave between
        ''' TAG_ANALYSIS and CUSTOMIZED_READ.
        ''' </summary>
        VERIFY = &H5
        ENCODE = &H6
        CUSTOMIZED_READ = &H7
        DEACTIVATE = &H8 '//Deactivate Only
        REACTIVATE = &H9

        ''' <summary>
        ''' The same values as in TS100, but without the Obsolete attribute.
        ''' </summary>
        DEACTIVATE_USER_BANK = &HA
        REACTIVATE_USER_BANK = &HB
    End Enum

    ''' <summary>
    ''' The codes are not in order: SGTIN96 is 0, SGTIN96_EAS is 2 and UDC is 7.
    ''' </summary>
    Public Enum EncodeType As Int32
        UDC = &H7
        SGTIN96_EAS = &H2
        SGTIN96 = &H0
    End Enum
End Namespace
