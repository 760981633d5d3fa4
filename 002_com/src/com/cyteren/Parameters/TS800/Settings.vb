Imports com.cyteren.Extensions

Namespace com.cyteren.Parameters.TS800
    ''' <summary>
    ''' Holds the reader settings as typed properties and maps each one to a fixed offset in the
    ''' EEPROM byte image: SetAllPropertiesWithEEPROMBytes decodes the image,
    ''' WriteEEPROMBytesHereWithAllProperty encodes into it, and the shared Valid functions check
    ''' single values; every conversion is delegated to a per-setting helper, and WiFi, BLE and
    ''' RemoteHost live outside the image.
    ''' </summary>
    Public Class Settings
        Inherits SettingsBase

#Region "RfPower"
        ''' <summary>
        ''' Represent RF power (Unit: dBm)
        ''' </summary>
        ''' <returns></returns>
        Public Property RfPower() As Integer

        ''' <param name="rfPower"></param>
        Friend Shared Function RfPowerValid(ByVal rfPower As Integer) As CheckValidResult
            ' Checking is delegated unchanged to RfPowerCommon, with the value in dBm;
            ' WriteEEPROMBytesHereWithAllProperty does not call this, so validation has to happen
            ' before the write.
            Return RfPowerCommon.CheckIsValid(rfPower)
        End Function

        ''' <param name="rfPower"></param>
        Friend Shared Function RfPowerToByte(ByVal rfPower As Integer) As Byte
            ' Encoder for EEPROM offset 0, the reverse of ByteToRfPower.
            Return RfPowerCommon.ValueToByte(rfPower)
        End Function

        ''' <param name="eepromByte"></param>
        Friend Shared Function ByteToRfPower(ByVal eepromByte As Byte) As Integer
            Return RfPowerCommon.ByteToValue(eepromByte)
        End Function
#End Region
#Region "RfSensitivity"
        ''' <summary>
        ''' RF sensitivity
        ''' </summary>
        ''' <returns></returns>
        Public Property RfSensitivity() As RfSensitivityLevel

        ''' <param name="rfSensitivity"></param>
        Friend Shared Function RfSensitivityValid(ByVal rfSensitivity As RfSensitivityLevel) As CheckValidResult
            ' The level is passed as a signed byte; CSByte throws OverflowException for a level
            ' whose underlying value lies outside -128 to 127.
            Return RfSensitivityCommon.CheckIsValid(CSByte(rfSensitivity))
        End Function

        ''' <param name="rfSensitivity"></param>
        Friend Shared Function RfSensitivityToByte(ByVal rfSensitivity As RfSensitivityLevel) As Byte
            ' Encoder for EEPROM offset 1; the same CSByte conversion and overflow rule as
            ' RfSensitivityValid apply.
            Return RfSensitivityCommon.ValueToByte(CSByte(rfSensitivity))
        End Function

        ''' <param name="eepromByte"></param>
        Friend Shared Function ByteToRfSensitivity(ByVal eepromByte As Byte) As RfSensitivityLevel
            ' The helper returns a signed value that CType maps straight onto RfSensitivityLevel;
            ' CType does not check that the number names a defined level.
            Dim value As SByte = RfSensitivityCommon.ByteToValue(eepromByte)
            ByteToRfSensitivity = CType(value, RfSensitivityLevel)
        End Function
#End Region

#Region "Profile"
        ''' <summary>
        ''' Profile has no encoder in this class, and WriteEEPROMBytesHereWithAllProperty leaves the
        ''' bytes it is read from untouched; with the setter Private, callers outside can only read
        ''' it.
        ''' </summary>
        Private _Profile As Profile
        ''' <summary>
        ''' Represent profile settings
        ''' </summary>
        ''' <returns></returns>
        Public Property Profile() As Profile
            Get
                Return _Profile
            End Get
            Private Set(ByVal value As Profile)
                _Profile = value
            End Set
        End Property

        ''' <param name="bytes"></param>
        Friend Shared Function BytesToProfile(ByVal bytes As Byte()) As Profile
            ' Decodes the multi-byte block that SetAllPropertiesWithEEPROMBytes cuts out with
            ' SubArray(30, 220).
            Return ProfileCommon.BytesToValue(bytes)
        End Function
#End Region
#Region "QValue"
        ''' <summary>
        ''' Get/set Q value
        ''' </summary>
        ''' <returns></returns>
        Public Property QValue() As Integer

        ''' <param name="qValue"></param>
        Friend Shared Function QValueValid(ByVal qValue As Integer) As CheckValidResult
            ' Range checking is left to QValueCommon; the value is stored at EEPROM offset 8 and
            ' defaults to 4 in the constructor.
            Return QValueCommon.CheckIsValid(qValue)
        End Function

        ''' <param name="qValue"></param>
        Friend Shared Function QValueToByte(ByVal qValue As Integer) As Byte
            Return QValueCommon.ValueToByte(qValue)
        End Function

        ''' <param name="eepromByte"></param>
        Friend Shared Function ByteToQValue(ByVal eepromByte As Byte) As Integer
            Return QValueCommon.ByteToValue(eepromByte)
        End Function
#End Region
#Region "Session"
        ''' <summary>
        ''' Get/set session, please refer to ISO/IEC 18000-6C 6.3.2.11.
        ''' </summary>
        ''' <returns></returns>

        Public Property Session() As Session

        ''' <summary>
        ''' Check if session value is valid.
        ''' </summary>
        ''' <param name="session"></param>
        Friend Shared Function SessionValid(ByVal session As Session) As CheckValidResult
            ' Checks the session on its own; whether it fits the chosen target is decided by
            ' SessionAndTargetValid.
            Return SessionCommon.CheckIsValid(session)
        End Function

        ''' <summary>
        ''' Convert session value to byte.
        ''' </summary>
        ''' <param name="session"></param>
        ''' <param name="originalByteValue"></param>
        Friend Shared Function SessionToByte(ByVal session As Session, ByVal originalByteValue As Byte) As Byte
            ' Session and target share EEPROM byte 3, so the encoder receives the current byte as
            ' originalByteValue and returns a byte built from it and the session, rather than from
            ' the session alone.
            Return SessionCommon.ValueToByte(session, originalByteValue)
        End Function

        ''' <param name="eepromByte"></param>
        Friend Shared Function ByteToSession(ByVal eepromByte As Byte) As Session
            ' Reads byte 3, the same byte ByteToTarget reads; CType maps the helper's number onto
            ' Session without a range check.
            Dim value As Byte = SessionCommon.ByteToValue(eepromByte)
            ByteToSession = CType(value, Session)
        End Function
#End Region
#Region "Target"
        ''' <summary>
        ''' Get/set target, please refer to ISO/IEC 18000-6C 6.3.2.11.
        ''' </summary>
        ''' <returns></returns>
        Public Property Target() As Target

        ''' <param name="target"></param>
        Friend Shared Function TargetValid(ByVal target As Target) As CheckValidResult
            ' Checks the target on its own; see SessionAndTargetValid for how it pairs with the
            ' session.
            Return TargetCommon.CheckIsValid(target)
        End Function

        ''' <param name="target"></param>
        ''' <param name="originalByteValue"></param>
        Friend Shared Function TargetToByte(ByVal target As Target, ByVal originalByteValue As Byte) As Byte
            ' Like SessionToByte, this builds on the current value of byte 3;
            ' WriteEEPROMBytesHereWithAllProperty calls it after SessionToByte, so it receives the
            ' byte with the session already applied.
            Return TargetCommon.ValueToByte(target, originalByteValue)
        End Function

        ''' <param name="eepromByte"></param>
        Friend Shared Function ByteToTarget(ByVal eepromByte As Byte) As Target
            Dim value As Byte = TargetCommon.ByteToValue(eepromByte)
            ByteToTarget = CType(value, Target)
        End Function
#End Region
#Region "Session and Target"
        ''' <summary>
        ''' Starts from a valid result and marks it invalid only when both values pass their own
        ''' checks and the target is not A, B or A_B for a session of S0 to S3 or SL. Example: S1
        ''' with A_B stays valid, while any other target with S1 gets the message naming A, B and
        ''' A_B. If either value fails alone, or the session is none of those listed, the result
        ''' comes back still valid.
        ''' </summary>
        Friend Shared Function SessionAndTargetValid(ByVal session As Session, ByVal target As Target) As CheckValidResult
            Dim result As New CheckValidResult
            result.SetValid()
            If SessionValid(session).Valid = True AndAlso TargetValid(target).Valid = True Then
                ' Or, not OrElse, evaluates all four comparisons; they have no side effects, so
                ' the outcome is the same.
                If session = TS800.Session.S0 Or session = TS800.Session.S1 Or session = TS800.Session.S2 Or session = TS800.Session.S3 Then
                    'Target must be TS800.Target.A, TS800.Target.B, TS800.Target.A_B when Session set to TS800.Session.S0, TS800.Session.S1, TS800.Session.S2, TS800.Session.S3.
                    If target <> TS800.Target.A AndAlso target <> TS800.Target.B AndAlso target <> TS800.Target.A_B Then
                        result.SetInValid(String.Format("Target must be {0}, {1} or {2} when Session set to {3}", TS800.Target.A, TS800.Target.B, TS800.Target.A_B, session))
                    End If
                ElseIf session = TS800.Session.SL Then
                    'Target must be TS800.Target.A, TS800.Target.B or TS800.Target.A_B when Session set to TS800.Session.SL.
                    If target <> TS800.Target.B AndAlso target <> TS800.Target.A AndAlso target <> TS800.Target.A_B Then
                        ' The SL branch accepts the same three targets as the S0 to S3 branch;
                        ' only the order of the names in the message differs.
                        result.SetInValid(String.Format("Target must be {0}, {1} or {2} when Session set to {3}", TS800.Target.B, TS800.Target.A, TS800.Target.A_B, session))
                    End If
                End If
            End If
            Return result
        End Function

#End Region
#Region "TagRemovedThreshold"
        ''' <summary>
        '''The tag remove threshold defines the tag which has been identified at least one time but has not been responded 
        '''to successive queries by greater than tag removed threshold is considered misplaced or removed. The default tag removed threshold is "5".
        ''' </summary>
        ''' <returns></returns>
        Public Property TagRemovedThreshold() As Integer

        ''' <param name="tagRemovedThreshold"></param>
        Friend Shared Function TagRemovedThresholdValid(ByVal tagRemovedThreshold As Integer) As CheckValidResult
            ' Stored in the single byte at offset 19; the allowed range is left to
            ' TagRemovedThresholdCommon.
            Return TagRemovedThresholdCommon.CheckIsValid(tagRemovedThreshold)
        End Function

        ''' <param name="tagRemovedThreshold"></param>
        Friend Shared Function TagRemovedThresholdToByte(ByVal tagRemovedThreshold As Integer) As Byte
            Return TagRemovedThresholdCommon.ValueToByte(tagRemovedThreshold)
        End Function

        ''' <param name="eepromByte"></param>
        Friend Shared Function ByteToTagRemoveThreshold(ByVal eepromByte As Byte) As Integer
            Return TagRemovedThresholdCommon.ByteToValue(eepromByte)
        End Function

#End Region
#Region "InventoryRoundInterval"
        ''' <summary>
        ''' The reader could be set with a period between successive inventory assessments in Auto Active Mode. 
        ''' The default value is 0ms and the unit is in milliseconds.
        ''' </summary>
        ''' <returns></returns>
        Public Property InventoryRoundInterval() As Integer

        ''' <param name="inventoryRoundInterval"></param>
        Friend Shared Function InventoryRoundIntervalValid(ByVal inventoryRoundInterval As Integer) As CheckValidResult
            ' The value is in milliseconds but is kept in the single byte at offset 21, so what
            ' survives a round trip is whatever InventoryRoundIntervalCommon maps into and out of
            ' that byte.
            Return InventoryRoundIntervalCommon.CheckIsValid(inventoryRoundInterval)
        End Function

        ''' <param name="inventoryRoundInterval"></param>
        Friend Shared Function InventoryRoundIntervalToByte(ByVal inventoryRoundInterval As Integer) As Byte
            Return InventoryRoundIntervalCommon.ValueToByte(inventoryRoundInterval)
        End Function

        ''' <param name="eepromByte"></param>
        Friend Shared Function ByteToInventoryRoundInterval(ByVal eepromByte As Byte) As Integer
            Return InventoryRoundIntervalCommon.ByteToValue(eepromByte)
        End Function
#End Region
#Region "RxDecode"
        ''' <summary>
        ''' Get/set rx decode, please refer to ISO/IEC 18000-63 6.3.1.3.2.
        ''' </summary>
        ''' <returns></returns>
        Public Property RxDecode() As RxDecodeType

        ''' <param name="rxDecode"></param>
        Friend Shared Function RxDecodeValid(ByVal rxDecode As RxDecodeType) As CheckValidResult
            ' Stored at EEPROM offset 2; the decoder maps the byte back with CType and no range
            ' check.
            Return RxDecodeCommon.CheckIsValid(rxDecode)
        End Function

        ''' <param name="rxDecode"></param>
        Friend Shared Function RxDecodeToByte(ByVal rxDecode As RxDecodeType) As Byte
            Return RxDecodeCommon.ValueToByte(rxDecode)
        End Function

        ''' <param name="eepromByte"></param>
        Friend Shared Function ByteToRxDecode(ByVal eepromByte As Byte) As RxDecodeType
            Dim value As Byte = RxDecodeCommon.ByteToValue(eepromByte)
            ByteToRxDecode = CType(value, RxDecodeType)
        End Function
#End Region

#Region "LinkFrequency"
        ''' <summary>
        ''' Get/set link frequency, please refer to ISO/IEC 18000-63 6.3.1.3.2.18.
        ''' </summary>
        ''' <returns></returns>
        Public Property LinkFrequency() As LinkFrequencyType


        ''' <param name="linkFrequency"></param>
        Friend Shared Function LinkFrequencyValid(ByVal linkFrequency As LinkFrequencyType) As CheckValidResult
            ' Stored at EEPROM offset 4; the constructor default is LF_256kHz.
            Return LinkFrequencyCommon.CheckIsValid(linkFrequency)
        End Function

        ''' <param name="linkFrequency"></param>
        Friend Shared Function LinkFrequencyToByte(ByVal linkFrequency As LinkFrequencyType) As Byte
            Return LinkFrequencyCommon.ValueToByte(linkFrequency)
        End Function

        ''' <param name="eepromByte"></param>
        Friend Shared Function ByteToLinkFrequency(ByVal eepromByte As Byte) As LinkFrequencyType
            Dim value As Byte = LinkFrequencyCommon.ByteToValue(eepromByte)
            ByteToLinkFrequency = CType(value, LinkFrequencyType)
        End Function
#End Region
#Region "DeviceId"
        ''' <summary>
        ''' Get/Set device id.
        ''' </summary>
        ''' <returns></returns>
        Public Property DeviceId As Byte

        ''' <summary>
        ''' Device id is a Byte both ways and is stored at offset 17 through DeviceIdCommon.
        ''' </summary>
        Friend Shared Function DeviceIdValid(ByVal DeviceId As Byte) As CheckValidResult
            Return DeviceIdCommon.CheckIsValid(DeviceId)
        End Function

        Friend Shared Function DeviceIdToByte(ByVal DeviceId As Byte) As Byte
            Return DeviceIdCommon.ValueToByte(DeviceId)
        End Function


        ''' <param name="eepromByte"></param>
        Friend Shared Function ByteToDeviceId(ByVal eepromByte As Byte) As Byte
            Dim value As Byte = DeviceIdCommon.ByteToValue(eepromByte)
            ByteToDeviceId = value
        End Function
#End Region
#Region "EventType"
        ''' <summary>
        ''' Get/set event type.
        ''' </summary>
        ''' <returns></returns>
        Public Property EventType() As TagPresentedEvent

        Friend Shared Function EventTypeValid(ByVal eventType As BaseEvent) As CheckValidResult
            ' Returns CheckValidResult.IsValidObject for every argument, Nothing included, without
            ' inspecting the event.
            Return CheckValidResult.IsValidObject
        End Function

        ''' <param name="eepromByte"></param>
        Friend Shared Function ByteToEventType(ByVal eepromByte As Byte) As BaseEvent
            ' The flags are active-low: a bit read as 0 means the option is on. Bit 5 is tag
            ' removal, bit 0 is TID and bit 1 is user bank, so &HFF gives all three off and &HDC
            ' (bits 0, 1 and 5 clear) gives all three on.
            Dim outputTagRemovalEvent As Boolean = (eepromByte.GetBit(5) = 0)
            Dim outputTID As Boolean = (eepromByte.GetBit(0) = 0)
            Dim outputUserBank As Boolean = (eepromByte.GetBit(1) = 0)
            ' Always builds a TagPresentedEvent, which is why SetAllPropertiesWithEEPROMBytes can
            ' DirectCast the result.
            ByteToEventType = New TagPresentedEvent(outputTagRemovalEvent, outputTID, outputUserBank)
        End Function

        ''' <param name="eventType"></param>
        Friend Shared Function EventTypeToByte(ByVal eventType As BaseEvent) As Byte
            ' Starts from all ones, so every option defaults to off and the bits this method does
            ' not handle stay 1; any object that is not a TagPresentedEvent, Nothing included, is
            ' written as &HFF.
            Dim result As Byte = &HFF
            If TypeOf eventType Is TagPresentedEvent Then
                Dim val As TagPresentedEvent = DirectCast(eventType, TagPresentedEvent)
                ' Each enabled option clears its bit. Example: TID and user bank on with removal
                ' off gives &HFC, which ByteToEventType decodes back to the same flags.
                If val.OutputTagRemovalEvent Then
                    result.SetBit(5, 0)
                End If
                If val.OutputTID Then
                    result.SetBit(0, 0)
                End If
                If val.OutputUserBank Then
                    result.SetBit(1, 0)
                End If
            End If
            EventTypeToByte = result
        End Function

#End Region
#Region "ActiveMode"
        ''' <summary>
        ''' Get/set active mode, only support "Auto Active Mode" currently.
        ''' </summary>
        ''' <returns></returns>
        Public Property InventoryActiveMode() As ActiveMode

        ''' <param name="activeMode"></param>
        Friend Shared Function InventoryActiveModeValid(ByVal activeMode As ActiveMode) As CheckValidResult
            ' The enum is narrowed with CByte before it reaches InventoryActiveModeTS800; CByte
            ' throws OverflowException for values outside 0 to 255.
            Return InventoryActiveModeTS800.CheckIsValid(CByte(activeMode))
        End Function

        ''' <param name="activeMode"></param>
        Friend Shared Function InventoryActiveModeToByte(ByVal activeMode As ActiveMode) As Byte
            ' Stored at EEPROM offset 18.
            Return InventoryActiveModeTS800.ValueToByte(CByte(activeMode))
        End Function

        ''' <param name="value"></param>
        Friend Shared Function ByteToInventoryActiveMode(ByVal value As Byte) As ActiveMode
            ' The constructor sets no default for InventoryActiveMode, so it holds the enum's zero
            ' value until EEPROM bytes are loaded.
            Dim result As Byte = InventoryActiveModeTS800.ByteToValue(value)
            ByteToInventoryActiveMode = CType(result, ActiveMode)
        End Function

#End Region
#Region "BuzzerOperationMode"
        ''' <summary>
        ''' Stored at EEPROM offset 10; the constructor defaults it to OFF.
        ''' </summary>
        Public Property BuzzerOperationMode() As BuzzerOperationMode

        ''' <param name="buzzerOperationMode"></param>
        Friend Shared Function BuzzerOperationModeValid(ByVal buzzerOperationMode As BuzzerOperationMode) As CheckValidResult
            ' As with the active mode, CByte throws OverflowException before the helper runs if
            ' the value lies outside 0 to 255.
            Return BuzzerOperationModeTS800.CheckIsValid(CByte(buzzerOperationMode))
        End Function


        ''' <param name="buzzerOperationMode"></param>
        Friend Shared Function BuzzerOperationModeToByte(ByVal buzzerOperationMode As BuzzerOperationMode) As Byte
            Return BuzzerOperationModeTS800.ValueToByte(CByte(buzzerOperationMode))
        End Function

        ''' <param name="value"></param>
        Friend Shared Function ByteToBuzzerOperationMode(ByVal value As Byte) As BuzzerOperationMode
            Dim result As Byte = BuzzerOperationModeTS800.ByteToValue(value)
            ByteToBuzzerOperationMode = CType(result, BuzzerOperationMode)
        End Function

#End Region
#Region "TagPresentedRepeatInterval"
        ''' <summary>
        ''' Stored in the single byte at offset 20; the constructor defaults it to 0.
        ''' </summary>
        Public Property TagPresentedRepeatInterval() As Integer

        ''' <param name="tagPresentedRepeatInterval"></param>
        Friend Shared Function TagPresentedRepeatIntervalValid(ByVal tagPresentedRepeatInterval As Integer) As CheckValidResult
            Return TagPresentedRepeatIntervalTS800.CheckIsValid(tagPresentedRepeatInterval)
        End Function

        Friend Shared Function ByteToTagPresentedRepeatInterval(ByVal eepromByte As Byte) As Integer
            Return TagPresentedRepeatIntervalTS800.ByteToValue(eepromByte)
        End Function

        Friend Shared Function TagPresentedRepeatIntervalToByte(ByVal tagPresentedRepeatInterval As Integer) As Byte
            Return TagPresentedRepeatIntervalTS800.ValueToByte(tagPresentedRepeatInterval)
        End Function
#End Region
#Region "OutputInterface"
        ''' <summary>
        ''' Class Reader Could be set as the following Output Interface or Channel defined in its EEPROM.
        ''' 0:RS232
        ''' 1:[USB]HID
        ''' </summary>
        ''' <returns></returns>
        Public Property OutputInterface As OutputInterface

        Friend Shared Function OutputInterfaceValid(ByVal outputInterface As OutputInterface) As CheckValidResult
            ' Checked as a byte, so a value outside 0 to 255 fails in CByte with OverflowException
            ' before the helper sees it.
            Return OutputInterfacesTS800.CheckIsValid(CByte(outputInterface))
        End Function

        ''' <param name="value"></param>
        Friend Shared Function ByteToOutputInterface(ByVal value As Byte) As OutputInterface
            ' Reads offset 22 and maps the helper's result onto OutputInterface with CType,
            ' without a range check.
            Dim result As OutputInterface = CType(OutputInterfacesTS800.ByteToValue(value), OutputInterface)
            ByteToOutputInterface = result
        End Function

        Friend Shared Function OutputInterfaceToByte(ByVal outputInterface As OutputInterface) As Byte
            Dim result = OutputInterfacesTS800.ValueToByte(CByte(outputInterface))
            OutputInterfaceToByte = result
        End Function
#End Region
#Region "ScanMode"
        ''' <summary>
        ''' Ongoing mode : Repeat scanning for barcode after trigger pull
        ''' Trigger mode : Only scan once for barcode when trigger is pulled
        ''' </summary>
        ''' <returns></returns>
        Public Property ScanMode() As ScanMode

        ''' <summary>
        ''' Passes the enum as it is, without the CByte step the other enum checks use.
        ''' </summary>
        Friend Shared Function ScanModeValid(ByVal ScanMode As ScanMode) As CheckValidResult
            Return ScanModeTS800Series.CheckIsValid(ScanMode)
        End Function

        Friend Shared Function ByteToScanMode(ByVal value As Byte) As ScanMode
            ' Stored at EEPROM offset 25.
            Return CType(ScanModeTS800Series.ByteToValue(value), ScanMode)
        End Function

        Friend Shared Function ScanModeToByte(ByVal ScanMode As ScanMode) As Byte
            Return ScanModeTS800Series.ValueToByte(ScanMode)
        End Function
#End Region
#Region "TriggerType"
        ''' <summary>
        ''' One EEPROM byte at offset 5 carries a whole set of trigger types, and the HashSet keeps
        ''' each type at most once.
        ''' </summary>
        Public Property TriggerType() As System.Collections.Generic.HashSet(Of TriggerType)

        Friend Shared Function TriggerTypeValid(ByVal triggerType As System.Collections.Generic.HashSet(Of TriggerType)) As CheckValidResult
            ' The enum set is copied into a set of bytes because TriggerTypeTS800Series takes byte
            ' values; a Nothing set throws NullReferenceException in the loop.
            Dim typeList As New System.Collections.Generic.HashSet(Of Byte)
            For Each item As TriggerType In triggerType
                typeList.Add(CByte(item))
            Next

            Return TriggerTypeTS800Series.CheckIsValid(typeList)
        End Function

        Friend Shared Function ByteToTriggerType(ByVal value As Byte) As System.Collections.Generic.HashSet(Of TriggerType)
            ' The helper splits one byte into several byte values, each mapped back to a
            ' TriggerType; a byte that yields no values gives an empty set.
            Dim values As System.Collections.Generic.HashSet(Of Byte) = TriggerTypeTS800Series.ByteToValue(value)

            Dim result As New System.Collections.Generic.HashSet(Of TriggerType)
            For Each val As Byte In values
                result.Add(CType(val, TriggerType))
            Next

            Return result
        End Function

        Friend Shared Function TriggerTypeToByte(ByVal TriggerType As System.Collections.Generic.HashSet(Of TriggerType)) As Byte
            Dim typeList As New System.Collections.Generic.HashSet(Of Byte)
            For Each item As TriggerType In TriggerType
                typeList.Add(CByte(item))
            Next

            ' The whole set is folded into the single byte written at offset 5.
            Return TriggerTypeTS800Series.ValueToByte(typeList)
        End Function
#End Region
        ''' <summary>
        ''' Represent the WiFi settings.
        ''' </summary>
        ''' <returns></returns>
        Public Property WiFi As WiFiSettings
        ''' <summary>
        ''' Represent the BLE settings.
        ''' </summary>
        ''' <returns></returns>
        Public Property BLE As BLESettings
        ''' <summary>
        ''' Represent the remote socket server for connection
        ''' </summary>
        ''' <returns></returns>
        Public Property RemoteHost() As Net.IPEndPoint

#Region "Constructor"
        ''' <param name="eepromLength"></param>
        Friend Sub New(ByVal eepromLength As Integer)
            ' Builds defaults without reading any EEPROM; the length is handed to the base class.
            MyBase.New(eepromLength)
            ' RF power defaults to 11, in dBm as the property states.
            RfPower = 11
            RfSensitivity = TS800.RfSensitivityLevel.LEVEL_6
            ' Set through the field so that Profile is not Nothing before any EEPROM load.
            _Profile = New Profile
            QValue = 4
            Session = TS800.Session.S0
            Target = TS800.Target.A
            TagRemovedThreshold = 5
            InventoryRoundInterval = 0
            RxDecode = TS800.RxDecodeType.Miller_4
            LinkFrequency = TS800.LinkFrequencyType.LF_256kHz
            DeviceId = 0
            ' All three event options start off, which EventTypeToByte encodes as &HFF.
            EventType = New TagPresentedEvent(False, False, False)
            BuzzerOperationMode = TS800.BuzzerOperationMode.OFF
            ' Properties not set here (InventoryActiveMode, OutputInterface, ScanMode,
            ' TriggerType, WiFi, BLE, RemoteHost) keep their type defaults, zero for enums and
            ' Nothing for the set and the objects, until they are loaded or copied.
            TagPresentedRepeatInterval = 0
        End Sub
#End Region

#Region "Methods"
        ''' <param name="eepromBytes"></param>
        Protected Overrides Sub SetAllPropertiesWithEEPROMBytes(ByVal eepromBytes() As Byte)
            ' Single bytes are read up to index 25, plus the Profile block taken by SubArray(30,
            ' 220); a shorter array throws partway through, leaving the properties already
            ' assigned changed.
            RfPower = ByteToRfPower(eepromBytes(0))
            RfSensitivity = ByteToRfSensitivity(eepromBytes(1))
            Me.Profile = BytesToProfile(eepromBytes.SubArray(30, 220))
            QValue = ByteToQValue(eepromBytes(8))
            ' Session and target are both decoded from byte 3, mirroring how the writer builds
            ' both into that byte.
            Session = ByteToSession(eepromBytes(3))
            Target = ByteToTarget(eepromBytes(3))
            TagRemovedThreshold = ByteToTagRemoveThreshold(eepromBytes(19))
            InventoryRoundInterval = ByteToInventoryRoundInterval(eepromBytes(21))
            RxDecode = ByteToRxDecode(eepromBytes(2))
            LinkFrequency = ByteToLinkFrequency(eepromBytes(4))
            DeviceId = ByteToDeviceId(eepromBytes(17))
            ' DirectCast cannot fail here, because ByteToEventType only builds TagPresentedEvent.
            EventType = DirectCast(ByteToEventType(eepromBytes(14)), TagPresentedEvent)
            InventoryActiveMode = ByteToInventoryActiveMode(eepromBytes(18))
            BuzzerOperationMode = ByteToBuzzerOperationMode(eepromBytes(10))
            TagPresentedRepeatInterval = ByteToTagPresentedRepeatInterval(eepromBytes(20))
            Me.OutputInterface = ByteToOutputInterface(eepromBytes(22))
            Me.ScanMode = ByteToScanMode(eepromBytes(25))
            Me.TriggerType = ByteToTriggerType(eepromBytes(5))
        End Sub
        ''' <param name="eepromBytes"></param>
        Friend Overrides Sub WriteEEPROMBytesHereWithAllProperty(ByVal eepromBytes() As Byte)
            ' Writes into the caller's array in place; offsets not listed here, the Profile block
            ' among them, keep whatever the array already held.
            eepromBytes(0) = RfPowerToByte(RfPower)
            eepromBytes(1) = RfSensitivityToByte(RfSensitivity)
            eepromBytes(8) = QValueToByte(QValue)
            ' Order matters: SessionToByte rebuilds byte 3 first, and the result is passed to
            ' TargetToByte, so the target step starts from a byte that already carries the
            ' session.
            eepromBytes(3) = SessionToByte(Session, eepromBytes(3))
            eepromBytes(3) = TargetToByte(Target, eepromBytes(3))
            eepromBytes(19) = TagRemovedThresholdToByte(TagRemovedThreshold)
            eepromBytes(21) = InventoryRoundIntervalToByte(InventoryRoundInterval)
            eepromBytes(2) = RxDecodeToByte(RxDecode)
            eepromBytes(4) = LinkFrequencyToByte(LinkFrequency)
            eepromBytes(17) = DeviceIdToByte(DeviceId)
            ' A Nothing EventType is written as &HFF, the same as all options off.
            eepromBytes(14) = EventTypeToByte(EventType)
            eepromBytes(18) = InventoryActiveModeToByte(InventoryActiveMode)
            eepromBytes(10) = BuzzerOperationModeToByte(BuzzerOperationMode)
            eepromBytes(20) = TagPresentedRepeatIntervalToByte(TagPresentedRepeatInterval)
            eepromBytes(22) = OutputInterfaceToByte(Me.OutputInterface)
            eepromBytes(25) = ScanModeToByte(Me.ScanMode)
            ' TriggerType must not be Nothing here, since TriggerTypeToByte iterates it; the
            ' earlier offsets are already written by then.
            eepromBytes(5) = TriggerTypeToByte(Me.TriggerType)
        End Sub

        ''' <summary>
        ''' Copies another Settings by a round trip through bytes: its properties are encoded into
        ''' the array its EEPROMBytes returns, and that array is decoded into this instance, so only
        ''' what the byte format keeps is copied. An argument that is not a Settings leaves this
        ''' instance unchanged.
        ''' </summary>
        Friend Overrides Sub SetValueWithAnother(ByVal anotherSettings As SettingsBase)
            If TypeOf anotherSettings Is Settings Then
                Dim setting As Settings = DirectCast(anotherSettings, Settings)
                Dim eepromByte As Byte() = setting.EEPROMBytes
                ' Encoding first makes the array reflect the source's current properties rather
                ' than the bytes last loaded into it.
                setting.WriteEEPROMBytesHereWithAllProperty(eepromByte)
                SetAllPropertiesWithEEPROMBytesInternal(eepromByte)
                ' RemoteHost lies outside the EEPROM image and is copied separately; when the
                ' source has none, this instance keeps its own.
                If setting.RemoteHost IsNot Nothing Then
                    ' A new IPEndPoint is built from the address and port, so the two settings
                    ' objects do not share one endpoint instance.
                    Dim host As Net.IPEndPoint = New Net.IPEndPoint(setting.RemoteHost.Address, setting.RemoteHost.Port)

                    Me.RemoteHost = host
                End If
                ' WiFi and BLE are also outside the byte image and are rebuilt with the
                ' constructors that take an existing instance.
                Me.WiFi = New WiFiSettings(setting.WiFi)
                Me.BLE = New BLESettings(setting.BLE)
            End If
        End Sub

#End Region
    End Class
End Namespace
