' Names the setting identifiers of UM800L-series readers and passes that enum type to
' UHFDeviceSettingsBase from both constructors, with or without a DeviceDataSource. Each member's
' value is its identifier, and attributes attach per-setting metadata such as SByte conversion,
' paired values, ranges and array layout.
Namespace CYTEREN.UHF
''' <summary>
''' 继承此基类的快速属性只能在设备讯息确定后才能可用
''' </summary>
<System.Diagnostics.DebuggerNonUserCode()> _
Public Class UM800LDeviceSettings
    Inherits UHFDeviceSettingsBase

    Public Sub New(ByVal oDataSource As DeviceDataSource)
        MyBase.New(oDataSource, GetType(UM800LSettingsConstants))
    End Sub

    ''' <summary>
    ''' Passes Nothing as the data source but still supplies the same enum type.
    ''' </summary>
    Public Sub New()
        MyBase.New(Nothing, GetType(UM800LSettingsConstants))
    End Sub

    ''' <summary>
    ''' The identifiers are not contiguous: for instance 32 is followed by 34 and 34 by 36, after
    ''' members marked SettingValueInfo(2).
    ''' </summary>
    Public Enum UM800LSettingsConstants
        UNDEFINE = -1
        <SettingValueInfo(1, -15, -19, 27), SByteConverter()> RF_POWER = 0

        <SByteConverter()> RF_SENSITIVITY = 1
        GEN2_RX_DECODE = 2
        GEN2_SESSION = 3
        GEN2_LINK_FREQUENCY = 4
        TRIGGER_A_SOURCE = 5
        TRIGGER_B_SOURCE = 6
        GEN2_TREXT = 7
        GEN2_BEGIN_Q = 8
        DEVICE_EVENT_MASK = 13
        TAG_EVENT_TYPE = 14

        ''' <summary>
        ''' The converter text pairs each raw code with a baud rate, for instance 6 with 9600 and
        ''' &amp;HFF with 115200.
        ''' </summary>
        <PairedValueConverter("&HFF=115200, 9=57600, 8=38400, 7=19200, 6=9600, 5=4800, 4=2400")> BAUDRATE = 16
        DEVICE_ADDRESS = 17
        ACTIVE_MODE = 18
        TIME_TO_REMOVE = 19
        REPEAT_INTERVAL = 20
        HOPPING_DELAY_TIME = 21
        OUTPUT_INTERFACE = 22

        <SettingValueInfo(1, 0, 0, 127)> WIEGAND_START_BIT = 23

        <SettingValueInfo(1, 26, 1, 128)> WIEGAND_BITS = 24
        SCAN_TAG_MODE = 25

        ''' <summary>
        ''' The timeout has a separate high-byte identifier at 29, named in SettingMergeInfo, rather
        ''' than taking the identifiers right after 26.
        ''' </summary>
        <SettingValueInfo(1, 5000, 0, 13106800, False, False), StepValueConverter(200), SettingMergeInfo(SCAN_TAG_TIMEOUT_HIGHBYTE)> SCAN_TAG_TIMEOUT = 26
        SCAN_TAG_TIMEOUT_HIGHBYTE = 29


        UHF_FREQUENCY_PROFILE_ID = 30
        UHF_NUMBER_OF_FREQUENCY = 31
        <SettingValueInfo(2)>
        UHF_FREQUENCY_LISTEN_TIME = 32
        <SettingValueInfo(2)>
        UHF_FREQUENCY_MAX_ALLOCATION = 34
        <SettingValueInfo(2)>
        UHF_FREQUENCY_IDLE = 36
        <SByteConverter()>
        UHF_FREQUENCY_RSSI = 39
        <SettingValueInfo(3), SettingArrayInfo(70, 3)>
        UHF_FIRST_FREQUENCY = 40

        <SettingReadOnlyValueInfo(6)> DEVICE_SERIAL_NUMBER = 250

        <SettingValueInfo(16, False)> GPIO_CONFIGURES = 256
    End Enum
End Class
End Namespace
