' Declares the enumerations and event delegate types that the partial UM800L component shares
' across its other parts, giving names to byte codes for GPIO roles, pins and circuit options,
' search and antenna commands, inventory modes, memory banks, trigger setup and untraceable
' settings, plus signed error codes. Several enums are tied to each other by value: SearchTagMode
' is defined from SearchTagCommand, and the public antenna-mode values equal the first three
' private ones, so a direct cast between each pair keeps its meaning.
Imports System
Imports System.Threading
Imports System.ComponentModel
Imports system.Text
Imports System.IO.Ports
Imports Microsoft.VisualBasic

Namespace CYTEREN.UHF
    Partial Public Class UM800L
        Inherits Component


#Region "Enumerations"

        ''' <summary>
        ''' Feature codes fit in a byte, with the tagged outputs in 0 to 23 and the generic GPIO
        ''' roles set apart at 61 to 63. Each antenna select line has four consecutive bits, so bit
        ''' n of the L0 group is 8 + n and of the L1 group is 12 + n; for example, AntennaL1SelBit2
        ''' is 12 + 2 = 14.
        ''' </summary>
        Enum GPIOFeatureConstants As Byte
            PowerLED = 0
            AutoModeLED = 1
            Buzzer = 2
            PWMBuzzer = 3
            RXLED = 4
            TXLED = 5
            ReadLED = 6
            WriteLED = 7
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
            GPIOOutput = 61
            GPIOInput = 62
            Disable = 63
        End Enum

        Enum GPIOInputCircuitOptionConstants As Byte
            Floating = 0
            PullUp = 1
        End Enum

        Enum GPIOOutputCircuitOptionConstants As Byte
            PushPull = 0
            OpenDrain = 1
        End Enum

        ''' <summary>
        ''' Pin numbers 0 to 15 match the enum value, so a pin index converts to this type by a
        ''' plain cast.
        ''' </summary>
        Enum GPIOPinNoConstants As Byte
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

        Enum GPIOStatusConstants As Byte
            Low = 0
            High = 1
        End Enum

        Enum InventoryInfoTypeConstants As Byte
            TagCount = 0
        End Enum

        ''' <summary>
        ''' Unlike most enums here, this one has no As Byte, so its values are Integer.
        ''' </summary>
        Enum StoreInMemoryConstants
            InRegister = &H0
            InEEPROM = &H1
            InEEPROMAndRegister = &H2
        End Enum

        ''' <summary>
        ''' Each value is taken from SearchTagCommand, so it stays equal to that command if the
        ''' command code changes.
        ''' </summary>
        Enum SearchTagMode As Byte
            StopSearch = SearchTagCommand.StopSearch
            StartSearch = SearchTagCommand.StartSearch
        End Enum

        Enum SearchTagCommand As Byte
            StopSearch = &H0
            StartSearch = &H1
            NewSearch = &H2
            AddSearch = &H3
            ''' <summary>Single-byte commands like StopSearch; no value is given for them elsewhere, so they take the next free codes.</summary>
            PauseSearch = &H4
            ResumeSearch = &H5
            ''' <summary>
            ''' The status query uses 255, set well apart from the start, stop and search codes 0 to
            ''' 5.
            ''' </summary>
            SearchStatus = &HFF
        End Enum

        ''' <summary>
        ''' Values 0 to 2 equal the first three private SelectAntennaModes, which also hold the two
        ''' set-antenna modes 3 and 4 that are not exposed here.
        ''' </summary>
        Enum SelectAntennaModeConstants
            Auto = 0
            FirstAntenna = 1
            NextAntenna = 2
        End Enum

        Private Enum SelectAntennaModes As Byte
            Auto = 0
            FirstAntenna = 1
            NextAntenna = 2
            SetAntenna = 3
            SetAntennaWithAuto = 4
        End Enum

        ''' <summary>
        ''' The mode bits combine: EPC = 1, TID = 2 and DATA = 4, and each combined name is their
        ''' Or. For example, TID_DATA is 2 Or 4 = 6 and XEPC_DATA is 1 Or 2 Or 4 = 7, while XEPC on
        ''' its own is 1 Or 2 = 3.
        ''' </summary>
        Enum InvetoryTagModeConstants As Byte
            EPC = &H1
            TID = &H2
            DATA = &H4
            XEPC = &H3
            EPC_DATA = &H5
            TID_DATA = &H6
            XEPC_DATA = &H7
        End Enum

        ''' <summary>
        ''' Banks take 0 to 5, with Invalid held at 255, the largest Byte value, so it can never
        ''' clash with a real bank.
        ''' </summary>
        Enum ResultMemBank As Byte
            Invalid = 255
            Reserved = 0
            EPC = 1
            TID = 2
            User = 3
            KillPassword = 4
            AccessPassword = 5
        End Enum

        Enum TagDataTypeConstants As Byte
            Barcode = &H0
            DataWithHeader = &H1
        End Enum

        ''' <summary>
        ''' Uses the default Integer type so that Unsupported can be -1, which a Byte cannot hold.
        ''' The supported event forms count down from 255.
        ''' </summary>
        Enum TagEventTypeConstants
            Unsupported = -1
            GNetPlus = 255
            GNetPlusWithTID = 254
            GNetPlusWithTagData = 253
            GNetPlusWithTIDAndData = 252
        End Enum

        Private Enum TestCommandConstants As Byte
            SupportDevice = &H0
            RadioReguation = &H1
        End Enum

        Enum TriggerActionConstants As Byte
            Clear = 0
            [Set] = 1
            ''' <summary>
            ''' Start is an alias of Set and shares the value 1 with it.
            ''' </summary>
            Start = [Set]
        End Enum

        Enum TriggerConfigModeConstants As Byte
            SetToRegister = 0
            SetToRegisterAndEEPROM = 1
            GetFromRegister = 2
            GetFromEEPROM = 3
            ''' <summary>The older names: the EEPROM is the reader's flash.</summary>
            SetToFlash = SetToRegisterAndEEPROM
            GetFromFlash = GetFromEEPROM
        End Enum

        Enum TriggerIDConstants As Byte
            TriggerA = 0
            TriggerB = 1
        End Enum

        Enum TriggerSourceIDConstants As Byte
            Command = 0
            TriggerPin = 1
            CoverSensor = 2
        End Enum

        ''' <summary>
        ''' The hex literals are Integer values, so &amp;HFFFFFFFF is -1 and each failure is
        ''' negative. For example, NO_MEMORY is -2, PROTOCOL_CRC is -10, CHIP_NO_RESPONSE is -16 and
        ''' the tag error block starts at &amp;HFFFFFF80 = -128. Only SUCCESS, which is 0, and the
        ''' GNETPLUS codes from &amp;H200 = 512 upward are zero or positive.
        ''' </summary>
        Enum UM800LErrorCode
            SUCCESS = &H0
            UM500_NO_ERROR = SUCCESS

            UNKNOWN = &HFFFFFFFF
            NO_MEMORY = &HFFFFFFFE
            BUSY = &HFFFFFFFD
            IO_ERROR = &HFFFFFFFC
            TIMEOUT = &HFFFFFFFB
            REQUEST = &HFFFFFFFA
            NO_MESSAGE = &HFFFFFFF9
            PARAMETER = &HFFFFFFF8
            PROTOCOL = &HFFFFFFF7
            PROTOCOL_CRC = &HFFFFFFF6

            CHIP_NO_RESPONSE = &HFFFFFFF0
            CHIP_HEADER = &HFFFFFFEF
            CHIP_PREAMBLE = &HFFFFFFEE
            CHIP_RX_COUNT = &HFFFFFFED
            CHIP_CRC = &HFFFFFFEC
            CHIP_FIFO = &HFFFFFFEB
            CHIP_REFLECTED_POWER = &HFFFFFFEA
            CHIP_BUS_PINS = &HFFFFFFE9
            CHIP_ENABLE_PIN = &HFFFFFFE8
            CHIP_CRYSTAL = &HFFFFFFE7
            CHIP_LOCK_PLL = &HFFFFFFE6
            CHIP_RF_POWER_OFF = &HFFFFFFE5

            ''' <summary>
            ''' GEN2_REQUEST equals REQUEST and GEN2_PARAM equals PARAMETER, so ToString on either
            ''' value may return either name.
            ''' </summary>
            GEN2_REQUEST = &HFFFFFFFA
            GEN2_PARAM = &HFFFFFFF8
            GEN2_SELECT = &HFFFFFFDF
            GEN2_ACCESS = &HFFFFFFDE
            GEN2_REQRN = &HFFFFFFDD
            GEN2_CHANNEL_TIMEOUT = &HFFFFFFDC
            GEN2_PC_LENGTH_ERROR = &HFFFFFFDB
            GEN2_WRITE_CHECK_ERROR = &HFFFFFFDA
            GEN2_HANDLE_ERROR = &HFFFFFFD9
            GEN2_ACK_NO_EPC = &HFFFFFFD8
            GEN2_CANNOT_ACCESS_TAG = &HFFFFFFD7

            'Gen2 - ErrorMessage
            GEN2_NOT_COVERED = &HFFFFFF80
            GEN2_NO_SUPPORTED = &HFFFFFF81
            GEN2_PRIVILEGES = &HFFFFFF82
            GEN2_MEMOORY_OVERRUN = &HFFFFFF83
            GEN2_MEMORY_LOCK = &HFFFFFF84
            GEN2_CRYPTO = &HFFFFFF85
            GEN2_NOT_ENCAPSULATED = &HFFFFFF86
            GEN2_BUFFER_OVERFLOW = &HFFFFFF87
            GEN2_SECUREITY_TIMEOUT = &HFFFFFF88
            GEN2_ERROR_NO_POWER = &HFFFFFF8B
            GEN2_ERROR_UNKNOWN = &HFFFFFF8F

            SLR900_INVALID_PASSWORD = &HFFFFFF90
            SLR900_BATTERY = &HFFFFFF92
            SLR900_INVALID_COMMAND = &HFFFFFF93
            SLR900_EEPROM_BUSY = &HFFFFFF96

            GNETPLUS_UNKNOWN = &H200
            GNETPLUS_PORTCLOSE = &H201
            GNETPLUS_TIMEOUT = &H202
            GNETPLUS_LOSTBYTE = &H203
            GNETPLUS_OUTOFSIZE = &H204
            GNETPLUS_GNETCHKERR = &H205
            GNETPLUS_WAITCMDDONE = &H206
            GNETPLUS_USERCANCEL = &H207
        End Enum

        ''' <summary>
        ''' Both untraceable enums use two-bit codes 0 to 3, with 3 named RFU.
        ''' </summary>
        Enum UntraceableHideTIDConstants As Byte
            None = 0
            Some = 1
            All = 2
            RFU = 3
        End Enum

        Enum UntraceableRangeConstants As Byte
            Normal = 0
            ''' <summary>
            ''' Gives the readable text that ComponentModel-based display reads through
            ''' DescriptionAttribute, instead of the member name.
            ''' </summary>
            <Description("Toggle Temporarily")>
            ToggleTemporarily = 1
            Reduced = 2
            RFU = 3
        End Enum
#End Region

        ''' <summary>
        ''' Every handler takes the raising object first and then its event payload, in the usual
        ''' .NET event shape.
        ''' </summary>
        Public Delegate Sub OnDeviceEventHandler(ByVal sender As Object, ByVal oDeviceEvent As DeviceEventArgsBase)
        Public Delegate Sub OnInventoryInfoHandler(ByVal sender As Object, ByVal oInfo As UM800L.InventoryInfoBase)
        Public Delegate Sub OnNewTagHandler(ByVal sender As Object, ByVal oTagInfo As TagInfo)
        Public Delegate Sub OnRemoveTagHandler(ByVal sender As Object, ByVal oTagInfo As TagInfo)
        Public Delegate Sub OnSensorEventHandler(ByVal sender As Object, ByVal oSersorEvent As SersorEventArgsBase)

    End Class
End Namespace
