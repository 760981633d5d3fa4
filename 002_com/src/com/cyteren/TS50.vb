Imports com.cyteren.Parameters
Imports com.cyteren.Extensions
Imports System.Text

Namespace com.cyteren
''' <summary>
''' Adds TS50 buzzer, tag-access, inventory-mode and keyboard-output handling to UHF. The protected
''' overrides let the base settings cycle create, validate, clone and extend TS50.Settings objects.
''' </summary>
Public Class TS50
    Inherits UHF

    'Properties
    Protected Overrides ReadOnly Property EEPROMStartAddress As Integer
        Get
            ' The EEPROM window starts at address 0.
            Return &H0
        End Get
    End Property

    Protected Overrides ReadOnly Property EEPROMLength As Integer
        Get
            ' &H120 is 288 bytes, and the same length sizes every TS50.Settings object created
            ' below.
            Return &H120
        End Get
    End Property

    ''' <summary>
    ''' Returns the cached temporary or persistent settings cast to TS50.Settings. The value may be
    ''' Nothing, so every writer below checks it before updating a field.
    ''' </summary>
    Private Shadows ReadOnly Property SettingsMemory(temporary As Boolean) As Parameters.TS50.Settings
        Get
            Return CType(MyBase.SettingsMemory(temporary), Parameters.TS50.Settings)
        End Get
    End Property


    'Field
    Private _controlBuzzerAgent As ControlBuzzerCommon = Nothing
    ''' <summary>
    ''' Both agents are built on the shared _um800l connection and are held so the public methods
    ''' can forward to them.
    ''' </summary>
    Private _tagAccessAgent As TagAccess = Nothing

    'Constructor
    Public Sub New(timeout As Integer, retryTimes As Integer)
        MyBase.New(timeout, retryTimes)

        '初始化(訂閱)tm對um800l發出的event
        _tagAccessAgent = New TagAccess(_um800l)
        ' Adding the agents to _agents lets the loop below subscribe every agent in the list the
        ' same way.
        _agents.Add(_tagAccessAgent)

        _controlBuzzerAgent = New ControlBuzzerCommon(_um800l)
        _agents.Add(_controlBuzzerAgent)

        '訂閱工作
        For Each agent1 As AgentBase In _agents
            AddHandler agent1.OnError, AddressOf RaiseOnError

            ' The lambda ignores what the agent reports and always raises RaiseUM800LError with 0.
            Dim func As AgentBase.OnUM800LErrorEventHandler =
                    Sub()
                        RaiseUM800LError(0)
                    End Sub

            AddHandler agent1.OnUM800LError, func
        Next
    End Sub

    Public Sub New()
        Me.New(5, 1)
    End Sub


    'Public Methods
    Public Function ControlBuzzer(buzzerAction As Parameters.TS50.BuzzerAction) As Boolean
        ' OFF is only a starting value; both branches below overwrite it.
        Dim operationMode As Parameters.TS50.BuzzerOperationMode = Parameters.TS50.BuzzerOperationMode.OFF
        Dim settingChanged As Boolean = False

        ' Prefers the cached temporary settings and asks the device for register 10 only when
        ' nothing is cached.
        If (SettingsMemory(True) IsNot Nothing) Then
            operationMode = SettingsMemory(True).BuzzerOperationMode
        Else
            operationMode = GetBuzzerOperationMode(True)
        End If

        ' When the mode is anything other than On, it is switched to On in temporary memory before
        ' the command, and settingChanged records that it must be put back.
        If (operationMode <> Parameters.TS50.BuzzerOperationMode.On) Then
            SetBuzzerOperationMode(True, Parameters.TS50.BuzzerOperationMode.On)
            settingChanged = True
        End If

        ' The return value of the whole method comes only from this call; the results of both
        ' SetBuzzerOperationMode calls are ignored.
        Dim result As Boolean = _controlBuzzerAgent.ControlBuzzer(buzzerAction)

        If (settingChanged) Then
            ' Restores the mode read at the start, even when the buzzer command failed.
            SetBuzzerOperationMode(True, operationMode)
        End If

        Return result
    End Function

    Public Function ReadTag(hexAccessPassword As String, memoryBank As MemoryBank, startWordAddress As Integer, readLength As Integer) As Byte()
        ' The tag-access methods forward their arguments unchanged to the TagAccess agent, which
        ' performs the operation and raises its own errors.
        Return _tagAccessAgent.ReadTag(hexAccessPassword, memoryBank, startWordAddress, readLength)
    End Function

    Public Function ReadTag(hexSelectedPcEpc As String, hexAccessPassword As String, memoryBank As MemoryBank, startWordAddress As Integer, readLength As Integer) As Byte()
        Return _tagAccessAgent.ReadTag(hexSelectedPcEpc, hexAccessPassword, memoryBank, startWordAddress, readLength)
    End Function

    Public Function ReadTagWithResult(hexAccessPassword As String, memoryBank As MemoryBank, startWordAddress As Integer, readLength As Integer) As ReadTagData
        Return _tagAccessAgent.ReadTagWithResult(hexAccessPassword, memoryBank, startWordAddress, readLength)
    End Function

    Public Function ReadTagWithResult(hexSelectedPcEpc As String, hexAccessPassword As String, memoryBank As MemoryBank, startWordAddress As Integer, readLength As Integer) As ReadTagData
        Return _tagAccessAgent.ReadTagWithResult(hexSelectedPcEpc, hexAccessPassword, memoryBank, startWordAddress, readLength)
    End Function

    Public Function WriteTag(hexAccessPassword As String, memoryBank As MemoryBank, startWordAddress As Integer, data As Byte()) As Boolean
        Return _tagAccessAgent.WriteTag(hexAccessPassword, memoryBank, startWordAddress, data)
    End Function

    Public Function WriteTag(hexSelectedPcEpc As String, hexAccessPassword As String, memoryBank As MemoryBank, startWordAddress As Integer, data As Byte()) As Boolean
        Return _tagAccessAgent.WriteTag(hexSelectedPcEpc, hexAccessPassword, memoryBank, startWordAddress, data)
    End Function

    Public Function WriteEPC(hexAccessPassword As String, epcData As Byte()) As Boolean
        Return _tagAccessAgent.WriteEPC(hexAccessPassword, epcData)
    End Function

    Public Function WriteEPC(hexSelectedPcEpc As String, hexAccessPassword As String, epcData As Byte()) As Boolean
        Return _tagAccessAgent.WriteEPC(hexSelectedPcEpc, hexAccessPassword, epcData)
    End Function

    ''' <summary>
    ''' The WriteTagEx overloads are chosen by the type of tagData, and each one forwards to the
    ''' agent overload for that format.
    ''' </summary>
    Public Function WriteTagEx(hexSelectedPcEpc As String, hexAccessPassword As String, tagData As EpcFormat.SGTIN_96) As Boolean
        Return _tagAccessAgent.WriteTagEx(hexSelectedPcEpc, hexAccessPassword, tagData)
    End Function

    Public Function WriteTagEx(hexAccessPassword As String, tagData As EpcFormat.SGTIN_96) As Boolean
        Return _tagAccessAgent.WriteTagEx(hexAccessPassword, tagData)
    End Function

    Public Function WriteTagEx(hexSelectedPcEpc As String, hexAccessPassword As String, tagData As EpcFormat.SGTIN_96_EAS) As Boolean
        Return _tagAccessAgent.WriteTagEx(hexSelectedPcEpc, hexAccessPassword, tagData)
    End Function

    Public Function WriteTagEx(hexAccessPassword As String, tagData As EpcFormat.SGTIN_96_EAS) As Boolean
        Return _tagAccessAgent.WriteTagEx(hexAccessPassword, tagData)
    End Function

    Public Function WriteTagEx(hexSelectedPcEpc As String, hexAccessPassword As String, tagData As EpcFormat.SGTIN_198) As Boolean
        Return _tagAccessAgent.WriteTagEx(hexSelectedPcEpc, hexAccessPassword, tagData)
    End Function

    Public Function WriteTagEx(hexAccessPassword As String, tagData As EpcFormat.SGTIN_198) As Boolean
        Return _tagAccessAgent.WriteTagEx(hexAccessPassword, tagData)
    End Function

    Public Function WriteTagEx(hexSelectedPcEpc As String, hexAccessPassword As String, tagData As UDCTagData) As Boolean
        Return _tagAccessAgent.WriteTagEx(hexSelectedPcEpc, hexAccessPassword, tagData)
    End Function

    Public Function WriteTagEx(hexAccessPassword As String, tagData As UDCTagData) As Boolean
        Return _tagAccessAgent.WriteTagEx(hexAccessPassword, tagData)
    End Function

    Public Function LockTag(hexSelectedPcEpc As String, hexAccessPassword As String, lockInfos As Dictionary(Of MemoryBank, LockAction)) As Boolean
        Return _tagAccessAgent.LockTag(hexSelectedPcEpc, hexAccessPassword, lockInfos)
    End Function

    Public Function LockTag(hexAccessPassword As String, lockInfos As Dictionary(Of MemoryBank, LockAction)) As Boolean
        Return _tagAccessAgent.LockTag(hexAccessPassword, lockInfos)
    End Function

    Public Function LockTag(lockInfos As Dictionary(Of MemoryBank, LockAction)) As Boolean
        Return _tagAccessAgent.LockTag(lockInfos)
    End Function

    ''' <summary>
    ''' KillTag is Friend, so only code in this assembly can call it.
    ''' </summary>
    Friend Function KillTag(hexKillPassword As String) As Boolean
        Return _tagAccessAgent.KillTag(hexKillPassword)
    End Function

    Friend Function KillTag(hexAccessPassword As String, hexKillPassword As String) As Boolean
        Return _tagAccessAgent.KillTag(hexAccessPassword, hexKillPassword)
    End Function

    Public Function SetTagPrivacyUntraceable(hexSelectedPcEpc As String, hexAccessPassword As String, untraceableInfo As UntraceableInfo) As Boolean
        Return _tagAccessAgent.SetTagPrivacyUntraceable(hexSelectedPcEpc, hexAccessPassword, untraceableInfo)
    End Function

    Public Function SetTagPrivacyImpinjQt(hexSelectedPcEpc As String, hexAccessPassword As String, impinjQt As ImpinjQtWrite) As Boolean
        Return _tagAccessAgent.SetTagPrivacyImpinjQt(hexSelectedPcEpc, hexAccessPassword, impinjQt)
    End Function

    Public Function GetTagPrivacyImpinjQt(hexSelectedPcEpc As String, hexAccessPassword As String) As ImpinjQtConfig
        Return _tagAccessAgent.GetTagPrivacyImpinjQt(hexSelectedPcEpc, hexAccessPassword)
    End Function

    Public Function SetTagPrivacyImpinjShortRange(hexSelectedPcEpc As String, hexAccessPassword As String, impinjShortRange As ImpinjShortRange) As Boolean
        Return _tagAccessAgent.SetTagPrivacyImpinjShortRange(hexSelectedPcEpc, hexAccessPassword, impinjShortRange)
    End Function

    Public Function SetInventoryActiveMode(temporary As Boolean, activeMode As Parameters.TS50.ActiveMode) As Boolean
        Dim result As Boolean = False

        ' An invalid mode skips every device call, so result stays False and only the ERR_PARAM
        ' event is raised.
        Dim validResult As CheckValidResult = Parameters.TS50.Settings.InventoryActiveModeValid(activeMode)
        If (validResult.Valid) Then
            Dim toByte As Byte = Parameters.TS50.Settings.InventoryActiveModeToByte(activeMode)

            If (temporary = False) Then
                ' Persistent path: register 18 is written first, and EnterAutoMode(0) runs only if
                ' that write succeeded, because each step is gated on result.
                result = SetUM800LRegister(temporary, CByte(18), toByte)
                If (result) Then
                    result = EnterAutoMode(0)
                End If

            Else
                ' Temporary path: the register write is skipped entirely, and the live mode is
                ' switched directly below.
                result = True
            End If

            If (result) Then
                ' The byte from InventoryActiveModeToByte is cast straight to UM800L.ActiveMode,
                ' so the two enumerations must keep matching numeric values.
                result = _um800l.SetActiveMode(CType(toByte, UM800L.ActiveMode))
            End If
        Else
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, ""))
        End If

        If (result) Then
            ' The cache for this temporary flag is changed only after every device step succeeded,
            ' so a failure leaves the cached mode as it was.
            If (SettingsMemory(temporary) IsNot Nothing) Then
                SettingsMemory(temporary).InventoryActiveMode = activeMode
            End If
        End If

        Return result
    End Function

    Public Function GetInventoryActiveMode(temporary As Boolean) As Parameters.TS50.ActiveMode
        ' Reads the same register 18 that SetInventoryActiveMode writes and also refreshes the
        ' cached mode when a cache exists.
        Dim register As Byte = GetUM800LRegister(temporary, CByte(18))
        Dim result As Parameters.TS50.ActiveMode = Parameters.TS50.Settings.ByteToInventoryActiveMode(register)

        If (SettingsMemory(temporary) IsNot Nothing) Then
            SettingsMemory(temporary).InventoryActiveMode = result
        End If

        Return result
    End Function

    'Private Methods/Functions
    Private Function SetBuzzerOperationMode(temporary As Boolean, operationMode As Parameters.TS50.BuzzerOperationMode) As Boolean
        Dim result As Boolean = False

        Dim validResult As CheckValidResult = Parameters.TS50.Settings.BuzzerOperationModeValid(operationMode)
        If (validResult.Valid) Then
            Dim toByte As Byte = Parameters.TS50.Settings.BuzzerOperationModeToByte(operationMode)
            ' Register 10 holds the buzzer mode; GetBuzzerOperationMode reads the same register.
            result = SetUM800LRegister(temporary, CByte(10), toByte)

        Else
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, ""))

        End If

        If (result) Then
            ' The cached buzzer mode changes only on a successful write, which keeps ControlBuzzer
            ' and SetAllSettings reading the mode the device actually holds.
            If (SettingsMemory(temporary) IsNot Nothing) Then
                SettingsMemory(temporary).BuzzerOperationMode = operationMode
            End If
        End If

        Return result
    End Function

    Private Function GetBuzzerOperationMode(temporary As Boolean) As Parameters.TS50.BuzzerOperationMode
        ' The device value always wins: it is decoded and then copied over any cached mode.
        Dim register As Byte = GetUM800LRegister(temporary, CByte(10))
        Dim result As Parameters.TS50.BuzzerOperationMode = Parameters.TS50.Settings.ByteToBuzzerOperationMode(register)

        If (SettingsMemory(temporary) IsNot Nothing) Then
            SettingsMemory(temporary).BuzzerOperationMode = result
        End If

        Return result
    End Function

    Protected Function SetTagProtectionAccessPassword(tagProtectionAccessPassword As Byte()) As Boolean
        Dim result As Boolean = False

        Dim validResult As CheckValidResult = Parameters.TS50.Settings.TagProtectionAccessPasswordValid(tagProtectionAccessPassword)
        If (validResult.Valid) Then
            ' The validated password is converted and stored in device data slot 5, the slot
            ' GetTagProtectionAccessPassword reads.
            Dim byteData As Byte() = Parameters.TS50.Settings.TagProtectionAccessPasswordToBytes(tagProtectionAccessPassword)
            result = _um800l.SetDeviceData(CByte(5), byteData)

        Else
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, ""))

        End If

        ' SetDeviceData takes no temporary flag, so both cached copies are updated, and both
        ' receive the caller's own array reference.
        If (result) Then
            If (SettingsMemory(False) IsNot Nothing) Then
                SettingsMemory(False).TagProtectionAccessPassword = tagProtectionAccessPassword
            End If

            If (SettingsMemory(True) IsNot Nothing) Then
                SettingsMemory(True).TagProtectionAccessPassword = tagProtectionAccessPassword
            End If
        End If

        Return result
    End Function

    Protected Function GetTagProtectionAccessPassword() As Byte()
        ' Returns Nothing, and leaves both caches unchanged, when slot 5 gives no object or no
        ' data.
        Dim deviceData As UM800L.DeviceData = _um800l.GetDeviceData(5)
        Dim result As Byte() = Nothing

        If (deviceData IsNot Nothing) Then
            If (deviceData.Datas IsNot Nothing) Then
                ' Cloning gives the caller and the caches an array separate from deviceData.Datas.
                ' Both caches share that one clone.
                result = CType(deviceData.Datas.Clone(), Byte())

                If (SettingsMemory(False) IsNot Nothing) Then
                    SettingsMemory(False).TagProtectionAccessPassword = result
                End If

                If (SettingsMemory(True) IsNot Nothing) Then
                    SettingsMemory(True).TagProtectionAccessPassword = result
                End If
            End If
        End If

        Return result
    End Function

    Public Overloads Function SetAllSettings(temporary As Boolean, newSettings As Parameters.TS50.Settings) As Boolean
        ' Same lookup as ControlBuzzer: the cached temporary mode first, then the device.
        Dim current As Parameters.TS50.BuzzerOperationMode = Parameters.TS50.BuzzerOperationMode.OFF

        If (SettingsMemory(True) IsNot Nothing) Then
            current = SettingsMemory(True).BuzzerOperationMode
        Else
            current = GetBuzzerOperationMode(True)
        End If

        If (current <> Parameters.TS50.BuzzerOperationMode.OFF) Then
            ' The buzzer is switched OFF in temporary memory before the base write, so the base
            ' settings cycle runs with the buzzer OFF; the result of the call is ignored.
            SetBuzzerOperationMode(True, Parameters.TS50.BuzzerOperationMode.OFF)
        End If

        ' Only the base write decides the return value.
        Dim result As Boolean = MyBase.SetAllSettings(temporary, newSettings)

        If (newSettings.BuzzerOperationMode <> Parameters.TS50.BuzzerOperationMode.OFF) Then
            ' Reapplies the new mode whether or not the base write succeeded. Example: current On
            ' and new OFF turns the buzzer OFF at the start and skips this step, so it stays OFF.
            SetBuzzerOperationMode(True, newSettings.BuzzerOperationMode)
        End If

        Return result
    End Function

    Public Overloads Function GetAllSettings(temporary As Boolean, Optional forceRead As Boolean = False) As Parameters.TS50.Settings
        Dim result As SettingsBase = MyBase.GetAllSettings(temporary, forceRead)
        Return CType(result, Parameters.TS50.Settings)
    End Function

    Public Function SetOutputTagData(temporary As Boolean, data As Parameters.TS50.TagDecodedData) As Boolean
        Dim result As Boolean = False

        If (IsConnected = False) Then
            ' Without a connection, the method raises a port-closed error and returns False before
            ' reading any settings.
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_GNETPLUS_PORTCLOSE, ""))
            Return result
        End If

        '讀出設定值
        Dim currentSettings As Parameters.TS50.Settings = GetAllSettings(temporary)

        ' A Nothing result from GetAllSettings leaves result False and writes nothing.
        If (currentSettings IsNot Nothing) Then
            '設定 Filter
            Dim hash As New HashSet(Of Parameters.TS50.TagDataEncodeType)()

            ' Example: SGTIN-96 and raw data enabled, with ADI disabled, give a filter of
            ' {SGTIN_96, RAW_DATA}. With nothing enabled, the filter becomes an empty set.
            If (data.Priority1_SGTIN.EnabledSGTIN96) Then
                hash.Add(Parameters.TS50.TagDataEncodeType.SGTIN_96)
            End If

            If (data.Priority1_SGTIN.EnabledSGTIN198) Then
                hash.Add(Parameters.TS50.TagDataEncodeType.SGTIN_198)
            End If

            If (data.Priority2_ADI.Enabled) Then
                hash.Add(Parameters.TS50.TagDataEncodeType.ADI)
            End If

            If (data.Priority3_RawData.Enabled) Then
                hash.Add(Parameters.TS50.TagDataEncodeType.RAW_DATA)
            End If

            currentSettings.Filter = hash

            '設定 Barcode Read Output Format
            If (data.Priority1_SGTIN.EnabledSGTIN96 OrElse data.Priority1_SGTIN.EnabledSGTIN198) Then
                ' The barcode format changes only when at least one SGTIN encoding is enabled;
                ' otherwise the value read from the device is kept.
                currentSettings.BarcodeReadFormat = data.Priority1_SGTIN.BarcodeType
            End If

            '設定 Memeory Bank
            If (data.Priority3_RawData.Enabled) Then
                ' The memory-bank selection is replaced only when raw data is enabled. Raw data
                ' enabled with all four bank flags false writes an empty set.
                Dim hash2 As New HashSet(Of Parameters.TS50.MemoryBankSelection)()

                If (data.Priority3_RawData.PC) Then
                    hash2.Add(Parameters.TS50.MemoryBankSelection.PC)
                End If

                If (data.Priority3_RawData.EPC) Then
                    hash2.Add(Parameters.TS50.MemoryBankSelection.EPC)
                End If

                If (data.Priority3_RawData.TID) Then
                    hash2.Add(Parameters.TS50.MemoryBankSelection.TID)
                End If

                If (data.Priority3_RawData.UserBank) Then
                    hash2.Add(Parameters.TS50.MemoryBankSelection.UserBank)
                End If

                currentSettings.TagMemorySelection = hash2
            End If

            ' Goes through this class's SetAllSettings overload, so the buzzer OFF-then-reapply
            ' sequence also wraps this write.
            result = SetAllSettings(temporary, currentSettings)
        End If

        Return result
    End Function

    Public Function SetKeyboardFormat(temporary As Boolean, keyboardFormat As Parameters.TS50.KeyboardFormat) As Boolean
        Dim result As Boolean = False

        If (IsConnected = False) Then
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_GNETPLUS_PORTCLOSE, ""))
            Return result
        End If

        '讀出設定值
        Dim currentSettings As Parameters.TS50.Settings = GetAllSettings(temporary)

        If (currentSettings IsNot Nothing) Then
            ' Prefix and suffix are stored as UTF-8 bytes, with a limit of 16 bytes each.
            Dim textEncoding As Encoding = Encoding.UTF8

            Dim bytes As Byte() = textEncoding.GetBytes(keyboardFormat.Prefix)
            If (bytes Is Nothing) Then
                bytes = New Byte() {}
            ElseIf (bytes.Length > 16) Then
                ' The limit counts bytes, not characters. Example: ten 2-byte characters are 20
                ' bytes, and the cut keeps the first 16, which is 8 characters.
                bytes = bytes.SubArray(0, 16)
            End If
            currentSettings.Prefix = bytes

            bytes = textEncoding.GetBytes(keyboardFormat.Suffix)
            If (bytes Is Nothing) Then
                bytes = New Byte() {}
            ElseIf (bytes.Length > 16) Then
                bytes = bytes.SubArray(0, 16)
            End If
            currentSettings.Suffix = bytes

            ' The delimiter is copied as given; PostDataDelimiterValid checks it later in
            ' CheckSettingsValid.
            currentSettings.PostDataDelimiter = keyboardFormat.Delimiter

            If (String.IsNullOrEmpty(keyboardFormat.FieldSeparator)) Then
                ' A null or empty separator is stored as 0.
                currentSettings.FieldSeparator = CByte(0)

            Else
                ' Encoding.Unicode is UTF-16 little-endian, so only the low byte of the first
                ' character is kept. Example: ";" (U+003B) gives &H3B, and U+20AC gives &HAC.
                Dim bytes1 As Byte() = Encoding.Unicode.GetBytes(keyboardFormat.FieldSeparator).SubArray(0, 1)

                ' A low byte of 255 is replaced by the UTF-8 comma byte, and 254 by 0. Any other
                ' value is stored as it is.
                If (bytes1(0) = 255) Then
                    currentSettings.FieldSeparator = textEncoding.GetBytes(",")(0)

                ElseIf (bytes1(0) = 254) Then
                    currentSettings.FieldSeparator = CByte(0)

                Else
                    currentSettings.FieldSeparator = bytes1(0)

                End If

            End If

            result = SetAllSettings(temporary, currentSettings)
        End If

        Return result
    End Function

    Protected Overrides Function CheckSettingsValid(newSettings As SettingsBase) As Boolean
        ' Every validator runs even after a failure, so one call raises an ERR_PARAM event for
        ' each bad field, using the validator's own message. The method returns False if any of
        ' them failed.
        Dim valid As Boolean = True
        Dim validResult As CheckValidResult = Nothing
        Dim registerSettings As Parameters.TS50.Settings = CType(newSettings, Parameters.TS50.Settings)


        validResult = Parameters.TS50.Settings.RfPowerValid(registerSettings.RfPower)
        If (validResult.Valid = False) Then
            valid = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validResult.ErrorMessage))
        End If

        validResult = Parameters.TS50.Settings.RfSensitivityValid(registerSettings.RfSensitivity)
        If (validResult.Valid = False) Then
            valid = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validResult.ErrorMessage))
        End If

        validResult = Parameters.TS50.Settings.QValueValid(registerSettings.QValue)
        If (validResult.Valid = False) Then
            valid = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validResult.ErrorMessage))
        End If

        validResult = Parameters.TS50.Settings.SessionValid(registerSettings.Session)
        If (validResult.Valid = False) Then
            valid = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validResult.ErrorMessage))
        End If

        validResult = Parameters.TS50.Settings.TargetValid(registerSettings.Target)
        If (validResult.Valid = False) Then
            valid = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validResult.ErrorMessage))
        End If

        ' The pair is checked together as well as separately, so a bad Session or Target can raise
        ' two events.
        validResult = Parameters.TS50.Settings.SessionAndTargetValid(registerSettings.Session, registerSettings.Target)
        If (validResult.Valid = False) Then
            valid = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validResult.ErrorMessage))
        End If

        validResult = Parameters.TS50.Settings.RxDecodeValid(registerSettings.RxDecode)
        If (validResult.Valid = False) Then
            valid = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validResult.ErrorMessage))
        End If

        validResult = Parameters.TS50.Settings.LinkFrequencyValid(registerSettings.LinkFrequency)
        If (validResult.Valid = False) Then
            valid = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validResult.ErrorMessage))
        End If

        validResult = Parameters.TS50.Settings.BuzzerOperationModeValid(registerSettings.BuzzerOperationMode)
        If (validResult.Valid = False) Then
            valid = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validResult.ErrorMessage))
        End If

        validResult = Parameters.TS50.Settings.InventoryActiveModeValid(registerSettings.InventoryActiveMode)
        If (validResult.Valid = False) Then
            valid = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validResult.ErrorMessage))
        End If

        validResult = Parameters.TS50.Settings.FilterValid(registerSettings.Filter)
        If (validResult.Valid = False) Then
            valid = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validResult.ErrorMessage))
        End If

        validResult = Parameters.TS50.Settings.BarcodeReadFormatValid(registerSettings.BarcodeReadFormat)
        If (validResult.Valid = False) Then
            valid = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validResult.ErrorMessage))
        End If

        validResult = Parameters.TS50.Settings.TagMemorySelectionValid(registerSettings.TagMemorySelection)
        If (validResult.Valid = False) Then
            valid = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validResult.ErrorMessage))
        End If

        validResult = Parameters.TS50.Settings.PrefixValid(registerSettings.Prefix)
        If (validResult.Valid = False) Then
            valid = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validResult.ErrorMessage))
        End If

        validResult = Parameters.TS50.Settings.SuffixValid(registerSettings.Suffix)
        If (validResult.Valid = False) Then
            valid = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validResult.ErrorMessage))
        End If

        validResult = Parameters.TS50.Settings.FieldSeparatorValid(registerSettings.FieldSeparator)
        If (validResult.Valid = False) Then
            valid = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validResult.ErrorMessage))
        End If

        validResult = Parameters.TS50.Settings.PostDataDelimiterValid(registerSettings.PostDataDelimiter)
        If (validResult.Valid = False) Then
            valid = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validResult.ErrorMessage))
        End If

        Return valid
    End Function

    Protected Overrides Function OnWriteOtherSettings(newSettings As SettingsBase) As Boolean
        Dim result As Boolean = True
        Dim registerSettings As Parameters.TS50.Settings = CType(newSettings, Parameters.TS50.Settings)
        ' The comparison is against the cached persistent settings, because the password has no
        ' temporary copy on the device side.
        Dim registerSettingsOld As Parameters.TS50.Settings = SettingsMemory(False)

        ' With no cached persistent settings, no password is written and the method returns True.
        If (registerSettingsOld IsNot Nothing) Then
            If (registerSettings.TagProtectionAccessPassword.BytesEqual(registerSettingsOld.TagProtectionAccessPassword) = False) Then
                ' The password is written only when it differs from the cached one. On success,
                ' SetTagProtectionAccessPassword also updates both caches.
                result = SetTagProtectionAccessPassword(registerSettings.TagProtectionAccessPassword)
            End If
        End If

        Return result
    End Function

    Protected Overrides Function CreateSettingsWithBytes(eepromBytes As Byte()) As SettingsBase
        ' The settings are sized to EEPROMLength and then filled from the raw EEPROM bytes.
        Dim register As New Parameters.TS50.Settings(EEPROMLength)
        register.SetAllPropertiesWithEEPROMBytesInternal(eepromBytes)

        Return register
    End Function

    Protected Overrides Function OnReadOtherSettings(settings As SettingsBase) As Boolean
        Dim result As Boolean = True
        ' The password lives outside the EEPROM bytes, so it is read here into the settings object
        ' being built.
        Dim settings1 As Parameters.TS50.Settings = CType(settings, Parameters.TS50.Settings)

        '讀取Tag protection access password
        settings1.TagProtectionAccessPassword = GetTagProtectionAccessPassword()
        ' A Nothing password means the device read failed. The property stays Nothing and the
        ' method reports False.
        If (settings1.TagProtectionAccessPassword Is Nothing) Then
            result = False
        End If

        Return result
    End Function

    Protected Overrides Function CreateSettingsClone(newSettings As SettingsBase) As SettingsBase
        Dim result As New Parameters.TS50.Settings(EEPROMLength)
        ' The copy is sized with EEPROMLength like every other settings object here, and
        ' SetValueWithAnother fills it from newSettings.
        result.SetValueWithAnother(newSettings)

        Return result
    End Function

    Protected Overrides Sub ReverseInventoryMode(registerSettingsNow As SettingsBase, registerSettingsOriginal As SettingsBase)
        ' Only the inventory active mode is copied back from the original; the other fields are
        ' left unchanged.
        CType(registerSettingsNow, Parameters.TS50.Settings).InventoryActiveMode = CType(registerSettingsOriginal, Parameters.TS50.Settings).InventoryActiveMode
    End Sub

    Protected Overrides Function CreateEmptySettings() As SettingsBase
        ' The empty settings object gets the same EEPROMLength sizing as the other factory
        ' methods.
        Dim settingsBase As New Parameters.TS50.Settings(EEPROMLength)
        Return settingsBase
    End Function

End Class
End Namespace
