Imports com.cyteren.Extensions

Namespace com.cyteren.Parameters.SLR810
    ''' <summary>
    ''' Holds the SLR810 reader's settings as typed properties with defaults, and moves them to and
    ''' from the reader's EEPROM image. Each option has three Friend Shared helpers: a check, an
    ''' encoder and a decoder. Each helper hands the value to a per-option codec class, so a
    ''' candidate value can be checked before it is assigned. SetAllPropertiesWithEEPROMBytes
    ''' decodes a whole image by fixed offsets, WriteEEPROMBytesHereWithAllProperty encodes the
    ''' properties back into a caller's buffer in place, and SetValueWithAnother chains the two to
    ''' copy another instance. Byte 3 carries both Session and Target, and byte 296 carries both
    ''' Trim and Padding, so those encoders take the current byte and must run one after the other
    ''' on the same buffer.
    ''' </summary>
    Public Class Settings
        Inherits SettingsBase

        ''' <summary>
        ''' Sets the size of the prefix backing array, the cap on how many bytes the Prefix setter
        ''' copies, and how many bytes are read from the image at offset RegisterByteLength.
        ''' </summary>
        Public Const KeyboardPrefixMaxByteLength As Integer = 16
        ''' <summary>
        ''' Plays the same role for the suffix, whose 16 bytes sit at image offsets 272 to 287,
        ''' directly before TextEpcOutputBase at 288.
        ''' </summary>
        Public Const KeyboardSuffixMaxByteLength As Integer = 16

        ''' <summary>
        ''' EpcBitStart occupies two image bytes, 290 and 291, which is why EpcBitLength starts at
        ''' 292.
        ''' </summary>
        Private Const EpcBitStartMaxByteLength As Integer = 2
        ''' <summary>
        ''' EpcBitLength also spans two bytes, 292 and 293, ending just before EpcTextStart at 294.
        ''' </summary>
        Private Const EpcBitLengthMaxByteLength As Integer = 2
        'SLR810

        ''' <summary>
        ''' Unit: dBm<br></br>
        ''' Default value: 11 dBm
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property RfPower As Integer = 11
        ''' <summary>
        ''' RfPower is stored at image byte 0. This check and the two converters only forward to
        ''' RfPowerCommon, so the allowed range and the byte mapping are defined there.
        ''' </summary>
        Friend Shared Function RfPowerValid(rfPower As Integer) As CheckValidResult
            Return RfPowerCommon.CheckIsValid(rfPower)
        End Function
        Friend Shared Function RfPowerToByte(rfPower As Integer) As Byte
            Return RfPowerCommon.ValueToByte(rfPower)
        End Function
        Friend Shared Function ByteToRfPower(eepromByte As Byte) As Integer
            Return RfPowerCommon.ByteToValue(eepromByte)
        End Function

        ''' <summary>
        ''' Default value: LEVEL_6
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property RfSensitivity As RfSensitivityLevel = RfSensitivityLevel.LEVEL_6
        ''' <summary>
        ''' RfSensitivity is stored at image byte 1.
        ''' </summary>
        Friend Shared Function RfSensitivityValid(rfSensitivity As RfSensitivityLevel) As CheckValidResult
            Return RfSensitivityCommon.CheckIsValid(rfSensitivity)
        End Function
        Friend Shared Function RfSensitivityToByte(rfSensitivity As RfSensitivityLevel) As Byte
            Return RfSensitivityCommon.ValueToByte(rfSensitivity)
        End Function
        Friend Shared Function ByteToRfSensitivity(eepromByte As Byte) As RfSensitivityLevel
            ' The codec returns a signed byte that is cast straight to the enum, so
            ' RfSensitivityLevel's underlying numbers must match what the codec yields.
            Dim resultSByte As SByte = RfSensitivityCommon.ByteToValue(eepromByte)
            Return CType(resultSByte, RfSensitivityLevel)
        End Function

        ''' <summary>
        ''' Starts as a new Profile so the getter returns an object before any image is read. The
        ''' Private setter lets outside code change the Profile's members but not swap the instance;
        ''' the instance is replaced only when an image is decoded.
        ''' </summary>
        Private _Profile As Profile = New Profile
        ''' <summary>
        ''' Please only get Profile's members, do not allow to new a Profile.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Profile As Profile
            Get
                Return _Profile
            End Get
            Private Set(value As Profile)
                _Profile = value
            End Set
        End Property
        ''' <summary>
        ''' Decodes the Profile from the 220-byte block starting at image offset 30, that is, bytes
        ''' 30 through 249.
        ''' </summary>
        Friend Shared Function BytesToProfile(bytes() As Byte) As Profile
            Return ProfileCommon.BytesToValue(bytes)
        End Function
        Friend Shared Function ProfileToBytes(profile As Profile) As Byte()
            Return ProfileCommon.ValueToByte(profile)
        End Function

        ''' <summary>
        ''' Unit = 1<br></br>
        ''' Default = 4
        ''' </summary>
        ''' <remarks></remarks>
        Friend Property QValue As Integer = 4
        ''' <summary>
        ''' QValue lives in image byte 8. Like Session and Target it is Friend, so only code inside
        ''' this assembly can see or set it.
        ''' </summary>
        Friend Shared Function QValueValid(qValue As Integer) As CheckValidResult
            Return QValueCommon.CheckIsValid(qValue)
        End Function
        Friend Shared Function QValueToByte(qValue As Integer) As Byte
            Return QValueCommon.ValueToByte(qValue)
        End Function
        Friend Shared Function ByteToQValue(eepromByte As Byte) As Integer
            Return QValueCommon.ByteToValue(eepromByte)
        End Function

        ''' <summary>
        ''' Session shares image byte 3 with Target and defaults to S0.
        ''' </summary>
        Friend Property Session As Session = SLR810.Session.S0
        Friend Shared Function SessionValid(session As Session) As CheckValidResult
            Return SessionCommon.CheckIsValid(CByte(session))
        End Function
        ''' <summary>
        ''' The current content of byte 3 is passed in alongside the new Session so the codec can
        ''' build its result from it. The write routine then feeds this result into TargetToByte.
        ''' </summary>
        Friend Shared Function SessionToByte(session As Session, originalByteValue As Byte) As Byte
            Return SessionCommon.ValueToByte(CByte(session), originalByteValue)
        End Function
        Friend Shared Function ByteToSession(eepromByte As Byte) As Session
            Dim resultSessionByte As Byte = SessionCommon.ByteToValue(eepromByte)
            Return CType(resultSessionByte, Session)
        End Function

        Friend Property Target As Target = SLR810.Target.A
        Friend Shared Function TargetValid(target As Target) As CheckValidResult
            Return TargetCommon.CheckIsValid(CByte(target))
        End Function
        ''' <summary>
        ''' Receives byte 3 after SessionToByte has rewritten it, so whatever this codec keeps from
        ''' originalByteValue includes the Session just written.
        ''' </summary>
        Friend Shared Function TargetToByte(target As Target, originalByteValue As Byte) As Byte
            Return TargetCommon.ValueToByte(CByte(target), originalByteValue)
        End Function
        Friend Shared Function ByteToTarget(eepromByte As Byte) As Target
            Dim resultTarget As Byte = TargetCommon.ByteToValue(eepromByte)
            Return CType(resultTarget, Target)
        End Function

        ''' <summary>
        ''' Checks the Session and Target pair together. Both values are converted through CByte
        ''' into the codec's own Session and Target enums, so the numeric values of the SLR810 enums
        ''' and the codec enums must stay aligned.
        ''' </summary>
        Friend Shared Function SessionAndTargetValid(session As SLR810.Session, target As SLR810.Target) As CheckValidResult
            Dim checkIsValidResult As CheckValidResult = SessionCommon.SessionAndTargetValid(CType(CByte(session), SessionCommon.Session), CType(CByte(target), TargetCommon.Target))
            Return checkIsValidResult
        End Function

        ''' <summary>
        ''' Unit: seconds.<br></br>
        ''' Default value: 5 seconds.
        ''' </summary>
        Public Property TagRemovedThreshold As Integer = 5
        ''' <summary>
        ''' TagRemovedThreshold is stored in image byte 19. Its range and scaling are set by
        ''' TagRemovedThresholdCommon.
        ''' </summary>
        Friend Shared Function TagRemovedThresholdValid(tagRemovedThreshold As Integer) As CheckValidResult
            Return TagRemovedThresholdCommon.CheckIsValid(tagRemovedThreshold)
        End Function
        Friend Shared Function TagRemovedThresholdToByte(tagRemovedThreshold As Integer) As Byte
            Return TagRemovedThresholdCommon.ValueToByte(tagRemovedThreshold)
        End Function
        Friend Shared Function ByteToTagRemoveThreshold(eepromByte As Byte) As Integer
            Return TagRemovedThresholdCommon.ByteToValue(eepromByte)
        End Function

        ''' <summary>
        ''' Unit: seconds.<br></br>
        ''' Default value: 0.
        ''' </summary>
        Public Property TagPresentedRepeatInterval As Integer = 0
        ''' <summary>
        ''' TagPresentedRepeatInterval is stored in image byte 20 and uses the TS800 codec rather
        ''' than a Common one.
        ''' </summary>
        Friend Shared Function TagPresentedRepeatIntervalValid(tagPresentedRepeatInterval As Integer) As CheckValidResult
            Return TagPresentedRepeatIntervalTS800.CheckIsValid(tagPresentedRepeatInterval)
        End Function
        Friend Shared Function TagPresentedRepeatIntervalToByte(tagPresentedRepeatInterval As Integer) As Byte
            Return TagPresentedRepeatIntervalTS800.ValueToByte(tagPresentedRepeatInterval)
        End Function
        Friend Shared Function ByteToTagPresentedRepeatInterval(eepromByte As Byte) As Integer
            Return TagPresentedRepeatIntervalTS800.ByteToValue(eepromByte)
        End Function

        ''' <summary>
        ''' Unit: seconds.<br></br>
        ''' Default value: 0.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property InventoryRoundInterval As Integer = 0
        ''' <summary>
        ''' InventoryRoundInterval is stored in image byte 21, next to the repeat interval at 20.
        ''' </summary>
        Friend Shared Function InventoryRoundIntervalValid(inventoryRoundInterval As Integer) As CheckValidResult
            Return InventoryRoundIntervalCommon.CheckIsValid(inventoryRoundInterval)
        End Function
        Friend Shared Function InventoryRoundIntervalToByte(inventoryRoundInterval As Integer) As Byte
            Return InventoryRoundIntervalCommon.ValueToByte(inventoryRoundInterval)
        End Function
        Friend Shared Function ByteToInventoryRoundInterval(eepromByte As Byte) As Integer
            Return InventoryRoundIntervalCommon.ByteToValue(eepromByte)
        End Function

        ''' <summary>
        ''' Unit: Seconds<br></br>
        ''' Default : 0
        ''' </summary>
        Public Property TagEventInterval As Integer = 0
        ''' <summary>
        ''' Takes a Byte while the TagEventInterval property is an Integer, so a caller must narrow
        ''' the value first. CByte on a value above 255 or below 0 raises OverflowException before
        ''' this check runs.
        ''' </summary>
        Friend Shared Function TagEventIntervalValid(ByVal base As Byte) As CheckValidResult
            Return TagEventIntervalSLR810Series.CheckIsValid(base)
        End Function
        Friend Shared Function TagEventIntervalToByte(ByVal TagEventInterval As Integer) As Byte
            Return TagEventIntervalSLR810Series.ValueToByte(TagEventInterval)
        End Function
        ''' <summary>
        ''' TagEventInterval is read from and written to image byte 12.
        ''' </summary>
        Friend Shared Function ByteToTagEventInterval(eepromByte As Byte) As Integer
            Return TagEventIntervalSLR810Series.ByteToValue(eepromByte)
        End Function

        ''' <summary>
        ''' Waveform data format, default value: RxDecodeType.Miller_4.
        ''' </summary>
        ''' <returns>RxDecodeType</returns>
        ''' <remarks></remarks>
        Public Property RxDecode As RxDecodeType = RxDecodeType.Miller_4
        ''' <summary>
        ''' RxDecode is stored in image byte 2, and the enum is passed to the codec as its raw byte
        ''' value.
        ''' </summary>
        Friend Shared Function RxDecodeValid(ByVal rxDecode As RxDecodeType) As CheckValidResult
            Return RxDecodeCommon.CheckIsValid(CByte(rxDecode))
        End Function
        Friend Shared Function RxDecodeToByte(ByVal rxDecode As RxDecodeType) As Byte
            Return RxDecodeCommon.ValueToByte(CByte(rxDecode))
        End Function
        Friend Shared Function ByteToRxDecode(ByVal eepromByte As Byte) As RxDecodeType
            Dim resultSessionByte As Byte = RxDecodeCommon.ByteToValue(eepromByte)
            Return CType(resultSessionByte, RxDecodeType)
        End Function

        ''' <summary>
        ''' Default: LinkFrequencyType.LF_256kHz
        ''' </summary>
        ''' <returns>LinkFrequencyType</returns>
        ''' <remarks></remarks>
        Public Property LinkFrequency As LinkFrequencyType = LinkFrequencyType.LF_256kHz
        ''' <summary>
        ''' LinkFrequency is stored in image byte 4.
        ''' </summary>
        Friend Shared Function LinkFrequencyValid(ByVal linkFrequency As LinkFrequencyType) As CheckValidResult
            Return LinkFrequencyCommon.CheckIsValid(CByte(linkFrequency))
        End Function
        Friend Shared Function LinkFrequencyToByte(ByVal linkFrequency As LinkFrequencyType) As Byte
            Return LinkFrequencyCommon.ValueToByte(CByte(linkFrequency))
        End Function
        Friend Shared Function ByteToLinkFrequency(ByVal eepromByte As Byte) As LinkFrequencyType
            Dim resultByte As Byte = LinkFrequencyCommon.ByteToValue(eepromByte)
            Return CType(resultByte, LinkFrequencyType)
        End Function

        ''' <summary>
        ''' Default: 0.
        ''' </summary>
        Public Property DeviceId As Byte = 0
        ''' <summary>
        ''' DeviceId is stored in image byte 17. The property is already a Byte, so neither
        ''' direction needs a cast.
        ''' </summary>
        Friend Shared Function DeviceIdValid(ByVal DeviceId As Byte) As CheckValidResult
            Return DeviceIdCommon.CheckIsValid(DeviceId)
        End Function
        Friend Shared Function DeviceIdToByte(ByVal DeviceId As Byte) As Byte
            Return DeviceIdCommon.ValueToByte(DeviceId)
        End Function
        Friend Shared Function ByteToDeviceId(ByVal eepromByte As Byte) As Byte
            Dim CDeviceId As Byte = DeviceIdCommon.ByteToValue(eepromByte)
            Return CDeviceId
        End Function

        ''' <summary>
        ''' Default enabled.
        ''' </summary>
        Public Property BuzzerOperationMode As BuzzerOperationMode = BuzzerOperationMode.On
        ''' <summary>
        ''' The buzzer mode is stored in image byte 10 through the TS800 codec, with the enum passed
        ''' as its byte value.
        ''' </summary>
        Friend Shared Function BuzzerOperationModeValid(ByVal buzzerOperationMode As BuzzerOperationMode) As CheckValidResult
            Return BuzzerOperationModeTS800.CheckIsValid(CByte(buzzerOperationMode))
        End Function
        Friend Shared Function BuzzerOperationModeToByte(ByVal buzzerOperationMode As BuzzerOperationMode) As Byte
            Return BuzzerOperationModeTS800.ValueToByte(CByte(buzzerOperationMode))
        End Function
        Friend Shared Function ByteToBuzzerOperationMode(ByVal eepromByte As Byte) As BuzzerOperationMode
            ' The codec's result is cast straight to the enum, so BuzzerOperationMode's numbers
            ' must match the codec's.
            Dim CBuzzerOperationMode As BuzzerOperationMode = CType(BuzzerOperationModeTS800.ByteToValue(eepromByte), BuzzerOperationMode)
            Return CBuzzerOperationMode
        End Function

        ''' <summary>
        ''' Default: ActiveMode.READ
        ''' </summary>
        ''' <returns></returns>
        Public Property InventoryActiveMode As ActiveMode = ActiveMode.READ
        ''' <summary>
        ''' InventoryActiveMode is stored in image byte 18.
        ''' </summary>
        Friend Shared Function InventoryActiveModeValid(ByVal activeMode As ActiveMode) As CheckValidResult
            Return InventoryActiveModeSLR810.CheckIsValid(CByte(activeMode))
        End Function
        Friend Shared Function InventoryActiveModeToByte(ByVal activeMode As ActiveMode) As Byte
            Return InventoryActiveModeSLR810.ValueToByte(CByte(activeMode))
        End Function
        Friend Shared Function ByteToInventoryActiveMode(ByVal eepromByte As Byte) As ActiveMode
            Return CType(InventoryActiveModeSLR810.ByteToValue(eepromByte), ActiveMode)
        End Function

        ''' <summary>
        ''' Refer to EventType.vb, please check 
        ''' Default value is 'TagMainKeyboardData' since cannot be empty.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property EventType As BaseEvent = New TagMainKeyboardData(TextOutputOptions.PC_EPC_with_Tag_Removal, False)
        ''' <summary>
        ''' Unlike the other options, EventType is an object, a BaseEvent, whose default is a
        ''' TagMainKeyboardData instance. The codec reduces it to the single image byte 14 and
        ''' rebuilds an object from that byte.
        ''' </summary>
        Friend Shared Function EventTypeValid(ByVal eventType As BaseEvent) As CheckValidResult
            Return EventTypeSLR810Series.CheckIsValid(eventType)
        End Function
        Friend Shared Function ByteToEventType(ByVal eepromByte As Byte) As BaseEvent
            Dim baseEvent As BaseEvent = EventTypeSLR810Series.ByteToValue(eepromByte)
            Return baseEvent
        End Function
        Friend Shared Function EventTypeToByte(ByVal eventType As BaseEvent) As Byte
            Return EventTypeSLR810Series.ValueToByte(eventType)
        End Function

        ''' <summary>
        ''' If not set the Scan mode, then will the Single mode( value 0 ).
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ScanMode As ScanModes
        ''' <summary>
        ''' ScanMode has no initializer, so before an image is read it holds the enum's zero value.
        ''' It is stored in image byte 25.
        ''' </summary>
        Friend Shared Function ScanModeValid(ByVal base As ScanModes) As CheckValidResult
            Return ScanModeTS800Series.CheckIsValid(CByte(base))
        End Function
        Friend Shared Function ScanModeToByte(ByVal ScanMode As ScanModes) As Byte
            Return ScanModeTS800Series.ValueToByte(CByte(ScanMode))
        End Function
        Friend Shared Function ByteToScanMode(ByVal eepromByte As Byte) As ScanModes
            Return CType(ScanModeTS800Series.ByteToValue(eepromByte), ScanModes)
        End Function

        ''' <summary>
        ''' Refer to RegisterVibrationTS800.
        ''' </summary>
        ''' <returns></returns>
        Public Property Vibration As Boolean
        ''' <summary>
        ''' Vibration is stored in image byte 9 and stays False until an image is decoded.
        ''' </summary>
        Friend Shared Function VibrationValid(ByVal base As Boolean) As CheckValidResult
            Return VibrationSLR810Series.CheckIsValid(base)
        End Function
        Friend Shared Function VibrationToByte(ByVal Vibration As Boolean) As Byte
            Return VibrationSLR810Series.ValueToByte(Vibration)
        End Function
        Friend Shared Function ByteToVibration(ByVal eepromByte As Byte) As Boolean
            Dim Vibration As Boolean = VibrationSLR810Series.ByteToValue(eepromByte)
            Return Vibration
        End Function

        ''' <summary>
        ''' Default : HID
        ''' </summary>
        Public Property OutputInterface As OutputInterface
        ''' <summary>
        ''' OutputInterface has no initializer, so before decoding it holds the enum's zero value.
        ''' It is stored in image byte 22.
        ''' </summary>
        Friend Shared Function OutputInterfaceValid(ByVal base As OutputInterface) As CheckValidResult
            Return OutputInterfaceSLR810Series.CheckIsValid(CByte(base))
        End Function
        Friend Shared Function OutputInterfaceToByte(ByVal OutputInterface As OutputInterface) As Byte
            Return OutputInterfaceSLR810Series.ValueToByte(CByte(OutputInterface))
        End Function
        Friend Shared Function ByteToOutputInterface(ByVal eepromByte As Byte) As OutputInterface
            Dim COutputInterface As OutputInterface = CType(OutputInterfaceSLR810Series.ByteToValue(eepromByte), OutputInterface)
            Return COutputInterface
        End Function

        ''' <summary>
        ''' Fixed 16-byte buffer that the setter fills. The getter hands out this same array, so
        ''' writing into the returned array changes the setting without going through the setter.
        ''' </summary>
        Private _Prefix As Byte() = New Byte(KeyboardPrefixMaxByteLength - 1) {}
        ''' <summary>
        ''' Default: 0x00.
        ''' </summary>
        Public Property Prefix As Byte()
            Get
                Return _Prefix
            End Get
            Set(value As Byte())
                ' Clearing first means no bytes survive from a previous, longer prefix. Example:
                ' after a 5-byte prefix, setting a 2-byte one leaves bytes 2 to 15 zero.
                If value Is _Prefix Then Exit Property
                Array.Clear(_Prefix, 0, KeyboardPrefixMaxByteLength)
                ' Nothing leaves the buffer all zeros. A value longer than 16 bytes is cut to its
                ' first 16, and a shorter one is zero-padded.
                If value IsNot Nothing Then
                    Array.Copy(value, _Prefix, Math.Min(value.Length, KeyboardPrefixMaxByteLength))
                End If
            End Set
        End Property
        ''' <summary>
        ''' Prefix checking and conversion use the TS100 codec. The decoder's result is assigned
        ''' through the setter, so it is trimmed or padded to 16 bytes.
        ''' </summary>
        Friend Shared Function PrefixValid(prefix As Byte()) As CheckValidResult
            Return PrefixTS100Series.CheckIsValid(prefix)
        End Function
        Friend Shared Function PrefixToBytes(prefix As Byte()) As Byte()
            Return PrefixTS100Series.ValueToByte(prefix)
        End Function
        Friend Shared Function BytesToPrefix(eepromByte As Byte()) As Byte()
            Return PrefixTS100Series.ByteToValue(eepromByte)
        End Function

        ''' <summary>
        ''' Mirrors the prefix buffer: a fixed 16-byte array that the getter returns by reference.
        ''' </summary>
        Private _Suffix As Byte() = New Byte(KeyboardSuffixMaxByteLength - 1) {}
        ''' <summary>
        ''' Default: 0x00.
        ''' </summary>
        Public Property Suffix As Byte()
            Get
                Return _Suffix
            End Get
            Set(value As Byte())
                ' Follows the same clear-then-copy rule as Prefix: Nothing gives all zeros, longer
                ' input is cut to 16 bytes, and shorter input is zero-padded.
                If value Is _Suffix Then Exit Property
                Array.Clear(_Suffix, 0, KeyboardSuffixMaxByteLength)
                If value IsNot Nothing Then
                    Array.Copy(value, _Suffix, Math.Min(value.Length, KeyboardSuffixMaxByteLength))
                End If
            End Set
        End Property
        ''' <summary>
        ''' Suffix uses the TS100 codec and maps to image bytes 272 to 287.
        ''' </summary>
        Friend Shared Function SuffixValid(ByVal Suffix As Byte()) As CheckValidResult
            Return SuffixTS100Series.CheckIsValid(Suffix)
        End Function
        Friend Shared Function SuffixToBytes(ByVal Suffix As Byte()) As Byte()
            Return SuffixTS100Series.ValueToByte(Suffix)
        End Function
        Friend Shared Function BytesToSuffix(eepromByte As Byte()) As Byte()
            Return SuffixTS100Series.ByteToValue(eepromByte)
        End Function

        ''' <summary>
        ''' Default: ASCII char[,]
        ''' Valid range: 0x21 ~ 0x7E
        ''' </summary>
        Public Property FieldSeparator As Byte = Asc(","c)
        ''' <summary>
        ''' The default is the ASCII comma, 44 (0x2C). The separator is stored in image byte 289.
        ''' </summary>
        Friend Shared Function FieldSeparatorValid(fieldSeparator As Byte) As CheckValidResult
            Return FieldSeparatorTS100Series.CheckIsValid(fieldSeparator)
        End Function
        Friend Shared Function FieldSeparatorToByte(fieldSeparator As Byte) As Byte
            Return FieldSeparatorTS100Series.ValueToByte(fieldSeparator)
        End Function
        Friend Shared Function ByteToFieldSeparator(eepromByte As Byte) As Byte
            Dim resultSessionByte As Byte = FieldSeparatorTS100Series.ByteToValue(eepromByte)
            Return resultSessionByte
        End Function

        ''' <summary>
        ''' Default: TextEpcOutputBase.HexadecimalDigits.
        ''' </summary>
        Public Property TextEpcOutputBase As TextEPCBase = TextEPCBase.HexadecimalDigits
        ''' <summary>
        ''' TextEpcOutputBase is stored in image byte 288. The value is cast through CByte into the
        ''' codec's own nested TextEPCBase, so both enums need the same numbers.
        ''' </summary>
        Friend Shared Function TextEpcOutputBaseValid(ByVal base As TextEPCBase) As CheckValidResult
            Return TextEpcOutputFormatSLR810Series.CheckIsValid(CType(CByte(base), TextEpcOutputFormatSLR810Series.TextEPCBase))
        End Function
        Friend Shared Function TextEpcOutputBaseToByte(ByVal textEpcOutputBase As TextEPCBase) As Byte
            Return TextEpcOutputFormatSLR810Series.ValueToByte(CType(CByte(textEpcOutputBase), TextEpcOutputFormatSLR810Series.TextEPCBase))
        End Function
        Friend Shared Function ByteToTextEpcOutputBase(ByVal eepromByte As Byte) As TextEPCBase
            Dim ctextEpcOutputBase As TextEPCBase = CType(TextEpcOutputFormatSLR810Series.ByteToValue(eepromByte), TextEPCBase)
            Return ctextEpcOutputBase
        End Function

        ''' <summary>
        ''' Default: 0x00
        ''' Valid range: 0x00, 0x10, 0x20, 0x30, 0x40, 0x50, 0x60.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property EpcBitStart As Integer
        ''' <summary>
        ''' EpcBitStart maps to image bytes 290 and 291. The encoder returns an array, and that
        ''' whole array is copied into the image.
        ''' </summary>
        Friend Shared Function EpcBitStartValid(ByVal base As Integer) As CheckValidResult
            Return EpcBitStartSLR810Series.CheckIsValid(base)
        End Function
        Friend Shared Function EpcBitStartToByte(ByVal EpcBitStart As Integer) As Byte()
            Return EpcBitStartSLR810Series.ValueToByte(EpcBitStart)
        End Function
        Friend Shared Function ByteToEpcBitStart(ByVal eepromByte As Byte()) As Integer
            Return EpcBitStartSLR810Series.ByteToValue(eepromByte)
        End Function

        ''' <summary>
        ''' Default: 0x00
        ''' Valid range: 0x00, 0x10, 0x20, 0x30, 0x40, 0x50, 0x60.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property EpcBitLength As Integer
        ''' <summary>
        ''' EpcBitLength maps to image bytes 292 and 293 and is converted the same way as
        ''' EpcBitStart.
        ''' </summary>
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
        ''' Default: 0x00.
        ''' Valid range: 0x00 ~ 0x1F.
        ''' </summary>
        Public Property EpcTextStart As Byte
        ''' <summary>
        ''' EpcTextStart is stored in image byte 294.
        ''' </summary>
        Friend Shared Function EpcTextStartValid(ByVal base As Byte) As CheckValidResult
            Return EpcTextStartSLR810Series.CheckIsValid(base)
        End Function
        Friend Shared Function EpcTextStartToByte(ByVal epcTextStart As Byte) As Byte
            Return EpcTextStartSLR810Series.ValueToByte(epcTextStart)
        End Function
        Friend Shared Function ByteToEpcTextStart(ByVal eepromByte As Byte) As Byte
            Return EpcTextStartSLR810Series.ByteToValue(eepromByte)
        End Function

        ''' <summary>
        ''' Default: 0x00.
        ''' Valid range: 0x00 ~ 0x1F.
        ''' </summary>
        Public Property EpcTextLength As Byte
        ''' <summary>
        ''' EpcTextLength is stored in image byte 295. Its converters are named TextLengthToByte and
        ''' ByteToTextLength.
        ''' </summary>
        Friend Shared Function EpcTextLengthValid(ByVal base As Byte) As CheckValidResult
            Return EpcTextLengthSLR810Series.CheckIsValid(base)
        End Function
        Friend Shared Function TextLengthToByte(ByVal epcTextLength As Byte) As Byte
            Return EpcTextLengthSLR810Series.ValueToByte(epcTextLength)
        End Function
        Friend Shared Function ByteToTextLength(ByVal eepromByte As Byte) As Byte
            Return EpcTextLengthSLR810Series.ByteToValue(eepromByte)
        End Function

        ''' <summary>
        ''' Default: False.
        ''' </summary>
        Public Property Trim As Boolean
        ''' <summary>
        ''' Trim shares image byte 296 with Padding, so its encoder takes the current byte as well
        ''' as the new flag.
        ''' </summary>
        Friend Shared Function TrimValid(ByVal base As Boolean) As CheckValidResult
            Return TrimSLR810Series.CheckIsValid(base)
        End Function
        Friend Shared Function TrimToByte(ByVal Trim As Boolean, ByVal originalByteValue As Byte) As Byte
            Return TrimSLR810Series.ValueToByte(Trim, originalByteValue)
        End Function
        Friend Shared Function ByteToTrim(ByVal eepromByte As Byte) As Boolean
            Dim Trim As Boolean = TrimSLR810Series.ByteToValue(eepromByte)
            Return Trim
        End Function

        ''' <summary>
        ''' Default: False.
        ''' </summary>
        Public Property Padding As Boolean
        Friend Shared Function PaddingValid(ByVal base As Boolean) As CheckValidResult
            Return PaddingSLR810Series.CheckIsValid(base)
        End Function
        ''' <summary>
        ''' Receives byte 296 as TrimToByte just returned it. The value returned here is the final
        ''' byte written to the image.
        ''' </summary>
        Friend Shared Function PaddingToByte(ByVal Padding As Boolean, ByVal originalByteValue As Byte) As Byte
            Return PaddingSLR810Series.ValueToByte(Padding, originalByteValue)
        End Function
        Friend Shared Function ByteToPadding(ByVal eepromByte As Byte) As Boolean
            Dim Padding As Boolean = PaddingSLR810Series.ByteToValue(eepromByte)
            Return Padding
        End Function

        ''' <summary>
        ''' Friend, so settings are created only from inside this assembly. eepromLength is passed
        ''' unchanged to SettingsBase.
        ''' </summary>
        Friend Sub New(ByVal eepromLength As Integer)
            MyBase.New(eepromLength)
        End Sub

        ''' <summary>
        ''' Decodes every option from its fixed offset in the image. The highest index read is 296,
        ''' so an array shorter than 297 bytes throws IndexOutOfRangeException. The Profile block
        ''' ends at 249, and the prefix is taken from RegisterByteLength. Bytes 3 and 296 are each
        ''' decoded twice, once for each field they carry.
        ''' </summary>
        Protected Overrides Sub SetAllPropertiesWithEEPROMBytes(ByVal eepromBytes() As Byte)
            Me.RfPower = ByteToRfPower(eepromBytes(0))
            Me.RfSensitivity = ByteToRfSensitivity(eepromBytes(1))
            'Ignore RF frequency region, it is not used in SLR810
            Me.Profile = BytesToProfile(eepromBytes.SubArray(30, 220))
            Me.QValue = ByteToQValue(eepromBytes(8))
            Me.Session = ByteToSession(eepromBytes(3))
            Me.Target = ByteToTarget(eepromBytes(3))
            ' Bytes 19 to 21 are assigned here out of offset order. Each call reads only its own
            ' byte, so the order of these lines does not change the result.
            Me.TagRemovedThreshold = ByteToTagRemoveThreshold(eepromBytes(19))
            Me.InventoryRoundInterval = ByteToInventoryRoundInterval(eepromBytes(21))
            Me.TagPresentedRepeatInterval = ByteToTagPresentedRepeatInterval(eepromBytes(20))
            Me.TagEventInterval = ByteToTagEventInterval(eepromBytes(12))
            Me.RxDecode = ByteToRxDecode(eepromBytes(2))
            Me.LinkFrequency = ByteToLinkFrequency(eepromBytes(4))
            Me.DeviceId = ByteToDeviceId(eepromBytes(17))
            Me.BuzzerOperationMode = ByteToBuzzerOperationMode(eepromBytes(10))
            Me.InventoryActiveMode = ByteToInventoryActiveMode(eepromBytes(18))
            ' EventType is rebuilt as a new BaseEvent from byte 14, replacing the default
            ' instance.
            Me.EventType = ByteToEventType(eepromBytes(14))
            Me.ScanMode = ByteToScanMode(eepromBytes(25))
            Me.Vibration = ByteToVibration(eepromBytes(9))
            Me.OutputInterface = ByteToOutputInterface(eepromBytes(22))
            ' The prefix sits at offset RegisterByteLength, a value from SettingsBase, while the
            ' suffix uses the literal offset 272.
            Me.Prefix = BytesToPrefix(eepromBytes.SubArray(RegisterByteLength, KeyboardPrefixMaxByteLength))
            Me.Suffix = BytesToSuffix(eepromBytes.SubArray(272, KeyboardSuffixMaxByteLength))
            Me.TextEpcOutputBase = ByteToTextEpcOutputBase(eepromBytes(288))
            Me.FieldSeparator = ByteToFieldSeparator(eepromBytes(289))

            ' EpcBitStart and EpcBitLength are each read as a two-byte slice.
            Me.EpcBitStart = ByteToEpcBitStart(eepromBytes.SubArray(290, EpcBitStartMaxByteLength))
            Me.EpcBitLength = ByteToEpcBitLength(eepromBytes.SubArray(292, EpcBitLengthMaxByteLength))
            Me.EpcTextStart = ByteToEpcTextStart(eepromBytes(294))
            Me.EpcTextLength = ByteToTextLength(eepromBytes(295))
            ' Trim and Padding are both decoded from byte 296.
            Me.Trim = ByteToTrim(eepromBytes(296))
            Me.Padding = ByteToPadding(eepromBytes(296))
        End Sub

        ''' <summary>
        ''' Encodes into the caller's array in place and returns nothing. Only the listed offsets
        ''' are written, so the Profile block 30 to 249 and every other untouched byte keep what the
        ''' array held. For that reason the caller should pass a current image rather than a blank
        ''' one.
        ''' </summary>
        Friend Overrides Sub WriteEEPROMBytesHereWithAllProperty(ByVal eepromBytes() As Byte)
            eepromBytes(0) = RfPowerToByte(Me.RfPower)
            eepromBytes(1) = RfSensitivityToByte(Me.RfSensitivity)
            eepromBytes(8) = QValueToByte(Me.QValue)
            ' Session and Target share byte 3. Session is encoded first and its result is passed
            ' to TargetToByte, so the byte that lands in the image is the one Target's encoder
            ' returns.
            eepromBytes(3) = SessionToByte(Me.Session, eepromBytes(3))
            eepromBytes(3) = TargetToByte(Me.Target, eepromBytes(3))
            eepromBytes(19) = TagRemovedThresholdToByte(Me.TagRemovedThreshold)
            eepromBytes(21) = InventoryRoundIntervalToByte(Me.InventoryRoundInterval)
            eepromBytes(20) = TagPresentedRepeatIntervalToByte(Me.TagPresentedRepeatInterval)
            eepromBytes(12) = TagEventIntervalToByte(Me.TagEventInterval)
            eepromBytes(2) = RxDecodeToByte(Me.RxDecode)
            eepromBytes(4) = LinkFrequencyToByte(Me.LinkFrequency)
            eepromBytes(17) = DeviceIdToByte(Me.DeviceId)
            eepromBytes(10) = BuzzerOperationModeToByte(Me.BuzzerOperationMode)
            eepromBytes(18) = InventoryActiveModeToByte(Me.InventoryActiveMode)
            eepromBytes(14) = EventTypeToByte(Me.EventType)
            eepromBytes(25) = ScanModeToByte(Me.ScanMode)
            eepromBytes(9) = VibrationToByte(Me.Vibration)
            eepromBytes(22) = OutputInterfaceToByte(Me.OutputInterface)

            ' The codec output is copied in full at RegisterByteLength. Its length, not
            ' KeyboardPrefixMaxByteLength, decides how many image bytes are overwritten.
            Dim prefixLongBytes() As Byte = PrefixToBytes(Me.Prefix)
            Array.Copy(prefixLongBytes, 0, eepromBytes, RegisterByteLength, prefixLongBytes.Length)
            Dim suffixLongBytes() As Byte = SuffixToBytes(Me.Suffix)
            ' The suffix is copied at 272 in the same way, with its length taken from the codec's
            ' array.
            Array.Copy(suffixLongBytes, 0, eepromBytes, 272, suffixLongBytes.Length)

            ' TextEpcOutputBase is written without Me but refers to the same property.
            eepromBytes(288) = TextEpcOutputBaseToByte(TextEpcOutputBase)
            eepromBytes(289) = FieldSeparatorToByte(Me.FieldSeparator)

            ' Each EPC bit field encodes to an array that is copied whole, at 290 and 292
            ' respectively.
            Dim epcBitStartBytes() As Byte = EpcBitStartToByte(Me.EpcBitStart)
            Array.Copy(epcBitStartBytes, 0, eepromBytes, 290, epcBitStartBytes.Length)
            Dim epcBitLengthBytes() As Byte = EpcBitLengthToByte(Me.EpcBitLength)
            Array.Copy(epcBitLengthBytes, 0, eepromBytes, 292, epcBitLengthBytes.Length)

            eepromBytes(294) = EpcTextStartToByte(Me.EpcTextStart)
            eepromBytes(295) = TextLengthToByte(Me.EpcTextLength)
            ' Trim and then Padding rewrite byte 296 in turn, with the second call receiving the
            ' first call's result.
            eepromBytes(296) = TrimToByte(Me.Trim, eepromBytes(296))
            eepromBytes(296) = PaddingToByte(Me.Padding, eepromBytes(296))
        End Sub

        ''' <summary>
        ''' Copies another SLR810 Settings into this one by a round trip through bytes. Anything
        ''' that is not this class, including Nothing, is ignored without error.
        ''' </summary>
        Friend Overrides Sub SetValueWithAnother(ByVal anotherSettings As SettingsBase)
            Dim otherSettings As Settings = TryCast(anotherSettings, Settings)
            If otherSettings IsNot Nothing Then
                ' Starts from the other instance's image, so the bytes the write routine leaves
                ' alone, such as the Profile block, also come from that instance.
                Dim newEepromBytes() As Byte = otherSettings.EEPROMBytes
                ' Writes the other instance's current property values into that array. Example: if
                ' other.RfPower is 20, it is encoded into byte 0 here and decoded back into this
                ' instance's RfPower on the next line.
                otherSettings.WriteEEPROMBytesHereWithAllProperty(newEepromBytes)
                ' Decodes the updated bytes into this instance through the base class's internal
                ' entry point.
                SetAllPropertiesWithEEPROMBytesInternal(newEepromBytes)
            End If
        End Sub
    End Class
End Namespace
