Imports System.Collections.Generic
Imports System.Linq
Imports System.Net
Imports com.cyteren.Extensions

Namespace com.cyteren.Parameters.TS800_60
    Public Class Settings
        Inherits SettingsBase

        'mini version parameters setting not include folling parameters
        Public Const KeyboardPrefixMaxByteLength As Integer = 16
        ''' <summary>
        ''' KeyboardSuffixMaxByteLength, like the prefix length above it, sizes a fixed buffer. The
        ''' setters clear and copy exactly this many bytes. The suffix is written from offset 272,
        ''' so it spans bytes 272 through 287 of the EEPROM image.
        ''' </summary>
        Public Const KeyboardSuffixMaxByteLength As Integer = 16
        ''' <summary>
        ''' DeactivePrefixByteLength and ReactivePrefixByteLength match the two-byte slices that
        ''' SetAllPropertiesWithEEPROMBytes reads from offsets 250 and 252.
        ''' </summary>
        Public Const DeactivePrefixByteLength As Integer = 2
        Public Const ReactivePrefixByteLength As Integer = 2
        ''' <summary>
        ''' Two bytes, matching the slice at offset 254. The default prefix is the ASCII characters
        ''' "0" and "4".
        ''' </summary>
        Public Const TransformEpcPrefixByteLength As Integer = 2

        ''' <summary>
        ''' Each setting follows one pattern: a property that holds the value, a Valid function that
        ''' returns a CheckValidResult, and a pair of converters between the value and its EEPROM
        ''' form. All of them delegate to a helper class that owns the range and the encoding. RF
        ''' power lives at byte 0.
        ''' </summary>
        Public Property RfPower As Integer
        ''' <summary>
        ''' Range checking is left entirely to RfPowerCommon. The property setter checks nothing, so
        ''' callers must run this before trusting a value.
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
        ''' Stored at byte 1. On read, the helper's number is cast with CType, which does not check
        ''' that it names a defined RfSensitivityLevel member.
        ''' </summary>
        Public Property RfSensitivity As RfSensitivityLevel
        Friend Shared Function RfSensitivityValid(ByVal rfSensitivity As RfSensitivityLevel) As CheckValidResult
            Return RfSensitivityCommon.CheckIsValid(rfSensitivity)
        End Function
        Friend Shared Function RfSensitivityToByte(ByVal rfSensitivity As RfSensitivityLevel) As Byte
            Return RfSensitivityCommon.ValueToByte(rfSensitivity)
        End Function
        Friend Shared Function ByteToRfSensitivity(ByVal eepromByte As Byte) As RfSensitivityLevel
            Dim value = RfSensitivityCommon.ByteToValue(eepromByte)
            Return CType(value, RfSensitivityLevel)
        End Function

        ''' <summary>
        ''' The constructor sets this backing field directly. Outside the class Profile is
        ''' read-only, because its setter is private.
        ''' </summary>
        Private _Profile As Profile
        Public Property Profile As Profile
            Get
                Return _Profile
            End Get
            Private Set(value As Profile)
                _Profile = value
            End Set
        End Property
        ''' <summary>
        ''' Decodes the 220-byte slice that the read path takes from offset 30, which is bytes 30
        ''' through 249, just below the EPC prefixes at 250. The write path has no matching encoder
        ''' call, so Profile is not written back by WriteEEPROMBytesHereWithAllProperty.
        ''' </summary>
        Friend Shared Function BytesToProfile(ByVal bytes As Byte()) As Profile
            Return ProfileCommon.BytesToValue(bytes)
        End Function

        ''' <summary>
        ''' Friend, so only code in this assembly can change it. It maps to byte 8.
        ''' </summary>
        Friend Property QValue As Integer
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
        ''' Session shares byte 3 with Target, so its encoder takes the byte's current value and
        ''' returns the whole merged byte.
        ''' </summary>
        Friend Property Session As Session
        Friend Shared Function SessionValid(ByVal session As Session) As CheckValidResult
            Return SessionCommon.CheckIsValid(session)
        End Function
        ''' <summary>
        ''' originalByteValue must be byte 3 as it currently stands in the image, so the helper has
        ''' the rest of that byte to work from. The write path passes eepromBytes(3) straight in.
        ''' </summary>
        Friend Shared Function SessionToByte(ByVal session As Session, ByVal originalByteValue As Byte) As Byte
            Return SessionCommon.ValueToByte(session, originalByteValue)
        End Function
        Friend Shared Function ByteToSession(ByVal eepromByte As Byte) As Session
            Dim value = SessionCommon.ByteToValue(eepromByte)
            Return CType(value, Session)
        End Function

        ''' <summary>
        ''' Target is decoded from the same byte 3 as Session, and each helper extracts its own
        ''' value from that one byte.
        ''' </summary>
        Friend Property Target As Target
        Friend Shared Function TargetValid(ByVal target As Target) As CheckValidResult
            Return TargetCommon.CheckIsValid(target)
        End Function
        Friend Shared Function TargetToByte(ByVal target As Target, ByVal originalByteValue As Byte) As Byte
            Return TargetCommon.ValueToByte(target, originalByteValue)
        End Function
        Friend Shared Function ByteToTarget(ByVal eepromByte As Byte) As Target
            Dim value = TargetCommon.ByteToValue(eepromByte)
            Return CType(value, Target)
        End Function

        ''' <summary>
        ''' Checks only the pairing, not each value alone. The result starts valid and becomes
        ''' invalid only when both values pass their own checks and the target is not A, B or A_B.
        ''' If either value fails its own check, this still reports valid, so callers need
        ''' SessionValid and TargetValid as well. For example, S2 with A_B passes, and so does SL
        ''' with B.
        ''' </summary>
        Friend Shared Function SessionAndTargetValid(ByVal session As Session, ByVal target As Target) As CheckValidResult
            Dim result As New CheckValidResult
            result.SetValid()
            If SessionValid(session).Valid AndAlso TargetValid(target).Valid Then
                ' S0 to S3 accept the same three targets. Any session value other than S0 to S3
                ' and SL gets no pairing check at all.
                If session = com.cyteren.Parameters.TS800_60.Session.S0 OrElse session = com.cyteren.Parameters.TS800_60.Session.S1 OrElse session = com.cyteren.Parameters.TS800_60.Session.S2 OrElse session = com.cyteren.Parameters.TS800_60.Session.S3 Then
                    If (target <> com.cyteren.Parameters.TS800_60.Target.A AndAlso target <> com.cyteren.Parameters.TS800_60.Target.B AndAlso target <> com.cyteren.Parameters.TS800_60.Target.A_B) Then
                        ' String.Format inserts the enum member names of the three accepted
                        ' targets and of the session that was given.
                        result.SetInValid(String.Format("Target must be {0}, {1} or {2} when Session set to {3}", com.cyteren.Parameters.TS800_60.Target.A, com.cyteren.Parameters.TS800_60.Target.B, com.cyteren.Parameters.TS800_60.Target.A_B, session))
                    End If
                ElseIf session = com.cyteren.Parameters.TS800_60.Session.SL Then
                    ' SL accepts the same three targets as S0 to S3; only the order in the message
                    ' differs.
                    If (target <> com.cyteren.Parameters.TS800_60.Target.B AndAlso target <> com.cyteren.Parameters.TS800_60.Target.A AndAlso target <> com.cyteren.Parameters.TS800_60.Target.A_B) Then
                        result.SetInValid(String.Format("Target must be {0}, {1} or {2} when Session set to {3}", com.cyteren.Parameters.TS800_60.Target.B, com.cyteren.Parameters.TS800_60.Target.A, com.cyteren.Parameters.TS800_60.Target.A_B, session))
                    End If
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Maps to byte 19. The range and the scaling belong to TagRemovedThresholdCommon.
        ''' </summary>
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

        ''' <summary>
        ''' Maps to byte 21, with a default of 0.
        ''' </summary>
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

        ''' <summary>
        ''' Maps to byte 2. The decoded value is cast to RxDecodeType without a check for a defined
        ''' member.
        ''' </summary>
        Public Property RxDecode As RxDecodeType
        Friend Shared Function RxDecodeValid(ByVal rxDecode As RxDecodeType) As CheckValidResult
            Return RxDecodeCommon.CheckIsValid(rxDecode)
        End Function
        Friend Shared Function RxDecodeToByte(ByVal rxDecode As RxDecodeType) As Byte
            Return RxDecodeCommon.ValueToByte(rxDecode)
        End Function
        Friend Shared Function ByteToRxDecode(ByVal eepromByte As Byte) As RxDecodeType
            Dim value = RxDecodeCommon.ByteToValue(eepromByte)
            Return CType(value, RxDecodeType)
        End Function

        ''' <summary>
        ''' Maps to byte 4, decoded the same way as RxDecode.
        ''' </summary>
        Public Property LinkFrequency As LinkFrequencyType
        Friend Shared Function LinkFrequencyValid(ByVal linkFrequency As LinkFrequencyType) As CheckValidResult
            Return LinkFrequencyCommon.CheckIsValid(linkFrequency)
        End Function
        Friend Shared Function LinkFrequencyToByte(ByVal linkFrequency As LinkFrequencyType) As Byte
            Return LinkFrequencyCommon.ValueToByte(linkFrequency)
        End Function
        Friend Shared Function ByteToLinkFrequency(ByVal eepromByte As Byte) As LinkFrequencyType
            Dim value = LinkFrequencyCommon.ByteToValue(eepromByte)
            Return CType(value, LinkFrequencyType)
        End Function

        ''' <summary>
        ''' Maps to byte 17. ByteToDeviceId returns the helper's value as a Byte with no enum cast.
        ''' </summary>
        Public Property DeviceId As Byte
        Friend Shared Function DeviceIdValid(ByVal DeviceId As Byte) As CheckValidResult
            Return DeviceIdCommon.CheckIsValid(DeviceId)
        End Function
        Friend Shared Function DeviceIdToByte(ByVal DeviceId As Byte) As Byte
            Return DeviceIdCommon.ValueToByte(DeviceId)
        End Function
        Friend Shared Function ByteToDeviceId(ByVal eepromByte As Byte) As Byte
            Dim value = DeviceIdCommon.ByteToValue(eepromByte)
            Return value
        End Function

        ''' <summary>
        ''' Maps to byte 10. From here on most settings use the TS100Series helpers.
        ''' </summary>
        Public Property BuzzerOperationMode As BuzzerOperationMode
        Friend Shared Function BuzzerOperationModeValid(ByVal buzzerOperationMode As BuzzerOperationMode) As CheckValidResult
            Return BuzzerOperationModeTS100Series.CheckIsValid(buzzerOperationMode)
        End Function
        Friend Shared Function BuzzerOperationModeToByte(ByVal buzzerOperationMode As BuzzerOperationMode) As Byte
            Return BuzzerOperationModeTS100Series.ValueToByte(buzzerOperationMode)
        End Function
        Friend Shared Function ByteToBuzzerOperationMode(ByVal eepromByte As Byte) As BuzzerOperationMode
            Dim value = CType(BuzzerOperationModeTS100Series.ByteToValue(eepromByte), BuzzerOperationMode)
            Return value
        End Function

        ''' <summary>
        ''' Maps to byte 20. The constructor sets a default of 254.
        ''' </summary>
        Public Property TagPresentedRepeatInterval As Integer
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
        ''' Stored as a single byte at offset 14 but modelled as a BaseEvent object, so the decoder
        ''' has to pick a concrete class.
        ''' </summary>
        Public Property EventType As BaseEvent
        Friend Shared Function EventTypeValid(ByVal eventType As BaseEvent) As CheckValidResult
            Return EventTypeTS100Series.CheckIsValid(eventType)
        End Function
        ''' <summary>
        ''' The helper returns TS100 event classes, and this method swaps them for this reader's own
        ''' types. A TagPresentedEventTS100 is passed to the TagPresentedEvent constructor, so
        ''' whatever that constructor takes from it survives. A TagPresentedEventExTS100 is replaced
        ''' by a new TagPresentedEventEx built with no arguments, so nothing is carried over from
        ''' the decoded object. Any other type is returned as the helper gave it.
        ''' </summary>
        Friend Shared Function ByteToEventType(ByVal eepromByte As Byte) As BaseEvent
            Dim value As BaseEvent = EventTypeTS100Series.ByteToValue(eepromByte)
            'For Class TagPresentedEventTS800Series, we have two level eventTypeByte 
            'So we need to new Class TagPresentedEvent
            If TypeOf value Is TagPresentedEventTS100 Then
                value = New TagPresentedEvent(CType(value, TagPresentedEventTS100))
            ElseIf TypeOf value Is TagPresentedEventExTS100 Then
                value = New TagPresentedEventEx
            End If
            Return value
        End Function
        ''' <summary>
        ''' The object is encoded by the TS100 helper as it is, whichever BaseEvent subclass it is.
        ''' </summary>
        Friend Shared Function EventTypeToByte(ByVal eventType As BaseEvent) As Byte
            Return EventTypeTS100Series.ValueToByte(eventType)
        End Function

        ''' <summary>
        ''' Maps to byte 18, with a default of READ.
        ''' </summary>
        Public Property InventoryActiveMode As ActiveMode
        Friend Shared Function InventoryActiveModeValid(ByVal activeMode As ActiveMode) As CheckValidResult
            Return InventoryActiveModeTS100Series.CheckIsValid(activeMode)
        End Function
        Friend Shared Function InventoryActiveModeToByte(ByVal activeMode As ActiveMode) As Byte
            Return InventoryActiveModeTS100Series.ValueToByte(activeMode)
        End Function
        Friend Shared Function ByteToInventoryActiveMode(ByVal eepromByte As Byte) As ActiveMode
            Return CType(InventoryActiveModeTS100Series.ByteToValue(eepromByte), ActiveMode)
        End Function

        ''' <summary>
        ''' Byte 22 packs three things: the Auto flag, the keyboard simulation and a set of stream
        ''' interfaces.
        ''' </summary>
        Public Property OutputInterfaces As OutputInterfaces
        ''' <summary>
        ''' The enum set is copied into a byte set for the helper. The HashSet drops duplicates, and
        ''' CByte throws OverflowException for any member value outside 0 to 255. Stream must not be
        ''' Nothing, because it is enumerated directly.
        ''' </summary>
        Friend Shared Function OutputInterfacesValid(ByVal outputInterfaces As OutputInterfaces) As CheckValidResult
            Dim outputInterfaceBytes As New HashSet(Of Byte)
            For Each value In outputInterfaces.Stream
                outputInterfaceBytes.Add(CByte(value))
            Next
            Return OutputInterfacesTS100Series.CheckIsValid(outputInterfaces.Auto, CByte(outputInterfaces.KeyboardSimulation), outputInterfaceBytes)
        End Function
        ''' <summary>
        ''' Does the same byte-set conversion as OutputInterfacesValid. The helper then packs Auto,
        ''' the simulation and the stream set into one byte.
        ''' </summary>
        Friend Shared Function OutputInterfacesToByte(ByVal outputInterfaces As OutputInterfaces) As Byte
            Dim outputInterfaceBytes As New HashSet(Of Byte)
            For Each value In outputInterfaces.Stream
                outputInterfaceBytes.Add(CByte(value))
            Next
            Return OutputInterfacesTS100Series.ValueToByte(outputInterfaces.Auto, CByte(outputInterfaces.KeyboardSimulation), outputInterfaceBytes)
        End Function
        ''' <summary>
        ''' Decodes into the caller's variables instead of a new object. keyboardSimulation is
        ''' overwritten, and the decoded interfaces are added to outputInterfaces without clearing
        ''' it. The caller must therefore pass an existing set, and anything already in that set
        ''' stays.
        ''' </summary>
        Friend Shared Sub ByteToOutputInterfaces(ByVal eepromByte As Byte, ByRef keyboardSimulation As KeyboardSimulation, ByRef outputInterfaces As HashSet(Of OutputInterface))
            Dim isAuto As Boolean = False
            Dim keyboardSimulationValue As Byte = 0
            Dim outputInterfacesValue As New HashSet(Of Byte)
            OutputInterfacesTS100Series.ByteToValue(eepromByte, isAuto, keyboardSimulationValue, outputInterfacesValue)
            keyboardSimulation = CType(keyboardSimulationValue, KeyboardSimulation)
            For Each value In outputInterfacesValue
                outputInterfaces.Add(CType(value, OutputInterface))
            Next
        End Sub
        ''' <summary>
        ''' Builds a fresh OutputInterfaces from byte 22; this is the overload the read path uses.
        ''' It adds to outputInterfaces.Stream, so a new OutputInterfaces must already hold a set
        ''' there.
        ''' </summary>
        Friend Shared Function ByteToOutputInterfaces(ByVal eepromByte As Byte) As OutputInterfaces
            Dim outputInterfaces As New OutputInterfaces
            Dim isAuto As Boolean = False
            Dim keyboardSimulation As Byte = 0
            Dim outputInterfacesValue As New HashSet(Of Byte)
            OutputInterfacesTS100Series.ByteToValue(eepromByte, isAuto, keyboardSimulation, outputInterfacesValue)
            outputInterfaces.Auto = isAuto
            outputInterfaces.KeyboardSimulation = CType(keyboardSimulation, KeyboardSimulation)
            For Each value In outputInterfacesValue
                outputInterfaces.Stream.Add(CType(value, OutputInterface))
            Next
            Return outputInterfaces
        End Function

        ''' <summary>
        ''' The encoder takes byte 6's current value and returns the merged byte, so the rest of
        ''' that byte is passed through the helper rather than overwritten blindly.
        ''' </summary>
        Public Property UsbInterface As UsbInterface
        Friend Shared Function UsbInterfaceValid(ByVal usbInterface As UsbInterface) As CheckValidResult
            Return USBInterfaceTS100Series.CheckIsValid(usbInterface)
        End Function
        Friend Shared Function UsbInterfaceToByte(ByVal usbInterface As UsbInterface, ByVal originalByteValue As Byte) As Byte
            Return USBInterfaceTS100Series.ValueToByte(usbInterface, originalByteValue)
        End Function
        Friend Shared Function ByteToUsbInterface(ByVal eepromByte As Byte) As UsbInterface
            Return CType(USBInterfaceTS100Series.ByteToValue(eepromByte), UsbInterface)
        End Function

        ''' <summary>
        ''' A set of tag data encodings packed into byte 23. The default is RAW_DATA alone.
        ''' </summary>
        Public Property Filter As HashSet(Of TagDataEncodeType)
        ''' <summary>
        ''' Converts to bytes the same way as the other set-valued settings: duplicates collapse,
        ''' and CByte overflows on values above 255. An empty set becomes an empty byte set, and
        ''' what that means is up to FilterTS100Series.
        ''' </summary>
        Friend Shared Function FilterValid(ByVal filter As HashSet(Of TagDataEncodeType)) As CheckValidResult
            Dim filterBytes As New HashSet(Of Byte)
            For Each value In filter
                filterBytes.Add(CByte(value))
            Next
            Return FilterTS100Series.CheckIsValid(filterBytes)
        End Function
        Friend Shared Function FilterToByte(ByVal filter As HashSet(Of TagDataEncodeType)) As Byte
            Dim filterBytes As New HashSet(Of Byte)
            For Each value In filter
                filterBytes.Add(CByte(value))
            Next
            Return FilterTS100Series.ValueToByte(filterBytes)
        End Function
        ''' <summary>
        ''' Each byte the helper returns becomes a TagDataEncodeType through CType, with no check
        ''' for defined members.
        ''' </summary>
        Friend Shared Function ByteToFilter(ByVal eepromByte As Byte) As HashSet(Of TagDataEncodeType)
            Dim filterBytes As HashSet(Of Byte) = FilterTS100Series.ByteToValue(eepromByte)
            Dim filter As New HashSet(Of TagDataEncodeType)
            For Each value In filterBytes
                filter.Add(CType(value, TagDataEncodeType))
            Next
            Return filter
        End Function

        ''' <summary>
        ''' The barcode format is one of three settings packed into byte 12, together with
        ''' TagProtection and TransformEpcState.
        ''' </summary>
        Public Property BarcodeReadFormat As BarcodeType
        Friend Shared Function BarcodeReadFormatValid(ByVal barcodeReadFormat As BarcodeType) As CheckValidResult
            Return BarcodeReadFormatTS100Series.CheckIsValid(barcodeReadFormat)
        End Function
        ''' <summary>
        ''' Must receive the current byte 12. The write path feeds its result into
        ''' TagProtectionToByte and then TransformEpcStateToByte, so each of the three encoders
        ''' works on the output of the one before.
        ''' </summary>
        Friend Shared Function BarcodeReadFormatToByte(ByVal barcodeType As BarcodeType, ByVal originalByteValue As Byte) As Byte
            Return BarcodeReadFormatTS100Series.ValueToByte(barcodeType, originalByteValue)
        End Function
        Friend Shared Function ByteToBarcodeType(ByVal eepromByte As Byte) As BarcodeType
            Dim value = BarcodeReadFormatTS100Series.ByteToValue(eepromByte)
            Return CType(value, BarcodeType)
        End Function

        ''' <summary>
        ''' The memory bank selection shares byte 24 with PostDataDelimiter, which is why its
        ''' encoder also takes the current byte.
        ''' </summary>
        Public Property TagMemorySelection As HashSet(Of MemoryBankSelection)
        Friend Shared Function TagMemorySelectionValid(ByVal tagMemorySelection As HashSet(Of MemoryBankSelection)) As CheckValidResult
            Dim tagMemorySelectionBytes As New HashSet(Of Byte)
            For Each value In tagMemorySelection
                tagMemorySelectionBytes.Add(CByte(value))
            Next
            Return TagMemorySelectionTS100Series.CheckIsValid(tagMemorySelectionBytes)
        End Function
        ''' <summary>
        ''' originalByteValue must be the current byte 24. The result is passed on to
        ''' PostDataDelimiterToByte in the write path.
        ''' </summary>
        Friend Shared Function TagMemorySelectionToByte(ByVal tagMemorySelection As HashSet(Of MemoryBankSelection), ByVal originalByteValue As Byte) As Byte
            Dim tagMemorySelectionBytes As New HashSet(Of Byte)
            For Each value In tagMemorySelection
                tagMemorySelectionBytes.Add(CByte(value))
            Next
            Return TagMemorySelectionTS100Series.ValueToByte(tagMemorySelectionBytes, originalByteValue)
        End Function
        ''' <summary>
        ''' Decoded from byte 24, which the PostDataDelimiter decoder also reads.
        ''' </summary>
        Friend Shared Function ByteToTagMemorySelection(ByVal eepromByte As Byte) As HashSet(Of MemoryBankSelection)
            Dim tagMemorySelectionBytes As HashSet(Of Byte) = TagMemorySelectionTS100Series.ByteToValue(eepromByte)
            Dim tagMemorySelection As New HashSet(Of MemoryBankSelection)
            For Each value In tagMemorySelectionBytes
                tagMemorySelection.Add(CType(value, MemoryBankSelection))
            Next
            Return tagMemorySelection
        End Function

        ''' <summary>
        ''' A fixed 16-byte buffer allocated by the constructor. The setter never replaces it; it
        ''' only overwrites its contents.
        ''' </summary>
        Private _Prefix As Byte()
        ''' <summary>
        ''' The getter returns the buffer itself, so changing the returned array changes this
        ''' setting directly.
        ''' </summary>
        Public Property Prefix As Byte()
            Get
                Return _Prefix
            End Get
            Set(value As Byte())
                ' Clearing first means a shorter value leaves zeros after it. Setting three bytes
                ' gives those three followed by thirteen zeros, and Nothing leaves all sixteen
                ' zero. A value longer than sixteen bytes is cut to its first sixteen. Array.Clear
                ' needs an allocated buffer, which is why the constructor creates _Prefix before
                ' this setter can run.
                If value Is _Prefix Then Exit Property
                System.Array.Clear(_Prefix, 0, KeyboardPrefixMaxByteLength)
                If value Is Nothing = False Then
                    System.Array.Copy(value, _Prefix, System.Math.Min(value.Length, KeyboardPrefixMaxByteLength))
                End If
            End Set
        End Property
        ''' <summary>
        ''' The length and content rules live in PrefixTS100Series. The setter truncates silently
        ''' instead of rejecting, so a caller that wants an error must call this first.
        ''' </summary>
        Friend Shared Function PrefixValid(ByVal prefix As Byte()) As CheckValidResult
            Return PrefixTS100Series.CheckIsValid(prefix)
        End Function
        ''' <summary>
        ''' The returned array is copied whole into the image at RegisterByteLength, so its length
        ''' decides how many bytes are written there.
        ''' </summary>
        Friend Shared Function PrefixToBytes(ByVal prefix As Byte()) As Byte()
            Return PrefixTS100Series.ValueToByte(prefix)
        End Function
        Friend Shared Function BytesToPrefix(ByVal eepromByte As Byte()) As Byte()
            Return PrefixTS100Series.ByteToValue(eepromByte)
        End Function

        ''' <summary>
        ''' Uses the same fixed-buffer scheme as Prefix: sixteen bytes, stored from offset 272.
        ''' </summary>
        Private _Suffix As Byte()
        Public Property Suffix As Byte()
            Get
                Return _Suffix
            End Get
            Set(value As Byte())
                ' Clears, then copies up to sixteen bytes. For example, a twenty-byte suffix keeps
                ' bytes 0 to 15 and drops the other four.
                If value Is _Suffix Then Exit Property
                Array.Clear(_Suffix, 0, KeyboardSuffixMaxByteLength)
                If value Is Nothing = False Then
                    Array.Copy(value, _Suffix, Math.Min(value.Length, KeyboardSuffixMaxByteLength))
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
        ''' A single byte at offset 11. The constructor default is the comma character, code 44.
        ''' </summary>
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

        ''' <summary>
        ''' Stored in byte 24 and merged with the memory bank selection already written there.
        ''' </summary>
        Public Property PostDataDelimiter As Delimiter
        Friend Shared Function PostDataDelimiterValid(ByVal postDataDelimiter As Delimiter) As CheckValidResult
            Return PostDataDelimiterTS100Series.CheckIsValid(postDataDelimiter)
        End Function
        ''' <summary>
        ''' Runs after TagMemorySelectionToByte in the write path and receives its result, so both
        ''' settings end up in byte 24.
        ''' </summary>
        Friend Shared Function PostDataDelimiterToByte(ByVal postDataDelimiter As Delimiter, ByVal originalByteValue As Byte) As Byte
            Return PostDataDelimiterTS100Series.ValueToByte(postDataDelimiter, originalByteValue)
        End Function
        Friend Shared Function ByteToPostDataDelimiter(ByVal eepromByte As Byte) As Delimiter
            Dim value = PostDataDelimiterTS100Series.ByteToValue(eepromByte)
            Return CType(value, Delimiter)
        End Function

        ''' <summary>
        ''' Maps to byte 9.
        ''' </summary>
        Public Property OutputFormat As GTINFormats
        Friend Shared Function OutputFormatValid(ByVal outputFormat As GTINFormats) As CheckValidResult
            Return OutputFormatTS100Series.CheckIsValid(outputFormat)
        End Function
        Friend Shared Function OutputFormatToByte(ByVal outputFormat As GTINFormats) As Byte
            Return OutputFormatTS100Series.ValueToByte(outputFormat)
        End Function
        Friend Shared Function ByteToOutputFormat(ByVal eepromByte As Byte) As GTINFormats
            Dim value = OutputFormatTS100Series.ByteToValue(eepromByte)
            Return CType(value, GTINFormats)
        End Function

        ''' <summary>
        ''' The second of the three settings in byte 12. On read, all three decode the same byte.
        ''' </summary>
        Public Property TagProtection As TagProtection
        Friend Shared Function TagProtectionValid(ByVal tagProtection As TagProtection) As CheckValidResult
            Return TagProtectionTS100Series.CheckIsValid(tagProtection)
        End Function
        ''' <summary>
        ''' Receives byte 12 after the barcode format has been merged in. Its result goes on to
        ''' TransformEpcStateToByte.
        ''' </summary>
        Friend Shared Function TagProtectionToByte(ByVal tagProtection As TagProtection, ByVal originalByteValue As Byte) As Byte
            Return TagProtectionTS100Series.ValueToByte(tagProtection, originalByteValue)
        End Function
        Friend Shared Function ByteToTagProtection(ByVal eepromByte As Byte) As TagProtection
            Dim value = TagProtectionTS100Series.ByteToValue(eepromByte)
            Return CType(value, TagProtection)
        End Function

        ''' <summary>
        ''' A four-byte buffer. Neither EEPROM method in this class reads or writes it, and
        ''' SetValueWithAnother copies it separately.
        ''' </summary>
        Private _TagProtectionAccessPassword As Byte()
        Public Property TagProtectionAccessPassword As Byte()
            Get
                Return _TagProtectionAccessPassword
            End Get
            Set(value As Byte())
                ' Clears, then copies up to four bytes. Two bytes become those two followed by two
                ' zeros, and a longer value keeps only its first four.
                If value Is _TagProtectionAccessPassword Then Exit Property
                Array.Clear(_TagProtectionAccessPassword, 0, 4)
                If value Is Nothing = False Then
                    Array.Copy(value, _TagProtectionAccessPassword, Math.Min(value.Length, 4))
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
        ''' A two-byte buffer for offsets 250 and 251 of the image. It defaults to &amp;H0,
        ''' &amp;HB0.
        ''' </summary>
        Private _DeactivateEpcPrefix As Byte()
        Public Property DeactivateEpcPrefix As Byte()
            Get
                Return _DeactivateEpcPrefix
            End Get
            Set(value As Byte())
                ' Follows the same clear-then-copy rule as the other buffers, capped at two bytes.
                If value Is _DeactivateEpcPrefix Then Exit Property
                Array.Clear(_DeactivateEpcPrefix, 0, DeactivePrefixByteLength)
                If value Is Nothing = False Then
                    Array.Copy(value, _DeactivateEpcPrefix, Math.Min(value.Length, DeactivePrefixByteLength))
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
        ''' A two-byte buffer for offsets 252 and 253. It defaults to &amp;HFF, &amp;HFF.
        ''' </summary>
        Private _ReactivateEpcPrefix As Byte()
        Public Property ReactivateEpcPrefix As Byte()
            Get
                Return _ReactivateEpcPrefix
            End Get
            Set(value As Byte())
                If value Is _ReactivateEpcPrefix Then Exit Property
                Array.Clear(_ReactivateEpcPrefix, 0, ReactivePrefixByteLength)
                If value Is Nothing = False Then
                    Array.Copy(value, _ReactivateEpcPrefix, Math.Min(value.Length, ReactivePrefixByteLength))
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
        ''' Also packed into byte 12. Its encoder runs last of the three, after BarcodeReadFormat
        ''' and TagProtection.
        ''' </summary>
        Public Property TransformEpcState As TransformEpcState
        Friend Shared Function TransformEpcStateValid(ByVal transformEpcState As TransformEpcState) As CheckValidResult
            Return TransformEpcStateTS100Series.CheckIsValid(transformEpcState)
        End Function
        Friend Shared Function TransformEpcStateToByte(ByVal transformEpcState As TransformEpcState, ByVal originalByteValue As Byte) As Byte
            ' The byte it returns is the final value of byte 12 in the write path.
            Return TransformEpcStateTS100Series.ValueToByte(transformEpcState, originalByteValue)
        End Function
        Friend Shared Function ByteToTransformEpcState(ByVal eepromByte As Byte) As TransformEpcState
            Dim value = TransformEpcStateTS100Series.ByteToValue(eepromByte)
            Return CType(value, TransformEpcState)
        End Function

        ''' <summary>
        ''' A two-byte buffer for offsets 254 and 255, the last of the EPC prefix slots.
        ''' </summary>
        Private _TransformEpcPrefix As Byte()
        Public Property TransformEpcPrefix As Byte()
            Get
                Return _TransformEpcPrefix
            End Get
            Set(value As Byte())
                If value Is _TransformEpcPrefix Then Exit Property
                Array.Clear(_TransformEpcPrefix, 0, TransformEpcPrefixByteLength)
                If value Is Nothing = False Then
                    Array.Copy(value, _TransformEpcPrefix, Math.Min(value.Length, TransformEpcPrefixByteLength))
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
        ''' These three are outside the EEPROM image: the read and write methods never touch them,
        ''' and only SetValueWithAnother copies them. The constructor does not set them, so they
        ''' start as Nothing.
        ''' </summary>
        Public Property WiFi As WiFiSettings
        Public Property BLE As BLESettings
        Public Property RemoteHost As IPEndPoint

        ''' <summary>
        ''' Gives every EEPROM-backed setting a default, so a new instance is complete before any
        ''' data arrives from the reader. The byte-array backing fields are allocated here and
        ''' assigned directly, because their setters clear and copy into an existing array, and
        ''' Array.Clear throws on Nothing.
        ''' </summary>
        Friend Sub New(ByVal eepromLength As Integer)
            ' The image must be long enough for the fixed offsets used below. The highest is the
            ' suffix at 272 through 287, and the prefix sits at RegisterByteLength.
            MyBase.New(eepromLength)

            'Initial value will let GUI to show properly.
            RfPower = 11
            RfSensitivity = RfSensitivityLevel.LEVEL_6
            _Profile = New Profile
            QValue = 4
            Session = Parameters.TS800_60.Session.S0
            Target = Parameters.TS800_60.Target.A
            TagRemovedThreshold = 5
            InventoryRoundInterval = 0
            RxDecode = RxDecodeType.Miller_4
            LinkFrequency = LinkFrequencyType.LF_256kHz
            DeviceId = 0
            BuzzerOperationMode = Parameters.TS800_60.BuzzerOperationMode.REPEAT
            TagPresentedRepeatInterval = 254
            ' The default event is a TagPresentedEvent built with two False arguments.
            EventType = New TagPresentedEvent(False, False)
            InventoryActiveMode = ActiveMode.READ
            ' The default output is Auto off, HID keyboard simulation, and the single stream
            ' interface HIDnVCOM.
            Dim defaultOutputInterfaces As New OutputInterfaces
            defaultOutputInterfaces.Auto = False
            defaultOutputInterfaces.KeyboardSimulation = KeyboardSimulation.HID
            defaultOutputInterfaces.Stream = New HashSet(Of OutputInterface)({OutputInterface.HIDnVCOM})
            OutputInterfaces = defaultOutputInterfaces
            UsbInterface = Parameters.TS800_60.UsbInterface.HID
            Filter = New HashSet(Of TagDataEncodeType)({TagDataEncodeType.RAW_DATA})
            BarcodeReadFormat = BarcodeType.GTIN14
            TagMemorySelection = New HashSet(Of MemoryBankSelection)({MemoryBankSelection.EPC})
            ' These buffers are sized from the constants, so Prefix and Suffix always stay exactly
            ' sixteen bytes long.
            _Prefix = New Byte(KeyboardPrefixMaxByteLength - 1) {}
            _Suffix = New Byte(KeyboardSuffixMaxByteLength - 1) {}
            ' AscW gives the comma's code, 44, which fits in the Byte property.
            FieldSeparator = AscW(","c)
            PostDataDelimiter = Delimiter.CrLf
            OutputFormat = GTINFormats.GTINOnly
            TagProtection = Parameters.TS800_60.TagProtection.Disabled
            _TagProtectionAccessPassword = New Byte(3) {}
            ' The default EPC prefixes, two bytes each, are assigned straight to the fields so the
            ' arrays have the lengths the setters expect.
            _DeactivateEpcPrefix = New Byte() {&H0, &HB0}
            _ReactivateEpcPrefix = New Byte() {&HFF, &HFF}
            TransformEpcState = Parameters.TS800_60.TransformEpcState.CustomizedRead
            ' The transform prefix defaults to the ASCII codes of "0" and "4", which are 48 and
            ' 52.
            _TransformEpcPrefix = New Byte() {Asc("0"), Asc("4")}
            ' ScanMode and TriggerType are declared near the end of the class but get their
            ' defaults here. The triggers default to command, digital input and sensor together.
            ScanMode = TS800_60.ScanMode.AlwaysScan
            TriggerType = New HashSet(Of TriggerType)({TS800_60.TriggerType.Command, TS800_60.TriggerType.DigitalInput, TS800_60.TriggerType.Sensor})
        End Sub

        ''' <summary>
        ''' Fills every EEPROM-backed property from a full image at fixed offsets. Most settings
        ''' come from single bytes. Slices are used for Profile (offset 30, 220 bytes), the prefix
        ''' (RegisterByteLength, 16), the suffix (272, 16) and the three EPC prefixes (250, 252 and
        ''' 254, two bytes each). Several settings share one byte: Session and Target use byte 3;
        ''' BarcodeReadFormat, TagProtection and TransformEpcState use byte 12; TagMemorySelection
        ''' and PostDataDelimiter use byte 24.
        ''' </summary>
        Protected Overrides Sub SetAllPropertiesWithEEPROMBytes(ByVal eepromBytes As Byte())
            'Got from reader have value will show to GUI.
            RfPower = ByteToRfPower(eepromBytes(0))
            RfSensitivity = ByteToRfSensitivity(eepromBytes(1))
            ' Goes through the private setter, replacing the current Profile object.
            Profile = BytesToProfile(eepromBytes.SubArray(30, 220))
            QValue = ByteToQValue(eepromBytes(8))
            Session = ByteToSession(eepromBytes(3))
            Target = ByteToTarget(eepromBytes(3))
            TagRemovedThreshold = ByteToTagRemoveThreshold(eepromBytes(19))
            InventoryRoundInterval = ByteToInventoryRoundInterval(eepromBytes(21))
            TagPresentedRepeatInterval = ByteToTagPresentedRepeatInterval(eepromBytes(20))
            RxDecode = ByteToRxDecode(eepromBytes(2))
            LinkFrequency = ByteToLinkFrequency(eepromBytes(4))
            DeviceId = ByteToDeviceId(eepromBytes(17))
            InventoryActiveMode = ByteToInventoryActiveMode(eepromBytes(18))
            BuzzerOperationMode = ByteToBuzzerOperationMode(eepromBytes(10))
            EventType = ByteToEventType(eepromBytes(14))
            OutputInterfaces = ByteToOutputInterfaces(eepromBytes(22))
            UsbInterface = ByteToUsbInterface(eepromBytes(6))
            Filter = ByteToFilter(eepromBytes(23))
            BarcodeReadFormat = ByteToBarcodeType(eepromBytes(12))
            TagMemorySelection = ByteToTagMemorySelection(eepromBytes(24))
            ' Assigning through the setters copies the decoded bytes into the existing buffers,
            ' truncated or zero-padded to their fixed length. The arrays the helpers return are
            ' not kept.
            Prefix = BytesToPrefix(eepromBytes.SubArray(RegisterByteLength, KeyboardPrefixMaxByteLength))
            Suffix = BytesToSuffix(eepromBytes.SubArray(272, KeyboardSuffixMaxByteLength))
            FieldSeparator = ByteToFieldSeparator(eepromBytes(11))
            ' Reads the same byte 24 as TagMemorySelection above.
            PostDataDelimiter = ByteToPostDataDelimiter(eepromBytes(24))
            OutputFormat = ByteToOutputFormat(eepromBytes(9))
            ' Reads byte 12 again, like BarcodeReadFormat; TransformEpcState below reads it too.
            TagProtection = ByteToTagProtection(eepromBytes(12))
            DeactivateEpcPrefix = ByteToDeactivateEpcPrefix(eepromBytes.SubArray(250, 2))
            ReactivateEpcPrefix = BytesToReactivateEpcPrefix(eepromBytes.SubArray(252, 2))
            TransformEpcState = ByteToTransformEpcState(eepromBytes(12))
            TransformEpcPrefix = ByteToTransformEpcPrefix(eepromBytes.SubArray(254, 2))
            ScanMode = ByteToScanMode(eepromBytes(25))
            TriggerType = ByteToTriggerType(eepromBytes(5))
        End Sub
        ''' <summary>
        ''' Writes every EEPROM-backed property into the given array in place, at the offsets
        ''' SetAllPropertiesWithEEPROMBytes reads. The array must already hold the current image,
        ''' because the encoders for the shared bytes 3, 6, 12 and 24 take the existing byte and
        ''' merge into it. Values are not checked here. Profile, the access password, WiFi, BLE and
        ''' RemoteHost are not written.
        ''' </summary>
        Friend Overrides Sub WriteEEPROMBytesHereWithAllProperty(ByVal eepromBytes As Byte())
            'WiFi and BLE setting is saved on Flash Memory so can not put in here.
            eepromBytes(0) = RfPowerToByte(RfPower)
            eepromBytes(1) = RfSensitivityToByte(RfSensitivity)
            eepromBytes(8) = QValueToByte(QValue)
            ' Session is merged first and Target is merged into that result, so byte 3 ends up
            ' holding both.
            eepromBytes(3) = SessionToByte(Session, eepromBytes(3))
            eepromBytes(3) = TargetToByte(Target, eepromBytes(3))
            eepromBytes(19) = TagRemovedThresholdToByte(TagRemovedThreshold)
            eepromBytes(21) = InventoryRoundIntervalToByte(InventoryRoundInterval)
            eepromBytes(20) = TagPresentedRepeatIntervalToByte(TagPresentedRepeatInterval)
            eepromBytes(2) = RxDecodeToByte(RxDecode)
            eepromBytes(4) = LinkFrequencyToByte(LinkFrequency)
            eepromBytes(17) = DeviceIdToByte(DeviceId)
            eepromBytes(18) = InventoryActiveModeToByte(InventoryActiveMode)
            eepromBytes(10) = BuzzerOperationModeToByte(BuzzerOperationMode)
            eepromBytes(14) = EventTypeToByte(EventType)
            eepromBytes(22) = OutputInterfacesToByte(OutputInterfaces)
            eepromBytes(6) = UsbInterfaceToByte(UsbInterface, eepromBytes(6))
            eepromBytes(23) = FilterToByte(Filter)
            ' Byte 12 is built in three steps: the barcode format here, then tag protection, then
            ' the transform EPC state. Each step is given the previous result.
            eepromBytes(12) = BarcodeReadFormatToByte(BarcodeReadFormat, eepromBytes(12))
            eepromBytes(24) = TagMemorySelectionToByte(TagMemorySelection, eepromBytes(24))
            Dim tmp As Byte() = PrefixToBytes(Prefix)
            ' Copies tmp.Length bytes starting at RegisterByteLength, so the length of the
            ' helper's output alone decides how far this write reaches.
            Array.Copy(tmp, 0, eepromBytes, RegisterByteLength, tmp.Length)
            tmp = SuffixToBytes(Suffix)
            ' The suffix goes to offset 272 onwards, again for as many bytes as the helper
            ' returns.
            Array.Copy(tmp, 0, eepromBytes, 272, tmp.Length)
            eepromBytes(11) = FieldSeparatorToByte(FieldSeparator)
            ' Reads back byte 24 as TagMemorySelectionToByte left it, so both settings are kept.
            eepromBytes(24) = PostDataDelimiterToByte(PostDataDelimiter, eepromBytes(24))
            eepromBytes(9) = OutputFormatToByte(OutputFormat)
            eepromBytes(12) = TagProtectionToByte(TagProtection, eepromBytes(12))
            tmp = DeactivateEpcPrefixToBytes(DeactivateEpcPrefix)
            ' The three two-byte EPC prefixes fill offsets 250 to 255 in order: deactivate,
            ' reactivate, transform.
            Array.Copy(tmp, 0, eepromBytes, 250, tmp.Length)
            tmp = ReactivateEpcPrefixToBytes(ReactivateEpcPrefix)
            Array.Copy(tmp, 0, eepromBytes, 252, tmp.Length)
            eepromBytes(12) = TransformEpcStateToByte(TransformEpcState, eepromBytes(12))
            tmp = TransformEpcPrefixToBytes(TransformEpcPrefix)
            Array.Copy(tmp, 0, eepromBytes, 254, tmp.Length)
            ' Byte 25 takes the scan mode and byte 5 the trigger set, matching the read path.
            eepromBytes(25) = ScanModeToByte(ScanMode)
            eepromBytes(5) = TriggerTypeToByte(TriggerType)
        End Sub

        ''' <summary>
        ''' Copies another Settings into this one by way of an EEPROM image. The other instance's
        ''' properties are encoded into its EEPROMBytes array, and this instance then decodes that
        ''' array. Every EEPROM-backed value therefore passes through the same encoders and decoders
        ''' as data from the reader. An argument that is not a Settings is ignored without error.
        ''' </summary>
        Friend Overrides Sub SetValueWithAnother(ByVal anotherSettings As SettingsBase)
            If TypeOf anotherSettings Is Settings Then
                Dim newSetting As Settings = CType(anotherSettings, Settings)
                ' Starting from the other instance's image gives the merging encoders the existing
                ' contents of the shared bytes.
                Dim tmpEEPROMBytes As Byte() = newSetting.EEPROMBytes
                newSetting.WriteEEPROMBytesHereWithAllProperty(tmpEEPROMBytes)
                ' Loads this instance from the freshly encoded image.
                SetAllPropertiesWithEEPROMBytesInternal(tmpEEPROMBytes)
                ' A new IPEndPoint is built from the other's address and port, so the two
                ' instances do not share one endpoint object. When the other has none, this
                ' instance keeps its own RemoteHost unchanged.
                If newSetting.RemoteHost Is Nothing = False Then
                    Dim tmp As New IPEndPoint(newSetting.RemoteHost.Address, newSetting.RemoteHost.Port)
                    RemoteHost = tmp
                End If
                ' WiFi and BLE are rebuilt through their copy constructors because they live
                ' outside the EEPROM image.
                WiFi = New WiFiSettings(newSetting.WiFi)
                BLE = New BLESettings(newSetting.BLE)
                ' The setter copies the other password into this instance's own four-byte buffer,
                ' so the two instances do not share an array.
                TagProtectionAccessPassword = newSetting.TagProtectionAccessPassword
            End If
        End Sub

        ''' <summary>
        ''' The scan mode is stored at byte 25 and uses the TS800Series helpers rather than the
        ''' TS100Series ones.
        ''' </summary>
        Public Property ScanMode As ScanMode
        Friend Shared Function ScanModeValid(ScanMode As ScanMode) As CheckValidResult
            Return ScanModeTS800Series.CheckIsValid(ScanMode)
        End Function
        Friend Shared Function ByteToScanMode(value As Byte) As ScanMode
            Return CType(ScanModeTS800Series.ByteToValue(value), ScanMode)
        End Function
        Friend Shared Function ScanModeToByte(ScanMode As ScanMode) As Byte
            Return ScanModeTS800Series.ValueToByte(ScanMode)
        End Function

        ''' <summary>
        ''' A set of trigger sources packed into byte 5.
        ''' </summary>
        Public Property TriggerType As HashSet(Of TriggerType)
        ''' <summary>
        ''' Converted to a byte set like the other set-valued settings. Duplicates collapse, and a
        ''' member value above 255 makes CByte throw OverflowException.
        ''' </summary>
        Friend Shared Function TriggerTypeValid(triggerType As HashSet(Of TriggerType)) As CheckValidResult
            Dim byteTriggerType As New HashSet(Of Byte)
            For Each value In triggerType
                byteTriggerType.Add(CByte(value))
            Next
            Return TriggerTypeTS800Series.CheckIsValid(byteTriggerType)
        End Function
        ''' <summary>
        ''' Each byte the helper returns becomes a TriggerType by CType, with no check for defined
        ''' members.
        ''' </summary>
        Friend Shared Function ByteToTriggerType(value As Byte) As HashSet(Of TriggerType)
            Dim byteTriggerType As HashSet(Of Byte) = TriggerTypeTS800Series.ByteToValue(value)
            Dim triggerType As New HashSet(Of TriggerType)
            For Each triggerTypeByte In byteTriggerType
                triggerType.Add(CType(triggerTypeByte, TriggerType))
            Next
            Return triggerType
        End Function
        ''' <summary>
        ''' Does the same conversion as TriggerTypeValid, then TriggerTypeTS800Series packs the set
        ''' into one byte.
        ''' </summary>
        Friend Shared Function TriggerTypeToByte(TriggerType As HashSet(Of TriggerType)) As Byte
            Dim byteTriggerType As New HashSet(Of Byte)
            For Each value In TriggerType
                byteTriggerType.Add(CByte(value))
            Next
            Return TriggerTypeTS800Series.ValueToByte(byteTriggerType)
        End Function
    End Class
End Namespace
