' Defines the setting identifiers for one reader model, with attributes attaching value info,
' array info and converters to individual settings. It hands the enum type to
' UHFDeviceSettingsBase together with an optional data source. The nested converter packs an RF
' power level between -19 and 0 into a register byte and unpacks it again. Bits 3 and 4 of that
' byte hold a step of 6 levels, and bits 0 to 2 hold the remainder.
Namespace CYTEREN.UHF

<DebuggerNonUserCode()> _
Public Class UHF860DeviceSettings
  Inherits UHFDeviceSettingsBase

  Public Enum UHF860SettingsConstants
    UNDEFINE = -1
    <SettingValueInfo(1, -15, -19, 0)> <UHF860RFPowerConverter()> RF_POWER = 0
    <SByteConverter()> RF_SENSITIVITY = 1
    GEN2_RX_DECODE = 2
    GEN2_SESSION = 3
    GEN2_LINK_FREQUENCY = 4
    <SettingValueInfo(2)> SCAN_ANTENNA_1To4_SEQUENCE = 5
    GEN2_TREXT = 7
    GEN2_BEGIN_Q = 8
    <SettingValueInfo(2)> SCAN_ANTENNA_5To8_SEQUENCE = 9
    <SettingValueInfo(6)> SECURITY_CODE = 10
    SCAN_TAG_DETECTABLE_TYPE = 11
    ''' <summary>
    ''' The converter string pairs stored codes with baud rates, for example 9 with 57600 and
    ''' &amp;HFF with 115200.
    ''' </summary>
    <PairedValueConverter("&HFF=115200, 9=57600, 8=38400, 7=19200, 6=9600, 5=4800, 4=2400")> BAUDRATE = 16
    DEVICE_ADDRESS = 17
    ACTIVE_MODE = 18
    TIME_TO_REMOVE = 19
    REPEAT_INTERVAL = 20
    HOPPING_DELAY_TIME = 21
    OUTPUT_INTERFACE = 22
    <SettingValueInfo(1, 0, 0, 127)> OUTPUT_WIEGAND_START_BIT = 23
    <SettingValueInfo(1, 26, 1, 128)> OUTPUT_WIEGAND_BITS = 24
    SCAN_TAG_MODE = 25
    <SettingValueInfo(1, 5000, 0, 13106800, False, False)> _
      <StepValueConverter(200)> <SettingMergeInfo(SCAN_TAG_TIMEOUT_HIGHBYTE)> SCAN_TAG_TIMEOUT = 26
    OUTPUT_EPC_HALF_BYTE_START = 27
    OUTPUT_EPC_HALF_BYTE_LENGTH = 28
    SCAN_TAG_TIMEOUT_HIGHBYTE = 29
    UHF_FREQUENCY_PROFILE_ID = 30
    UHF_NUMBER_OF_FREQUENCY = 31
    <SettingValueInfo(2)> UHF_FREQUENCY_LISTEN_TIME = 32
    <SettingValueInfo(2)> UHF_FREQUENCY_MAX_ALLOCATION = 34
    <SettingValueInfo(2)> UHF_FREQUENCY_IDLE = 36
    <SettingValueInfo(3)> <SettingArrayInfo(53, 4)> UHF_FIRST_FREQUENCY = 38
    <SettingArrayInfo(53, 4), SByteConverter()> UHF_FREQUENCY_RSSI = 41
    <SByteConverter()> UHF_FREQUENCY_RSSI_ON_HEAD = 39
    <SettingValueInfo(3)> <SettingArrayInfo(70, 3)> UHF_RSSI_ON_HEAD_FIRST_FREQUENCY = 40
    <SettingReadOnlyValueInfo(6)> DEVICE_SERIAL_NUMBER = 250
  End Enum

  Public Sub New(ByVal oDataSource As DeviceDataSource)
    MyBase.New(oDataSource, GetType(UHF860SettingsConstants))
  End Sub

  Public Sub New()
    MyBase.New(Nothing, GetType(UHF860SettingsConstants))
  End Sub

  <DebuggerNonUserCode()> _
  Public Class UHF860RFPowerConverter
    Inherits ValueConverterBase

    ''' <summary>
    ''' The packed result never exceeds 23, so the final mask only narrows the type; for instance,
    ''' -14 packs to 18.
    ''' </summary>
    Public Overrides Function ToOriginal(ByVal Value As Byte) As Byte
      ' The low byte is read as a signed value, so 242 becomes -14.
      Return ((ToOriginal((CInt(Value) Xor 128) - 128) And Byte.MaxValue))
    End Function

    Public Overrides Function ToValue(ByVal RegisterValue As Byte) As Byte
      ' The unpacked level is negative, and the mask wraps it back into a byte: 18 gives -14,
      ' which is stored as 242.
      Return ((ToValue(CInt(RegisterValue)) And Byte.MaxValue))
    End Function

    Public Overrides Function ToOriginal(ByVal Value As Integer) As Integer
      Dim iRet As Integer
      Dim iVal, iRng As Integer

      ' Levels below -19 or above 0 are clamped before packing.
      If (Value < -19) Then
        Value = -19
      Else
        If (Value > 0) Then
          Value = 0
        End If
      End If
      iVal = -Value
      ' The step count is capped at 2 so the remainder can reach 7. For example, -14 gives step 2
      ' and remainder 2, which is 18, and -19 gives step 2 and remainder 7, which is 23.
      iRng = Int(iVal / 6)
      If iRng > 2 Then iRng = 2
      iRet = (iRng << 3) + (iVal - iRng * 6)

      Return iRet
    End Function

    Public Overrides Function ToValue(ByVal RegisterValue As Integer) As Integer
      Dim iRet As Integer
      Dim iVal, iRng As Integer

      iVal = CByte(RegisterValue)
      ' Bits above 4 are ignored, and a step field of 3 is read as the lowest level, -19.
      iRng = (iVal >> 3) And 3
      iVal = iVal And 7
      If iRng = 3 Then
        iRng = 2
        iVal = 7
      End If
      ' For example, 18 gives -(2 × 6) - 2 = -14, the inverse of the Integer ToOriginal.
      iRet = (iRng * -6) - iVal

      Return iRet
    End Function

    Public Overrides Function ToOriginal(ByVal Value As Long) As Long
      Dim iVal As Integer = Value

      ' The Long overloads narrow to Integer and reuse the Integer conversion.
      Return ToOriginal(iVal)
    End Function

    Public Overrides Function ToValue(ByVal RegisterValue As Long) As Long
      Dim iVal As Integer = RegisterValue

      Return ToValue(iVal)
    End Function

  End Class

End Class

End Namespace
