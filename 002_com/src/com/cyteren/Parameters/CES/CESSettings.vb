Imports com.cyteren.Extensions

Namespace com.cyteren.Parameters.CES
    ''' <summary>
    ''' The class of settings in CES mode.
    ''' </summary>
    Public Class Settings : Inherits SettingsBase

        ''' <summary>
        ''' The maximum length of epc bit start in received reply (original command) of tag present event (Event type = 0).
        ''' 2 bytes.
        ''' </summary>
        Private Const EpcBitStartMaxByteLength As Integer = 2

        ''' <summary>
        ''' The maximum length of epc bit data length in received reply (original command) of tag present event (Event type = 0).
        ''' 2 bytes.
        ''' </summary>
        Private Const EpcBitLengthMaxByteLength As Integer = 2

        ''' <summary>
        ''' Set the RF power level of the reader to optimize the reader's read/write range.
        ''' Specified byte value, min register value at 0x00 is the representation of 6dBm. 
        ''' max register value at 0x34 is the representation of 29.5dBm.
        ''' Increasing step is in 0.5dBm.
        ''' </summary>
        Public Overloads Property RfPower As Integer
        ''' <summary>
        ''' Checks whether the rf power is valid.
        ''' </summary>
        ''' <param name="rfPower">(in) The value of rf power.</param>
        ''' <returns>Indicates whether the rf power is valid.</returns>
        Friend Shared Overloads Function RfPowerValid(ByVal rfPower As Integer) As CheckValidResult
            ' These three members forward to RfPowerCommon, so the valid range and the byte
            ' mapping are defined there.
            Return RfPowerCommon.CheckIsValid(rfPower)
        End Function
        ''' <summary>
        ''' Converts the rf power value to byte.
        ''' </summary>
        ''' <param name="rfPower">(in) The value of rf power.</param>
        ''' <returns>The byte value which to be written to EEPROM.</returns>
        Friend Shared Overloads Function RfPowerToByte(ByVal rfPower As Integer) As Byte
            Return RfPowerCommon.ValueToByte(rfPower)
        End Function
        ''' <summary>
        ''' Converts the byte value to rf power value.
        ''' </summary>
        ''' <param name="eepromByte">(in) The byte value which read from EEPROM.</param>
        ''' <returns>The value of rf power.</returns>
        Friend Shared Overloads Function ByteToRfPower(ByVal eepromByte As Byte) As Integer
            Return RfPowerCommon.ByteToValue(eepromByte)
        End Function

        ''' <summary>
        ''' Set to a new Profile by the constructor and replaced by the decoded EEPROM profile;
        ''' outside the class it can only be read.
        ''' </summary>
        Private _Profile As Profile

        ''' <summary>
        ''' Information of Gen2 air protocol and frequency hopping.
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
        ''' Converts the byte values to profile object.
        ''' </summary>
        ''' <param name="bytes">(in) The byte values which was read from EEPROM.</param>
        ''' <returns>The profile object.</returns>
        Friend Shared Overloads Function BytesToProfile(ByVal bytes As Byte()) As Profile
            ' ProfileCommon does the decoding; the caller passes the profile slice of the EEPROM
            ' buffer.
            Return ProfileCommon.BytesToValue(bytes)
        End Function

        ''' <summary>
        ''' The specific period that the antennas continuously cannot find any tag IDs. If the period passes, the event of tag removal will be output.
        ''' </summary>
        Public Overloads Property TagRemovedThreshold As Integer
        ''' <summary>
        ''' Checks whether the property tag removed threshold is valid.
        ''' </summary>
        ''' <param name="tagRemovedThreshold">(in) The value of tag removed threshold.</param>
        ''' <returns>Indicates whether the property tag removed threshold is valid.</returns>
        Friend Shared Overloads Function TagRemovedThresholdValid(ByVal tagRemovedThreshold As Integer) As CheckValidResult
            ' Forwards to TagRemovedThresholdCommon, which owns the range; the two conversions
            ' below use the same helper.
            Return TagRemovedThresholdCommon.CheckIsValid(tagRemovedThreshold)
        End Function
        ''' <summary>
        ''' Converts the property tag removed threshold to byte.
        ''' </summary>
        ''' <param name="tagRemovedThreshold">(in) The value of property tag removed threshold.</param>
        ''' <returns>The byte value which to be written to EEPROM.</returns>
        Friend Shared Overloads Function TagRemovedThresholdToByte(ByVal tagRemovedThreshold As Integer) As Byte
            Return TagRemovedThresholdCommon.ValueToByte(tagRemovedThreshold)
        End Function
        ''' <summary>
        ''' Converts the byte value to tag removed threshold.
        ''' </summary>
        ''' <param name="eepromByte">(in) The byte value which was read from EEPROM.</param>
        ''' <returns>The value of tag removed threshold.</returns>
        Friend Shared Overloads Function ByteToTagRemoveThreshold(ByVal eepromByte As Byte) As Integer
            Return TagRemovedThresholdCommon.ByteToValue(eepromByte)
        End Function


        ''' <summary>
        ''' Represents the active mode on tag inventory for TS800 series.
        ''' </summary>
        Public Overloads Property InventoryActiveMode As ActiveMode
        ''' <summary>
        ''' Checks whether the property inventory activeMode is valid.
        ''' </summary>
        ''' <param name="activeMode">(in) The activeMode.</param>
        ''' <returns>Indicates whether the property inventory activeMode is valid.</returns>
        ''' <remarks>This function only used for TS800 series.</remarks>
        Friend Shared Overloads Function InventoryActiveModeValid(ByVal activeMode As ActiveMode) As CheckValidResult
            ' CByte narrows the enum before validation, so an ActiveMode value outside 0 to 255
            ' throws OverflowException here instead of returning a result.
            Return InventoryActiveModeTS800.CheckIsValid(CByte(activeMode))
        End Function
        ''' <summary>
        ''' Converts the time to byte.
        ''' </summary>
        ''' <param name="activeMode">(in) The time</param>
        ''' <returns>The byte value which to be written to EEPROM.</returns>
        Friend Shared Overloads Function InventoryActiveModeToByte(ByVal activeMode As ActiveMode) As Byte
            Return InventoryActiveModeTS800.ValueToByte(CByte(activeMode))
        End Function
        ''' <summary>
        ''' Converts the byte value to active mode.
        ''' </summary>
        ''' <param name="eepromByte">(in) The byte value which was read from EEPROM.</param>
        ''' <returns>The active mode.</returns>
        ''' <remarks>This function only used for TS800 series.</remarks>
        Friend Shared Overloads Function ByteToInventoryActiveMode(ByVal eepromByte As Byte) As ActiveMode
            ' CType does not check for a defined member, so any byte the helper returns becomes an
            ' ActiveMode, defined or not.
            Return CType(InventoryActiveModeTS800.ByteToValue(eepromByte), ActiveMode)
        End Function

        ''' <summary>
        ''' The specific duration the tag present event is not repeatedly reported has passed. It controls the report frequency of tag present event.
        ''' When the value is set to 0xFF, the tag present event is output once only when the tag is first being detected.
        ''' When the value is set to 0xFE, the tag present event is output every time a tag is detected.
        ''' When the value is set to other values, the tag present event will not be repeatedly reported unless the time specified by this parameter has passed.
        ''' </summary>
        Public Overloads Property TagPresentedRepeatInterval As Integer
        ''' <summary>
        ''' Checks whether the property tag presented repeat interval is valid.
        ''' </summary>
        ''' <param name="tagPresentedRepeatInterval">(in) The value of tag presented repeat interval.</param>
        ''' <returns>Indicates whether the property tag presented repeat interval is valid.</returns>
        ''' <remarks>This function only used for TS100 series.</remarks>
        Friend Shared Overloads Function TagPresentedRepeatIntervalValid(ByVal tagPresentedRepeatInterval As Integer) As CheckValidResult
            ' Validation and both conversions for this property go to the TS100 series helper.
            Return TagPresentedRepeatIntervalTS100Series.CheckIsValid(tagPresentedRepeatInterval)
        End Function
        ''' <summary>
        ''' Converts the property tag presented repeat interval to byte.
        ''' </summary>
        ''' <param name="tagPresentedRepeatInterval">(in) The value of tag presented repeat interval.</param>
        ''' <returns>The byte value which to be written to EEPROM.</returns>
        ''' <remarks>This function only used for TS100 series.</remarks>
        Friend Shared Overloads Function TagPresentedRepeatIntervalToByte(ByVal tagPresentedRepeatInterval As Integer) As Byte
            Return TagPresentedRepeatIntervalTS100Series.ValueToByte(tagPresentedRepeatInterval)
        End Function
        ''' <summary>
        ''' Converts the byte value to tag presented repeat interval.
        ''' </summary>
        ''' <param name="eepromByte">(in) The byte value which was read from EEPROM.</param>
        ''' <returns>The value of tag presented repeat interval.</returns>
        ''' <remarks>This function only used for TS100 series.</remarks>
        Friend Shared Overloads Function ByteToTagPresentedRepeatInterval(ByVal eepromByte As Byte) As Integer
            Return TagPresentedRepeatIntervalTS100Series.ByteToValue(eepromByte)
        End Function

        ''' <summary>
        ''' Represents the condition, which would output the Tag Presented Event to the host. 
        ''' If this parameter is set to 0, the tag ID including PC and RSSI, the possible user data will be decoded.
        ''' If this parameter is set to 1, the original reply command will be output.
        ''' </summary>
        Public Overloads Property EventType As BaseEvent
        ''' <summary>
        ''' Checks whether the property Event Type is valid.
        ''' </summary>
        ''' <param name="eventType">(in) The Event Type.</param>
        ''' <returns>Indicates whether the property Event Type is valid.</returns>
        ''' <remarks>This function only used for SR5 models.</remarks>
        Friend Shared Overloads Function EventTypeValid(ByVal eventType As BaseEvent) As CheckValidResult
            Return EventTypeSR5.CheckIsValid(eventType)
        End Function
        ''' <summary>
        ''' Converts a byte to BaseEvent.
        ''' </summary>
        ''' <param name="eepromByte">The byte value that would be convert to TagRawEvent or TagDecodeEvent.</param>
        ''' <remarks>Only SR5 could use this field.</remarks>
        Friend Shared Overloads Function ByteToEventType(ByVal eepromByte As Byte) As BaseEvent
            ' Bit 7 must be set, or the result is Nothing. If bit 4 is set the result is
            ' TagRawData, otherwise TagDecodedData. The option bits are inverted, 0 meaning on:
            ' bit 5 is the removal event, and for raw data bit 0 is TID and bit 1 the user bank.
            ByteToEventType = Nothing
            If (eepromByte And &H80) = 0 Then
                Return ByteToEventType
            End If
            ' 0xDE (1101 1110) has bits 7 and 4 set, bits 5 and 0 clear and bit 1 set, which gives
            ' TagRawData with TID on, user bank off and the removal event on. 0x7F returns Nothing
            ' because its bit 7 is 0.
            If eepromByte.GetBit(4) = 1 Then
                Dim tagRemovedEvent As Boolean = eepromByte.GetBit(5) = 0
                Dim tid As Boolean = eepromByte.GetBit(0) = 0
                Dim userBank As Boolean = eepromByte.GetBit(1) = 0
                ByteToEventType = New TagRawData(tid, userBank, tagRemovedEvent)
            Else
                Dim needTagRemovedEvent As Boolean = eepromByte.GetBit(5) = 0
                ByteToEventType = New TagDecodedData(needTagRemovedEvent)
            End If
            Return ByteToEventType
        End Function
        ''' <summary>
        ''' Converts Event Type to byte.
        ''' </summary>
        ''' <param name="eventType">(in) The value of Event Type property.</param>
        ''' <returns>The byte value which would be written to EEPROM.</returns>
        ''' <remarks>Only SR5 could use this function.</remarks>
        Friend Shared Overloads Function EventTypeToByte(ByVal eventType As BaseEvent) As Byte
            ' Encodes in the inverted form ByteToEventType reads: the value starts at 0xFF, and
            ' each enabled option targets its bit with 0. Nothing clears bit 7, giving 0x7F, which
            ' ByteToEventType reads back as Nothing. Any BaseEvent other than TagRawData
            ' and TagDecodedData returns 0xFF, which ByteToEventType reads back as TagRawData
            ' with every option off.
            EventTypeToByte = Byte.MaxValue
            If eventType Is Nothing Then
                EventTypeToByte.SetBit(7, 0)
            ElseIf TypeOf eventType Is TagRawData Then
                EventTypeToByte.SetBit(4, 1)
                Dim rawDataType As TagRawData = DirectCast(eventType, TagRawData)
                If (rawDataType.OutputTID) Then
                    EventTypeToByte.SetBit(0, 0)
                End If
                If (rawDataType.OutputUserBank) Then
                    EventTypeToByte.SetBit(1, 0)
                End If
                If (rawDataType.OutputTagRemovalEvent) Then
                    EventTypeToByte.SetBit(5, 0)
                End If
            ElseIf TypeOf eventType Is TagDecodedData Then
                EventTypeToByte.SetBit(4, 0)
                Dim decodeType As TagDecodedData = DirectCast(eventType, TagDecodedData)
                If (decodeType.OutputTagRemovalEvent) Then
                    EventTypeToByte.SetBit(5, 0)
                End If
            End If
        End Function

        ''' <summary>
        ''' Defaults that hold until EEPROM bytes are loaded. The buffer length comes from the
        ''' caller.
        ''' </summary>
        Friend Sub New(ByVal eepromLength As Integer)
            MyBase.New(eepromLength)
            RfPower = 11
            _Profile = New Profile()
            TagRemovedThreshold = 5
            InventoryActiveMode = ActiveMode.READ
            TagPresentedRepeatInterval = &HFE
            ' This is also what ByteToEventType returns for 0x80: bit 7 set, bit 4 clear and bit 5
            ' clear.
            EventType = New TagDecodedData(True)
        End Sub
        ''' <summary>
        ''' CES layout: byte 0 is the RF power, 14 the event type, 18 the active mode, 19 the
        ''' removal threshold and 20 the repeat interval, and the profile comes from SubArray(30,
        ''' 220), sized to ProfileMaxByteLength. The array must be long enough for all of these.
        ''' Called through SetAllPropertiesWithEEPROMBytesInternal after the bytes are copied into
        ''' EEPROMBytes.
        ''' </summary>
        Protected Overrides Sub SetAllPropertiesWithEEPROMBytes(ByVal eepromBytes() As Byte)
            RfPower = ByteToRfPower(eepromBytes(0))
            TagRemovedThreshold = ByteToTagRemoveThreshold(eepromBytes(19))
            Profile = BytesToProfile(eepromBytes.SubArray(30, 220))
            TagPresentedRepeatInterval = ByteToTagPresentedRepeatInterval(eepromBytes(20))
            ' A byte with bit 7 clear makes EventType Nothing, which EventTypeToByte later writes
            ' as 0x7F.
            EventType = ByteToEventType(eepromBytes(14))
            InventoryActiveMode = ByteToInventoryActiveMode(eepromBytes(18))
        End Sub
        ''' <summary>
        ''' Writes the five single-byte settings at the offsets SetAllPropertiesWithEEPROMBytes
        ''' reads. The profile region and all other bytes keep what the array already holds, so
        ''' passing a full image keeps them intact.
        ''' </summary>
        Friend Overrides Sub WriteEEPROMBytesHereWithAllProperty(ByVal eepromBytes() As Byte)
            eepromBytes(0) = RfPowerToByte(RfPower)
            eepromBytes(19) = TagRemovedThresholdToByte(TagRemovedThreshold)
            eepromBytes(20) = TagPresentedRepeatIntervalToByte(TagPresentedRepeatInterval)
            eepromBytes(14) = EventTypeToByte(EventType)
            eepromBytes(18) = InventoryActiveModeToByte(InventoryActiveMode)
        End Sub
        ''' <summary>
        ''' The other instance's properties are encoded into its own EEPROMBytes array, which the
        ''' property returns by reference, so the other buffer changes. That buffer is then copied
        ''' into this one and decoded. An argument of any other SettingsBase type is ignored.
        ''' </summary>
        Friend Overrides Sub SetValueWithAnother(ByVal anotherSettings As SettingsBase)
            If TypeOf anotherSettings Is Settings Then
                Dim settings As Settings = DirectCast(anotherSettings, Settings)
                Dim bytes As Byte() = settings.EEPROMBytes
                settings.WriteEEPROMBytesHereWithAllProperty(bytes)
                SetAllPropertiesWithEEPROMBytesInternal(bytes)
            End If

        End Sub
    End Class

    ''' <summary>
    ''' Decoded-output event type: ByteToEventType builds it when bit 4 is 0, and only the
    ''' removal-event flag is kept, stored inverted in bit 5.
    ''' </summary>
    Public Class TagDecodedData : Inherits BaseEvent
        Public Sub New(ByVal tagRemovalEvent As Boolean)
            Me.OutputTagRemovalEvent = tagRemovalEvent
        End Sub

        Public Property OutputTagRemovalEvent As Boolean

    End Class

    ''' <summary>
    ''' Raw-output event type: ByteToEventType builds it when bit 4 is set, and its three flags map
    ''' to bits 0, 1 and 5, each inverted.
    ''' </summary>
    Public Class TagRawData : Inherits BaseEvent

        ''' <summary>
        ''' Fixed at True; no bit in the event-type byte carries them.
        ''' </summary>
        Public Const OutputPC As Boolean = True
        Public Const OutputEPC As Boolean = True

        Public Sub New(ByVal tid As Boolean, ByVal outputUserBank As Boolean, ByVal tagRemovalEvent As Boolean)
            Me.OutputTID = tid
            Me.OutputUserBank = outputUserBank
            Me.OutputTagRemovalEvent = tagRemovalEvent
        End Sub

        Public Property OutputTID As Boolean

        Public Property OutputUserBank As Boolean

        Public Property OutputTagRemovalEvent As Boolean

    End Class

End Namespace
