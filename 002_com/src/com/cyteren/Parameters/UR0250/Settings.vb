Imports System.Net
Imports com.cyteren.Extensions

Namespace com.cyteren.Parameters.UR0250
''' <summary>
''' Keeps every reader setting as a plain property and moves them to and from a flat EEPROM byte
''' image. Nearly every setting comes with three shared helpers: one validates a value, one turns it
''' into its stored byte(s), and one reads it back. Each helper hands the work to a converter for
''' that field, so this class mainly decides where each field sits in the image.
''' </summary>
Public Class Settings
    Inherits SettingsBase



#Region "Constructors"
    ''' <summary>
    ''' Gives each setting a starting value before any EEPROM image is loaded. InventoryActiveMode,
    ''' OutputInterface, ScanMode, TriggerType, WiFi, BLE, RemoteHost and the EPC text window fields
    ''' are not assigned here, so they keep their type defaults (Nothing for the object-typed ones)
    ''' until an image is loaded or another instance is copied in.
    ''' </summary>
    Friend Sub New(ByVal eepromLength As Integer)
        MyBase.New(eepromLength)
        RfPower = 11
        RfSensitivity = RfSensitivityLevel.LEVEL_6
        _Profile = New Profile()
        QValue = 4
        Session = UR0250.Session.S0
        Target = UR0250.Target.A
        TagRemovedThreshold = 5
        InventoryRoundInterval = 0
        RxDecode = RxDecodeType.Miller_4
        LinkFrequency = LinkFrequencyType.LF_256kHz
        DeviceId = 0
        ' The event type starts as a keyboard data event built with the PC_EPC_with_Tag_Removal
        ' text option and a False flag.
        EventType = New TagMainKeyboardData(TextOutputOptions.PC_EPC_with_Tag_Removal, False)
        BuzzerOperationMode = UR0250.BuzzerOperationMode.OFF
        TagPresentedRepeatInterval = 0

        ' ReDim takes an upper bound, so "max - 1" gives exactly 16 elements. These buffers must
        ' exist before the Prefix and Suffix setters run, because the setters clear them and copy
        ' into them rather than replacing them.
        ReDim _Prefix(KeyboardPrefixMaxByteLength - 1)
        ReDim _Suffix(KeyboardSuffixMaxByteLength - 1)
        FieldSeparator = 44
        TextEpcOutputBase = TextEPCBase.HexadecimalDigits
    End Sub
#End Region

#Region "Properties"
    Public Property RfPower As Integer

    ''' <summary>
    ''' RfPower shows the pattern that the later settings follow: Valid, ToByte and ByteTo only
    ''' forward to the field's converter, and a CheckValidResult carries the outcome and message to
    ''' the caller.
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

    Public Property RfSensitivity As RfSensitivityLevel

    Friend Shared Function RfSensitivityValid(ByVal rfSensitivity As RfSensitivityLevel) As CheckValidResult
        Return RfSensitivityCommon.CheckIsValid(rfSensitivity)
    End Function

    Friend Shared Function RfSensitivityToByte(ByVal rfSensitivity As RfSensitivityLevel) As Byte
        Return RfSensitivityCommon.ValueToByte(rfSensitivity)
    End Function

    Friend Shared Function ByteToRfSensitivity(ByVal eepromByte As Byte) As RfSensitivityLevel
        Return RfSensitivityCommon.ByteToValue(eepromByte)
    End Function

    Private _Profile As Profile
    ''' <summary>
    ''' The setter is private, so only this class can replace the profile. It is built in the
    ''' constructor and later decoded from the EEPROM image in SetAllPropertiesWithEEPROMBytes.
    ''' </summary>
    Public Property Profile As Profile
        Get
            Return _Profile
        End Get
        Private Set(ByVal value As Profile)
            _Profile = value
        End Set
    End Property

    Friend Shared Function BytesToProfile(ByVal bytes As Byte()) As Profile
        Return ProfileCommon.BytesToValue(bytes)
    End Function

    Public Property QValue As Integer

    Friend Shared Function QValueValid(ByVal qValue As Integer) As CheckValidResult
        Return QValueCommon.CheckIsValid(qValue)
    End Function

    Friend Shared Function QValueToByte(ByVal qValue As Integer) As Byte
        Return QValueCommon.ValueToByte(qValue)
    End Function

    Friend Shared Function ByteToQValue(ByVal eepromByte As Byte) As Integer
        Return QValueCommon.ByteToValue(eepromByte)
    End Function

    Public Property Session As Session

    Friend Shared Function SessionValid(ByVal session As Session) As CheckValidResult
        Return SessionCommon.CheckIsValid(session)
    End Function

    ''' <summary>
    ''' Session shares its EEPROM byte with Target, so the converter receives the byte's current
    ''' value and returns it with only the session part replaced. Passing 0 instead would throw away
    ''' whatever Target had stored there.
    ''' </summary>
    Friend Shared Function SessionToByte(ByVal session As UR0250.Session, ByVal originalByteValue As Byte) As Byte
        Return SessionCommon.ValueToByte(session, originalByteValue)
    End Function

    Friend Shared Function ByteToSession(ByVal eepromByte As Byte) As Session
        Return SessionCommon.ByteToValue(eepromByte)
    End Function

    Public Property Target As Target

    Friend Shared Function TargetValid(ByVal target As Target) As CheckValidResult
        Return TargetCommon.CheckIsValid(target)
    End Function

    ''' <summary>
    ''' Same merge as SessionToByte. It is called second in WriteEEPROMBytesHereWithAllProperty, so
    ''' it gets the byte that already holds the new session.
    ''' </summary>
    Friend Shared Function TargetToByte(ByVal target As UR0250.Target, ByVal originalByteValue As Byte) As Byte
        Return TargetCommon.ValueToByte(target, originalByteValue)
    End Function

    Friend Shared Function ByteToTarget(ByVal eepromByte As Byte) As Target
        Return TargetCommon.ByteToValue(eepromByte)
    End Function

    ''' <summary>
    ''' Checks the session and target as a pair. The result starts valid, and the pair rule runs
    ''' only when both values pass their own checks; if either fails, this method still reports
    ''' valid and leaves the error to the single-value check. For S0 to S3 and for SL, the target
    ''' must be A, B or A_B. Example: S2 with some other target gives "Target must be A, B or A_B
    ''' when Session set to S2". Any other session passes.
    ''' </summary>
    Friend Shared Function SessionAndTargetValid(ByVal session As Session, ByVal target As Target) As CheckValidResult
        Dim result As New CheckValidResult
        result.SetValid()

        If SessionValid(session).Valid AndAlso TargetValid(target).Valid Then
            If session = UR0250.Session.S0 OrElse session = UR0250.Session.S1 OrElse session = UR0250.Session.S2 OrElse session = UR0250.Session.S3 Then
                If target <> UR0250.Target.A AndAlso target <> UR0250.Target.B AndAlso target <> UR0250.Target.A_B Then
                    result.SetInValid(String.Format("Target must be {0}, {1} or {2} when Session set to {3}", UR0250.Target.A, UR0250.Target.B, UR0250.Target.A_B, session))
                End If
            ElseIf session = UR0250.Session.SL Then
                If target <> UR0250.Target.B AndAlso target <> UR0250.Target.A AndAlso target <> UR0250.Target.A_B Then
                    result.SetInValid(String.Format("Target must be {0}, {1} or {2} when Session set to {3}", UR0250.Target.B, UR0250.Target.A, UR0250.Target.A_B, session))
                End If
            End If
        End If

        Return result
    End Function

    Public Property TagRemovedThreshold As Integer

    Friend Shared Function TagRemovedThresholdValid(ByVal tagRemovedThreshold As Integer) As CheckValidResult
        Return TagRemovedThresholdCommon.CheckIsValid(tagRemovedThreshold)
    End Function

    Friend Shared Function TagRemovedThresholdToByte(ByVal tagRemovedThreshold As Integer) As Byte
        Return TagRemovedThresholdCommon.ValueToByte(tagRemovedThreshold)
    End Function

    Friend Shared Function ByteToTagRemoveThreshold(ByVal eepromByte As Byte) As Integer
        Return TagRemovedThresholdCommon.ByteToValue(eepromByte)
    End Function

    Public Property InventoryRoundInterval As Integer

    Friend Shared Function InventoryRoundIntervalValid(ByVal inventoryRoundInterval As Integer) As CheckValidResult
        Return InventoryRoundIntervalCommon.CheckIsValid(inventoryRoundInterval)
    End Function

    Friend Shared Function InventoryRoundIntervalToByte(ByVal inventoryRoundInterval As Integer) As Byte
        Return InventoryRoundIntervalCommon.ValueToByte(inventoryRoundInterval)
    End Function

    Friend Shared Function ByteToInventoryRoundInterval(ByVal eepromByte As Byte) As Integer
        Return InventoryRoundIntervalCommon.ByteToValue(eepromByte)
    End Function

    Public Property RxDecode As RxDecodeType

    Friend Shared Function RxDecodeValid(ByVal rxDecode As RxDecodeType) As CheckValidResult
        Return RxDecodeCommon.CheckIsValid(rxDecode)
    End Function

    Friend Shared Function RxDecodeToByte(ByVal rxDecode As RxDecodeType) As Byte
        Return RxDecodeCommon.ValueToByte(rxDecode)
    End Function

    Friend Shared Function ByteToRxDecode(ByVal eepromByte As Byte) As RxDecodeType
        Return RxDecodeCommon.ByteToValue(eepromByte)
    End Function

    Public Property LinkFrequency As LinkFrequencyType

    Friend Shared Function LinkFrequencyValid(ByVal linkFrequency As LinkFrequencyType) As CheckValidResult
        Return LinkFrequencyCommon.CheckIsValid(linkFrequency)
    End Function

    Friend Shared Function LinkFrequencyToByte(ByVal linkFrequency As LinkFrequencyType) As Byte
        Return LinkFrequencyCommon.ValueToByte(linkFrequency)
    End Function

    Friend Shared Function ByteToLinkFrequency(ByVal eepromByte As Byte) As LinkFrequencyType
        Return LinkFrequencyCommon.ByteToValue(eepromByte)
    End Function

    Public Property DeviceId As Byte

    Friend Shared Function DeviceIdValid(ByVal DeviceId As Byte) As CheckValidResult
        Return DeviceIdCommon.CheckIsValid(DeviceId)
    End Function

    Friend Shared Function DeviceIdToByte(ByVal DeviceId As Byte) As Byte
        Return DeviceIdCommon.ValueToByte(DeviceId)
    End Function

    Friend Shared Function ByteToDeviceId(ByVal eepromByte As Byte) As Byte
        Return DeviceIdCommon.ByteToValue(eepromByte)
    End Function

    Public Property EventType As BaseEvent

    ''' <summary>
    ''' Unlike the other checks, an event type is judged together with the output interface, so the
    ''' same event can pass with one interface and fail with another.
    ''' </summary>
    Friend Shared Function EventTypeValid(ByVal eventType As BaseEvent, ByVal outputInterface As OutputInterface) As CheckValidResult
        Return EventTypeUR0250Series.CheckIsValid(eventType, outputInterface)
    End Function

    Friend Shared Function ByteToEventType(ByVal eepromByte As Byte) As BaseEvent
        Return EventTypeUR0250Series.ByteToValue(eepromByte)
    End Function

    Friend Shared Function EventTypeToByte(ByVal eventType As BaseEvent) As Byte
        Return EventTypeUR0250Series.ValueToByte(eventType)
    End Function

    Public Property InventoryActiveMode As ActiveMode

    Friend Shared Function InventoryActiveModeValid(ByVal activeMode As ActiveMode) As CheckValidResult
        ' The enum is turned into its byte value before it reaches the converter.
        ' ByteToInventoryActiveMode returns the converter's result directly as an ActiveMode.
        Return InventoryActiveModeTS800.CheckIsValid(CByte(activeMode))
    End Function

    Friend Shared Function InventoryActiveModeToByte(ByVal activeMode As ActiveMode) As Byte
        Return InventoryActiveModeTS800.ValueToByte(CByte(activeMode))
    End Function

    Friend Shared Function ByteToInventoryActiveMode(ByVal value As Byte) As ActiveMode
        Return InventoryActiveModeTS800.ByteToValue(value)
    End Function

    Public Property BuzzerOperationMode As BuzzerOperationMode

    Friend Shared Function BuzzerOperationModeValid(ByVal buzzerOperationMode As BuzzerOperationMode) As CheckValidResult
        Return BuzzerOperationModeTS800.CheckIsValid(CByte(buzzerOperationMode))
    End Function

    Friend Shared Function BuzzerOperationModeToByte(ByVal buzzerOperationMode As BuzzerOperationMode) As Byte
        Return BuzzerOperationModeTS800.ValueToByte(CByte(buzzerOperationMode))
    End Function

    Friend Shared Function ByteToBuzzerOperationMode(ByVal value As Byte) As BuzzerOperationMode
        Return BuzzerOperationModeTS800.ByteToValue(value)
    End Function

    Public Property TagPresentedRepeatInterval As Integer

    Friend Shared Function TagPresentedRepeatIntervalValid(ByVal tagPresentedRepeatInterval As Integer) As CheckValidResult
        Return TagPresentedRepeatIntervalTS800.CheckIsValid(tagPresentedRepeatInterval)
    End Function

    Friend Shared Function ByteToTagPresentedRepeatInterval(ByVal eepromByte As Byte) As Integer
        Return TagPresentedRepeatIntervalTS800.ByteToValue(eepromByte)
    End Function

    Friend Shared Function TagPresentedRepeatIntervalToByte(ByVal tagPresentedRepeatInterval As Integer) As Byte
        Return TagPresentedRepeatIntervalTS800.ValueToByte(tagPresentedRepeatInterval)
    End Function

    Public Property OutputInterface As OutputInterface

    Friend Shared Function OutputInterfaceValid(ByVal outputInterface As OutputInterface) As CheckValidResult
        Return OutputInterfacesUR0250.CheckIsValid(CByte(outputInterface))
    End Function

    Friend Shared Function ByteToOutputInterface(ByVal value As Byte) As OutputInterface
        ' The converter works on raw bytes, so the result is cast back to the OutputInterface
        ' enum.
        Return CType(OutputInterfacesUR0250.ByteToValue(value), OutputInterface)
    End Function

    Friend Shared Function OutputInterfaceToByte(ByVal outputInterface As OutputInterface) As Byte
        Return OutputInterfacesUR0250.ValueToByte(CByte(outputInterface))
    End Function

    Public Property ScanMode As ScanMode

    Friend Shared Function ScanModeValid(ByVal ScanMode As ScanMode) As CheckValidResult
        Return ScanModeTS800Series.CheckIsValid(ScanMode)
    End Function

    Friend Shared Function ByteToScanMode(ByVal value As Byte) As ScanMode
        Return ScanModeTS800Series.ByteToValue(value)
    End Function

    Friend Shared Function ScanModeToByte(ByVal ScanMode As ScanMode) As Byte
        Return ScanModeTS800Series.ValueToByte(ScanMode)
    End Function

    Public Property TriggerType As HashSet(Of TriggerType)

    ''' <summary>
    ''' The converter checks a set of raw byte codes, so each TriggerType is cast first. Because
    ''' both collections are sets, repeated values collapse into one.
    ''' </summary>
    Friend Shared Function TriggerTypeValid(ByVal triggerType As HashSet(Of TriggerType)) As CheckValidResult
        Dim byteHashSet As New HashSet(Of Byte)
        For Each trigger In triggerType
            byteHashSet.Add(CByte(trigger))
        Next
        Return TriggerTypeTS800Series.CheckIsValid(byteHashSet)
    End Function

    ''' <summary>
    ''' A single EEPROM byte can stand for several triggers. The converter unpacks it into a set of
    ''' byte codes, and each code is then cast to TriggerType.
    ''' </summary>
    Friend Shared Function ByteToTriggerType(ByVal value As Byte) As HashSet(Of TriggerType)
        Dim ouput = TriggerTypeTS800Series.ByteToValue(value)
        Dim hashSet = New HashSet(Of TriggerType)
        For Each trigger In ouput
            hashSet.Add(CType(trigger, TriggerType))
        Next
        Return hashSet
    End Function

    ''' <summary>
    ''' The reverse of ByteToTriggerType: the whole set of triggers is packed into the one byte
    ''' written at offset 5.
    ''' </summary>
    Friend Shared Function TriggerTypeToByte(ByVal TriggerType As HashSet(Of TriggerType)) As Byte
        Dim ouput As New HashSet(Of Byte)
        For Each trigger In TriggerType
            ouput.Add(CByte(trigger))
        Next
        Return TriggerTypeTS800Series.ValueToByte(ouput)
    End Function

    Public Property WiFi As WiFiSettings
    Public Property BLE As BLESettings
    Public Property RemoteHost As IPEndPoint

    Public Const KeyboardPrefixMaxByteLength As Integer = 16
    Private _Prefix As Byte()
    ''' <summary>
    ''' The getter returns the internal 16-byte buffer itself, so a caller who changes its elements
    ''' changes this setting directly.
    ''' </summary>
    Public Property Prefix As Byte()
        Get
            Return _Prefix
        End Get
        Set(ByVal value As Byte())
            ' The buffer is cleared first, so a shorter new prefix leaves no bytes from the old
            ' one. Nothing gives an all-zero prefix. Input longer than 16 bytes is cut off: a
            ' 20-byte value keeps its first 16, and a 3-byte value is followed by 13 zero bytes.
            If value Is _Prefix Then Exit Property
            Array.Clear(_Prefix, 0, KeyboardPrefixMaxByteLength)
            If value Is Nothing Then Exit Property
            Array.Copy(value, _Prefix, Math.Min(value.Length, KeyboardPrefixMaxByteLength))
        End Set
    End Property
    Friend Shared Function PrefixValid(ByVal prefix As Byte()) As CheckValidResult
        Return PrefixTS100Series.CheckIsValid(prefix)
    End Function
    Friend Shared Function PrefixToBytes(ByVal prefix As Byte()) As Byte()
        Return PrefixTS100Series.ValueToByte(prefix)
    End Function
    Friend Shared Function BytesToPrefix(ByVal eepromByte As Byte()) As Byte()
        Return PrefixTS100Series.ByteToValue(eepromByte)
    End Function

    Public Const KeyboardSuffixMaxByteLength As Integer = 16
    Private _Suffix As Byte()
    Public Property Suffix As Byte()
        Get
            Return _Suffix
        End Get
        Set(ByVal value As Byte())
            ' Works like the Prefix setter: clear all 16 bytes, then copy at most 16, so Nothing
            ' gives all zeros and longer input is truncated.
            If value Is _Suffix Then Exit Property
            Array.Clear(_Suffix, 0, KeyboardSuffixMaxByteLength)
            If value Is Nothing Then Exit Property
            Array.Copy(value, _Suffix, Math.Min(value.Length, KeyboardSuffixMaxByteLength))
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

    Public Property FieldSeparator As Byte

    Friend Shared Function FieldSeparatorValid(ByVal fieldSeparator As Byte) As CheckValidResult
        Return FieldSeparatorTS100Series.CheckIsValid(fieldSeparator)
    End Function

    Friend Shared Function FieldSeparatorToByte(ByVal fieldSeparator As Byte) As Byte
        Return FieldSeparatorTS100Series.ValueToByte(fieldSeparator)
    End Function

    Friend Shared Function ByteToFieldSeparator(ByVal eepromByte As Byte) As Byte
        Return FieldSeparatorTS100Series.ByteToValue(eepromByte)
    End Function

    Public Property TextEpcOutputBase As TextEPCBase

    Friend Shared Function TextEpcOutputBaseValid(ByVal base As TextEPCBase) As CheckValidResult
        Return TextEpcOutputFormatSLR810Series.CheckIsValid(CByte(base))
    End Function

    Friend Shared Function TextEpcOutputBaseToByte(ByVal textEpcOutputBase As TextEPCBase) As Byte
        Return TextEpcOutputFormatSLR810Series.ValueToByte(CByte(textEpcOutputBase))
    End Function

    Friend Shared Function ByteToTextEpcOutputBase(ByVal eepromByte As Byte) As TextEPCBase
        Dim result As TextEPCBase = CType(TextEpcOutputFormatSLR810Series.ByteToValue(eepromByte), TextEPCBase)
        Return result
    End Function

    Public Property EpcBitStart As Integer

    Friend Shared Function EpcBitStartValid(ByVal base As Integer) As CheckValidResult
        Return EpcBitStartSLR810Series.CheckIsValid(base)
    End Function
    ''' <summary>
    ''' EpcBitStart takes two bytes, at offsets 290 and 291, which is why these converters use byte
    ''' arrays instead of a single byte.
    ''' </summary>
    Friend Shared Function EpcBitStartToByte(ByVal EpcBitStart As Integer) As Byte()
        Return EpcBitStartSLR810Series.ValueToByte(EpcBitStart)
    End Function
    Friend Shared Function ByteToEpcBitStart(ByVal eepromByte As Byte()) As Integer
        Return EpcBitStartSLR810Series.ByteToValue(eepromByte)
    End Function

    ''' <summary>
    ''' Matches the two-byte slice read at offset 290 in SetAllPropertiesWithEEPROMBytes.
    ''' </summary>
    Private Const EpcBitStartMaxByteLength As Integer = 2
    Public Property EpcBitLength As Integer

    Friend Shared Function EpcBitLengthValid(ByVal base As Integer) As CheckValidResult
        Return EpcBitLengthSLR810Series.CheckIsValid(base)
    End Function
    Friend Shared Function EpcBitLengthToByte(ByVal EpcBitLength As Integer) As Byte()
        Return EpcBitLengthSLR810Series.ValueToByte(EpcBitLength)
    End Function
    Friend Shared Function ByteToEpcBitLength(ByVal eepromByte As Byte()) As Integer
        Return EpcBitLengthSLR810Series.ByteToValue(eepromByte)
    End Function

    ''' <summary>
    ''' Matches the two-byte slice read at offset 292.
    ''' </summary>
    Private Const EpcBitLengthMaxByteLength As Integer = 2
    Public Property EpcTextStart As Byte

    Friend Shared Function EpcTextStartValid(ByVal base As Byte) As CheckValidResult
        Return EpcTextStartSLR810Series.CheckIsValid(base)
    End Function
    Friend Shared Function EpcTextStartToByte(ByVal epcTextStart As Byte) As Byte
        Return EpcTextStartSLR810Series.ValueToByte(epcTextStart)
    End Function
    Friend Shared Function ByteToEpcTextStart(ByVal eepromByte As Byte) As Byte
        Return EpcTextStartSLR810Series.ByteToValue(eepromByte)
    End Function

    Public Property EpcTextLength As Byte

    Friend Shared Function EpcTextLengthValid(ByVal base As Byte) As CheckValidResult
        Return EpcTextLengthSLR810Series.CheckIsValid(base)
    End Function
    Friend Shared Function TextLengthToByte(ByVal epcTextLength As Byte) As Byte
        Return EpcTextLengthSLR810Series.ValueToByte(epcTextLength)
    End Function
    Friend Shared Function ByteToTextLength(ByVal eepromByte As Byte) As Byte
        Return EpcTextLengthSLR810Series.ByteToValue(eepromByte)
    End Function

    Public Property Trim As Boolean

    Friend Shared Function TrimValid(ByVal base As Boolean) As CheckValidResult
        Return TrimSLR810Series.CheckIsValid(base)
    End Function
    ''' <summary>
    ''' Trim and Padding share EEPROM byte 296. Like Session and Target, each converter receives the
    ''' byte's current value and changes only its own part.
    ''' </summary>
    Friend Shared Function TrimToByte(ByVal Trim As Boolean, ByVal originalByteValue As Byte) As Byte
        Return TrimSLR810Series.ValueToByte(Trim, originalByteValue)
    End Function
    Friend Shared Function ByteToTrim(ByVal eepromByte As Byte) As Boolean
        Return TrimSLR810Series.ByteToValue(eepromByte)
    End Function

    Public Property Padding As Boolean

    Friend Shared Function PaddingValid(ByVal base As Boolean) As CheckValidResult
        Return PaddingSLR810Series.CheckIsValid(base)
    End Function
    Friend Shared Function PaddingToByte(ByVal Padding As Boolean, ByVal originalByteValue As Byte) As Byte
        Return PaddingSLR810Series.ValueToByte(Padding, originalByteValue)
    End Function
    Friend Shared Function ByteToPadding(ByVal eepromByte As Byte) As Boolean
        Return PaddingSLR810Series.ByteToValue(eepromByte)
    End Function
#End Region

#Region "Methods"

    ''' <summary>
    ''' Writes every setting into the caller's buffer at fixed offsets. Bytes that no setting covers
    ''' keep their old contents. The buffer must reach at least offset 296 and also hold the prefix
    ''' area that starts at RegisterByteLength. Profile is read from the image but is not written by
    ''' this method.
    ''' </summary>
    Friend Overrides Sub WriteEEPROMBytesHereWithAllProperty(ByVal eepromBytes As Byte())
        eepromBytes(0) = RfPowerToByte(RfPower)
        eepromBytes(1) = RfSensitivityToByte(RfSensitivity)
        eepromBytes(8) = QValueToByte(QValue)
        ' Session must be merged into byte 3 before Target, because TargetToByte starts from the
        ' result of this line.
        eepromBytes(3) = SessionToByte(Session, eepromBytes(3))
        eepromBytes(3) = TargetToByte(Target, eepromBytes(3))
        eepromBytes(19) = TagRemovedThresholdToByte(TagRemovedThreshold)
        eepromBytes(21) = InventoryRoundIntervalToByte(InventoryRoundInterval)
        eepromBytes(2) = RxDecodeToByte(RxDecode)
        eepromBytes(4) = LinkFrequencyToByte(LinkFrequency)
        eepromBytes(17) = DeviceIdToByte(DeviceId)
        eepromBytes(14) = EventTypeToByte(EventType)
        eepromBytes(18) = InventoryActiveModeToByte(InventoryActiveMode)
        eepromBytes(10) = BuzzerOperationModeToByte(BuzzerOperationMode)
        eepromBytes(20) = TagPresentedRepeatIntervalToByte(TagPresentedRepeatInterval)
        eepromBytes(22) = OutputInterfaceToByte(OutputInterface)
        eepromBytes(25) = ScanModeToByte(ScanMode)
        eepromBytes(5) = TriggerTypeToByte(TriggerType)

        Dim bytes As Byte() = PrefixToBytes(Prefix)
        ' The prefix goes into the 16 bytes starting at RegisterByteLength, which is where
        ' SetAllPropertiesWithEEPROMBytes reads it back. The copy length comes from the
        ' converter's output, so that output must not exceed the reserved 16 bytes.
        Array.Copy(bytes, 0, eepromBytes, RegisterByteLength, bytes.Length)
        bytes = SuffixToBytes(Suffix)
        ' The suffix fills offsets 272 to 287, just before the text output block that begins at
        ' 288.
        Array.Copy(bytes, 0, eepromBytes, 272, bytes.Length)

        ' The text output block runs as follows: 288 number base, 289 field separator, 290-291 EPC
        ' bit start, 292-293 EPC bit length, 294 text start, 295 text length, 296 trim and padding
        ' flags.
        eepromBytes(288) = TextEpcOutputBaseToByte(TextEpcOutputBase)
        eepromBytes(289) = FieldSeparatorToByte(FieldSeparator)
        bytes = EpcBitStartToByte(EpcBitStart)
        Array.Copy(bytes, 0, eepromBytes, 290, bytes.Length)
        bytes = EpcBitLengthToByte(EpcBitLength)
        Array.Copy(bytes, 0, eepromBytes, 292, bytes.Length)
        eepromBytes(294) = EpcTextStartToByte(EpcTextStart)
        eepromBytes(295) = TextLengthToByte(EpcTextLength)
        ' Trim is merged before Padding, and PaddingToByte then starts from the byte that already
        ' holds the trim flag.
        eepromBytes(296) = TrimToByte(Trim, eepromBytes(296))
        eepromBytes(296) = PaddingToByte(Padding, eepromBytes(296))
    End Sub

    ''' <summary>
    ''' The reverse of WriteEEPROMBytesHereWithAllProperty, reading the same offsets. Byte 3 is
    ''' decoded twice, once for Session and once for Target, and byte 296 twice, for Trim and for
    ''' Padding. Each converter pulls out only its own part.
    ''' </summary>
    Protected Overrides Sub SetAllPropertiesWithEEPROMBytes(ByVal eepromBytes As Byte())
        RfPower = ByteToRfPower(eepromBytes(0))
        RfSensitivity = ByteToRfSensitivity(eepromBytes(1))
        ' The profile takes the 220 bytes from offset 30 through 249, overlapping no other field
        ' this class reads.
        Profile = BytesToProfile(eepromBytes.SubArray(30, 220))
        QValue = ByteToQValue(eepromBytes(8))
        Session = ByteToSession(eepromBytes(3))
        Target = ByteToTarget(eepromBytes(3))
        TagRemovedThreshold = ByteToTagRemoveThreshold(eepromBytes(19))
        InventoryRoundInterval = ByteToInventoryRoundInterval(eepromBytes(21))
        RxDecode = ByteToRxDecode(eepromBytes(2))
        LinkFrequency = ByteToLinkFrequency(eepromBytes(4))
        DeviceId = ByteToDeviceId(eepromBytes(17))
        EventType = ByteToEventType(eepromBytes(14))
        InventoryActiveMode = ByteToInventoryActiveMode(eepromBytes(18))
        BuzzerOperationMode = ByteToBuzzerOperationMode(eepromBytes(10))
        TagPresentedRepeatInterval = ByteToTagPresentedRepeatInterval(eepromBytes(20))
        OutputInterface = ByteToOutputInterface(eepromBytes(22))
        ScanMode = ByteToScanMode(eepromBytes(25))
        TriggerType = ByteToTriggerType(eepromBytes(5))
        ' The decoded prefix goes through the Prefix setter, so it is copied into the existing
        ' 16-byte buffer and cut off or zero-filled there; the array returned by the converter is
        ' not kept.
        Prefix = BytesToPrefix(eepromBytes.SubArray(RegisterByteLength, KeyboardPrefixMaxByteLength))
        Suffix = BytesToSuffix(eepromBytes.SubArray(272, KeyboardSuffixMaxByteLength))

        TextEpcOutputBase = ByteToTextEpcOutputBase(eepromBytes(288))
        FieldSeparator = ByteToFieldSeparator(eepromBytes(289))
        EpcBitStart = ByteToEpcBitStart(eepromBytes.SubArray(290, 2))
        EpcBitLength = ByteToEpcBitLength(eepromBytes.SubArray(292, 2))
        EpcTextStart = ByteToEpcTextStart(eepromBytes(294))
        EpcTextLength = ByteToTextLength(eepromBytes(295))
        Trim = ByteToTrim(eepromBytes(296))
        Padding = ByteToPadding(eepromBytes(296))
    End Sub

    ''' <summary>
    ''' Copies another Settings into this one and does nothing when given a different SettingsBase
    ''' type. EEPROM-backed values travel through the byte encoding: the other instance's properties
    ''' are written into the array from its EEPROMBytes, and this instance is loaded from that
    ''' array. The two instances therefore end up sharing no prefix or suffix buffers.
    ''' </summary>
    Friend Overrides Sub SetValueWithAnother(ByVal anotherSettings As SettingsBase)
        If TypeOf anotherSettings Is Settings Then
            ' This implicit narrowing is safe to run because of the TypeOf check just above.
            Dim another As Settings = anotherSettings
            Dim eepromBytes As Byte() = another.EEPROMBytes
            another.WriteEEPROMBytesHereWithAllProperty(eepromBytes)
            SetAllPropertiesWithEEPROMBytesInternal(eepromBytes)
            ' The endpoint is rebuilt from the other instance's address and port, so the two
            ' instances do not share one IPEndPoint. If the other has no remote host, this
            ' instance keeps its own.
            If Not IsNothing(another.RemoteHost) Then
                Dim remoteHostIP As New IPEndPoint(another.RemoteHost.Address, another.RemoteHost.Port)
                RemoteHost = remoteHostIP
            End If
            ' WiFi and BLE are copied through their copy constructors instead of being shared by
            ' reference.
            WiFi = New WiFiSettings(another.WiFi)
            BLE = New BLESettings(another.BLE)
        End If
    End Sub
#End Region

End Class
End Namespace
