Imports System.ComponentModel

Namespace com.cyteren.Parameters
    ''' <summary>
    ''' Several names in this enum share one number, so ToString on such a value may return either
    ''' name of the pair.
    ''' </summary>
    Friend Enum Address
        ' Common Parameters Start
        RfPower = &H0
        RfSensitivity = &H1
        RxDecode = &H2
        ''' <summary>
        ''' Session and Target both map to &amp;H3, so the two settings go through the same address.
        ''' </summary>
        Session = &H3
        Target = &H3
        LinkFrequency = &H4

        ''' <summary>
        ''' The common set leaves addresses &amp;H5 to &amp;H7 unassigned.
        ''' </summary>
        QValue = &H8
        EventType = &HE
        DeviceAddress = &H11
        InventoryActiveMode = &H12
        TagRemovedThreshold = &H13
        TagPresentedRepeatInterval = &H14
        InventoryRoundInterval = &H15

        ''' <summary>
        ''' Profile and ProfileID are the same address.
        ''' </summary>
        Profile = &H1E
        ProfileID = &H1E
        ProfileNumberOfFrequencies = &H1F '31
        ProfileFirstFrequency = &H28 '40
                    ' Common Parameters End..
    End Enum

    Public Enum ConnectionStates As Int32
        Disconnected = &H0
        Connected = &H1
    End Enum

    ''' <summary>
    ''' Declared As Byte, so each selector fits in one byte. RemoteHost jumps to &amp;H10 after the
    ''' run from &amp;H2 to &amp;H5.
    ''' </summary>
    Friend Enum DeviceDatas As Byte
        DeviceSN = &H2
        CyterenKey = &H3
        CustomerKey = &H4
        AccessPassword = &H5
        RemoteHost = &H10
    End Enum

    ''' <summary>
    ''' The codes fall into bands. Zero means success. &amp;HF6 to &amp;HFF cover general and
    ''' protocol failures, &amp;HE5 to &amp;HF0 radio-chip faults, and &amp;HD8 to &amp;HDF Gen2
    ''' exchange failures. &amp;H80 to &amp;H8F and &amp;H90 to &amp;H96 cover errors reported by
    ''' the tag. The GNETPLUS group at &amp;H200 to &amp;H207 is the only band that needs more than
    ''' one byte.
    ''' </summary>
    Public Enum ErrorCode As Int32
        ERR_NONE = &H0
        ERR_UNKNOWN = &HFF
        ERR_NOMEM = &HFE
        ERR_BUSY = &HFD
        ERR_IO = &HFC
        ERR_TIMEOUT = &HFB
        ERR_REQUEST = &HFA
        ERR_NOMSG = &HF9
        ERR_PARAM = &HF8
        ERR_PROTO = &HF7
        ERR_PROTO_CRC = &HF6
        ERR_CHIP_NORESP = &HF0
        ERR_CHIP_HEADER = &HEF
        ERR_CHIP_PREAMBLE = &HEE
        ERR_CHIP_RXCOUNT = &HED
        ERR_CHIP_CRC = &HEC
        ERR_CHIP_FIFO = &HEB
        ERR_CHIP_REFLECTED_POWER = &HEA
        ERR_CHIP_BUS_PINS = &HE9
        ERR_CHIP_ENABLE_PIN = &HE8
        ERR_CHIP_CRYSTAL = &HE7
        ERR_CHIP_LOCK_PLL = &HE6
        ERR_CHIP_RF_POWER_OFF = &HE5
        ERR_GEN2_SELECT = &HDF
        ERR_GEN2_ACCESS = &HDE
        ERR_GEN2_REQRN = &HDD
        ERR_GEN2_CHANNEL_TIMEOUT = &HDC
        ERR_GEN2_PC_LENGTH_ERROR = &HDB
        ERR_GEN2_WRITE_CHECK_ERROR = &HDA
        ERR_GEN2_HANDLE_ERROR = &HD9
        ERR_GEN2_ACK_NO_EPC = &HD8
        ERR_GEN2_NOT_COVERED = &H80
        ERR_GEN2_NO_SUPPORTED = &H81
        ERR_GEN2_PRIVILEGES = &H82
        ERR_GEN2_MEMORY_OVERRUN = &H83
        ERR_GEN2_MEMORY_LOCK = &H84
        ERR_GEN2_CRYPTO = &H85
        ERR_GEN2_NOT_ENCAPSULATED = &H86
        ERR_GEN2_BUFFER_OVERFLOW = &H87
        ERR_GEN2_SECUREITY_TIMEOUT = &H88
        ERR_GEN2_ERROR_NO_POWER = &H8B
        ERR_GEN2_ERROR_UNKNOWN = &H8F
        ERR_TAG_INVALID_PASSWORD = &H90
        ERR_TAG_BATTERY = &H92
        ERR_TAG_INVALID_COMMAND = &H93
        ERR_TAG_EEPROM_BUSY = &H96
        ERR_GNETPLUS_UNKNOWN = &H200
        ERR_GNETPLUS_PORTCLOSE = &H201
        ERR_GNETPLUS_TIMEOUT = &H202
        ERR_GNETPLUS_LOSTBYTE = &H203
        ERR_GNETPLUS_OUTOFSIZE = &H204
        ERR_GNETPLUS_GNETCHKERR = &H205
        ERR_GNETPLUS_WAITCMDDONE = &H206
        ERR_GNETPLUS_USERCANCEL = &H207
    End Enum

    ''' <summary>
    ''' The numbers match ProfileIds one for one, so a plain cast converts between the two enums.
    ''' Several names are aliases, for example Japan and Japan_952_4 are both 2.
    ''' </summary>
    Public Enum FrequencyProfileIDConstants As Int32
        SingleFrequency = 0
        Europe = 1
        ''' <summary>
        ''' &amp;HFF lies outside the 0 to 15 run, next to UserDefine at &amp;HFE.
        ''' </summary>
        Europe_Default = &HFF
        Japan = 2
        Japan_952_4 = 2
        USA = 3
        China920 = 4
        China_920_625 = 4
        China840 = 5
        China_840_125 = 5
        Korea = 6
        Taiwan = 7
        Taiwan_922_25 = 7
        Brazil = 8
        Uruguay = 9
        Israel = 10
        Japan_916_8 = 11
        Japan_920_4 = 12
        Japan_916_8_923_2 = 13
        Japan_916_8_922_2 = 14
        Taiwan_920_25 = 15
        UserDefine = &HFE
    End Enum

    Public Enum IOState As Int32
        Low = &H0
        High = &H1
    End Enum

    Public Enum LockAction As Int32
        UNLOCK = &H0
        LOCK = &H1
        PERMANENT_UNLOCK = &H2
        PERMANENT_LOCK = &H3
    End Enum

    ''' <summary>
    ''' The Description text can be read by reflection for display, for example "TID Bank" for value
    ''' 2. Values 4 and 5 name the two passwords rather than banks.
    ''' </summary>
    Public Enum MemoryBank As Int32
        <DescriptionAttribute("Reserved Bank")> RESERVED = &H0
        <DescriptionAttribute("EPC Bank")> EPC = &H1
        <DescriptionAttribute("TID Bank")> TID = &H2
        <DescriptionAttribute("User Bank")> USER = &H3
        <DescriptionAttribute("Kill Password")> KILL_PASSWORD = &H4
        <DescriptionAttribute("Access Password")> ACCESS_PASSWORD = &H5
    End Enum

    Public Enum ReadTagResult As Int32
        Success = &H0
        Fail = &H1
        PartialSuccess = &H2
    End Enum

    ''' <summary>
    ''' Marked Obsolete, so every use produces a compiler warning.
    ''' </summary>
    <Obsolete()>
    Public Enum TagPresentedType As Int32
        ''' <summary>
        ''' Each NoRemoveEvent value is its partner plus &amp;H20: for example, PC_EPC is &amp;HDF
        ''' and PC_EPC_NoRemoveEvent is &amp;HFF.
        ''' </summary>
        PC_EPC = &HDF
        PC_EPC_TID = &HDE
        PC_EPC_DATA = &HDD
        PC_EPC_TID_DATA = &HDC
        PC_EPC_NoRemoveEvent = &HFF
        PC_EPC_TID_NoRemoveEvent = &HFE
        PC_EPC_DATA_NoRemoveEvent = &HFD
        PC_EPC_TID_DATA_NoRemoveEvent = &HFC
    End Enum
End Namespace
