Namespace com.cyteren

#Region "Device Settings"

    ''' <summary>
    ''' Settings description for the UM800L model: the base class gets this model's identifier enum
    ''' and a data source, and everything specific to the model lives in that enum and its
    ''' attributes.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Friend Class UM800LDeviceSettings : Inherits UHFDeviceSettingsBase

#Region "Constructors"

        ''' <summary>
        ''' Binds the settings to a data source. The enum type handed to the base is what makes
        ''' these settings UM800L-specific.
        ''' </summary>
        Public Sub New(ByVal oDataSource As DeviceDataSource)

            MyBase.New(oDataSource, GetType(UM800LSettingsConstants))

        End Sub

        Public Sub New()
            ' Passes Nothing as the data source but the same enum type, so the identifiers and
            ' their attributes are the same as with a data source.
            MyBase.New(Nothing, GetType(UM800LSettingsConstants))
        End Sub

#End Region

        ''' <summary>
        ''' Each member value is a setting identifier. Hex and decimal literals share one numbering:
        ''' &amp;H13 is 19, and REPEAT_INTERVAL follows as 20. Attributes on a member give the base
        ''' class its limits and conversion.
        ''' </summary>
        Public Enum UM800LSettingsConstants As Integer
            ''' <summary>
            ''' -1 lies outside every identifier below, so it can mark the absence of a setting.
            ''' </summary>
            UNDEFINE = -1
            <UHFDeviceSettingsBase.SettingValueInfo(1, -15, -19, 27)> _
            <UHFDeviceSettingsBase.SByteConverter()> _
            RF_POWER = &H0
            <UHFDeviceSettingsBase.SByteConverter()> _
            RF_SENSITIVITY = &H1
            GEN2_RX_DECODE = &H2
            GEN2_SESSION = &H3
            GEN2_LINK_FREQUENCY = &H4
            TRIGGER_A_SOURCE = &H5
            TRIGGER_B_SOURCE = &H6
            GEN2_TREXT = &H7
            GEN2_BEGIN_Q = &H8
            DEVICE_EVENT_MASK = &HD
            TAG_EVENT_TYPE = &HE
            ''' <summary>
            ''' The converter text pairs raw values with baud rates: a stored 9 stands for 57600 and
            ''' &amp;HFF for 115200.
            ''' </summary>
            <UHFDeviceSettingsBase.PairedValueConverter("&HFF=115200, 9=57600, 8=38400, 7=19200, 6=9600, 5=4800, 4=2400")> _
            BAUDRATE = &H10
            DEVICE_ADDRESS = &H11
            ACTIVE_MODE = &H12
            TIME_TO_REMOVE = &H13
            REPEAT_INTERVAL = 20
            HOPPING_DELAY_TIME = 21
            OUTPUT_INTERFACE = 22
            <UHFDeviceSettingsBase.SettingValueInfo(1, 0, 0, 127)> _
            WIEGAND_START_BIT = 23
            <UHFDeviceSettingsBase.SettingValueInfo(1, 26, 1, 128)> _
            WIEGAND_BITS = 24
            SCAN_TAG_MODE = 25
            ''' <summary>
            ''' SettingMergeInfo(29) points at SCAN_TAG_TIMEOUT_HIGHBYTE, whose identifier is 29, so
            ''' these two identifiers are tied to one timeout value.
            ''' </summary>
            <UHFDeviceSettingsBase.StepValueConverter(200)> _
            <UHFDeviceSettingsBase.SettingMergeInfo(29)> _
            <UHFDeviceSettingsBase.SettingValueInfo(1, 5000, 0, 13106800, False, False)> _
            SCAN_TAG_TIMEOUT = 26
            SCAN_TAG_TIMEOUT_HIGHBYTE = 29
            UHF_FREQUENCY_PROFILE_ID = &H1E
            UHF_NUMBER_OF_FREQUENCY = &H1F
            ''' <summary>
            ''' Listen time, max allocation and idle sit at &amp;H20, &amp;H22 and &amp;H24. Each is
            ''' two identifiers apart, matching the 2 given to SettingValueInfo.
            ''' </summary>
            <UHFDeviceSettingsBase.SettingValueInfo(2)> _
            UHF_FREQUENCY_LISTEN_TIME = &H20
            <UHFDeviceSettingsBase.SettingValueInfo(2)> _
            UHF_FREQUENCY_MAX_ALLOCATION = &H22
            <UHFDeviceSettingsBase.SettingValueInfo(2)> _
            UHF_FREQUENCY_IDLE = &H24
            <UHFDeviceSettingsBase.SByteConverter()> _
            UHF_FREQUENCY_RSSI = &H27
            <UHFDeviceSettingsBase.SettingValueInfo(3)> _
            <UHFDeviceSettingsBase.SettingArrayInfo(70, 3)> _
            UHF_FIRST_FREQUENCY = &H28
            ''' <summary>
            ''' Declared through the read-only info attribute, unlike every other setting here.
            ''' </summary>
            <UHFDeviceSettingsBase.SettingReadOnlyValueInfo(6)> _
            DEVICE_SERIAL_NUMBER = &HFA
            <UHFDeviceSettingsBase.SettingValueInfo(16, False)> _
            GPIO_CONFIGURES = &H100
        End Enum

    End Class

#End Region

End Namespace
