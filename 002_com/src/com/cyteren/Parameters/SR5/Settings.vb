Imports com.cyteren.Extensions

Namespace com.cyteren.Parameters.SR5
    ''' <summary>SR5 Parameters Class (SR5 only)</summary>
    Public Class Settings
        Inherits SettingsBase

        ' Epc parsing information
        Private Const EpcBitStartMaxByteLength As Integer = 2
        ''' <summary>
        ''' Both widths are 2, so loading reads EpcBitStart from offsets 290–291 and EpcBitLength
        ''' from 292–293, and the write path puts them back in the same two two-byte slots.
        ''' </summary>
        Private Const EpcBitLengthMaxByteLength As Integer = 2

#Region "Rf Power"
        ''' <summary>
        ''' This is a plain auto-property, like the other settings here: assigning it runs no check,
        ''' so callers must use RfPowerValid themselves before the value is converted and written.
        ''' </summary>
        Public Property RfPower As Integer
        Friend Shared Function RfPowerValid(rfPower As Integer) As CheckValidResult
            Return RfPowerCommon.CheckIsValid(rfPower)
        End Function

        ''' <summary>
        ''' Converts the setting to the single byte stored at offset 0; the inverse is
        ''' ByteToRfPower, and both defer entirely to RfPowerCommon.
        ''' </summary>
        Friend Shared Function RfPowerToByte(rfPower As Integer) As Byte
            Return RfPowerCommon.ValueToByte(rfPower)
        End Function
        ''' <summary>
        ''' Used only when loading from the EEPROM image, reading offset 0.
        ''' </summary>
        Friend Shared Function ByteToRfPower(eepromByte As Byte) As Integer
            Return RfPowerCommon.ByteToValue(eepromByte)
        End Function

#End Region

#Region "RF Sensitivity"
        ''' <summary>0 ~ -24 (Round by -6)</summary>
        Public Property RfSensitivity As RfSensitivityLevel
        ''' <summary>
        ''' Sensitivity is stored as an enum level, so validation and conversion go through
        ''' RfSensitivityCommon rather than a range check here.
        ''' </summary>
        Friend Shared Function RfSensitivityValid(rfSensitivity As RfSensitivityLevel) As CheckValidResult
            Return RfSensitivityCommon.CheckIsValid(rfSensitivity)
        End Function

        Friend Shared Function RfSensitivityToByte(rfSensitivity As RfSensitivityLevel) As Byte
            Return RfSensitivityCommon.ValueToByte(rfSensitivity)
        End Function
        ''' <summary>
        ''' Reads offset 1 and turns the shared helper's numeric result back into the enum level.
        ''' </summary>
        Friend Shared Function ByteToRfSensitivity(eepromByte As Byte) As RfSensitivityLevel
            Dim tmp = RfSensitivityCommon.ByteToValue(eepromByte)
            ' CType on an enum does not check that the number is a named member, so an unexpected
            ' byte passes through as an unnamed level; there is no fallback here as there is for
            ' OutputInterface.
            Dim newSensitivity = CType(tmp, RfSensitivityLevel)
            Return newSensitivity
        End Function
#End Region

#Region "Profile"
        ''' <summary>
        ''' Starts as a new Profile, so the property is never Nothing before the first load.
        ''' </summary>
        Private _Profile As New Profile
        ''' <summary>
        ''' The setter is private, so the profile can only be replaced by loading an EEPROM image;
        ''' the write method never puts profile bytes back.
        ''' </summary>
        Public Property Profile As Profile
            Get
                Return _Profile
            End Get
            Private Set(ByVal value As Profile)
                _Profile = value
            End Set
        End Property

        ''' <summary>
        ''' Receives the 220-byte slice that SetAllPropertiesWithEEPROMBytes cuts out of the image
        ''' starting at offset 30.
        ''' </summary>
        Friend Shared Function BytesToProfile(bytes As Byte()) As Profile
            Return ProfileCommon.BytesToValue(bytes)
        End Function

#End Region

#Region "TagRemovedThreshold"
        ''' <summary>
        ''' Stored at offset 19 as a single byte.
        ''' </summary>
        Public Property TagRemovedThreshold As Integer
        Friend Shared Function TagRemovedThresholdValid(tagRemovedThreshold As Integer) As CheckValidResult
            Return TagRemovedThresholdCommon.CheckIsValid(tagRemovedThreshold)
        End Function

        Friend Shared Function TagRemovedThresholdToByte(tagRemovedThreshold As Integer) As Byte
            Return TagRemovedThresholdCommon.ValueToByte(tagRemovedThreshold)
        End Function
        ''' <summary>
        ''' The inverse of TagRemovedThresholdToByte, used only on load.
        ''' </summary>
        Friend Shared Function ByteToTagRemoveThreshold(eepromByte As Byte) As Integer
            Return TagRemovedThresholdCommon.ByteToValue(eepromByte)
        End Function

#End Region

#Region "CompactReadMode"
        ''' <summary>
        ''' Uses the SR5-specific converter, unlike most neighbours, which use the Common or series
        ''' helpers; its byte lives at offset 19's neighbour region, at no fixed offset in this
        ''' class's mapping.
        ''' </summary>
        Public Property InventoryActiveMode As ActiveMode
        Friend Shared Function InventoryActiveModeValid(activeMode As ActiveMode) As CheckValidResult
            Return InventoryActiveModeSR5.CheckIsValid(activeMode)
        End Function

        Friend Shared Function InventoryActiveModeToByte(activeMode As ActiveMode) As Byte
            Return InventoryActiveModeSR5.ValueToByte(activeMode)
        End Function
        ''' <summary>
        ''' As with sensitivity, CType does not reject numbers that are not named members of
        ''' ActiveMode.
        ''' </summary>
        Friend Shared Function ByteToInventoryActiveMode(eepromByte As Byte) As ActiveMode
            Return CType(InventoryActiveModeSR5.ByteToValue(eepromByte), ActiveMode)
        End Function
#End Region

#Region "BaudRate"

        ''' <summary>
        ''' Stored at offset 16; the default is the 115200 member.
        ''' </summary>
        Public Property BaudRate As BaudRates
        Friend Shared Function BaudRateValid(baudRate As BaudRates) As CheckValidResult
            Return BaudRateCommon.CheckIsValid(baudRate)
        End Function

        Friend Shared Function BaudRateToByte(baudRate As BaudRates) As Byte
            Return BaudRateCommon.ValueToByte(baudRate)
        End Function
        ''' <summary>
        ''' Casts the helper's numeric result to BaudRates without checking that it names a member.
        ''' </summary>
        Friend Shared Function ByteToBaudRate(eepromByte As Byte) As BaudRates
            Return CType(BaudRateCommon.ByteToValue(eepromByte), BaudRates)
        End Function


#End Region

#Region "Beep"
        ''' <summary>
        ''' Buzzer conversion goes through the BuzzerOperationModeTS800 helper, and its byte is at
        ''' offset 10.
        ''' </summary>
        Public Property BuzzerOperationMode As BuzzerOperationMode
        Friend Shared Function BuzzerOperationModeValid(buzzerOperationMode As BuzzerOperationMode) As CheckValidResult
            Return BuzzerOperationModeTS800.CheckIsValid(buzzerOperationMode)
        End Function

        Friend Shared Function BuzzerOperationModeToByte(buzzerOperationMode As BuzzerOperationMode) As Byte
            Return BuzzerOperationModeTS800.ValueToByte(buzzerOperationMode)
        End Function
        ''' <summary>
        ''' Reads offset 10; the intermediate value is cast without a membership check, so unknown
        ''' bytes survive as unnamed enum values.
        ''' </summary>
        Friend Shared Function ByteToBuzzerOperationMode(eepromByte As Byte) As BuzzerOperationMode
            Dim newBeepMode As BuzzerOperationMode
            Dim tmp = BuzzerOperationModeTS800.ByteToValue(eepromByte)
            newBeepMode = CType(tmp, BuzzerOperationMode)
            Return newBeepMode
        End Function

#End Region

#Region "Tag Presetned Repeat Interval"
        ''' <summary>
        ''' Stored at offset 20 through the TagPresentedRepeatIntervalTS100Series helper; the
        ''' constructor default is 254.
        ''' </summary>
        Public Property TagPresentedRepeatInterval As Integer

        Friend Shared Function TagPresentedRepeatIntervalValid(tagPresentedRepeatInterval As Integer) As CheckValidResult
            Return TagPresentedRepeatIntervalTS100Series.CheckIsValid(tagPresentedRepeatInterval)
        End Function

        Friend Shared Function TagPresentedRepeatIntervalToByte(tagPresentedRepeatInterval As Integer) As Byte
            Return TagPresentedRepeatIntervalTS100Series.ValueToByte(tagPresentedRepeatInterval)
        End Function

        Friend Shared Function ByteToTagPresentedRepeatInterval(eepromByte As Byte) As Integer
            Return TagPresentedRepeatIntervalTS100Series.ByteToValue(eepromByte)
        End Function
#End Region

#Region "Scan Mode"
        ''' <summary>
        ''' Not set by the constructor, so it holds the enum's zero value until an EEPROM image is
        ''' loaded or a caller assigns it.
        ''' </summary>
        Public Property ScanMode As ScanMode
        Friend Shared Function ScanModeValid(ScanMode As ScanMode) As CheckValidResult
            Return ScanModeTS800Series.CheckIsValid(ScanMode)
        End Function

        ''' <summary>
        ''' Reads offset 25 and casts the helper's result to ScanMode without a membership check.
        ''' </summary>
        Friend Shared Function ByteToScanMode(value As Byte) As ScanMode
            Return CType(ScanModeTS800Series.ByteToValue(value), ScanMode)
        End Function


        Friend Shared Function ScanModeToByte(ScanMode As ScanMode) As Byte
            Return ScanModeTS800Series.ValueToByte(ScanMode)
        End Function
#End Region

#Region "Trigger Hold Duaration"
        ''' <summary>
        ''' Spans two bytes that are not adjacent in the image: the low byte at offset 26 and the
        ''' high byte at offset 29, with offsets 27 and 28 left untouched by this class.
        ''' </summary>
        Public Property TriggerHoldDuration As Integer

        Friend Shared Function TriggerHoldDurationValid(triggerHoldDuration As Integer) As CheckValidResult
            Return TriggerHoldDurationCommon.CheckIsValid(triggerHoldDuration)
        End Function


        ''' <summary>
        ''' Takes the low and high bytes separately, in that order; the caller passes offsets 26 and
        ''' 29.
        ''' </summary>
        Friend Shared Function ByteToSTriggerHoldDuration(valueLow As Byte, valueHigh As Byte) As Integer
            Return TriggerHoldDurationCommon.ByteToValue(valueLow, valueHigh)
        End Function

        ''' <summary>
        ''' Must be paired with TriggerHoldDurationToByteHigh; writing only one half would mix
        ''' halves of two different durations.
        ''' </summary>
        Friend Shared Function TriggerHoldDurationToByteLow(triggerHoldDuration As Integer) As Byte
            Return TriggerHoldDurationCommon.ValueToByteLow(triggerHoldDuration)
        End Function

        Friend Shared Function TriggerHoldDurationToByteHigh(triggerHoldDuration As Integer) As Byte
            Return TriggerHoldDurationCommon.ValueToByteHigh(triggerHoldDuration)
        End Function
#End Region

#Region "DeviceId"
        ''' <summary>
        ''' Stored as-is in a single byte at offset 17; the constructor default is 0.
        ''' </summary>
        Public Property DeviceId As Byte

        Friend Shared Function DeviceIdValid(DeviceId As Byte) As CheckValidResult
            Return DeviceIdCommon.CheckIsValid(DeviceId)
        End Function

        Friend Shared Function DeviceIdToByte(DeviceId As Byte) As Byte
            Return DeviceIdCommon.ValueToByte(DeviceId)
        End Function
        ''' <summary>
        ''' The inverse of DeviceIdToByte, used when loading offset 17.
        ''' </summary>
        Friend Shared Function ByteToDeviceId(eepromByte As Byte) As Byte
            Dim value = DeviceIdCommon.ByteToValue(eepromByte)
            Return value
        End Function
#End Region

#Region "Trigger Type"
        ''' <summary>
        ''' Several triggers can be active at once and they share one byte at offset 5. The
        ''' constructor leaves this Nothing, so it must be loaded or assigned before
        ''' TriggerTypeValid or TriggerTypeToByte enumerate it, or they throw
        ''' NullReferenceException.
        ''' </summary>
        Public Property TriggerType As HashSet(Of TriggerType)
        ''' <summary>
        ''' The series helper works on raw byte codes, so the enum set is converted to a byte set
        ''' first; an empty set yields an empty byte set.
        ''' </summary>
        Friend Shared Function TriggerTypeValid(triggerType As HashSet(Of TriggerType)) As CheckValidResult
            Dim newValue As New HashSet(Of Byte)
            For Each trigger In triggerType
                ' Each enum member becomes its numeric code; the HashSet cannot hold the same code
                ' twice.
                newValue.Add(CType(trigger, Byte))
            Next
            Return TriggerTypeTS800Series.CheckIsValid(newValue)
        End Function

        ''' <summary>
        ''' Splits the byte at offset 5 into individual trigger codes via the helper, then casts
        ''' each back to the enum; a HashSet keeps no order.
        ''' </summary>
        Friend Shared Function ByteToTriggerType(value As Byte) As HashSet(Of TriggerType)
            Dim triggerTypes = TriggerTypeTS800Series.ByteToValue(value)
            Dim convertedTriggerType As New HashSet(Of TriggerType)
            For Each t In triggerTypes
                convertedTriggerType.Add(CType(t, TriggerType))
            Next
            Return convertedTriggerType
        End Function
        ''' <summary>
        ''' Same enum-to-byte-code conversion as TriggerTypeValid, then the helper folds the set
        ''' into the single stored byte.
        ''' </summary>
        Friend Shared Function TriggerTypeToByte(TriggerType As HashSet(Of TriggerType)) As Byte
            Dim newValue As New HashSet(Of Byte)
            For Each trigger In TriggerType
                newValue.Add(CType(trigger, Byte))
            Next
            Return TriggerTypeTS800Series.ValueToByte(newValue)
        End Function
#End Region

#Region "G-Sensor Enable"
        ''' <summary>
        ''' Neither EEPROM method in this class maps this property, so SetValueWithAnother copies it
        ''' directly instead.
        ''' </summary>
        Public Property GSensorEnable As Boolean
        Friend Shared Function GSensorEnableValid(enable As Boolean) As CheckValidResult
            Return GSensorEnableSRSeries.CheckIsValid(enable)
        End Function

        ''' <summary>
        ''' Unlike most settings, the g-sensor converters work with byte arrays, whose length is set
        ''' by GSensorEnableSRSeries.
        ''' </summary>
        Friend Shared Function GSensorEnableToByte(enable As Boolean) As Byte()
            Return GSensorEnableSRSeries.ValueToByte(enable)
        End Function
        Friend Shared Function BytesToGSensorEnable(eepromByte As Byte()) As Boolean
            Return GSensorEnableSRSeries.ByteToValue(eepromByte)
        End Function
#End Region

#Region "G-Sensor Threshold"
        ''' <summary>
        ''' Like GSensorEnable, this is copied property to property in SetValueWithAnother rather
        ''' than through the EEPROM image.
        ''' </summary>
        Public Property GSensorThreshold As Integer
        Friend Shared Function GSensorThresholdValid(threshold As Integer) As CheckValidResult
            Return GSensorThresholdSRSeries.CheckIsValid(threshold)
        End Function

        Friend Shared Function GSensorThresholdToByte(threshold As Integer) As Byte()
            Return GSensorThresholdSRSeries.ValueToByte(threshold)
        End Function
        Friend Shared Function BytesToGSensorThreshold(eepromByte As Byte()) As Integer
            Return GSensorThresholdSRSeries.ByteToValue(eepromByte)
        End Function
#End Region

#Region "Event Type"
        ''' <summary>
        ''' Holds an event object rather than an enum; EventTypeSR5 turns it into the byte at offset
        ''' 14 and back.
        ''' </summary>
        Public Property EventType As BaseEvent
        Friend Shared Function EventTypeValid(eventType As BaseEvent) As CheckValidResult
            Return EventTypeSR5.CheckIsValid(eventType)
        End Function
        ''' <summary>
        ''' Builds a new BaseEvent from offset 14, replacing the object the constructor created.
        ''' </summary>
        Friend Shared Function ByteToEventType(eepromByte As Byte) As BaseEvent
            Dim newEvent As BaseEvent = EventTypeSR5.ByteToValue(eepromByte)
            Return newEvent
        End Function
        Friend Shared Function EventTypeToByte(eventType As BaseEvent) As Byte
            Return EventTypeSR5.ValueToByte(eventType)
        End Function
#End Region

#Region "Output Interface"
        ''' <summary>
        ''' Stored at offset 22 by a direct numeric conversion, with no helper class.
        ''' </summary>
        Public Property OutputInterface As OutputInterfaces
        Friend Shared Function OutputInterfaceValid(OutputInterface As OutputInterfaces) As CheckValidResult
            Dim validResult As CheckValidResult = Nothing
            ' Only exact named members of OutputInterfaces pass; any other number gets an invalid
            ' result whose message includes that number.
            If [Enum].IsDefined(GetType(OutputInterfaces), OutputInterface) Then
                validResult = CheckValidResult.IsValidObject
            Else
                validResult = New CheckValidResult(False, String.Format("Output Interface ({0}) is not defined.",
                                               OutputInterface))
            End If
            Return validResult
        End Function

        ''' <summary>
        ''' The enum is converted implicitly to Byte; this conversion does not call
        ''' OutputInterfaceValid, so callers should validate first.
        ''' </summary>
        Friend Shared Function OutputInterfaceToByte(OutputInterface As OutputInterfaces) As Byte
            Return OutputInterface
        End Function
        ''' <summary>
        ''' An undefined byte becomes Auto instead of an unnamed enum value, so a load never yields
        ''' an interface the enum does not name.
        ''' </summary>
        Friend Shared Function ByteToOutputInterface(eepromByte As Byte) As OutputInterfaces
            Dim newOutputInterface As OutputInterfaces = OutputInterfaces.Auto
            ' The byte is widened to Integer before the IsDefined check.
            If [Enum].IsDefined(GetType(OutputInterfaces), CInt(eepromByte)) Then
                newOutputInterface = eepromByte
            Else
                newOutputInterface = OutputInterfaces.Auto
            End If

            Return newOutputInterface
        End Function
#End Region

#Region "Wiegand Interface"

#Region "Wiegand Start Bit"
        ''' <summary>
        ''' Stored at offset 23, next to WiegandBitLength at offset 24; both default to 0.
        ''' </summary>
        Public Property WiegandStartBit As Integer
        Friend Shared Function WiegandStartBitValid(WiegandStartBit As Integer) As CheckValidResult
            Return WiegandStartBitCommon.CheckIsValid(WiegandStartBit)
        End Function

        Friend Shared Function WiegandStartBitToByte(WiegandStartBit As Integer) As Byte
            Return WiegandStartBitCommon.ValueToByte(WiegandStartBit)
        End Function
        Friend Shared Function ByteToWiegandStartBit(eepromByte As Byte) As Integer
            Return WiegandStartBitCommon.ByteToValue(eepromByte)
        End Function
#End Region

#Region "Wiegand Bit length"
        ''' <summary>
        ''' Converted through WiegandBitLengthCommon to the byte at offset 24.
        ''' </summary>
        Public Property WiegandBitLength As Integer
        Friend Shared Function WiegandBitLengthValid(WiegandBitLength As Integer) As CheckValidResult
            Return WiegandBitLengthCommon.CheckIsValid(WiegandBitLength)
        End Function

        Friend Shared Function WiegandBitLengthToByte(WiegandBitLength As Integer) As Byte
            Return WiegandBitLengthCommon.ValueToByte(WiegandBitLength)
        End Function
        Friend Shared Function ByteToWiegandBitLength(eepromByte As Byte) As Integer
            Return WiegandBitLengthCommon.ByteToValue(eepromByte)
        End Function
#End Region

#End Region

#Region "Text EPC Interface"
        ''' <summary>
        ''' The separator is held as a raw byte code; the constructor default is the comma, 44.
        ''' </summary>
        Public Property FieldSeparator As Byte
        Friend Shared Function FieldSeparatorValid(fieldSeparator As Byte) As CheckValidResult
            Return FieldSeparatorTS100Series.CheckIsValid(fieldSeparator)
        End Function

        Friend Shared Function FieldSeparatorToByte(fieldSeparator As Byte) As Byte
            Return FieldSeparatorTS100Series.ValueToByte(fieldSeparator)
        End Function
        Friend Shared Function ByteToFieldSeparator(eepromByte As Byte) As Byte
            Return FieldSeparatorTS100Series.ByteToValue(eepromByte)
        End Function

#Region "Text EPC Base"
        ''' <summary>
        ''' The property's TextEPCBase and the helper's nested
        ''' TextEpcOutputFormatSLR810Series.TextEPCBase are separate enums, so the two must keep the
        ''' same numeric values for the casts below to map correctly.
        ''' </summary>
        Public Property TextEpcOutputBase As TextEPCBase
        Friend Shared Function TextEpcOutputBaseValid(base As TextEPCBase) As CheckValidResult
            ' The cast goes by numeric value, not by member name.
            Return TextEpcOutputFormatSLR810Series.CheckIsValid(CType(base, TextEpcOutputFormatSLR810Series.TextEPCBase))
        End Function

        Friend Shared Function TextEpcOutputBaseToByte(textEpcOutputBase As TextEPCBase) As Byte
            Return TextEpcOutputFormatSLR810Series.ValueToByte(CType(textEpcOutputBase, TextEpcOutputFormatSLR810Series.TextEPCBase))
        End Function
        Friend Shared Function ByteToTextEpcOutputBase(eepromByte As Byte) As TextEPCBase
            ' Reads offset 288 and casts back to this class's TextEPCBase by number.
            Return CType(TextEpcOutputFormatSLR810Series.ByteToValue(eepromByte), TextEPCBase)
        End Function
#End Region

#Region "Text EPC String Start"
        ''' <summary>
        ''' Loaded from the two bytes at 290–291 and written back to the same pair.
        ''' </summary>
        Public Property EpcBitStart As Integer
        Friend Shared Function EpcBitStartValid(base As Integer) As CheckValidResult
            Return EpcBitStartSLR810Series.CheckIsValid(base)
        End Function

        ''' <summary>
        ''' Returns an array; WriteEEPROMBytesHereWithAllProperty copies as many bytes as it
        ''' returns, starting at offset 290.
        ''' </summary>
        Friend Shared Function EpcBitStartToByte(EpcBitStart As Integer) As Byte()
            Return EpcBitStartSLR810Series.ValueToByte(EpcBitStart)
        End Function
        ''' <summary>
        ''' Expects the two-byte slice cut with EpcBitStartMaxByteLength.
        ''' </summary>
        Friend Shared Function ByteToEpcBitStart(eepromByte As Byte()) As Integer
            Return EpcBitStartSLR810Series.ByteToValue(eepromByte)
        End Function
#End Region

#Region "Text EPC String Length"
        ''' <summary>
        ''' Two bytes at 292–293, directly after EpcBitStart.
        ''' </summary>
        Public Property EpcBitLength As Integer
        Friend Shared Function EpcBitLengthValid(base As Integer) As CheckValidResult
            Return EpcBitLengthSLR810Series.CheckIsValid(base)
        End Function

        Friend Shared Function EpcBitLengthToByte(EpcBitLength As Integer) As Byte()
            Return EpcBitLengthSLR810Series.ValueToByte(EpcBitLength)
        End Function
        Friend Shared Function ByteToEpcBitLength(eepromByte As Byte()) As Integer
            Return EpcBitLengthSLR810Series.ByteToValue(eepromByte)
        End Function
#End Region

#Region "Text EPC Output Start"
        ''' <summary>
        ''' A single byte at offset 294.
        ''' </summary>
        Public Property EpcTextStart As Byte
        Friend Shared Function EpcTextStartValid(base As Byte) As CheckValidResult
            Return EpcTextStartSLR810Series.CheckIsValid(base)
        End Function

        Friend Shared Function EpcTextStartToByte(epcTextStart As Byte) As Byte
            Return EpcTextStartSLR810Series.ValueToByte(epcTextStart)
        End Function
        Friend Shared Function ByteToEpcTextStart(eepromByte As Byte) As Byte
            Return EpcTextStartSLR810Series.ByteToValue(eepromByte)
        End Function
#End Region

#Region "Text EPC Output Length"
        ''' <summary>
        ''' A single byte at offset 295; the converter names drop the Epc prefix but refer to this
        ''' property.
        ''' </summary>
        Public Property EpcTextLength As Byte
        Friend Shared Function EpcTextLengthValid(base As Byte) As CheckValidResult
            Return EpcTextLengthSLR810Series.CheckIsValid(base)
        End Function

        Friend Shared Function TextLengthToByte(epcTextLength As Byte) As Byte
            Return EpcTextLengthSLR810Series.ValueToByte(epcTextLength)
        End Function
        Friend Shared Function ByteToTextLength(eepromByte As Byte) As Byte
            Return EpcTextLengthSLR810Series.ByteToValue(eepromByte)
        End Function
#End Region

#Region "Trim"
        ''' <summary>
        ''' Shares offset 296 with Padding, so both settings live in the same byte.
        ''' </summary>
        Public Property Trim As Boolean
        Friend Shared Function TrimValid(base As Boolean) As CheckValidResult
            Return TrimSLR810Series.CheckIsValid(base)
        End Function

        ''' <summary>
        ''' Takes the current byte as well as the flag, so the helper can produce a new byte from
        ''' both rather than a fresh one.
        ''' </summary>
        Friend Shared Function TrimToByte(Trim As Boolean, originalByteValue As Byte) As Byte
            Return TrimSLR810Series.ValueToByte(Trim, originalByteValue)
        End Function
        Friend Shared Function ByteToTrim(eepromByte As Byte) As Boolean
            Return TrimSLR810Series.ByteToValue(eepromByte)
        End Function
#End Region

#Region "Padding"
        ''' <summary>
        ''' Also read from and written to offset 296.
        ''' </summary>
        Public Property Padding As Boolean
        Friend Shared Function PaddingValid(base As Boolean) As CheckValidResult
            Return PaddingSLR810Series.CheckIsValid(base)
        End Function

        ''' <summary>
        ''' Like TrimToByte, it starts from the existing byte, so whatever Trim put there is passed
        ''' in as originalByteValue.
        ''' </summary>
        Friend Shared Function PaddingToByte(Padding As Boolean, originalByteValue As Byte) As Byte
            Return PaddingSLR810Series.ValueToByte(Padding, originalByteValue)
        End Function
        Friend Shared Function ByteToPadding(eepromByte As Byte) As Boolean
            Return PaddingSLR810Series.ByteToValue(eepromByte)
        End Function
#End Region
#End Region

#Region "Overrides"

        ''' <summary>
        ''' Defaults cover only part of the settings; ScanMode, TriggerHoldDuration, the EPC bit and
        ''' text fields, Trim, Padding and the g-sensor values start at 0 or False, and TriggerType
        ''' starts as Nothing.
        ''' </summary>
        Friend Sub New(eepromLength As Integer)
            MyBase.New(eepromLength)
            RfPower = 11
            RfSensitivity = RfSensitivityLevel.LEVEL_6
            TagRemovedThreshold = 5
            InventoryActiveMode = ActiveMode.READ
            BaudRate = BaudRates._115200
            BuzzerOperationMode = CType(BuzzerOperationMode.On, BuzzerOperationMode)
            TagPresentedRepeatInterval = 254
            DeviceId = 0
            ' A fresh TagDecodedData is the default event until an EEPROM image replaces it.
            EventType = New TagDecodedData(True)
            OutputInterface = OutputInterfaces.Auto
            WiegandStartBit = 0
            WiegandBitLength = 0
            ' Convert.ToByte on the comma character gives 44.
            FieldSeparator = Convert.ToByte(","c)
            TextEpcOutputBase = TextEPCBase.HexadecimalDigits
        End Sub

        ''' <summary>
        ''' The EEPROM byte layout is defined here and must match
        ''' WriteEEPROMBytesHereWithAllProperty offset for offset. The buffer needs at least 297
        ''' bytes because the highest offset read is 296; a shorter one throws
        ''' IndexOutOfRangeException.
        ''' </summary>
        Protected Overrides Sub SetAllPropertiesWithEEPROMBytes(eepromBytes As Byte())
            RfPower = ByteToRfPower(eepromBytes(0))
            RfSensitivity = ByteToRfSensitivity(eepromBytes(1))
            WiegandStartBit = ByteToWiegandStartBit(eepromBytes(23))
            WiegandBitLength = ByteToWiegandBitLength(eepromBytes(24))
            TagRemovedThreshold = ByteToTagRemoveThreshold(eepromBytes(19))
            BaudRate = ByteToBaudRate(eepromBytes(16))
            BuzzerOperationMode = ByteToBuzzerOperationMode(eepromBytes(10))
            ' Cuts 220 bytes starting at offset 30 for the profile.
            Profile = BytesToProfile(eepromBytes.SubArray(30, 220))
            TagPresentedRepeatInterval = ByteToTagPresentedRepeatInterval(eepromBytes(20))
            ScanMode = ByteToScanMode(eepromBytes(25))
            ' The trigger hold duration is rebuilt from offset 26 as the low byte and offset 29 as
            ' the high byte.
            TriggerHoldDuration = ByteToSTriggerHoldDuration(eepromBytes(26), eepromBytes(29))
            DeviceId = ByteToDeviceId(eepromBytes(17))
            TriggerType = ByteToTriggerType(eepromBytes(5))
            OutputInterface = ByteToOutputInterface(eepromBytes(22))
            TextEpcOutputBase = ByteToTextEpcOutputBase(eepromBytes(288))
            FieldSeparator = ByteToFieldSeparator(eepromBytes(289))
            ' Takes the two-byte slices at 290 and 292 for the EPC bit start and bit length.
            EpcBitStart = ByteToEpcBitStart(eepromBytes.SubArray(290, EpcBitStartMaxByteLength))
            EpcBitLength = ByteToEpcBitLength(eepromBytes.SubArray(292, EpcBitLengthMaxByteLength))
            EpcTextStart = ByteToEpcTextStart(eepromBytes(294))
            EpcTextLength = ByteToTextLength(eepromBytes(295))
            ' Trim and Padding are both read from the same unchanged byte at 296, so reading one
            ' does not affect the other.
            Trim = ByteToTrim(eepromBytes(296))
            Padding = ByteToPadding(eepromBytes(296))
            EventType = ByteToEventType(eepromBytes(14))
        End Sub

        ''' <summary>
        ''' Only the listed offsets are assigned, so every other byte in the buffer, including the
        ''' profile region 30–249, keeps what it already held. Any setting not checked with its
        ''' Valid function is converted as-is.
        ''' </summary>
        Friend Overrides Sub WriteEEPROMBytesHereWithAllProperty(eepromBytes As Byte())
            eepromBytes(0) = RfPowerToByte(RfPower)
            eepromBytes(1) = RfSensitivityToByte(RfSensitivity)
            eepromBytes(23) = WiegandStartBitToByte(WiegandStartBit)
            eepromBytes(24) = WiegandBitLengthToByte(WiegandBitLength)
            eepromBytes(19) = TagRemovedThresholdToByte(TagRemovedThreshold)
            eepromBytes(16) = BaudRateToByte(BaudRate)
            eepromBytes(10) = BuzzerOperationModeToByte(BuzzerOperationMode)
            eepromBytes(20) = TagPresentedRepeatIntervalToByte(TagPresentedRepeatInterval)
            eepromBytes(25) = ScanModeToByte(ScanMode)
            ' The two halves go to offsets 26 and 29, the same pair
            ' SetAllPropertiesWithEEPROMBytes reads.
            eepromBytes(26) = TriggerHoldDurationToByteLow(TriggerHoldDuration)
            eepromBytes(29) = TriggerHoldDurationToByteHigh(TriggerHoldDuration)
            eepromBytes(17) = DeviceIdToByte(DeviceId)
            ' TriggerType must not be Nothing here; the constructor does not set it.
            eepromBytes(5) = TriggerTypeToByte(TriggerType)
            eepromBytes(22) = OutputInterfaceToByte(OutputInterface)
            eepromBytes(288) = TextEpcOutputBaseToByte(TextEpcOutputBase)
            eepromBytes(289) = FieldSeparatorToByte(FieldSeparator)

            ' Copies bytes.Length bytes, so each converter's array must fit its two-byte slot
            ' (290–291, then 292–293) to match what the load reads back.
            Dim bytes As Byte() = EpcBitStartToByte(EpcBitStart)
            Array.Copy(bytes, 0, eepromBytes, 290, bytes.Length)
            bytes = EpcBitLengthToByte(EpcBitLength)
            Array.Copy(bytes, 0, eepromBytes, 292, bytes.Length)

            eepromBytes(294) = EpcTextStartToByte(EpcTextStart)
            eepromBytes(295) = TextLengthToByte(EpcTextLength)
            ' Order matters on the shared byte 296: Trim is applied first, and the next line
            ' passes that already-updated byte to PaddingToByte, so both settings end up in the
            ' result.
            eepromBytes(296) = TrimToByte(Trim, eepromBytes(296))
            eepromBytes(296) = PaddingToByte(Padding, eepromBytes(296))
            eepromBytes(14) = EventTypeToByte(EventType)
        End Sub

        ''' <summary>
        ''' Only another SR5 Settings instance is copied; any other SettingsBase is silently
        ''' ignored.
        ''' </summary>
        Friend Overrides Sub SetValueWithAnother(anotherSettings As SettingsBase)
            If TypeOf anotherSettings Is Settings Then
                Dim newConfig = CType(anotherSettings, Settings)

                ' The other instance's EEPROM buffer is refreshed from its current properties, so
                ' changes made after its last load are included.
                Dim newEeprom = newConfig.EEPROMBytes
                newConfig.WriteEEPROMBytesHereWithAllProperty(newEeprom)

                ' Loading that buffer copies every mapped setting and carries along the bytes this
                ' class does not map. The g-sensor values and the inventory active mode are not part
                ' of that mapping, so the lines below copy them directly.
                Me.SetAllPropertiesWithEEPROMBytesInternal(newEeprom)

                ' g-sensor settings
                Me.GSensorEnable = newConfig.GSensorEnable
                Me.GSensorThreshold = newConfig.GSensorThreshold

                ' inventory active mode
                Me.InventoryActiveMode = newConfig.InventoryActiveMode
            End If
        End Sub
#End Region

    End Class
End Namespace
