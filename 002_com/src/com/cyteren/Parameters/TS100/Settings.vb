Imports com.cyteren.Extensions

Namespace com.cyteren.Parameters.TS100
Public Class Settings
    Inherits SettingsBase

#Region "Constants"
    Public Const KeyboardPrefixMaxByteLength As Integer = 16
    Public Const KeyboardSuffixMaxByteLength As Integer = 16
    Public Const DeactivePrefixByteLength As Integer = 2
    Public Const ReactivePrefixByteLength As Integer = 2
    Public Const TransformEpcPrefixByteLength As Integer = 2
#End Region

#Region "Settings Item Value"
    Public Property RfPower() As Integer
    ''' <summary>
    ''' Returns the helper's verdict without touching instance state, so a caller can check a
    ''' candidate value before assigning RfPower.
    ''' </summary>
    Friend Shared Function RfPowerValid(ByVal rfPower As Integer) As CheckValidResult
        Return RfPowerCommon.CheckIsValid(rfPower)
    End Function
    Friend Shared Function RfPowerToByte(ByVal rfPower As Integer) As Byte
        Return RfPowerCommon.ValueToByte(rfPower)
    End Function
    Friend Shared Function ByteToRfPower(ByVal eepromByte As Byte) As Integer
        Return RfPowerCommon.ByteToValue(eepromByte)
    End Function

    ''' <summary>
    ''' Kept whole in byte 1. The encoder and decoder each work on that single byte and need no
    ''' earlier value.
    ''' </summary>
    Public Property RfSensitivity() As RfSensitivityLevel
    Friend Shared Function RfSensitivityValid(ByVal rfSensitivity As RfSensitivityLevel) As CheckValidResult
        Return RfSensitivityCommon.CheckIsValid(rfSensitivity)
    End Function
    Friend Shared Function RfSensitivityToByte(ByVal rfSensitivity As RfSensitivityLevel) As Byte
        Return RfSensitivityCommon.ValueToByte(rfSensitivity)
    End Function
    Friend Shared Function ByteToRfSensitivity(ByVal eepromByte As Byte) As RfSensitivityLevel
        Dim rfSensitivity As SByte = RfSensitivityCommon.ByteToValue(eepromByte)
        Return rfSensitivity
    End Function

    ''' <summary>
    ''' Created when the instance is built, so Profile is not Nothing before the first EEPROM load.
    ''' Only code inside this class can replace it, which SetAllPropertiesWithEEPROMBytes does when
    ''' it decodes the 220-byte block.
    ''' </summary>
    Private _Profile As New Profile
    Public Property Profile() As Profile
        Get
            Return _Profile
        End Get
        Private Set(ByVal value As Profile)
            _Profile = value
        End Set
    End Property
    ''' <summary>
    ''' Takes a block of bytes rather than one byte. The caller passes the 220 bytes starting at
    ''' offset 0x1E.
    ''' </summary>
    Friend Shared Function BytesToProfile(ByVal bytes As Byte()) As Profile
        Return ProfileCommon.BytesToValue(bytes)
    End Function

    ''' <summary>
    ''' Kept whole in byte 8. The constructor default is 4.
    ''' </summary>
    Public Property QValue() As Integer
    Friend Shared Function QValueValid(ByVal qValue As Integer) As CheckValidResult
        Return QValueCommon.CheckIsValid(qValue)
    End Function
    Friend Shared Function QValueToByte(ByVal qValue As Integer) As Byte
        Return QValueCommon.ValueToByte(qValue)
    End Function
    Friend Shared Function ByteToQValue(ByVal eepromByte As Byte) As Integer
        Return QValueCommon.ByteToValue(eepromByte)
    End Function

    ''' <summary>
    ''' Session and Target share EEPROM byte 3. Their encoders therefore take the byte's current
    ''' value and are applied one after the other.
    ''' </summary>
    Public Property Session() As Session
    Friend Shared Function SessionValid(ByVal session As Session) As CheckValidResult
        Return SessionCommon.CheckIsValid(session)
    End Function
    ''' <summary>
    ''' originalByteValue is the present content of byte 3. The returned byte is what gets stored,
    ''' so the Target encoder that runs next receives whatever this call produced.
    ''' </summary>
    Friend Shared Function SessionToByte(ByVal session As Session, ByVal originalByteValue As Byte) As Byte
        Return SessionCommon.ValueToByte(session, originalByteValue)
    End Function
    Friend Shared Function ByteToSession(ByVal eepromByte As Byte) As Session
        ' The decoder yields a Byte that is converted implicitly to the enum on return. Target,
        ' RxDecode, LinkFrequency, PostDataDelimiter, OutputFormat and TagProtection use the same
        ' pattern.
        Dim session As Byte = SessionCommon.ByteToValue(eepromByte)
        Return session
    End Function

    Public Property Target() As Target
    Friend Shared Function TargetValid(ByVal target As Target) As CheckValidResult
        Return TargetCommon.CheckIsValid(target)
    End Function
    Friend Shared Function TargetToByte(ByVal target As Target, ByVal originalByteValue As Byte) As Byte
        Return TargetCommon.ValueToByte(target, originalByteValue)
    End Function
    Friend Shared Function ByteToTarget(ByVal eepromByte As Byte) As Target
        Dim target As Byte = TargetCommon.ByteToValue(eepromByte)
        Return target
    End Function

    ''' <summary>
    ''' Takes both values at once, apart from the single-value checks, so the helper can judge the
    ''' Session and Target combination.
    ''' </summary>
    Friend Shared Function SessionAndTargetValid(ByVal session As Session, ByVal target As Target) As CheckValidResult
        Return SessionCommon.SessionAndTargetValid(session, target)
    End Function

    ''' <summary>
    ''' Kept in byte 0x13. The constructor default is 5.
    ''' </summary>
    Public Property TagRemovedThreshold() As Integer
    Friend Shared Function TagRemovedThresholdValid(ByVal tagRemovedThreshold As Integer) As CheckValidResult
        Return TagRemovedThresholdCommon.CheckIsValid(tagRemovedThreshold)
    End Function
    Friend Shared Function TagRemovedThresholdToByte(ByVal tagRemovedThreshold As Integer) As Byte
        Return TagRemovedThresholdCommon.ValueToByte(tagRemovedThreshold)
    End Function
    Friend Shared Function ByteToTagRemoveThreshold(ByVal eepromByte As Byte) As Integer
        Return TagRemovedThresholdCommon.ByteToValue(eepromByte)
    End Function

    ''' <summary>
    ''' Kept in byte 0x15. The constructor default is 0.
    ''' </summary>
    Public Property InventoryRoundInterval() As Integer
    Friend Shared Function InventoryRoundIntervalValid(ByVal inventoryRoundInterval As Integer) As CheckValidResult
        Return InventoryRoundIntervalCommon.CheckIsValid(inventoryRoundInterval)
    End Function
    Friend Shared Function InventoryRoundIntervalToByte(ByVal inventoryRoundInterval As Integer) As Byte
        Return InventoryRoundIntervalCommon.ValueToByte(inventoryRoundInterval)
    End Function
    Friend Shared Function ByteToInventoryRoundInterval(ByVal eepromByte As Byte) As Integer
        Return InventoryRoundIntervalCommon.ByteToValue(eepromByte)
    End Function

    Public Property RxDecode() As RxDecodeType
    Friend Shared Function RxDecodeValid(ByVal rxDecode As RxDecodeType) As CheckValidResult
        Return RxDecodeCommon.CheckIsValid(rxDecode)
    End Function
    Friend Shared Function RxDecodeToByte(ByVal rxDecode As RxDecodeType) As Byte
        Return RxDecodeCommon.ValueToByte(rxDecode)
    End Function
    Friend Shared Function ByteToRxDecode(ByVal eepromByte As Byte) As RxDecodeType
        Dim rxDecode As Byte = RxDecodeCommon.ByteToValue(eepromByte)
        Return rxDecode
    End Function

    ''' <summary>
    ''' Kept in byte 4. The constructor default is LF_256kHz.
    ''' </summary>
    Public Property LinkFrequency() As LinkFrequencyType
    Friend Shared Function LinkFrequencyValid(ByVal linkFrequency As LinkFrequencyType) As CheckValidResult
        Return LinkFrequencyCommon.CheckIsValid(linkFrequency)
    End Function
    Friend Shared Function LinkFrequencyToByte(ByVal linkFrequency As LinkFrequencyType) As Byte
        Return LinkFrequencyCommon.ValueToByte(linkFrequency)
    End Function
    Friend Shared Function ByteToLinkFrequency(ByVal eepromByte As Byte) As LinkFrequencyType
        Dim linkFrequency As Byte = LinkFrequencyCommon.ByteToValue(eepromByte)
        Return linkFrequency
    End Function

    ''' <summary>
    ''' Stored whole in byte 0x11. The default is 0.
    ''' </summary>
    Public Property DeviceId() As Byte
    Friend Shared Function DeviceIdValid(ByVal DeviceId As Byte) As CheckValidResult
        Return DeviceIdCommon.CheckIsValid(DeviceId)
    End Function
    Friend Shared Function DeviceIdToByte(ByVal DeviceId As Byte) As Byte
        Return DeviceIdCommon.ValueToByte(DeviceId)
    End Function
    Friend Shared Function ByteToDeviceId(ByVal eepromByte As Byte) As Byte
        Dim deviceId As Byte = DeviceIdCommon.ByteToValue(eepromByte)
        Return deviceId
    End Function

    ''' <summary>
    ''' From here on the helpers are the TS100Series variants rather than the Common ones. This
    ''' value is kept in byte 0xA.
    ''' </summary>
    Public Property BuzzerOperationMode() As BuzzerOperationMode
    Friend Shared Function BuzzerOperationModeValid(ByVal buzzerOperationMode As BuzzerOperationMode) As CheckValidResult
        Return BuzzerOperationModeTS100Series.CheckIsValid(buzzerOperationMode)
    End Function
    Friend Shared Function BuzzerOperationModeToByte(ByVal buzzerOperationMode As BuzzerOperationMode) As Byte
        Return BuzzerOperationModeTS100Series.ValueToByte(buzzerOperationMode)
    End Function
    Friend Shared Function ByteToBuzzerOperationMode(ByVal eepromByte As Byte) As BuzzerOperationMode
        Dim buzzerOperationMode As BuzzerOperationMode = BuzzerOperationModeTS100Series.ByteToValue(eepromByte)
        Return buzzerOperationMode
    End Function

    ''' <summary>
    ''' Encoded into byte 0x14. The constructor default is 254.
    ''' </summary>
    Public Property TagPresentedRepeatInterval() As Integer
    Friend Shared Function TagPresentedRepeatIntervalValid(ByVal tagPresentedRepeatInterval As Integer) As CheckValidResult
        Return TagPresentedRepeatIntervalTS100Series.CheckIsValid(tagPresentedRepeatInterval)
    End Function
    Friend Shared Function TagPresentedRepeatIntervalToByte(ByVal tagPresentedRepeatInterval As Integer) As Byte
        Return TagPresentedRepeatIntervalTS100Series.ValueToByte(tagPresentedRepeatInterval)
    End Function
    Friend Shared Function ByteToTagPresentedRepeatInterval(ByVal eepromByte As Byte) As Integer
        Return TagPresentedRepeatIntervalTS100Series.ByteToValue(eepromByte)
    End Function

    ''' <summary>
    ''' Holds a BaseEvent object rather than an enum, so the decoder can return different
    ''' subclasses. The default is a TagPresentedEvent built with two False arguments.
    ''' </summary>
    Public Property EventType() As BaseEvent
    Friend Shared Function EventTypeValid(ByVal eventType As BaseEvent) As CheckValidResult
        Return EventTypeTS100Series.CheckIsValid(eventType)
    End Function
    Friend Shared Function ByteToEventType(ByVal eepromByte As Byte) As BaseEvent
        Dim eventType As BaseEvent = EventTypeTS100Series.ByteToValue(eepromByte)

        '古いFW(v2.x)の為に、Event typeに応じて返り値を変えます。
        If TypeOf eventType Is TagPresentedEventTS100 Then
            ' The TagPresentedEventTS100 instance is handed to the TagPresentedEvent constructor,
            ' so its data goes into the returned general event object.
            eventType = New TagPresentedEvent(DirectCast(eventType, TagPresentedEventTS100))
        ElseIf TypeOf eventType Is TagPresentedEventExTS100 Then
            ' A fresh TagPresentedEventEx is built with no arguments, so nothing from the decoded
            ' TagPresentedEventExTS100 is carried over. Any other subclass is returned exactly as
            ' decoded.
            eventType = New TagPresentedEventEx()
        End If

        Return eventType
    End Function
    Friend Shared Function EventTypeToByte(ByVal eventType As BaseEvent) As Byte
        Return EventTypeTS100Series.ValueToByte(eventType)
    End Function

    Public Property InventoryActiveMode() As ActiveMode
    Friend Shared Function InventoryActiveModeValid(ByVal activeMode As ActiveMode) As CheckValidResult
        ' The enum is narrowed with CByte before it reaches the helper, which works on raw byte
        ' values. The setting is kept in byte 0x12.
        Return InventoryActiveModeTS100Series.CheckIsValid(CByte(activeMode))
    End Function
    Friend Shared Function InventoryActiveModeToByte(ByVal activeMode As ActiveMode) As Byte
        Return InventoryActiveModeTS100Series.ValueToByte(CByte(activeMode))
    End Function
    Friend Shared Function ByteToInventoryActiveMode(ByVal eepromByte As Byte) As ActiveMode
        Return InventoryActiveModeTS100Series.ByteToValue(eepromByte)
    End Function

    ''' <summary>
    ''' One object carries an Auto flag, a KeyboardSimulation value and a Stream set. All three are
    ''' packed into the single byte 0x16.
    ''' </summary>
    Public Property OutputInterfaces() As OutputInterfaces
    Friend Shared Function OutputInterfacesValid(ByVal outputInterfaces As OutputInterfaces) As CheckValidResult
        ' The helper works on HashSet(Of Byte), so each OutputInterface is converted to its byte
        ' value. Duplicate values collapse, and an empty Stream gives an empty set.
        Dim interfaces As New HashSet(Of Byte)()
        For Each [interface] In outputInterfaces.Stream
            interfaces.Add([interface])
        Next

        Return OutputInterfacesTS100Series.CheckIsValid(outputInterfaces.Auto, outputInterfaces.KeyboardSimulation, interfaces)
    End Function
    Friend Shared Function OutputInterfacesToByte(ByVal outputInterfaces As OutputInterfaces) As Byte
        Dim interfaces As New HashSet(Of Byte)()
        For Each [interface] In outputInterfaces.Stream
            interfaces.Add([interface])
        Next

        ' Uses the same conversion as the validity check. The helper then packs Auto,
        ' KeyboardSimulation and the interface set into one byte.
        Return OutputInterfacesTS100Series.ValueToByte(outputInterfaces.Auto, outputInterfaces.KeyboardSimulation, interfaces)
    End Function
    ''' <summary>
    ''' Unlike the function overload below, this overload does not hand back the decoded Auto flag.
    ''' It also adds into a set supplied by the caller instead of creating one, so that set must
    ''' already exist and any entries it holds remain.
    ''' </summary>
    Friend Shared Sub ByteToOutputInterfaces(ByVal eepromByte As Byte, ByRef keyboardSimulation As KeyboardSimulation, ByRef outputInterfaces As HashSet(Of OutputInterface))
        Dim auto As Boolean = False
        Dim _keyboardSimulation As Byte = 0
        Dim interfaces As New HashSet(Of Byte)()
        OutputInterfacesTS100Series.ByteToValue(eepromByte, auto, _keyboardSimulation, interfaces)

        keyboardSimulation = _keyboardSimulation
        For Each [interface] In interfaces
            outputInterfaces.Add([interface])
        Next
    End Sub
    ''' <summary>
    ''' Builds a new OutputInterfaces from byte 0x16. Each decoded byte is converted back to
    ''' OutputInterface when it is added to Stream.
    ''' </summary>
    Friend Shared Function ByteToOutputInterfaces(ByVal eepromByte As Byte) As OutputInterfaces
        Dim preOptions As New OutputInterfaces()

        Dim auto As Boolean = False
        Dim keyboardSimulation As Byte = 0
        Dim interfaces As New HashSet(Of Byte)()
        OutputInterfacesTS100Series.ByteToValue(eepromByte, auto, keyboardSimulation, interfaces)

        preOptions.Auto = auto
        preOptions.KeyboardSimulation = keyboardSimulation
        For Each [interface] In interfaces
            preOptions.Stream.Add([interface])
        Next

        Return preOptions
    End Function

    ''' <summary>
    ''' UsbInterface and BleEnabled share byte 6. As with Session and Target, the BleEnabled encoder
    ''' receives the byte the UsbInterface encoder just produced.
    ''' </summary>
    Public Property UsbInterface() As UsbInterface
    Friend Shared Function UsbInterfaceValid(ByVal usbInterface As UsbInterface) As CheckValidResult
        Return USBInterfaceTS100Series.CheckIsValid(usbInterface)
    End Function
    Friend Shared Function UsbInterfaceToByte(ByVal usbInterface As UsbInterface, ByVal originalByteValue As Byte) As Byte
        Return USBInterfaceTS100Series.ValueToByte(usbInterface, originalByteValue)
    End Function
    Friend Shared Function ByteToUsbInterface(ByVal eepromByte As Byte) As UsbInterface
        Dim usbInterface As UsbInterface = USBInterfaceTS100Series.ByteToValue(eepromByte)
        Return usbInterface
    End Function

    ''' <summary>
    ''' The Boolean lives in byte 6 next to UsbInterface. The constructor default is True.
    ''' </summary>
    Public Property BleEnabled() As Boolean
    Friend Shared Function BleEnabledValid(ByVal BleEnabled As Boolean) As CheckValidResult
        Return BleEnabledTS100Series.CheckIsValid(BleEnabled)
    End Function
    Friend Shared Function BleEnabledToByte(ByVal BleEnabled As Boolean, ByVal originalByteValue As Byte) As Byte
        Return BleEnabledTS100Series.ValueToByte(BleEnabled, originalByteValue)
    End Function
    Friend Shared Function ByteToBleEnabled(ByVal eepromByte As Byte) As Boolean
        Dim ble As Boolean = BleEnabledTS100Series.ByteToValue(eepromByte)
        Return ble
    End Function

    ''' <summary>
    ''' A set of TagDataEncodeType values packed into byte 0x17. The default set holds only
    ''' RAW_DATA.
    ''' </summary>
    Public Property Filter() As HashSet(Of TagDataEncodeType)
    Friend Shared Function FilterValid(ByVal filter As HashSet(Of TagDataEncodeType)) As CheckValidResult
        ' Converts the enum set to bytes for the helper. An empty filter reaches the helper as an
        ' empty set, and the helper decides whether that passes.
        Dim tagDataEncodeTypesHashSet As New HashSet(Of Byte)
        For Each filterElement In filter
            tagDataEncodeTypesHashSet.Add(filterElement)
        Next

        Return FilterTS100Series.CheckIsValid(tagDataEncodeTypesHashSet)
    End Function
    Friend Shared Function FilterToByte(ByVal filter As HashSet(Of TagDataEncodeType)) As Byte
        Dim tagDataEncodeTypesHashSet As New HashSet(Of Byte)
        For Each filterElement In filter
            tagDataEncodeTypesHashSet.Add(filterElement)
        Next

        Return FilterTS100Series.ValueToByte(tagDataEncodeTypesHashSet)
    End Function
    Friend Shared Function ByteToFilter(ByVal eepromByte As Byte) As HashSet(Of TagDataEncodeType)
        ' The helper returns the set of byte codes it finds in the EEPROM byte. Each code is then
        ' converted implicitly to TagDataEncodeType as it is added.
        Dim filterBytes As HashSet(Of Byte) = FilterTS100Series.ByteToValue(eepromByte)

        Dim filter As New HashSet(Of TagDataEncodeType)()
        For Each filterByte In filterBytes
            filter.Add(filterByte)
        Next

        Return filter
    End Function

    ''' <summary>
    ''' BarcodeReadFormat, TagProtection and TransformEpcState all live in byte 0xC. Each encoder
    ''' therefore gets the byte as the previous one left it.
    ''' </summary>
    Public Property BarcodeReadFormat() As BarcodeType
    Friend Shared Function BarcodeReadFormatValid(ByVal barcodeReadFormat As BarcodeType) As CheckValidResult
        Return BarcodeReadFormatTS100Series.CheckIsValid(barcodeReadFormat)
    End Function
    Friend Shared Function BarcodeReadFormatToByte(ByVal barcodeType As BarcodeType, ByVal originalByteValue As Byte) As Byte
        Return BarcodeReadFormatTS100Series.ValueToByte(barcodeType, originalByteValue)
    End Function
    Friend Shared Function ByteToBarcodeType(ByVal eepromByte As Byte) As BarcodeType
        Dim barcodeType As BarcodeType = BarcodeReadFormatTS100Series.ByteToValue(eepromByte)
        Return barcodeType
    End Function

    ''' <summary>
    ''' Shares byte 0x18 with PostDataDelimiter, so its encoder also takes the byte's current value.
    ''' The default set holds only EPC.
    ''' </summary>
    Public Property TagMemorySelection() As HashSet(Of MemoryBankSelection)
    Friend Shared Function TagMemorySelectionValid(ByVal tagMemorySelection As HashSet(Of MemoryBankSelection)) As CheckValidResult
        Dim tagMemorySelectionHashSet As New HashSet(Of Byte)
        For Each tagData In tagMemorySelection
            tagMemorySelectionHashSet.Add(tagData)
        Next

        Return TagMemorySelectionTS100Series.CheckIsValid(tagMemorySelectionHashSet)
    End Function
    Friend Shared Function TagMemorySelectionToByte(ByVal tagMemorySelection As HashSet(Of MemoryBankSelection), ByVal originalByteValue As Byte) As Byte
        Dim tagMemorySelectionHashSet As New HashSet(Of Byte)
        For Each tagData In tagMemorySelection
            tagMemorySelectionHashSet.Add(tagData)
        Next

        Return TagMemorySelectionTS100Series.ValueToByte(tagMemorySelectionHashSet, originalByteValue)
    End Function
    Friend Shared Function ByteToTagMemorySelection(ByVal eepromByte As Byte) As HashSet(Of MemoryBankSelection)
        Dim tagMemorySelectionBytes As HashSet(Of Byte) = TagMemorySelectionTS100Series.ByteToValue(eepromByte)

        Dim tagMemorySelection As New HashSet(Of MemoryBankSelection)()
        For Each tagMemorySelectionByte In tagMemorySelectionBytes
            tagMemorySelection.Add(tagMemorySelectionByte)
        Next

        Return tagMemorySelection
    End Function

    ''' <summary>
    ''' A fixed 16-byte buffer, since upper bound 16 - 1 gives 16 elements in VB. The property never
    ''' replaces this array; it only overwrites the contents.
    ''' </summary>
    Private _Prefix(KeyboardPrefixMaxByteLength - 1) As Byte
    Public Property Prefix() As Byte()
        Get
            ' Returns the buffer itself, so changing an element of the returned array changes the
            ' setting directly.
            Return _Prefix
        End Get
        Set(ByVal value As Byte())
            ' Clearing first means a shorter value is followed by zeros. A 3-byte value yields
            ' those 3 bytes and then 13 zeros, a 20-byte value keeps only its first 16, and
            ' Nothing leaves all 16 bytes zero.
            If value Is _Prefix Then Exit Property
            Array.Clear(_Prefix, 0, KeyboardPrefixMaxByteLength)
            If (value IsNot Nothing) Then
                Array.Copy(value, _Prefix, Math.Min(value.Length, KeyboardPrefixMaxByteLength)) ' 超過したらその長さまでコピー(端数切捨て)
            End If
        End Set
    End Property
    Friend Shared Function PrefixValid(ByVal prefix As Byte()) As CheckValidResult
        Return PrefixTS100Series.CheckIsValid(prefix)
    End Function
    ''' <summary>
    ''' The length of the array returned here is how many bytes WriteEEPROMBytesHereWithAllProperty
    ''' copies into the image at the prefix offset.
    ''' </summary>
    Friend Shared Function PrefixToBytes(ByVal prefix As Byte()) As Byte()
        Return PrefixTS100Series.ValueToByte(prefix)
    End Function
    Friend Shared Function BytesToPrefix(ByVal eepromByte As Byte()) As Byte()
        Return PrefixTS100Series.ByteToValue(eepromByte)
    End Function

    ''' <summary>
    ''' Same fixed-buffer scheme as the prefix: 16 bytes, filled in place by the setter and stored
    ''' at offset 0x110.
    ''' </summary>
    Private _Suffix(KeyboardSuffixMaxByteLength - 1) As Byte
    Public Property Suffix() As Byte()
        Get
            Return _Suffix
        End Get
        Set(ByVal value As Byte())
            If value Is _Suffix Then Exit Property
            Array.Clear(_Suffix, 0, KeyboardSuffixMaxByteLength)
            If (value IsNot Nothing) Then
                Array.Copy(value, _Suffix, Math.Min(value.Length, KeyboardSuffixMaxByteLength)) ' 超過したらその長さまでコピー(端数切捨て)
            End If
        End Set
    End Property
    Friend Shared Function SuffixValid(ByVal Suffix As Byte()) As CheckValidResult
        Return SuffixTS100Series.CheckIsValid(Suffix)
    End Function
    Friend Shared Function SuffixToBytes(ByVal Suffix As Byte()) As Byte()
        Return SuffixTS100Series.ValueToByte(Suffix)
    End Function
    Friend Shared Function BytesToSuffix(ByVal eepromByte As Byte()) As Byte()
        Return SuffixTS100Series.ByteToValue(eepromByte)
    End Function

    ''' <summary>
    ''' A single byte kept at offset 0xB. The constructor default is the character code of a comma.
    ''' </summary>
    Public Property FieldSeparator() As Byte
    Friend Shared Function FieldSeparatorValid(ByVal fieldSeparator As Byte) As CheckValidResult
        Return FieldSeparatorTS100Series.CheckIsValid(fieldSeparator)
    End Function
    Friend Shared Function FieldSeparatorToByte(ByVal fieldSeparator As Byte) As Byte
        Return FieldSeparatorTS100Series.ValueToByte(fieldSeparator)
    End Function
    Friend Shared Function ByteToFieldSeparator(ByVal eepromByte As Byte) As Byte
        Dim fieldSeparator As Byte = FieldSeparatorTS100Series.ByteToValue(eepromByte)
        Return fieldSeparator
    End Function

    ''' <summary>
    ''' Written into byte 0x18 after TagMemorySelection, chained on the value that encoder left
    ''' there.
    ''' </summary>
    Public Property PostDataDelimiter() As Delimiter
    Friend Shared Function PostDataDelimiterValid(ByVal postDataDelimiter As Delimiter) As CheckValidResult
        Return PostDataDelimiterTS100Series.CheckIsValid(postDataDelimiter)
    End Function
    Friend Shared Function PostDataDelimiterToByte(ByVal postDataDelimiter As Delimiter, ByVal originalByteValue As Byte) As Byte
        Return PostDataDelimiterTS100Series.ValueToByte(postDataDelimiter, originalByteValue)
    End Function
    Friend Shared Function ByteToPostDataDelimiter(ByVal eepromByte As Byte) As Delimiter
        Dim postDataDelimiter As Byte = PostDataDelimiterTS100Series.ByteToValue(eepromByte)
        Return postDataDelimiter
    End Function

    ''' <summary>
    ''' Kept whole in byte 9. The constructor default is GTINOnly.
    ''' </summary>
    Public Property OutputFormat() As GTINFormats
    Friend Shared Function OutputFormatValid(ByVal outputFormat As GTINFormats) As CheckValidResult
        Return OutputFormatTS100Series.CheckIsValid(outputFormat)
    End Function
    Friend Shared Function OutputFormatToByte(ByVal outputFormat As GTINFormats) As Byte
        Return OutputFormatTS100Series.ValueToByte(outputFormat)
    End Function
    Friend Shared Function ByteToOutputFormat(ByVal eepromByte As Byte) As GTINFormats
        Dim outputFormat As Byte = OutputFormatTS100Series.ByteToValue(eepromByte)
        Return outputFormat
    End Function

    ''' <summary>
    ''' The second of the three settings packed into byte 0xC. The default is Disabled.
    ''' </summary>
    Public Property TagProtection() As TagProtection
    Friend Shared Function TagProtectionValid(ByVal tagProtection As TagProtection) As CheckValidResult
        Return TagProtectionTS100Series.CheckIsValid(tagProtection)
    End Function
    Friend Shared Function TagProtectionToByte(ByVal tagProtection As TagProtection, ByVal originalByteValue As Byte) As Byte
        Return TagProtectionTS100Series.ValueToByte(tagProtection, originalByteValue)
    End Function
    Friend Shared Function ByteToTagProtection(ByVal eepromByte As Byte) As TagProtection
        Dim tagProtection As Byte = TagProtectionTS100Series.ByteToValue(eepromByte)
        Return tagProtection
    End Function

    ''' <summary>
    ''' Upper bound 3 gives a 4-byte buffer. The setter clears it and copies up to 4 bytes, so {1,
    ''' 2} becomes {1, 2, 0, 0}.
    ''' </summary>
    Private _TagProtectionAccessPassword(3) As Byte
    Public Property TagProtectionAccessPassword() As Byte()
        Get
            Return _TagProtectionAccessPassword
        End Get
        Set(ByVal value As Byte())
            If value Is _TagProtectionAccessPassword Then Exit Property
            Array.Clear(_TagProtectionAccessPassword, 0, 4)
            If (value IsNot Nothing) Then
                Array.Copy(value, _TagProtectionAccessPassword, Math.Min(value.Length, 4)) ' 超過したらその長さまでコピー(端数切捨て)
            End If
        End Set
    End Property
    Friend Shared Function TagProtectionAccessPasswordValid(ByVal password As Byte()) As CheckValidResult
        Return TagProtectionAccessPasswordTS100Series.CheckIsValid(password)
    End Function
    Friend Shared Function TagProtectionAccessPasswordToBytes(ByVal password As Byte()) As Byte()
        Return TagProtectionAccessPasswordTS100Series.ValueToByte(password)
    End Function
    Friend Shared Function BytesToTagProtectionAccessPassword(ByVal eepromByte As Byte()) As Byte()
        Return TagProtectionAccessPasswordTS100Series.ByteToValue(eepromByte)
    End Function

    ''' <summary>
    ''' Starts as {0, 176}. The setter overwrites these two bytes in place, so a one-byte value {x}
    ''' gives {x, 0} and the old second byte is not kept.
    ''' </summary>
    Private _DeactivateEpcPrefix As Byte() = {0, 176}
    Public Property DeactivateEpcPrefix() As Byte()
        Get
            Return _DeactivateEpcPrefix
        End Get
        Set(ByVal value As Byte())
            If value Is _DeactivateEpcPrefix Then Exit Property
            Array.Clear(_DeactivateEpcPrefix, 0, DeactivePrefixByteLength)
            If (value IsNot Nothing) Then
                Array.Copy(value, _DeactivateEpcPrefix, Math.Min(value.Length, DeactivePrefixByteLength)) ' 超過したらその長さまでコピー(端数切捨て)
            End If
        End Set
    End Property
    Friend Shared Function DeactivateEpcPrefixValid(ByVal prefix As Byte()) As CheckValidResult
        Return DeactivateEpcPrefixTS100Series.CheckIsValid(prefix)
    End Function
    Friend Shared Function DeactivateEpcPrefixToBytes(ByVal prefix As Byte()) As Byte()
        Return DeactivateEpcPrefixTS100Series.ValueToByte(prefix)
    End Function
    Friend Shared Function ByteToDeactivateEpcPrefix(ByVal eepromByte As Byte()) As Byte()
        Return DeactivateEpcPrefixTS100Series.ByteToValue(eepromByte)
    End Function

    ''' <summary>
    ''' Starts as {255, 255}. It uses the same two-byte, clear-then-copy scheme as the deactivate
    ''' prefix and is stored at offset 0xFC.
    ''' </summary>
    Private _ReactivateEpcPrefix As Byte() = {255, 255}
    Public Property ReactivateEpcPrefix() As Byte()
        Get
            Return _ReactivateEpcPrefix
        End Get
        Set(ByVal value As Byte())
            If value Is _ReactivateEpcPrefix Then Exit Property
            Array.Clear(_ReactivateEpcPrefix, 0, ReactivePrefixByteLength)
            If (value IsNot Nothing) Then
                Array.Copy(value, _ReactivateEpcPrefix, Math.Min(value.Length, ReactivePrefixByteLength)) ' 超過したらその長さまでコピー(端数切捨て)
            End If
        End Set
    End Property
    Friend Shared Function ReactivateEpcPrefixValid(ByVal prefix As Byte()) As CheckValidResult
        Return ReacivateEpcPrefixTS100Series.CheckIsValid(prefix)
    End Function
    Friend Shared Function ReactivateEpcPrefixToBytes(ByVal prefix As Byte()) As Byte()
        Return ReacivateEpcPrefixTS100Series.ValueToByte(prefix)
    End Function
    Friend Shared Function BytesToReactivateEpcPrefix(ByVal eepromByte As Byte()) As Byte()
        Return ReacivateEpcPrefixTS100Series.ByteToValue(eepromByte)
    End Function

    ''' <summary>
    ''' The third value kept in byte 0xC. The bulk writer encodes it last of the three.
    ''' </summary>
    Public Property TransformEpcState() As TransformEpcState
    Friend Shared Function TransformEpcStateValid(ByVal transformEpcState As TransformEpcState) As CheckValidResult
        Return TransformEpcStateTS100Series.CheckIsValid(transformEpcState)
    End Function
    Friend Shared Function TransformEpcStateToByte(ByVal transformEpcState As TransformEpcState, ByVal originalByteValue As Byte) As Byte
        Return TransformEpcStateTS100Series.ValueToByte(transformEpcState, originalByteValue)
    End Function
    Friend Shared Function ByteToTransformEpcState(ByVal eepromByte As Byte) As TransformEpcState
        Dim transformEpcStateByte As Byte = TransformEpcStateTS100Series.ByteToValue(eepromByte)
        ' The decoded byte is converted to the enum through a typed local before returning.
        Dim transformEpcState As TransformEpcState = transformEpcStateByte
        Return transformEpcState
    End Function

    ''' <summary>
    ''' Starts as {48, 52}. It is written to offsets 0xFE and 0xFF, the last of the three two-byte
    ''' slots that run from 0xFA.
    ''' </summary>
    Private _TransformEpcPrefix As Byte() = {48, 52}
    Public Property TransformEpcPrefix() As Byte()
        Get
            Return _TransformEpcPrefix
        End Get
        Set(ByVal value As Byte())
            If value Is _TransformEpcPrefix Then Exit Property
            Array.Clear(_TransformEpcPrefix, 0, TransformEpcPrefixByteLength)
            If (value IsNot Nothing) Then
                Array.Copy(value, _TransformEpcPrefix, Math.Min(value.Length, TransformEpcPrefixByteLength)) ' 超過したらその長さまでコピー(端数切捨て)
            End If
        End Set
    End Property
    Friend Shared Function TransformEpcPrefixValid(ByVal prefix As Byte()) As CheckValidResult
        Return TransformEpcPrefixTS100Series.CheckIsValid(prefix)
    End Function
    Friend Shared Function TransformEpcPrefixToBytes(ByVal prefix As Byte()) As Byte()
        Return TransformEpcPrefixTS100Series.ValueToByte(prefix)
    End Function
    Friend Shared Function ByteToTransformEpcPrefix(ByVal eepromByte As Byte()) As Byte()
        Return TransformEpcPrefixTS100Series.ByteToValue(eepromByte)
    End Function

    ''' <summary>
    ''' WiFi, BLE and RemoteHost have no EEPROM offset in this class, so neither bulk byte method
    ''' touches them. SetValueWithAnother copies them separately.
    ''' </summary>
    Public Property WiFi() As WiFiSettings
    Public Property BLE() As BLESettings
    Public Property RemoteHost() As System.Net.IPEndPoint
#End Region

    ''' <summary>
    ''' Passes the EEPROM length to the base class, then gives every EEPROM-mapped scalar and set
    ''' property its default. The byte-array properties and Profile get their defaults from field
    ''' initializers instead, and WiFi, BLE and RemoteHost are not set here.
    ''' </summary>
    Friend Sub New(ByVal eepromLength As Integer)
        MyBase.New(eepromLength)
        RfPower = 11
        RfSensitivity = RfSensitivityLevel.LEVEL_6
        QValue = 4
        Me.Session = Parameters.TS100.Session.S0
        Me.Target = Parameters.TS100.Target.A
        TagRemovedThreshold = 5
        InventoryRoundInterval = 0
        RxDecode = RxDecodeType.Miller_4
        LinkFrequency = LinkFrequencyType.LF_256kHz
        DeviceId = 0
        Me.BuzzerOperationMode = Parameters.TS100.BuzzerOperationMode.REPEAT
        TagPresentedRepeatInterval = 254
        EventType = New TagPresentedEvent(False, False)
        InventoryActiveMode = ActiveMode.READ
        ' The object is built in full before it is assigned. Its defaults are Auto off, HID
        ' keyboard simulation and a Stream holding only HIDnVCOM.
        Dim outputInterfaces As New OutputInterfaces()
        outputInterfaces.Auto = False
        outputInterfaces.KeyboardSimulation = KeyboardSimulation.HID
        outputInterfaces.Stream = New HashSet(Of OutputInterface)({OutputInterface.HIDnVCOM})
        Me.OutputInterfaces = outputInterfaces
        Me.UsbInterface = Parameters.TS100.UsbInterface.HID
        BleEnabled = True
        Filter = New HashSet(Of TagDataEncodeType)({TagDataEncodeType.RAW_DATA})
        BarcodeReadFormat = BarcodeType.GTIN14
        TagMemorySelection = New HashSet(Of MemoryBankSelection)({MemoryBankSelection.EPC})
        ' AscW returns the comma's character code as an Integer, which is narrowed implicitly to
        ' the Byte property.
        FieldSeparator = AscW(",")
        PostDataDelimiter = Delimiter.CrLf
        OutputFormat = GTINFormats.GTINOnly
        Me.TagProtection = Parameters.TS100.TagProtection.Disabled
        TransformEpcState = Parameters.TS100.TransformEpcState.CustomizedRead
    End Sub

    ''' <summary>
    ''' Decodes each setting from its own offset in the full EEPROM image. Single bytes come from
    ''' 0x0 to 0x18, and blocks come from 0x1E up to 0x11F plus the inherited RegisterByteLength
    ''' region, so the array must reach that far.
    ''' </summary>
    Protected Overrides Sub SetAllPropertiesWithEEPROMBytes(ByVal eepromBytes As Byte())
        RfPower = ByteToRfPower(eepromBytes(0)) '  0: RF Power
        RfSensitivity = ByteToRfSensitivity(eepromBytes(1)) '  1: RF Sensitivity
        ' 0x1E plus 220 bytes covers offsets 30 through 249, ending just before the deactivate EPC
        ' prefix at 0xFA.
        Profile = BytesToProfile(eepromBytes.SubArray(&H1E, 220)) ' 30: Profile
        QValue = ByteToQValue(eepromBytes(&H8)) '  8: Q Value
        ' Session and Target are both decoded from byte 3. Each decoder is handed the whole byte
        ' and picks out its own part.
        Me.Session = ByteToSession(eepromBytes(&H3)) '  3: Session
        Me.Target = ByteToTarget(eepromBytes(&H3)) '  3: Target
        TagRemovedThreshold = ByteToTagRemoveThreshold(eepromBytes(&H13)) ' 19: Tag Removed Threshold
        InventoryRoundInterval = ByteToInventoryRoundInterval(eepromBytes(&H15)) ' 21: Round Interval
        RxDecode = ByteToRxDecode(eepromBytes(&H2)) '  2: RxDecode
        LinkFrequency = ByteToLinkFrequency(eepromBytes(&H4)) '  4: Link Freq < for scale
        DeviceId = ByteToDeviceId(eepromBytes(&H11)) ' 17: Device ID
        InventoryActiveMode = ByteToInventoryActiveMode(eepromBytes(&H12)) ' 18: Inventory active mode
        ' The decode order does not matter, since each line only reads the array. The write order
        ' matters only where bytes are shared.
        Me.BuzzerOperationMode = ByteToBuzzerOperationMode(eepromBytes(&HA)) ' 10: Buzzer

        TagPresentedRepeatInterval = ByteToTagPresentedRepeatInterval(eepromBytes(&H14)) ' 20: Tag presented repeat interval

        ' Goes through ByteToEventType, so a TS100-specific event class read here comes back as
        ' the general event class.
        EventType = ByteToEventType(eepromBytes(&HE)) ' 14: Tag event type
        Me.OutputInterfaces = ByteToOutputInterfaces(eepromBytes(&H16)) ' 22: Stream select
        ' Byte 6 is read for both UsbInterface and BleEnabled.
        Me.UsbInterface = ByteToUsbInterface(eepromBytes(&H6)) '  6: USB HID/CDC
        BleEnabled = ByteToBleEnabled(eepromBytes(&H6)) '  6: Bluethooth

        Filter = ByteToFilter(eepromBytes(&H17)) ' 23:  filter
        ' Byte 0xC is decoded three times: here, and for TagProtection and TransformEpcState
        ' below.
        BarcodeReadFormat = ByteToBarcodeType(eepromBytes(&HC)) ' 12(0xC): 2D/3 of 9 barcode read
        TagMemorySelection = ByteToTagMemorySelection(eepromBytes(&H18)) ' 24: tag memory selection
        ' The prefix sits at the inherited RegisterByteLength offset. The result goes through the
        ' Prefix setter, so it is copied into the existing 16-byte buffer and cut to 16 bytes.
        Prefix = BytesToPrefix(eepromBytes.SubArray(RegisterByteLength, KeyboardPrefixMaxByteLength)) ' Keyboard mode PreFIX(16)  R..R+15..R+31
        Suffix = BytesToSuffix(eepromBytes.SubArray(&H110, KeyboardSuffixMaxByteLength)) '272: Keyboard mode SuFIX(16) R+16..R+47..R+63
        FieldSeparator = ByteToFieldSeparator(eepromBytes(&HB)) ' 11: Field Seperator
        ' Byte 0x18 is read a second time, now for the delimiter, after TagMemorySelection used it
        ' above.
        PostDataDelimiter = ByteToPostDataDelimiter(eepromBytes(&H18)) ' 24: Post data delimiter
        OutputFormat = ByteToOutputFormat(eepromBytes(&H9)) '  9: Output format
        Me.TagProtection = ByteToTagProtection(eepromBytes(&HC)) ' 12: Tag protection
        ' The slots at 0xFA, 0xFC and 0xFE are assigned through their setters. The decoded bytes
        ' are therefore copied into the existing two-byte arrays rather than replacing them.
        DeactivateEpcPrefix = ByteToDeactivateEpcPrefix(eepromBytes.SubArray(&HFA, DeactivePrefixByteLength)) '250: Deactivate EPC Prefix
        ReactivateEpcPrefix = BytesToReactivateEpcPrefix(eepromBytes.SubArray(&HFC, ReactivePrefixByteLength)) '252: Reactivate EPC Prefix
        Me.TransformEpcState = ByteToTransformEpcState(eepromBytes(&HC)) ' 12: Transform EPC state
        TransformEpcPrefix = ByteToTransformEpcPrefix(eepromBytes.SubArray(&HFE, TransformEpcPrefixByteLength)) '254: Transform EPC Prefix
    End Sub

    ''' <summary>
    ''' Writes every EEPROM-mapped property into the given image in place. Offsets this method does
    ''' not assign keep what the array already held, which is what lets the shared bytes be encoded
    ''' from their current value.
    ''' </summary>
    Friend Overrides Sub WriteEEPROMBytesHereWithAllProperty(ByVal eepromBytes As Byte())
        eepromBytes(0) = RfPowerToByte(RfPower) '  0: RF Power
        eepromBytes(1) = RfSensitivityToByte(RfSensitivity) '  1: RF Sensitivity
        eepromBytes(8) = QValueToByte(QValue) '  8: Q Value
        ' Byte 3 is built in two passes: Session is merged into the old value, then Target into
        ' that result. The same chaining applies to byte 6, byte 0x18 and byte 0xC, which takes
        ' three passes.
        eepromBytes(3) = SessionToByte(Me.Session, eepromBytes(3)) '  3: Session
        eepromBytes(3) = TargetToByte(Me.Target, eepromBytes(3)) '  3: Target
        eepromBytes(&H13) = TagRemovedThresholdToByte(TagRemovedThreshold) ' 19: Tag Removed Threshold
        eepromBytes(&H15) = InventoryRoundIntervalToByte(InventoryRoundInterval) ' 21: Round Interval
        ' The order of single-byte writes differs from the decoder, which is harmless because each
        ' writes its own offset. Only the chained writes depend on order.
        eepromBytes(&H14) = TagPresentedRepeatIntervalToByte(TagPresentedRepeatInterval) ' 20: Tag presented repeat interval
        eepromBytes(&H2) = RxDecodeToByte(RxDecode) '  2: RxDecode
        eepromBytes(&H4) = LinkFrequencyToByte(LinkFrequency) '  4: Link Freq < for scale
        eepromBytes(&H11) = DeviceIdToByte(DeviceId) ' 17: Device ID
        eepromBytes(&H12) = InventoryActiveModeToByte(InventoryActiveMode) ' 18: Inventory active mode
        eepromBytes(&HA) = BuzzerOperationModeToByte(Me.BuzzerOperationMode) ' 10: Buzzer
        eepromBytes(&HE) = EventTypeToByte(EventType) ' 14: Tag event type
        eepromBytes(&H16) = OutputInterfacesToByte(Me.OutputInterfaces) ' 22: Stream select
        eepromBytes(&H6) = UsbInterfaceToByte(Me.UsbInterface, eepromBytes(&H6)) '  6: USB HID/CDC
        eepromBytes(&H6) = BleEnabledToByte(BleEnabled, eepromBytes(&H6)) '  6: Bluethooth
        eepromBytes(&H17) = FilterToByte(Filter) ' 23:  filter
        ' The first of three encoders writing byte 0xC. Each is passed the value the previous one
        ' stored.
        eepromBytes(&HC) = BarcodeReadFormatToByte(BarcodeReadFormat, eepromBytes(&HC)) ' 12(0xC): 2D/3 of 9 barcode read
        eepromBytes(&H18) = TagMemorySelectionToByte(TagMemorySelection, eepromBytes(&H18)) ' 24: tag memory selection

        Dim byteTmp As Byte() = PrefixToBytes(Prefix)
        ' The copy length is the encoder's output length, so the number of bytes written at
        ' RegisterByteLength is set by PrefixToBytes rather than by the constant.
        System.Array.Copy(byteTmp, 0, eepromBytes, RegisterByteLength, byteTmp.Length) ' Keyboard mode PreFIX(16)  R..R+15..R+31

        byteTmp = SuffixToBytes(Suffix)
        System.Array.Copy(byteTmp, 0, eepromBytes, &H110, byteTmp.Length) '272: Keyboard mode SuFIX(16) R+16..R+47..R+63

        eepromBytes(&HB) = FieldSeparatorToByte(FieldSeparator) ' 11: Field Seperator
        ' The second write to byte 0x18, chained on the value TagMemorySelectionToByte just
        ' stored.
        eepromBytes(&H18) = PostDataDelimiterToByte(PostDataDelimiter, eepromBytes(&H18)) ' 24: Post data delimiter
        eepromBytes(&H9) = OutputFormatToByte(OutputFormat) '  9: Output format
        eepromBytes(&HC) = TagProtectionToByte(Me.TagProtection, eepromBytes(&HC)) ' 12: Tag protection
        byteTmp = DeactivateEpcPrefixToBytes(DeactivateEpcPrefix)
        ' The three two-byte prefixes go to 0xFA, 0xFC and 0xFE. Each copy length again follows
        ' the encoder's output.
        System.Array.Copy(byteTmp, 0, eepromBytes, &HFA, byteTmp.Length) '250 Deactivate EPC Prefix
        byteTmp = ReactivateEpcPrefixToBytes(ReactivateEpcPrefix)
        System.Array.Copy(byteTmp, 0, eepromBytes, &HFC, byteTmp.Length) '252: Reactivate EPC Prefix
        ' The last pass over byte 0xC, applied after BarcodeReadFormat and TagProtection have
        ' merged their parts.
        eepromBytes(&HC) = TransformEpcStateToByte(Me.TransformEpcState, eepromBytes(&HC)) ' 12: Transform EPC state
        byteTmp = TransformEpcPrefixToBytes(TransformEpcPrefix)
        System.Array.Copy(byteTmp, 0, eepromBytes, &HFE, byteTmp.Length) '254: Transform EPC Prefix
    End Sub

    ''' <summary>
    ''' Copies another instance's settings by going through bytes: the other's properties are
    ''' encoded into its EEPROM image, and this instance decodes that same image. The access
    ''' password is then set through its setter, which copies the bytes into this instance's own
    ''' 4-byte buffer. If the argument is not a Settings, nothing changes.
    ''' </summary>
    Friend Overrides Sub SetValueWithAnother(ByVal anotherSettings As SettingsBase)
        If (TypeOf anotherSettings Is Settings) Then
            Dim trueAnotherSettings As Settings = DirectCast(anotherSettings, Settings)
            ' Starting from the other's current EEPROMBytes means offsets that no property writes
            ' still carry the source's content.
            Dim eepromBytes As Byte() = trueAnotherSettings.EEPROMBytes '一度情報をReadして
            trueAnotherSettings.WriteEEPROMBytesHereWithAllProperty(eepromBytes) ' ここで情報をSettingsに書き込む。

            ' Loads this instance from the image just built, so EEPROM-mapped values arrive in
            ' their encoded-then-decoded form rather than by direct assignment.
            SetAllPropertiesWithEEPROMBytesInternal(eepromBytes)

            ' A new IPEndPoint is made from the other's address and port, so the two instances
            ' never hold the same endpoint object. When the other's RemoteHost is Nothing, this
            ' instance keeps its own.
            If (trueAnotherSettings.RemoteHost IsNot Nothing) Then
                Dim remoteHost As New System.Net.IPEndPoint(trueAnotherSettings.RemoteHost.Address, trueAnotherSettings.RemoteHost.Port)
                Me.RemoteHost = remoteHost
            End If

            ' WiFi and BLE lie outside the EEPROM image, so they are rebuilt with copy
            ' constructors from the other's objects rather than shared.
            WiFi = New WiFiSettings(trueAnotherSettings.WiFi)
            BLE = New BLESettings(trueAnotherSettings.BLE)

            '保存した情報はSettingsには書き込まれないので、Setterを通してセットしなおす。
            Me.TagProtectionAccessPassword = trueAnotherSettings.TagProtectionAccessPassword
        End If
    End Sub

End Class
End Namespace
