Imports com.cyteren.Extensions

Namespace com.cyteren
    ''' <summary>
    ''' Reader class for this device model. It puts tag-access, buzzer, remote-host, Wi-Fi and
    ''' Bluetooth agents on top of the single _um800l link that the UHF base provides. It adds typed
    ''' getters and setters for individual settings registers, and the overrides the base needs to
    ''' build, check, read and write a whole settings set. Each single-register setter and getter
    ''' keeps the matching cached Settings copy in step with the device when that copy exists. The
    ''' temporary flag picks between the volatile copy and the EEPROM copy.
    ''' </summary>
    Public Class TS100
        Inherits UHF

        ''' <summary>
        ''' Agent that sends the raw buzzer command. ControlBuzzer wraps each call with a temporary
        ''' switch of the volatile buzzer operation mode.
        ''' </summary>
        Private _controlBuzzerAgent As ControlBuzzerCommon = Nothing
        ''' <summary>
        ''' Agent that carries out every tag read, write, lock, kill and privacy operation. The
        ''' public tag methods in the UHF action region forward to it with their arguments
        ''' unchanged.
        ''' </summary>
        Private _tagAccessAgent As TagAccess = Nothing

        Private Const MASK_MEMORY_BANK_SELECTION As Integer = 143
        Private Const MASK_POST_DATA_DELIMITER As Integer = 112

        ''' <summary>
        ''' Agents for the remote host, Wi-Fi and Bluetooth functions. The public methods that use
        ''' them first check HasWiFi or HasBle and return False or Nothing when that radio is
        ''' absent.
        ''' </summary>
        Private _remoteHostAgent As RemoteHostCommon = Nothing
        Private _wifiAgent As WiFiCommon = Nothing
        Private _bleAgent As BleCommon = Nothing

#Region "Override Methods"

        ''' <summary>
        ''' Offset of the settings image inside the device EEPROM, as this class reports it to the
        ''' base. It is a fixed 0 here.
        ''' </summary>
        Protected Overrides ReadOnly Property EEPROMStartAddress() As Integer
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Length of the settings image. CreateSettingsClone, CreateSettingsWithBytes and
        ''' CreateEmptySettings all pass it to the Settings constructor, so every Settings instance
        ''' this class makes has the same size.
        ''' </summary>
        Protected Overrides ReadOnly Property EEPROMLength() As Integer
            Get
                Return 288
            End Get
        End Property

#End Region

#Region "Properties & Field"

        ''' <summary>
        ''' Typed view of the base class cache: temporary selects the volatile copy, False the
        ''' EEPROM copy. It can be Nothing, which is why every caller checks IsNot Nothing before
        ''' writing a field. Each use calls the base property again rather than holding a reference.
        ''' </summary>
        Private ReadOnly Property SettingsMemory(ByVal temporary As Boolean) As Parameters.TS100.Settings
            Get
                Return CType(MyBase.SettingsMemory(temporary), Parameters.TS100.Settings)
            End Get
        End Property

#End Region

#Region "Constructor"

        ''' <summary>
        ''' MyBase.New must run first because it creates _um800l and _agents, which every agent
        ''' below captures. All agents share the one _um800l, so their commands travel over the same
        ''' link. Each agent is also added to _agents so that the loop at the end can wire its
        ''' events.
        ''' </summary>
        Public Sub New(ByVal timeout As Integer, _
                       ByVal retryTimes As Integer)
            MyBase.New(timeout, retryTimes)
            _tagAccessAgent = New TagAccess(_um800l)
            _agents.Add(_tagAccessAgent)
            _controlBuzzerAgent = New ControlBuzzerCommon(_um800l)
            _agents.Add(_controlBuzzerAgent)

            _remoteHostAgent = New RemoteHostCommon(_um800l)
            _agents.Add(_remoteHostAgent)
            _wifiAgent = New WiFiCommon(_um800l)
            _agents.Add(_wifiAgent)
            _bleAgent = New BleCommon(_um800l)
            _agents.Add(_bleAgent)

            ' Relay every agent's OnError and OnUM800LError through this reader's own raise
            ' methods, so callers subscribe once on the reader. Only agents already in _agents
            ' when this loop runs get handlers, so a new agent must be added before it.
            For Each item As AgentBase In _agents
                AddHandler item.OnError, AddressOf RaiseOnError
                AddHandler item.OnUM800LError, AddressOf RaiseUM800LError
            Next
        End Sub

        ''' <summary>
        ''' Default link parameters: 3 as timeout and 1 as retryTimes, passed unchanged to the main
        ''' constructor.
        ''' </summary>
        Public Sub New()
            Me.New(3, 1)
        End Sub

#End Region


        ''' <summary>
        ''' Control buzzer
        ''' </summary>
        ''' <param name="buzzerAction">Action for buzzer</param>

        Public Function ControlBuzzer(buzzerAction As Parameters.TS100.BuzzerAction) As Boolean
            ' The buzzer command is always sent with the volatile buzzer mode set to REPEAT. The
            ' mode in force beforehand is remembered here so it can be put back afterwards. The
            ' OFF initial value is always replaced by one of the two branches below.
            Dim buzzerOperationModeCurrent As Parameters.TS100.BuzzerOperationMode = Parameters.TS100.BuzzerOperationMode.OFF
            Dim changed As Boolean = False
            Dim result As Boolean
            ' Prefer the cached volatile settings, which avoids a register read. Without a cache
            ' the mode is read from the device, and that getter then has no cache to refresh
            ' either.
            If (Not SettingsMemory(True) Is Nothing) Then
                buzzerOperationModeCurrent = SettingsMemory(True).BuzzerOperationMode
            Else
                buzzerOperationModeCurrent = GetBuzzerOperationMode(True)
            End If
            ' Switch only when the mode is not already REPEAT. The changed flag records the
            ' switch, so the restore step runs only when something was actually altered. The
            ' result of this set call is not used to decide whether the beep is attempted.
            If (Not buzzerOperationModeCurrent = Parameters.TS100.BuzzerOperationMode.REPEAT) Then
                SetBuzzerOperationMode(True, Parameters.TS100.BuzzerOperationMode.REPEAT)
                changed = True
            End If
            ' CInt hands the enum's underlying value straight to the agent. The returned Boolean
            ' is the value this method finally reports.
            result = _controlBuzzerAgent.ControlBuzzer(CInt(buzzerAction))
            ' Restore the saved volatile mode whatever the buzzer result was. Example: the mode
            ' was OFF, so REPEAT is set, the buzzer is driven, then OFF is written back, and the
            ' caller gets only the buzzer command's result.
            If changed Then
                SetBuzzerOperationMode(True, buzzerOperationModeCurrent)
            End If
            Return result
        End Function


        ''' <summary>
        ''' Starts inventory output limited to the given encodings. The filter is written to the
        ''' volatile register first, and auto mode is entered only if that write succeeded, so an
        ''' invalid filter set never starts inventory. The EEPROM filter is not touched. The
        ''' argument to EnterAutoMode is passed as it stands.
        ''' </summary>
        Public Function StartInventoryEx(filterTypes As HashSet(Of Parameters.TS100.TagDataEncodeType)) As Boolean
            Dim result As Boolean = SetFilter(True, filterTypes)
            If result Then
                result = EnterAutoMode(0)
            End If
            Return result
        End Function


#Region "UHF action"

        ''' <summary>
        ''' Read tag's EPC memory bank by Password, start word address and read length
        ''' The output function will be set to default(0)
        ''' </summary>
        ''' <param name="hexAccessPassword">Tag access password</param>
        ''' <param name="memoryBank">Select the memory bank</param>
        ''' <param name="startWordAddress">Start word address of the tag</param>
        ''' <param name="readLength">Number of words of the tag to be read</param>
        ''' <returns>Read back data or Null when read tag failed</returns>

        Public Function ReadTag(ByVal hexAccessPassword As String, memoryBank As Parameters.MemoryBank, ByVal startWordAddress As Integer, ByVal readLength As Integer) As Byte()
            ' This overload carries no PC+EPC string, unlike the next one. The agent performs the
            ' access, and its errors reach callers through the events wired in the constructor.
            Return _tagAccessAgent.ReadTag(hexAccessPassword, memoryBank, startWordAddress, readLength)
        End Function

        ''' <summary>
        ''' Read tag's EPC memory bank by Password, start word address and read length
        ''' The output function will be set to default(0)
        ''' </summary>
        ''' <param name="hexSelectedPcEpc">PC+EPC value. ex: "300833B2DDD9014000000000"</param>
        ''' <param name="hexAccessPassword">Tag access password. ex: "FFFFFFFF"</param>
        ''' <param name="memoryBank">Select the memory bank</param>
        ''' <param name="startWordAddress">Start word address of the tag</param>
        ''' <param name="readLength">Number of words of the tag to be read</param>
        ''' <returns>Read back data or Null when read tag failed</returns>

        Public Function ReadTag(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal memoryBank As Parameters.MemoryBank, ByVal startWordAddress As Integer, ByVal readLength As Integer) As Byte()
            ' Same read with the hex PC+EPC string handed to the agent along with the password,
            ' bank, start word and length, all unchanged.
            Return _tagAccessAgent.ReadTag(hexSelectedPcEpc, hexAccessPassword, memoryBank, startWordAddress, readLength)
        End Function

        ''' <summary>
        ''' Read tag's EPC memory bank by Password, start word address and read length.
        ''' The output function will be set to default(0)
        ''' </summary>
        ''' <param name="hexAccessPassword">Tag access password</param>
        ''' <param name="memoryBank">Active memory bank of tag</param>
        ''' <param name="startWordAddress">Start word address of the tag</param>
        ''' <param name="readLength">Number of words of the tag to be read</param>
        ''' <returns>ReadData instance</returns>
        ''' <remarks></remarks>
        Public Function ReadTagWithResult(hexAccessPassword As String, memoryBank As Parameters.MemoryBank, ByVal startWordAddress As Integer, ByVal readLength As Integer) As Parameters.ReadTagData
            ' Returns the agent's ReadTagData object as is, instead of the bare byte array the
            ' ReadTag overloads give.
            Return _tagAccessAgent.ReadTagWithResult(hexAccessPassword, memoryBank, startWordAddress, readLength)
        End Function

        ''' <summary>
        ''' Read tag's EPC memory bank by Password, start word address and read length.
        ''' The output function will be set to default(0)
        ''' </summary>
        ''' <param name="hexSelectedPcEpc">PC+EPC value. ex: "300833B2DDD9014000000000"</param>
        ''' <param name="hexAccessPassword">Tag access password. ex: "FFFFFFFF"</param>
        ''' <param name="memoryBank">Active memory bank of tag</param>
        ''' <param name="startWordAddress">Start word address of the tag</param>
        ''' <param name="readLength">Number of words of the tag to be read</param>
        ''' <returns>ReadData instance</returns>
        ''' <remarks></remarks>
        Public Function ReadTagWithResult(hexSelectedPcEpc As String, hexAccessPassword As String, memoryBank As Parameters.MemoryBank, ByVal startWordAddress As Integer, ByVal readLength As Integer) As Parameters.ReadTagData
            ' PC+EPC variant of ReadTagWithResult. No checks or conversion happen in this class
            ' before the agent is called.
            Return _tagAccessAgent.ReadTagWithResult(hexSelectedPcEpc, hexAccessPassword, memoryBank, startWordAddress, readLength)
        End Function

        ''' <summary>
        ''' Write N(data.length) words into tag's memory bank by Password, start word address and read length
        ''' The output function will be set to default(0)
        ''' </summary>
        ''' <param name="hexAccessPassword">Tag access password</param>
        ''' <param name="memoryBank">Active memory bank of tag</param>
        ''' <param name="startWordAddress">Start word address of the tag</param>
        ''' <param name="data">Write data</param>
        ''' <returns>Whether the write operation succeeds</returns>

        Public Function WriteTag(hexAccessPassword As String, memoryBank As Parameters.MemoryBank, ByVal startWordAddress As Integer, ByVal data As Byte()) As Boolean
            ' Write forwarded unchanged. The number of words written follows from the data array
            ' the agent receives.
            Return _tagAccessAgent.WriteTag(hexAccessPassword, memoryBank, startWordAddress, data)
        End Function

        ''' <summary>
        ''' Write N(data.length) words into tag's memory bank by Password, start word address and read length
        ''' The output function will be set to default(0)
        ''' </summary>
        ''' <param name="hexSelectedPcEpc">PC+EPC value. ex: "300833B2DDD9014000000000"</param>
        ''' <param name="hexAccessPassword">Tag access password. ex: "FFFFFFFF"</param>
        ''' <param name="memoryBank">Active memory bank of tag</param>
        ''' <param name="startWordAddress">Start word address of the tag</param>
        ''' <param name="data">Write data</param>
        ''' <returns>Whether the write operation succeeds</returns>
        Public Function WriteTag(hexSelectedPcEpc As String, hexAccessPassword As String, memoryBank As Parameters.MemoryBank, ByVal startWordAddress As Integer, ByVal data As Byte()) As Boolean
            ' PC+EPC variant of WriteTag. The Boolean result comes straight from the agent.
            Return _tagAccessAgent.WriteTag(hexSelectedPcEpc, hexAccessPassword, memoryBank, startWordAddress, data)
        End Function

        ''' <summary>
        ''' Write new EPC into tag by Password and data
        ''' </summary>
        ''' <param name="hexAccessPassword">Tag access password. ex: "FFFFFFFF"</param>
        ''' <param name="epcData">EPC data</param>
        ''' <returns>Whether the write operation succeeds</returns>
        Public Function WriteEPC(hexAccessPassword As String, epcData As Byte()) As Boolean
            ' EPC-bank write with the new EPC bytes passed through unchanged.
            Return _tagAccessAgent.WriteEPC(hexAccessPassword, epcData)
        End Function

        ''' <summary>
        ''' Write new EPC into tag by EPC, Password and data
        ''' </summary>
        ''' <param name="hexSelectedPcEpc">PC+EPC value. ex: "300833B2DDD9014000000000"</param>
        ''' <param name="hexAccessPassword">Tag access password. ex: "FFFFFFFF"</param>
        ''' <param name="epcData">EPC data</param>
        ''' <returns>Whether the write operation succeeds</returns>
        Public Function WriteEPC(hexSelectedPcEpc As String, hexAccessPassword As String, epcData As Byte()) As Boolean
            ' PC+EPC variant of WriteEPC, forwarded with all three arguments as given.
            Return _tagAccessAgent.WriteEPC(hexSelectedPcEpc, hexAccessPassword, epcData)
        End Function

        ''' <summary>
        ''' Write the EPC to the tag with SGTIN-96 data format.
        ''' </summary>
        ''' <param name="hexSelectedPcEpc">PC+EPC value. ex: "300833B2DDD9014000000000"</param>
        ''' <param name="hexAccessPassword">Tag access password. ex: "FFFFFFFF"</param>
        ''' <param name="tagData">SGTIN-96 tag data</param>
        ''' <returns>Whether the write operation succeeds</returns>
        Public Function WriteTagEx(hexSelectedPcEpc As String, hexAccessPassword As String, tagData As EpcFormat.SGTIN_96) As Boolean
            ' The compiler picks among the WriteTagEx overloads by the static type of tagData
            ' (SGTIN_96, SGTIN_96_EAS, SGTIN_198 or UDCTagData), and each one hands the typed
            ' object to the matching agent overload. This class adds no encoding of its own.
            Return _tagAccessAgent.WriteTagEx(hexSelectedPcEpc, hexAccessPassword, tagData)
        End Function

        ''' <summary>
        ''' Write the EPC to the tag with SGTIN-96 data format.
        ''' </summary>
        ''' <param name="hexAccessPassword">Tag access password. ex: "FFFFFFFF"</param>
        ''' <param name="tagData">SGTIN-96 tag data</param>
        ''' <returns>Whether the write operation succeeds</returns>
        Public Function WriteTagEx(hexAccessPassword As String, tagData As EpcFormat.SGTIN_96) As Boolean
            ' SGTIN_96 overload without a PC+EPC string, forwarded as given.
            Return _tagAccessAgent.WriteTagEx(hexAccessPassword, tagData)
        End Function

        ''' <summary>
        ''' Write the EPC to the tag with SGTIN-96 data format (EAS bit enabled)
        ''' </summary>
        ''' <param name="hexSelectedPcEpc">PC+EPC value. ex: "300833B2DDD9014000000000"</param>
        ''' <param name="hexAccessPassword">Tag access password. ex: "FFFFFFFF"</param>
        ''' <param name="tagData">SGTIN-96 tag data</param>
        ''' <returns>Whether the write operation succeeds</returns>
        Public Function WriteTagEx(hexSelectedPcEpc As String, hexAccessPassword As String, tagData As EpcFormat.SGTIN_96_EAS) As Boolean
            ' SGTIN_96_EAS overload with a PC+EPC string. The agent overload is chosen by the same
            ' tagData type.
            Return _tagAccessAgent.WriteTagEx(hexSelectedPcEpc, hexAccessPassword, tagData)
        End Function

        ''' <summary>
        ''' Write the EPC to the tag with SGTIN-96 data format (EAS bit enabled)
        ''' </summary>
        ''' <param name="hexAccessPassword">Tag access password. ex: "FFFFFFFF"</param>
        ''' <param name="tagData">SGTIN-96 tag data</param>
        ''' <returns>Whether the write operation succeeds</returns>
        Public Function WriteTagEx(hexAccessPassword As String, tagData As EpcFormat.SGTIN_96_EAS) As Boolean
            ' SGTIN_96_EAS overload without a PC+EPC string.
            Return _tagAccessAgent.WriteTagEx(hexAccessPassword, tagData)
        End Function


        ''' <summary>
        ''' Write the EPC to the tag with SGTIN-198 data format
        ''' </summary>
        ''' <param name="hexSelectedPcEpc">PC+EPC value. ex: "300833B2DDD9014000000000"</param>
        ''' <param name="hexAccessPassword">Tag access password. ex: "FFFFFFFF"</param>
        ''' <param name="tagData">SGTIN-198 tag data</param>
        ''' <returns>Whether the write operation succeeds</returns>
        Public Function WriteTagEx(hexSelectedPcEpc As String, hexAccessPassword As String, tagData As EpcFormat.SGTIN_198) As Boolean
            ' SGTIN_198 overload with a PC+EPC string, forwarded unchanged.
            Return _tagAccessAgent.WriteTagEx(hexSelectedPcEpc, hexAccessPassword, tagData)
        End Function

        ''' <summary>
        ''' Write the EPC to the tag with SGTIN-198 data format
        ''' </summary>
        ''' <param name="hexAccessPassword">Tag access password. ex: "FFFFFFFF"</param>
        ''' <param name="tagData">SGTIN-198 tag data</param>
        ''' <returns>Whether the write operation succeeds</returns>
        Public Function WriteTagEx(hexAccessPassword As String, tagData As EpcFormat.SGTIN_198) As Boolean
            ' SGTIN_198 overload without a PC+EPC string.
            Return _tagAccessAgent.WriteTagEx(hexAccessPassword, tagData)
        End Function


        ''' <summary>
        ''' Write the EPC to the tag with UDC-128 data format
        ''' </summary>
        ''' <param name="hexSelectedPcEpc">PC+EPC value. ex: "300833B2DDD9014000000000"</param>
        ''' <param name="hexAccessPassword">Tag access password. ex: "FFFFFFFF"</param>
        ''' <param name="tagData">UDC tag data</param>
        ''' <returns>Whether the write operation succeeds</returns>
        Public Function WriteTagEx(hexSelectedPcEpc As String, hexAccessPassword As String, tagData As UDCTagData) As Boolean
            ' UDCTagData overload with a PC+EPC string, forwarded unchanged.
            Return _tagAccessAgent.WriteTagEx(hexSelectedPcEpc, hexAccessPassword, tagData)
        End Function

        ''' <summary>
        ''' Write the EPC to the tag with UDC-128 data format
        ''' </summary>
        ''' <param name="hexAccessPassword">Tag access password. ex: "FFFFFFFF"</param>
        ''' <param name="tagData">UDC tag data</param>
        ''' <returns>Whether the write operation succeeds</returns>
        Public Function WriteTagEx(hexAccessPassword As String, tagData As UDCTagData) As Boolean
            ' UDCTagData overload without a PC+EPC string.
            Return _tagAccessAgent.WriteTagEx(hexAccessPassword, tagData)
        End Function


        ''' <summary>
        ''' Lock the bank of memory
        ''' </summary>
        ''' <param name="hexAccessPassword">Tag access password</param>
        ''' <param name="lockInfos">Key:Bank information, Value:Lock action</param>
        ''' <returns>Whether this write action is successful</returns>

        Public Function LockTag(ByVal hexAccessPassword As String, ByVal lockInfos As Dictionary(Of Parameters.MemoryBank, Parameters.LockAction)) As Boolean
            ' The dictionary maps each bank to its lock action, so a bank can appear at most once
            ' per call. The agent receives the dictionary itself, not a copy.
            Return _tagAccessAgent.LockTag(hexAccessPassword, lockInfos)
        End Function

        ''' <summary>
        ''' Lock the bank of memory
        ''' </summary>
        ''' <param name="lockInfos">Key:Bank information, Value:Lock action</param>
        ''' <returns>Whether this write action is successful</returns>

        Public Function LockTag(ByVal lockInfos As Dictionary(Of Parameters.MemoryBank, Parameters.LockAction)) As Boolean
            ' Lock overload without an access password. The dictionary is passed as it stands.
            Return _tagAccessAgent.LockTag(lockInfos)
        End Function

        ''' <summary>
        ''' Kill the tag by kill password
        ''' </summary>
        ''' <param name="hexKillPassword">kill password</param>
        ''' <returns>Whether this write action is successful</returns>
        Public Function KillTag(ByVal hexKillPassword As String) As Boolean
            ' Kill with the kill password alone. The result is the agent's Boolean.
            Return _tagAccessAgent.KillTag(hexKillPassword)
        End Function

        ''' <summary>
        ''' Kill the tag by access password and kill password
        ''' </summary>
        ''' <param name="hexAccessPassword">Access password</param>
        ''' <param name="hexKillPassword">Kill password</param>
        ''' <returns>Whether this write action is successful</returns>
        Public Function KillTag(ByVal hexAccessPassword As String, ByVal hexKillPassword As String) As Boolean
            ' Kill overload that also passes an access password, both as hex strings.
            Return _tagAccessAgent.KillTag(hexAccessPassword, hexKillPassword)
        End Function

        ''' <summary>
        ''' Set the untraceable information by the EPC and access password.
        ''' </summary>
        ''' <param name="hexSelectedPcEpc">The tag EPC</param>
        ''' <param name="hexAccessPassword"> The access password</param>
        ''' <param name="untraceableInfo">The UntraceableInfo instance</param>
        ''' <returns>True : this operation is successfull.</returns>
        Public Function SetTagPrivacyUntraceable(hexSelectedPcEpc As String, hexAccessPassword As String, untraceableInfo As Parameters.UntraceableInfo) As Boolean
            ' Untraceable privacy settings, forwarded with the selecting PC+EPC and the access
            ' password.
            Return _tagAccessAgent.SetTagPrivacyUntraceable(hexSelectedPcEpc, hexAccessPassword, untraceableInfo)
        End Function

        ''' <summary>
        ''' Set the Impinj QT function by the EPC and access password.
        ''' </summary>
        ''' <param name="hexSelectedPcEpc">The tag EPC.</param>
        ''' <param name="hexAccessPassword">The access password.</param>
        ''' <param name="impinjQt">The ImpinjQtWrite instance.</param>
        ''' <returns>True : this operation was successful.</returns>
        ''' <remarks></remarks>
        Public Function SetTagPrivacyImpinjQt(hexSelectedPcEpc As String, hexAccessPassword As String, impinjQt As Parameters.ImpinjQtWrite) As Boolean
            ' QT write forwarded unchanged. The read counterpart follows.
            Return _tagAccessAgent.SetTagPrivacyImpinjQt(hexSelectedPcEpc, hexAccessPassword, impinjQt)
        End Function

        ''' <summary>
        ''' Get the Impinj QT configurtion by the EPC and access password
        ''' </summary>
        ''' <param name="hexSelectedPcEpc">The tag EPC.</param>
        ''' <param name="hexAccessPassword">The access password.</param>
        ''' <returns>The result of QT configuration. ImpinjQtConfig instance or null</returns>
        ''' <remarks></remarks>
        Public Function GetTagPrivacyImpinjQt(hexSelectedPcEpc As String, hexAccessPassword As String) As Parameters.ImpinjQtConfig
            ' Returns the agent's ImpinjQtConfig, or Nothing when the agent returns Nothing.
            Return _tagAccessAgent.GetTagPrivacyImpinjQt(hexSelectedPcEpc, hexAccessPassword)
        End Function

        ''' <summary>
        ''' Set the user memory bank, 23h address to enabled or disabled the Impinj Short Range mode.
        ''' </summary>
        ''' <param name="hexSelectedPcEpc">The PC and EPC for selecting the tag.</param>
        ''' <param name="hexAccessPassword">The access password.</param>
        ''' <param name="impinjShortRange">ImpinjShortRange instance.</param>
        ''' <returns>True : this operation was success.</returns>
        ''' <remarks></remarks>
        Public Function SetTagPrivacyImpinjShortRange(hexSelectedPcEpc As String, hexAccessPassword As String, impinjShortRange As Parameters.ImpinjShortRange) As Boolean
            ' Short-range setting forwarded unchanged with its selecting PC+EPC and password.
            Return _tagAccessAgent.SetTagPrivacyImpinjShortRange(hexSelectedPcEpc, hexAccessPassword, impinjShortRange)
        End Function

#End Region


#Region "WiFi"

        ''' <summary>
        ''' Set the RF power of the UM800L
        ''' </summary>
        ''' <param name="temporary">Temporary</param>
        ''' <param name="rfPower">Valid value: 10 ~ 33.
        ''' Actually, the tansmission power will truncated by country.</param>
        ''' <returns>Whether this write action is successful</returns>
        ''' <remarks></remarks>
        Public Function SetRfPower(ByVal temporary As Boolean, ByVal rfPower As Integer) As Boolean
            ' Pattern shared by the single-register setters below. Validate with the matching
            ' Settings check, convert to one byte, and write it to the volatile or EEPROM register
            ' that temporary chooses. Only after a successful write is the caller's value copied
            ' into that cache. An invalid value raises OnError with ERR_PARAM and an empty
            ' message, and returns False without contacting the device.
            Dim result As Boolean = False
            If Parameters.TS100.Settings.RfPowerValid(rfPower).Valid Then
                Dim data As Byte
                data = Parameters.TS100.Settings.RfPowerToByte(rfPower)
                ' SetUM800LRegister's Boolean decides both the return value and whether the cache
                ' is updated below.
                result = SetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_RF_POWER, data)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If
            ' The cache keeps the integer the caller passed, not the byte that was written.
            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then
                    SettingsMemory(temporary).RfPower = rfPower
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Get the value of the RF power setting.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <returns>the RF power value.</returns>
        ''' <remarks></remarks>
        Public Function GetRfPower(ByVal temporary As Boolean) As Integer
            ' Pattern shared by the single-register getters below. Read the one register byte for
            ' the chosen store, decode it with the matching Settings converter, and overwrite the
            ' cached field so the cache matches what the device returned.
            Dim b As Byte
            Dim result As Integer
            b = GetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_RF_POWER)
            result = Parameters.TS100.Settings.ByteToRfPower(b)
            If SettingsMemory(temporary) IsNot Nothing Then
                SettingsMemory(temporary).RfPower = result
            End If
            Return result
        End Function

        ''' <summary>
        ''' Set the RF sensitivity for catching the tag. The watt value is for free space condition.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <param name="sensitivity">Value from -50dBm ~ -20dBm.
        ''' Higher (lower the value) sensitivity will caught far tags 
        ''' but increase the chance of catching extra tags other than the intended tags.
        ''' </param>
        ''' <returns>true - This operation was successful.</returns>
        ''' <remarks></remarks>
        Public Function SetRfSensitivity(ByVal temporary As Boolean, ByVal sensitivity As Parameters.TS100.RfSensitivityLevel) As Boolean
            ' Same validate, convert, write and cache sequence as SetRfPower, here for the
            ' sensitivity level enum.
            Dim result As Boolean = False
            If Parameters.TS100.Settings.RfSensitivityValid(sensitivity).Valid Then
                Dim data As Byte
                data = Parameters.TS100.Settings.RfSensitivityToByte(sensitivity)
                result = SetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_RF_SENSITIVITY, data)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If
            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then
                    SettingsMemory(temporary).RfSensitivity = sensitivity
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Get the value of the RF sensitivity setting.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <returns>the RF sensitivity value.</returns>
        ''' <remarks></remarks>
        Public Function GetRfSensitivity(ByVal temporary As Boolean) As Parameters.TS100.RfSensitivityLevel
            Dim b As Byte
            Dim result As Parameters.TS100.RfSensitivityLevel
            ' The sensitivity register byte is decoded back to the enum and the chosen cache is
            ' refreshed with it.
            b = GetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_RF_SENSITIVITY)
            result = Parameters.TS100.Settings.ByteToRfSensitivity(b)
            If SettingsMemory(temporary) IsNot Nothing Then
                SettingsMemory(temporary).RfSensitivity = result
            End If
            Return result
        End Function

        ''' <summary>
        ''' Set the inventory session and the session target of UM800L.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <param name="session">Read type from the GEN2 protocol specification.
        ''' Temporary is recommended true in high density environment.</param>
        ''' <param name="target">Inventoried flag of session.</param>
        ''' <returns>This operation is success or fail.</returns>
        ''' <remarks></remarks>
        Public Function SetSessionAndTarget(ByVal temporary As Boolean, ByVal session As Parameters.TS100.Session, ByVal target As Parameters.TS100.Target) As Boolean
            ' Session and target share one register byte, so both must pass their checks before
            ' anything is written, and both are written together.
            Dim result As Boolean = False
            If Parameters.TS100.Settings.SessionValid(session).Valid AndAlso Parameters.TS100.Settings.TargetValid(target).Valid Then
                Dim data As Byte
                ' Start the byte from 0 so no old bits carry over. TargetToByte then merges the
                ' target into that same byte, which is why the session conversion has to come
                ' first.
                data = Parameters.TS100.Settings.SessionToByte(session, 0)
                data = Parameters.TS100.Settings.TargetToByte(target, data)
                ' One register write stores both fields at once, so a failure leaves neither field
                ' changed in the cache.
                result = SetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_SESSION_AND_TARGET, data)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If
            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then
                    ' Both cached fields are updated together to match the single byte that was
                    ' written.
                    SettingsMemory(temporary).Session = session
                    SettingsMemory(temporary).Target = target
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Get the inventory session and the session target of UM800L.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <param name="session">Read type from the GEN2 protocol specification.
        ''' Temporary is recommended true in high density environment.</param>
        ''' <param name="target">Inventoried flag of session.</param>
        ''' <remarks></remarks>
        Public Sub GetSessionAndTarget(ByVal temporary As Boolean, ByRef session As Parameters.TS100.Session, ByRef target As Parameters.TS100.Target)
            ' One register read feeds both ByRef outputs, so session and target always come from
            ' the same byte and stay consistent with each other.
            Dim b As Byte
            b = GetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_SESSION_AND_TARGET)
            session = Parameters.TS100.Settings.ByteToSession(b)
            target = Parameters.TS100.Settings.ByteToTarget(b)
            If SettingsMemory(temporary) IsNot Nothing Then
                SettingsMemory(temporary).Session = session
                SettingsMemory(temporary).Target = target
            End If
        End Sub

        ''' <summary>
        ''' Set the value of the inventory Q value setting.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <param name="qValue">Q value.
        ''' Higher Q value will cause anticollision algorithm of UM800L to spend more time for reading.
        ''' </param>
        ''' <returns>true - This operation was successful.</returns>
        ''' <remarks></remarks>
        Public Function SetQValue(ByVal temporary As Boolean, ByVal qValue As Integer) As Boolean
            ' Q value setter following the same validate, convert, write and cache sequence as the
            ' other register setters.
            Dim result As Boolean = False
            If Parameters.TS100.Settings.QValueValid(qValue).Valid Then
                Dim data As Byte
                data = Parameters.TS100.Settings.QValueToByte(qValue)
                result = SetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_Q, data)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If
            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then
                    SettingsMemory(temporary).QValue = qValue
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Get the value of the inventory Q value setting.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <returns>the inventory Q value.</returns>
        ''' <remarks></remarks>
        Public Function GetQValue(ByVal temporary As Boolean) As Integer
            Dim b As Byte
            Dim result As Integer
            ' The Q register byte is decoded to an integer and the chosen cache is refreshed with
            ' it.
            b = GetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_Q)
            result = Parameters.TS100.Settings.ByteToQValue(b)
            If SettingsMemory(temporary) IsNot Nothing Then
                SettingsMemory(temporary).QValue = result
            End If
            Return result
        End Function


        ''' <summary>
        ''' Set the number of consecutive null reads at which point the tag is considered to be removed from the read zone
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <param name="tagRemovedThreshold">range:1 ~ 10, This default threshold is 3.</param>
        ''' <returns>true or false</returns>
        ''' <remarks></remarks>
        Public Function SetTagRemovedThreshold(ByVal temporary As Boolean, ByVal tagRemovedThreshold As Integer) As Boolean
            ' Removal threshold setter. The caller's integer, not the converted byte, is what ends
            ' up in the cache.
            Dim result As Boolean = False
            If Parameters.TS100.Settings.TagRemovedThresholdValid(tagRemovedThreshold).Valid Then
                Dim data As Byte
                data = Parameters.TS100.Settings.TagRemovedThresholdToByte(tagRemovedThreshold)
                result = SetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_TAG_REMOVED_TRESHOLD, data)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If
            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then
                    SettingsMemory(temporary).TagRemovedThreshold = tagRemovedThreshold
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Get the number of consecutive null reads at which point the tag is considered to be removed from the read zone
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <returns>The number of consecutive null reads. This default threshold is 3.</returns>
        ''' <remarks></remarks>
        Public Function GetTagRemovedThreshold(ByVal temporary As Boolean) As Integer
            Dim b As Byte
            Dim result As Integer
            ' Reads the threshold register and decodes it with ByteToTagRemoveThreshold before
            ' refreshing the cache.
            b = GetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_TAG_REMOVED_TRESHOLD)
            result = Parameters.TS100.Settings.ByteToTagRemoveThreshold(b)
            If SettingsMemory(temporary) IsNot Nothing Then
                SettingsMemory(temporary).TagRemovedThreshold = result
            End If
            Return result
        End Function


        ''' <summary>
        ''' Set the interval between the inventory rounds in 10-millisecond increments.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <param name="tenMilliSeconds">range:0 ~ 65535</param>
        ''' <returns>true or false</returns>
        ''' <remarks></remarks>
        Public Function SetInventoryRoundInterval(ByVal temporary As Boolean, ByVal tenMilliSeconds As Integer) As Boolean
            ' The interval check and conversion happen in Settings. This method only writes the
            ' one byte those produce.
            Dim result As Boolean = False
            If Parameters.TS100.Settings.InventoryRoundIntervalValid(tenMilliSeconds).Valid Then
                Dim data As Byte
                data = Parameters.TS100.Settings.InventoryRoundIntervalToByte(tenMilliSeconds)
                result = SetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_INVENTORY_ROUND_INTERVAL, data)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If
            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then
                    SettingsMemory(temporary).InventoryRoundInterval = tenMilliSeconds
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Get the interval between the inventory rounds in 10-millisecond increments.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <returns>The interval rounds. Unit: * 10ms.</returns>
        ''' <remarks></remarks>
        Public Function GetInventoryRoundInterval(ByVal temporary As Boolean) As Integer
            Dim b As Byte
            Dim result As Integer
            ' The decoded interval is in the same 10-millisecond units the setter takes.
            b = GetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_INVENTORY_ROUND_INTERVAL)
            result = Parameters.TS100.Settings.ByteToInventoryRoundInterval(b)
            If SettingsMemory(temporary) IsNot Nothing Then
                SettingsMemory(temporary).InventoryRoundInterval = result
            End If
            Return result
        End Function

        ''' <summary>
        ''' Set the data encoding used to decod the Uplink data from the tag.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <param name="rxDecode">FM0,Miller_2,Miller_4.
        ''' If reader failed to communicate with tag, using miller encoding is recommended, 
        ''' but the interval time of tag and reader will spend 3 times than FM0</param>
        ''' <returns>Success or Fail.</returns>
        ''' <remarks></remarks>
        Public Function SetRxDecode(ByVal temporary As Boolean, ByVal rxDecode As Parameters.TS100.RxDecodeType) As Boolean
            ' Rx decode setter following the shared sequence. The enum value is cached only after
            ' a successful write.
            Dim result As Boolean = False
            If Parameters.TS100.Settings.RxDecodeValid(rxDecode).Valid Then
                Dim data As Byte
                data = Parameters.TS100.Settings.RxDecodeToByte(rxDecode)
                result = SetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_RX_DECODE, data)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If
            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then
                    SettingsMemory(temporary).RxDecode = rxDecode
                End If
            End If
            Return result
        End Function

        ''' <summary> 
        ''' Get the data encoding used to decod the Uplink data from the tag.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <returns>Miller_4 or Miller_2 or FM0.
        ''' If reader failed to communicate with tag, using miller encoding is recommended, 
        ''' but the interval time of tag and reader will spend 3 times than FM0</returns>
        ''' <remarks></remarks>
        Public Function GetRxDecode(ByVal temporary As Boolean) As Parameters.TS100.RxDecodeType
            ' The Miller_4 initial value is always replaced by the decoded byte before return, so
            ' it never reaches the caller.
            Dim result As Parameters.TS100.RxDecodeType = Parameters.TS100.RxDecodeType.Miller_4
            Dim b As Byte
            b = GetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_RX_DECODE)
            result = Parameters.TS100.Settings.ByteToRxDecode(b)
            If SettingsMemory(temporary) IsNot Nothing Then
                SettingsMemory(temporary).RxDecode = result
            End If
            Return result
        End Function

        ''' <summary>
        ''' Set the Link frequency, the 
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <param name="linkFrequency">LINK_FREQUENCY_320K, Normal use.(LFR)
        ''' When under strong RF interference, recommend selecting LINK_FREQUENCY_160K since it has better anti-interference.</param>
        ''' <returns>Success or Fail.</returns>
        ''' <remarks></remarks>
        Public Function SetLinkFrequency(ByVal temporary As Boolean, ByVal linkFrequency As Parameters.TS100.LinkFrequencyType) As Boolean
            ' Link frequency setter following the shared sequence.
            Dim result As Boolean = False
            If Parameters.TS100.Settings.LinkFrequencyValid(linkFrequency).Valid Then
                Dim data As Byte
                data = Parameters.TS100.Settings.LinkFrequencyToByte(linkFrequency)
                result = SetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_LINK_FREQUENCY, data)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If
            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then
                    SettingsMemory(temporary).LinkFrequency = linkFrequency
                End If
            End If
            Return result
        End Function


        ''' <summary>
        ''' Get the link frequency setting value
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <returns>LINK_FREQUENCY_160K or LINK_FREQUENCY_320K.</returns>
        ''' <remarks></remarks>
        Public Function GetLinkFrequency(ByVal temporary As Boolean) As Parameters.TS100.LinkFrequencyType
            Dim b As Byte
            Dim result As Parameters.TS100.LinkFrequencyType
            ' Reads the link frequency register for the chosen store and decodes it to the enum.
            b = GetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_LINK_FREQUENCY)
            result = Parameters.TS100.Settings.ByteToLinkFrequency(b)
            If SettingsMemory(temporary) IsNot Nothing Then
                SettingsMemory(temporary).LinkFrequency = result
            End If
            Return result
        End Function

        ''' <summary>
        ''' Get the profile from EEPROM
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <returns>the profile information.</returns>
        ''' <remarks></remarks>
        Public Function GetProfile(ByVal temporary As Boolean) As Profile
            ' Reads a block of EEPROM straight through _um800l rather than one register, and
            ' converts it to a Profile. Any exception is caught and counts as failure, as does a
            ' Nothing byte array. On failure RaiseUM800LError(0) is raised and whatever profile
            ' holds is returned, possibly Nothing. No cache is updated here.
            Dim profile As Profile = Nothing
            Dim isSucess = False
            Try
                ' The block position and size are passed to GetEEPROM together with temporary,
                ' exactly as written.
                Dim bytes() As Byte = _um800l.GetEEPROM(temporary, 30, 220)
                profile = Parameters.TS100.Settings.BytesToProfile(bytes)
                ' Success is judged from bytes alone, after BytesToProfile has already run. An
                ' exception thrown by either call skips this line and leaves isSucess False.
                If bytes IsNot Nothing Then isSucess = True
            Catch ex As Exception

            End Try
            If Not isSucess Then
                RaiseUM800LError(0)
            End If
            Return profile
        End Function

        ''' <summary>
        ''' Set the repeat interval of tag present event.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <param name="hundredMilliSeconds">range:0 ~ 254, default is 4(400ms)</param>
        ''' <returns>true or false</returns>
        ''' <remarks></remarks>
        Public Function SetTagPresentedRepeatInterval(ByVal temporary As Boolean, ByVal hundredMilliSeconds As Integer) As Boolean
            ' Repeat-interval setter following the shared sequence. Its unit is 100 milliseconds.
            Dim result As Boolean = False
            If Parameters.TS100.Settings.TagPresentedRepeatIntervalValid(hundredMilliSeconds).Valid Then
                Dim data As Byte
                data = Parameters.TS100.Settings.TagPresentedRepeatIntervalToByte(hundredMilliSeconds)
                result = SetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_TAG_PRESENTED_REPEAT_INTERVAL, data)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If
            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then
                    SettingsMemory(temporary).TagPresentedRepeatInterval = hundredMilliSeconds
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Get the repeat interval of tag present event.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <returns>the interval value. Unit: * 100ms.</returns>
        ''' <remarks></remarks>
        Public Function GetTagPresentedRepeatInterval(ByVal temporary As Boolean) As Integer
            Dim b As Byte
            Dim result As Integer
            b = GetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_TAG_PRESENTED_REPEAT_INTERVAL)
            ' The decoded interval is in the same 100-millisecond units the setter takes.
            result = Parameters.TS100.Settings.ByteToTagPresentedRepeatInterval(b)
            If SettingsMemory(temporary) IsNot Nothing Then
                SettingsMemory(temporary).TagPresentedRepeatInterval = result
            End If
            Return result
        End Function

        ''' <summary>
        ''' Set the buzzer operation mode.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <param name="buzzerOperationMode">Buzzer operational mode.</param>
        ''' <returns>true - This operation was successful.</returns>
        ''' <remarks></remarks>
        Public Function SetBuzzerOperationMode(ByVal temporary As Boolean, ByVal buzzerOperationMode As Parameters.TS100.BuzzerOperationMode) As Boolean
            ' Buzzer mode setter. ControlBuzzer calls it with temporary True to switch to REPEAT
            ' and then to restore the earlier mode.
            Dim result As Boolean = False
            If Parameters.TS100.Settings.BuzzerOperationModeValid(buzzerOperationMode).Valid Then
                Dim data As Byte
                data = Parameters.TS100.Settings.BuzzerOperationModeToByte(buzzerOperationMode)
                result = SetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_BUZZER_OPERATION_MODE, data)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If
            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then
                    SettingsMemory(temporary).BuzzerOperationMode = buzzerOperationMode
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Get the buzzer operation mode.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <returns>the buzzer operational mode.</returns>
        ''' <remarks></remarks>
        Public Function GetBuzzerOperationMode(ByVal temporary As Boolean) As Parameters.TS100.BuzzerOperationMode
            Dim b As Byte
            Dim result As Parameters.TS100.BuzzerOperationMode
            ' Buzzer mode getter. ControlBuzzer calls it with temporary True when no volatile
            ' cache exists.
            b = GetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_BUZZER_OPERATION_MODE)
            result = Parameters.TS100.Settings.ByteToBuzzerOperationMode(b)
            If SettingsMemory(temporary) IsNot Nothing Then
                SettingsMemory(temporary).BuzzerOperationMode = result
            End If
            Return result
        End Function


        ''' <summary>
        ''' Set the bank of memory to be selected during inventory process. Only EPC bank is usually selected 
        ''' to improve reading time through out.  However, in private mode where tag EPC is disated, 
        ''' other banks of memory such as USER and TID, may be used for selection purpose.  For example, each 
        ''' customer may have unique user data in tags proving customer identification as a form of security in such case
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <param name="memoryBankSelections">To set the UM800L to read the PC and EPC banks of memory. OR</param>
        ''' <returns>Success or Fail.</returns>
        ''' <remarks></remarks>
        Public Function SetMemoryBankSelection(ByVal temporary As Boolean, ByVal memoryBankSelections As HashSet(Of Parameters.TS100.MemoryBankSelection)) As Boolean
            ' The current register byte is read first, even when the selection later fails
            ' validation. TagMemorySelectionToByte merges the new banks into it, so bits of the
            ' byte that the selection does not own are kept. The post-data delimiter uses the same
            ' register address.
            Dim result As Boolean = False
            Dim currentValue As Byte = GetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_TAG_MEMORY_BANK_SELECTION)
            If Parameters.TS100.Settings.TagMemorySelectionValid(memoryBankSelections).Valid Then
                Dim data As Byte
                ' The new set is combined with currentValue rather than built from 0. Building
                ' from 0 would clear the delimiter stored in the same byte.
                data = Parameters.TS100.Settings.TagMemorySelectionToByte(memoryBankSelections, currentValue)
                result = SetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_TAG_MEMORY_BANK_SELECTION, data)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If
            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then
                    ' The cache holds the same HashSet instance the caller passed, so later
                    ' changes the caller makes to that set also show in the cache.
                    SettingsMemory(temporary).TagMemorySelection = memoryBankSelections
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Get the bank of memory to be selected during inventory process.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <returns>A list of Memory Bank selection</returns>
        ''' <remarks></remarks>
        Public Function GetMemoryBankSelection(ByVal temporary As Boolean) As HashSet(Of Parameters.TS100.MemoryBankSelection)
            Dim result As HashSet(Of Parameters.TS100.MemoryBankSelection)
            Dim b As Byte
            b = GetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_TAG_MEMORY_BANK_SELECTION)
            ' The returned set is decoded from the shared register byte. Any delimiter bits in it
            ' are decoded separately by GetPostDataDelimiter.
            result = Parameters.TS100.Settings.ByteToTagMemorySelection(b)
            If SettingsMemory(temporary) IsNot Nothing Then
                SettingsMemory(temporary).TagMemorySelection = result
            End If
            Return result
        End Function


        ''' <summary>
        ''' Set the characters added to the end of the data string after reading a tag, this command is omitted by the reader, default is None.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <param name="delimiter">8 bit value is used for the Post-Read Character, 0(None) is used as default.</param>
        ''' <returns>true - This operation was successful.</returns>
        ''' <remarks></remarks>
        Public Function SetPostDataDelimiter(ByVal temporary As Boolean, ByVal delimiter As Parameters.TS100.Delimiter) As Boolean
            ' The delimiter is stored in the memory-bank-selection register byte, so the setter
            ' merges rather than overwrites.
            Dim result As Boolean = False
            If Parameters.TS100.Settings.PostDataDelimiterValid(delimiter).Valid Then
                ' Read the shared byte only after validation passes, then let
                ' PostDataDelimiterToByte replace just the delimiter part. The bank-selection part
                ' therefore survives the write.
                Dim currentValue As Byte = GetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_TAG_MEMORY_BANK_SELECTION)
                Dim data As Byte
                data = Parameters.TS100.Settings.PostDataDelimiterToByte(delimiter, currentValue)
                result = SetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_TAG_MEMORY_BANK_SELECTION, data)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If
            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then
                    SettingsMemory(temporary).PostDataDelimiter = delimiter
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Get the characters added to the end of the data string after reading a tag.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <returns>Character type : None , Space , CR , LF , CRLF , Tab , Comma .</returns>
        ''' <remarks></remarks>
        Public Function GetPostDataDelimiter(ByVal temporary As Boolean) As Parameters.TS100.Delimiter
            Dim b As Byte
            Dim result As Parameters.TS100.Delimiter
            ' Decodes the delimiter from the same register that GetMemoryBankSelection reads.
            b = GetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_TAG_MEMORY_BANK_SELECTION)
            result = Parameters.TS100.Settings.ByteToPostDataDelimiter(b)
            If SettingsMemory(temporary) IsNot Nothing Then
                SettingsMemory(temporary).PostDataDelimiter = result
            End If
            Return result
        End Function


        ''' <summary>
        ''' No use, please use SetOutputInterface(bool, OutputInterfaces) instead.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <param name="keyboardSimulation">Keyboard type.</param>
        ''' <param name="outputInterfaces">interface output types.</param>
        ''' <returns>true - This operation was successful.</returns>
        ''' <remarks></remarks>
        <Obsolete>
        Public Function SetOutputInterface(ByVal temporary As Boolean, ByVal keyboardSimulation As Parameters.TS100.KeyboardSimulation, ByVal outputInterfaces As HashSet(Of Parameters.TS100.OutputInterface)) As Boolean
            ' Obsolete form: packs the keyboard simulation and the stream set into one
            ' OutputInterfaces object, validates it and writes a single register. Unlike the newer
            ' overload, it does not check the USB interface.
            Dim result As Boolean = False
            Dim obj As New Parameters.TS100.OutputInterfaces
            obj.KeyboardSimulation = keyboardSimulation
            obj.Stream = outputInterfaces
            If Parameters.TS100.Settings.OutputInterfacesValid(obj).Valid Then
                Dim data As Byte
                data = Parameters.TS100.Settings.OutputInterfacesToByte(obj)
                result = SetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_OUTPUT_INTERFACES, data)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If
            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then
                    SettingsMemory(temporary).OutputInterfaces = obj
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' No use, Use GetOutputInterface(bool) instead.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <param name="keyboardSimulation">Keyboard type.</param>
        ''' <param name="outputInterfaces">interface output types.</param>
        ''' <remarks></remarks>
        <Obsolete>
        Public Sub GetOutputInterface(ByVal temporary As Boolean, ByRef keyboardSimulation As Parameters.TS100.KeyboardSimulation, ByRef outputInterfaces As HashSet(Of Parameters.TS100.OutputInterface))
            Dim b As Byte
            b = GetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_OUTPUT_INTERFACES)
            ' The ByRef overload of ByteToOutputInterfaces fills both caller outputs from the one
            ' byte.
            Parameters.TS100.Settings.ByteToOutputInterfaces(b, keyboardSimulation, outputInterfaces)
            ' The two outputs are wrapped back into an OutputInterfaces object so the cache holds
            ' the same shape the newer methods use.
            Dim obj As New Parameters.TS100.OutputInterfaces
            obj.KeyboardSimulation = keyboardSimulation
            obj.Stream = outputInterfaces
            If SettingsMemory(temporary) IsNot Nothing Then
                SettingsMemory(temporary).OutputInterfaces = obj
            End If
        End Sub

        ''' <summary>
        ''' Set the interface output types.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <param name="outputInterfaces">KeyboardSimulation type and interface output types.</param>
        ''' <returns>true - This operation was successful.</returns>
        ''' <remarks></remarks>
        Public Function SetOutputInterface(ByVal temporary As Boolean, outputInterfaces As Parameters.TS100.OutputInterfaces) As Boolean
            ' Loads the whole settings set for the chosen store, replaces OutputInterfaces, and
            ' writes the set back through SetAllSettings instead of a single register. This lets
            ' the HID-versus-USB rule be checked against the current UsbInterface.
            Dim result As Boolean = False
            ' All settings
            Dim currentSettings As Parameters.TS100.Settings = GetAllSettings(temporary)
            If currentSettings Is Nothing Then Return result
            ' Validation of the new interfaces comes before the combination check. Either failure
            ' raises ERR_PARAM and returns False.
            If Parameters.TS100.Settings.OutputInterfacesValid(outputInterfaces).Valid Then
                ' Setting
                currentSettings.OutputInterfaces = outputInterfaces
                ' Check for USB & KeyboardSimulation
                If outputInterfaces.KeyboardSimulation = Parameters.TS100.KeyboardSimulation.HID AndAlso currentSettings.UsbInterface = Parameters.TS100.UsbInterface.VirtualComPort Then
                    ' An HID keyboard together with a virtual COM port USB interface is refused
                    ' here, the same pair CheckSettingsValid rejects. The device is not written.
                    RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
                Else
                    ' The write goes to the same store, temporary or not, that was loaded above.
                    result = SetAllSettings(temporary, currentSettings)
                End If
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If
            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then
                    SettingsMemory(temporary).OutputInterfaces = outputInterfaces
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Get the interface output types.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <returns>A list of interface output types.</returns>
        ''' <remarks></remarks>
        Public Function GetOutputInterface(ByVal temporary As Boolean) As Parameters.TS100.OutputInterfaces
            Dim result As Parameters.TS100.OutputInterfaces
            Dim b As Byte
            ' Decodes keyboard simulation and stream set from one register byte into a single
            ' OutputInterfaces object.
            b = GetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_OUTPUT_INTERFACES)
            result = Parameters.TS100.Settings.ByteToOutputInterfaces(b)
            If SettingsMemory(temporary) IsNot Nothing Then
                SettingsMemory(temporary).OutputInterfaces = result
            End If
            Return result
        End Function

        ''' <summary>
        ''' Set which data encoding format to output by filter.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <param name="filterTypes">"GS1_SGTIN", "EAS", "SGTIN_198", "RAW_DATA", "UDC" </param>
        ''' <returns>true - This operation was successful.</returns>
        ''' <remarks></remarks>
        Public Function SetFilter(ByVal temporary As Boolean, ByVal filterTypes As HashSet(Of Parameters.TS100.TagDataEncodeType)) As Boolean
            ' Filter setter following the shared sequence. StartInventoryEx calls it with
            ' temporary True just before entering auto mode.
            Dim result As Boolean = False
            If Parameters.TS100.Settings.FilterValid(filterTypes).Valid Then
                Dim data As Byte
                data = Parameters.TS100.Settings.FilterToByte(filterTypes)
                result = SetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_FILTER, data)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If
            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then
                    ' As with the memory-bank selection, the caller's HashSet instance itself is
                    ' stored in the cache.
                    SettingsMemory(temporary).Filter = filterTypes
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Get which data encoding format to output by filter.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <returns>the filter list.</returns>
        ''' <remarks></remarks>
        Public Function GetFilter(ByVal temporary As Boolean) As HashSet(Of Parameters.TS100.TagDataEncodeType)
            Dim result As HashSet(Of Parameters.TS100.TagDataEncodeType)
            Dim b As Byte
            b = GetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_FILTER)
            ' The filter register byte is decoded to a new set of encode types, which also
            ' replaces the cached set.
            result = Parameters.TS100.Settings.ByteToFilter(b)
            If SettingsMemory(temporary) IsNot Nothing Then
                SettingsMemory(temporary).Filter = result
            End If
            Return result
        End Function

        ''' <summary>
        ''' Set the output tag information in the report tag events.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <param name="setting">TagPresentedWithTimingVendorSpecificEvent .</param>
        ''' <returns>true - This operation was successful.</returns>
        ''' <remarks></remarks>
        Public Function SetEventType(ByVal temporary As Boolean, setting As Parameters.TS100.TagPresentedEvent) As Boolean
            ' Event-type setter for TagPresentedEvent. It writes the same register as the
            ' TagPresentedEventEx overload below, so whichever of the two runs last decides the
            ' stored event type.
            Dim result As Boolean = False
            If Parameters.TS100.Settings.EventTypeValid(setting).Valid Then
                Dim data As Byte
                data = Parameters.TS100.Settings.EventTypeToByte(setting)
                result = SetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_EVENT_TYPE, data)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If
            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then
                    SettingsMemory(temporary).EventType = setting
                End If
            End If
            Return result
        End Function

        'For private use only (currently)
        Public Function SetEventType(ByVal temporary As Boolean, setting As Parameters.TS100.TagPresentedEventEx) As Boolean
            ' TagPresentedEventEx overload. It has the same sequence and register as the previous
            ' one, and its value is cached in the same EventType field.
            Dim result As Boolean = False
            If Parameters.TS100.Settings.EventTypeValid(setting).Valid Then
                Dim data As Byte
                data = Parameters.TS100.Settings.EventTypeToByte(setting)
                result = SetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_EVENT_TYPE, data)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If
            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then
                    SettingsMemory(temporary).EventType = setting
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' '''Get the output tag information in the report tag events.
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <returns>a BaseEvent object.</returns>
        ''' <remarks></remarks>
        Public Function GetEventType(ByVal temporary As Boolean) As BaseEvent
            ' Returns the decoded event as its base type. Callers tell TagPresentedEvent from
            ' TagPresentedEventEx by checking the runtime type.
            Dim b As Byte
            Dim result As BaseEvent
            b = GetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_EVENT_TYPE)
            result = Parameters.TS100.Settings.ByteToEventType(b)
            If SettingsMemory(temporary) IsNot Nothing Then
                SettingsMemory(temporary).EventType = result
            End If
            Return result
        End Function

        ''' <summary>
        ''' Set the operational mode of the UM800L
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <param name="activeMode">Active operational mode of UM800L.</param>
        ''' <returns>true - This operation was successful.</returns>
        ''' <remarks></remarks>
        Public Function SetInventoryActiveMode(ByVal temporary As Boolean, ByVal activeMode As Parameters.TS100.ActiveMode) As Boolean
            ' Unlike the other setters, this one also applies the mode to the running reader
            ' through _um800l.SetActiveMode, in both stores.
            Dim result As Boolean = False
            If Parameters.TS100.Settings.InventoryActiveModeValid(activeMode).Valid Then
                Dim data As Byte
                data = Parameters.TS100.Settings.InventoryActiveModeToByte(activeMode)
                ' The EEPROM register is written only when temporary is False. For the volatile
                ' store no register write happens and the live mode change below is the whole
                ' operation.
                If temporary = False Then
                    result = SetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_INVENTORY_ACTIVE_MODE, data)
                Else
                    result = True
                End If
                ' The converted byte is cast straight to UM800L.ActiveMode, so the Settings byte
                ' encoding and that enum must use the same values.
                If result Then
                    result = _um800l.SetActiveMode(CType(data, UM800L.ActiveMode))
                End If
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If
            ' The cache is updated only when both steps succeed. If SetActiveMode fails after a
            ' successful EEPROM write, the method returns False and leaves the cache unchanged,
            ' while the register keeps the written value.
            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then
                    SettingsMemory(temporary).InventoryActiveMode = activeMode
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Get the operational mode of the UM800L
        ''' </summary>
        ''' <param name="temporary">Settings type (non-volatile or volatile).</param>
        ''' <returns>Active_Mode_1, Active_Mode_2 or Active_Mode_3.</returns>
        ''' <remarks></remarks>
        Public Function GetInventoryActiveMode(ByVal temporary As Boolean) As Parameters.TS100.ActiveMode
            Dim b As Byte
            Dim result As Parameters.TS100.ActiveMode
            ' Reads the stored mode register for the chosen store. The live mode is not queried.
            b = GetUM800LRegister(temporary, EepromAddress.ONE_WIRE_START_ADDRESS_INVENTORY_ACTIVE_MODE)
            result = Parameters.TS100.Settings.ByteToInventoryActiveMode(b)
            If SettingsMemory(temporary) IsNot Nothing Then
                SettingsMemory(temporary).InventoryActiveMode = result
            End If
            Return result
        End Function


        ''' <summary>
        ''' Set the password for UM800L to accees the protected tags
        ''' </summary>
        ''' <param name="tagProtectionAccessPassword">Hex value string without 0x prefix</param>
        ''' <returns>true - This tagProtectionAccessPassword was successful.</returns>
        ''' <remarks></remarks>
        Protected Function SetTagProtectionAccessPassword(ByVal tagProtectionAccessPassword As Byte()) As Boolean
            ' The password is stored as device data through SetDeviceData, not as a settings
            ' register. It has no volatile or EEPROM split, so after a successful write both
            ' caches receive the same array. OnWriteOtherSettings calls this only when the cached
            ' password differs.
            Dim result As Boolean = False
            If Parameters.TS100.Settings.TagProtectionAccessPasswordValid(tagProtectionAccessPassword).Valid Then
                Dim data As Byte()
                data = Parameters.TS100.Settings.TagProtectionAccessPasswordToBytes(tagProtectionAccessPassword)
                ' The DeviceDataId value is converted to a byte and used as the device-data id.
                ' The GetTagProtectionAccessPassword read below uses the same id.
                result = _um800l.SetDeviceData(CByte(Parameters.TS100.DeviceDataId.PROTECTION_ACCESS_PASSWORD), data)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If
            If result Then
                If SettingsMemory(False) IsNot Nothing Then
                    SettingsMemory(False).TagProtectionAccessPassword = tagProtectionAccessPassword
                End If
                If SettingsMemory(True) IsNot Nothing Then
                    SettingsMemory(True).TagProtectionAccessPassword = tagProtectionAccessPassword
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Get the password for UM800L to accees the protected tags
        ''' </summary>
        ''' <returns>if null maybe cause some error.</returns>
        ''' <remarks></remarks>
        Protected Function GetTagProtectionAccessPassword() As Byte()
            Dim result As String = "" 'The Eight-digit password string. ex: "FFFFFFFF"
            Dim data As UM800L.DeviceData
            Dim value As Byte() = Nothing
            ' value stays Nothing when the device data or its Datas array is missing.
            ' OnReadOtherSettings treats that Nothing as a failed settings read.
            data = _um800l.GetDeviceData(CByte(Parameters.TS100.DeviceDataId.PROTECTION_ACCESS_PASSWORD))
            If data IsNot Nothing AndAlso data.Datas IsNot Nothing Then
                ' Clone gives a separate array from the one inside the device-data object. Both
                ' caches and the caller then share that one cloned array.
                value = CType(data.Datas.Clone, Byte())
                If SettingsMemory(False) IsNot Nothing Then
                    SettingsMemory(False).TagProtectionAccessPassword = value
                End If
                If SettingsMemory(True) IsNot Nothing Then
                    SettingsMemory(True).TagProtectionAccessPassword = value
                End If
            End If
            Return value
        End Function


        ''' <summary>
        ''' Set the remote host by IP address and tcp port with connect timeout
        ''' </summary>
        ''' <param name="connectTimeout200Ms"> connect timeout</param>
        ''' <param name="iPEndPoint"> ipAddress is "xxx.xxx.xxx.xxx" and a port value range is from 0 to 65535</param>
        ''' <returns>true, if setRemoteHost is successful</returns>
        Public Function SetRemoteHost(connectTimeout200Ms As Integer, iPEndPoint As Net.IPEndPoint) As Boolean
            ' Without Wi-Fi this returns False and raises no error. With Wi-Fi, a successful agent
            ' call stores the endpoint in both caches, because the remote host has no volatile or
            ' EEPROM split here.
            Dim result As Boolean = False
            If Me.HasWiFi Then
                result = _remoteHostAgent.SetRemoteHost(connectTimeout200Ms, iPEndPoint)
                If result Then
                    If SettingsMemory(False) IsNot Nothing Then
                        SettingsMemory(False).RemoteHost = iPEndPoint
                    End If
                    If SettingsMemory(True) IsNot Nothing Then
                        SettingsMemory(True).RemoteHost = iPEndPoint
                    End If
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Set the remote host by IP address and tcp port with connect timeout
        ''' </summary>
        ''' <param name="iPEndPoint"> ipAddress is "xxx.xxx.xxx.xxx" and a port value range is from 0 to 65535</param>
        ''' <returns>true, if setRemoteHost is successfu</returns>
        Public Function SetRemoteHost(iPEndPoint As Net.IPEndPoint) As Boolean
            ' Passes 3 as connectTimeout200Ms. OnWriteOtherSettings uses this overload, so
            ' settings-driven writes always use that timeout.
            Return SetRemoteHost(3, iPEndPoint)
        End Function

        ''' <summary>
        ''' Get the IP address of  TCP port of the remote host from the connection-port setting
        ''' </summary>
        ''' <returns></returns>
        Public Function GetRemoteHost() As Net.IPEndPoint
            Dim result As Net.IPEndPoint = Nothing
            If Me.HasWiFi Then
                ' Only queried when HasWiFi is true. Otherwise the caller receives Nothing, the
                ' same value as an empty result from the agent.
                result = _remoteHostAgent.GetRemoteHost()
            End If
            Return result
        End Function

        ''' <summary>
        ''' Get the WiFi MAC address or Null when read WiFi MAC address failed
        ''' </summary>
        ''' <returns>WiFi MAC address</returns>

        Public Function GetWiFiMacAddress() As String
            If Me.HasWiFi Then
                ' Without Wi-Fi this returns Nothing, which a caller cannot tell apart from a
                ' failed read by the agent.
                Return _wifiAgent.GetWiFiMacAddress()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Set the WiFi settings
        ''' </summary>
        ''' <param name="wifi">WiFi settings</param>
        ''' <returns>Whether the Wifi settings has been set</returns>

        <Obsolete()>
        Public Function SetWiFiSettings(wifi As Parameters.WiFiSettings) As Boolean
            ' Still used by OnWriteOtherSettings when the Wi-Fi values differ. After a successful
            ' agent call both caches receive the same WiFiSettings instance.
            Dim result As Boolean = False
            If Me.HasWiFi Then
                result = _wifiAgent.SetWiFiSettings(wifi)
                If result Then
                    If SettingsMemory(False) IsNot Nothing Then
                        SettingsMemory(False).WiFi = wifi
                    End If
                    If SettingsMemory(True) IsNot Nothing Then
                        SettingsMemory(True).WiFi = wifi
                    End If
                End If
            Else
                result = False
            End If
            Return result
        End Function

        ''' <summary>
        ''' Get the WiFi settings
        ''' </summary>
        ''' <returns>WiFi settings</returns>

        <Obsolete()>
        Public Function GetWiFiSettings() As Parameters.WiFiSettings
            If Me.HasWiFi Then
                ' Both caches are overwritten with the agent's result, even when it is Nothing.
                ' OnReadOtherSettings fills the WiFi field through this method.
                Dim result As Parameters.WiFiSettings = _wifiAgent.GetWiFiSettings()
                If SettingsMemory(False) IsNot Nothing Then
                    SettingsMemory(False).WiFi = result
                End If
                If SettingsMemory(True) IsNot Nothing Then
                    SettingsMemory(True).WiFi = result
                End If
                Return result
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Set the WiFi settings acquired from DHCP server
        ''' </summary>
        ''' <param name="ssid">WiFi SSID, length:1 ~ 32</param>
        ''' <param name="password">WiFi password, length:8 ~ 64 or empty</param>
        ''' <returns>Whether the Wifi settings has been set</returns>
        <Obsolete()>
        Public Function SetWiFiSettings(ssid As String, password As String) As Boolean
            ' Builds a WiFiSettings with the two-argument constructor and sends it through the
            ' object overload above, so the HasWiFi check and cache updates apply here too.
            Return SetWiFiSettings(New Parameters.WiFiSettings(ssid, password))
        End Function

        ''' <summary>
        ''' Set the WiFi settings acquired from static IP
        ''' </summary>
        ''' <param name="ssid">WiFi SSID, length:1 ~ 32</param>
        ''' <param name="password">WiFi password, length:8 ~ 64 or empty</param>
        ''' <param name="ip">IP Address</param>
        ''' <param name="gateway">Default gateway</param>
        ''' <param name="subnetMask">Subnet mask</param>
        ''' <returns>Whether the Wifi settings has been set</returns>
        <Obsolete()>
        Public Function SetWiFiSettings(ssid As String, _
                                         password As String, _
                                         ip As Net.IPAddress, _
                                         gateway As Net.IPAddress, _
                                         subnetMask As Net.IPAddress) As Boolean
            ' Five-argument form. It builds the static-address WiFiSettings and goes through the
            ' same object overload.
            Return SetWiFiSettings(New Parameters.WiFiSettings(ssid, password, ip, gateway, subnetMask))
        End Function

        ''' <summary>
        ''' Get the SSIDs of the connectable WiFi APs
        ''' </summary>
        ''' <returns>The SSIDs of APs</returns>

        Public Function GetWiFiApList() As List(Of String)
            If Me.HasWiFi Then
                ' Returns the agent's SSID list, or Nothing when the reader has no Wi-Fi.
                Return _wifiAgent.GetWiFiApList()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Get the SSIDs with detail of the connectable WiFi APs
        ''' </summary>
        ''' <returns>The detail of WiFi AP</returns>
        Public Function GetWiFiApDetailList() As List(Of WiFiAp)
            If Me.HasWiFi Then
                ' Detail variant of the access-point list, with the same Nothing result when there
                ' is no Wi-Fi.
                Return _wifiAgent.GetWiFiApDetailList()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Get the IP address of this device after WiFi connection was created
        ''' </summary>
        ''' <returns>IP address of this device</returns>

        Public Function GetIpAddress() As Net.IPAddress
            If Me.HasWiFi Then
                ' Returns the agent's address, or Nothing when the reader has no Wi-Fi.
                Return _wifiAgent.GetIpAddress()
            Else
                Return Nothing
            End If
        End Function

#End Region


#Region "Bluetooth"

        ''' <summary>
        ''' Get the Bluetooth MAC address or Null when read Bluetooth MAC address failed
        ''' </summary>
        ''' <returns>Bluetooth MAC address</returns>

        Public Function GetBleMacAddress() As String
            If Me.HasBle Then
                ' Without Bluetooth this returns Nothing, the same value as a failed read.
                Return _bleAgent.GetBleMacAddress()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Get the Bluetooth ROM version or null when read version failed
        ''' </summary>
        ''' <returns>Bluetooth ROM version</returns>

        Public Function GetBleRomVersion() As String
            If Me.HasBle Then
                ' ROM version from the Bluetooth agent, with the same Nothing result when there is
                ' no Bluetooth.
                Return _bleAgent.GetBleRomVersion()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Set the Bluetooth device name, format "custom1", length: 1 ~ 8
        ''' Actually, the full name will convert "CyteRen Device CU" to "CyteRen Device CUSTOM1"
        ''' </summary>
        ''' <param name="name">The bluetooth device name, format "custom1", length: 1 ~ 8</param>
        ''' <returns>Whether the Bluetooth device name has been set</returns>
        <Obsolete()>
        Public Function SetBleDeviceName(ByVal name As String) As Boolean
            ' After a successful agent call, only the Name field of each cached BLE object is
            ' changed. The rest of the BLE settings object is kept. OnWriteOtherSettings calls
            ' this when the BLE values differ.
            Dim result As Boolean = False
            If Me.HasBle Then
                result = _bleAgent.SetBleDeviceName(name)
                If result Then
                    If SettingsMemory(False) IsNot Nothing Then
                        SettingsMemory(False).BLE.Name = name
                    End If
                    If SettingsMemory(True) IsNot Nothing Then
                        SettingsMemory(True).BLE.Name = name
                    End If
                End If
            Else
                result = False
            End If
            Return result
        End Function

        ''' <summary>
        ''' Get the Bluetooth device name, format "custom1", length: 1 ~ 8.
        ''' Actually, the full name "CyteRen Device CUSTOM1"
        ''' </summary>
        ''' <returns>The bluetooth device name, format "custom1", length: 1 ~ 8
        ''' EX: "CUSTOM1"</returns>
        <Obsolete()>
        Public Function GetBleDeviceName() As String
            If Me.HasBle Then
                ' Returns the short name as the agent reports it, or Nothing when there is no
                ' Bluetooth.
                Return _bleAgent.GetBleDeviceName()
            Else
                Return Nothing
            End If
        End Function


#End Region

#Region "Set/Get all settings"

        ''' <summary>
        ''' Set all settings
        ''' </summary>
        ''' <param name="temporary">temporary settings? (otherwise will write EEPROM)</param>
        ''' <param name="newSettings">the settings instance will be wrote.</param>
        ''' <returns>Whether the settings has been written (only writes the changed value)</returns>
        Public Overloads Function SetAllSettings(ByVal temporary As Boolean, ByVal newSettings As Parameters.TS100.Settings) As Boolean
            ' Typed overload over the base method, which does the work. This class provides its
            ' part through the overrides at the end of the class: validation, the clone, the
            ' active-mode handling and the writes outside the register image.
            Dim result As Boolean = MyBase.SetAllSettings(temporary, newSettings)
            Return result
        End Function


        ''' <summary>
        ''' Get all settings
        ''' </summary>
        ''' <param name="temporary">temporary settings? (otherwise from EEPROM)</param>
        ''' <param name="forceRead">force from temporary read</param>
        ''' <returns>all of current read settings</returns>
        Public Overloads Function GetAllSettings(ByVal temporary As Boolean, Optional forceRead As Boolean = False) As Parameters.TS100.Settings
            ' forceRead is passed to the base unchanged. The base result is cast to this model's
            ' Settings type, and a Nothing result stays Nothing.
            Dim result As Parameters.SettingsBase = MyBase.GetAllSettings(temporary, forceRead)
            Return CType(result, Parameters.TS100.Settings)
        End Function

        ''' <summary>
        ''' Output tag
        ''' </summary>
        ''' <param name="temporary">temporary settings? (otherwise will write EEPROM)</param>
        ''' <param name="data">to set the data information that will be output during an inventory.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SetOutputTagData(ByVal temporary As Boolean, data As Parameters.TS100.TagRawData) As Boolean
            ' Configures raw tag output by editing a full settings set. The port must be open,
            ' otherwise ERR_GNETPLUS_PORTCLOSE is raised and False returned. A Nothing settings
            ' set also returns False, without an event.
            Dim result As Boolean = False
            If Not IsConnected Then
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_GNETPLUS_PORTCLOSE, ""))
            Else
                ' The temporary argument decides which settings are loaded and written.
                Dim currentSetting As Parameters.TS100.Settings = GetAllSettings(temporary)
                If currentSetting IsNot Nothing Then
                    ' The event type is rebuilt from the two data flags, replacing whatever event
                    ' setting was loaded.
                    currentSetting.EventType = New Parameters.TS100.TagPresentedEvent(data.OutputTagRemovalEvent, data.OutputTID)

                    ' The filter is replaced entirely with RAW_DATA alone, so any other loaded
                    ' encodings are dropped.
                    Dim list As HashSet(Of Parameters.TS100.TagDataEncodeType) = New HashSet(Of Parameters.TS100.TagDataEncodeType)
                    list.Add(Parameters.TS100.TagDataEncodeType.RAW_DATA)
                    currentSetting.Filter = list
                    ' PC and EPC are always selected, and TID is added when OutputTID is set, the
                    ' same flag given to the event type above. Example: OutputTID True gives {PC,
                    ' EPC, TID}.
                    Dim banks As HashSet(Of Parameters.TS100.MemoryBankSelection) = New HashSet(Of Parameters.TS100.MemoryBankSelection)
                    banks.Add(Parameters.TS100.MemoryBankSelection.PC)
                    banks.Add(Parameters.TS100.MemoryBankSelection.EPC)
                    If data.OutputTID Then
                        banks.Add(Parameters.TS100.MemoryBankSelection.TID)
                    End If
                    currentSetting.TagMemorySelection = banks
                    ' Any field not changed above is written back with the value that was loaded.
                    result = SetAllSettings(temporary, currentSetting)
                End If
            End If
            Return result
        End Function


        ''' <summary>
        ''' Output tag
        ''' </summary>
        ''' <param name="temporary">temporary settings? (otherwise will write EEPROM)</param>
        ''' <param name="data">to set the data information that will be output during an inventory.</param>
        ''' <returns>Whether the settings has been written (only writes the changed value)</returns>
        ''' <remarks></remarks>
        Public Function SetOutputTagData(ByVal temporary As Boolean, data As Parameters.TS100.TagDecodedData) As Boolean
            ' Configures decoded output. The event type is always TagPresentedEventEx, and the
            ' filter is built from whichever priority entries are enabled.
            Dim result As Boolean = False
            If Not IsConnected Then
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_GNETPLUS_PORTCLOSE, ""))
            Else
                Dim currentSetting As Parameters.TS100.Settings = GetAllSettings(temporary)
                If currentSetting IsNot Nothing Then
                    currentSetting.EventType = New Parameters.TS100.TagPresentedEventEx() ' (Old) TagPresentedWithTimingVendorSpecificEvent
                    Dim list As HashSet(Of Parameters.TS100.TagDataEncodeType) = New HashSet(Of Parameters.TS100.TagDataEncodeType)
                    ' Each enabled priority adds one encode type. The HashSet records only
                    ' membership, so the priority numbers do not set any order here. With none
                    ' enabled the filter becomes an empty set, and CheckSettingsValid decides
                    ' whether that is accepted.
                    If data.Priority1_UDC.Enabled Then
                        list.Add(Parameters.TS100.TagDataEncodeType.UDC)
                    End If
                    If data.Priority2_SGTIN_EAS.Enabled Then
                        list.Add(Parameters.TS100.TagDataEncodeType.EAN_UPC_EAS)
                    End If
                    If data.Priority3_SGTIN.Enabled Then
                        list.Add(Parameters.TS100.TagDataEncodeType.EAN_UPC)
                    End If
                    If data.Priority4_RawData.Enabled Then
                        list.Add(Parameters.TS100.TagDataEncodeType.RAW_DATA)
                    End If
                    currentSetting.Filter = list
                    ' The barcode format is copied only when the SGTIN entry is enabled. Otherwise
                    ' the loaded format is kept.
                    If data.Priority3_SGTIN.Enabled Then
                        currentSetting.BarcodeReadFormat = data.Priority3_SGTIN.BarcodeType
                    End If
                    ' Bank selection is replaced only when raw data is enabled. Otherwise the
                    ' loaded TagMemorySelection is written back unchanged.
                    If data.Priority4_RawData.Enabled Then
                        Dim banks As HashSet(Of Parameters.TS100.MemoryBankSelection) = New HashSet(Of Parameters.TS100.MemoryBankSelection)
                        ' ASCII output selects EPC_ASCII alone and ignores the PC, EPC and TID
                        ' flags. Example: Ascii True with PC and EPC also True gives {EPC_ASCII}.
                        If data.Priority4_RawData.Ascii Then
                            banks.Add(Parameters.TS100.MemoryBankSelection.EPC_ASCII)
                        Else
                            If data.Priority4_RawData.PC Then
                                banks.Add(Parameters.TS100.MemoryBankSelection.PC)
                            End If
                            If data.Priority4_RawData.EPC Then
                                banks.Add(Parameters.TS100.MemoryBankSelection.EPC)
                            End If
                            If data.Priority4_RawData.TID Then
                                banks.Add(Parameters.TS100.MemoryBankSelection.TID)
                            End If
                        End If
                        currentSetting.TagMemorySelection = banks
                    End If
                    ' As in the raw overload, the write goes to the store temporary chooses.
                    result = SetAllSettings(temporary, currentSetting)
                End If
            End If
            Return result
        End Function


        ''' <summary>
        ''' Set the format for the tag data
        ''' </summary>
        ''' <param name="temporary">temporary settings? (otherwise will write EEPROM)</param>
        ''' <param name="keyboardFormat">Including Prefix, Suffix, etc.</param>
        ''' <returns>Whether the settings has been written</returns>
        ''' <remarks></remarks>
        Public Function SetKeyboardFormat(ByVal temporary As Boolean, ByVal keyboardFormat As Parameters.TS100.KeyboardFormat) As Boolean
            ' Builds prefix, suffix, delimiter, field separator and output format into a full
            ' settings set and writes it. The port-closed check and the Nothing-settings case
            ' behave as in SetOutputTagData.
            Dim result As Boolean = False
            If Not IsConnected Then
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_GNETPLUS_PORTCLOSE, ""))
            Else
                Dim currentSetting As Parameters.TS100.Settings = GetAllSettings(temporary)
                If currentSetting IsNot Nothing Then

                    ' Prefix and suffix are stored as UTF-8 bytes, each cut to its first 16 bytes.
                    ' Example: a 20-character ASCII prefix gives 20 bytes, and 16 are kept.
                    Dim ec As System.Text.Encoding = System.Text.Encoding.UTF8
                    Dim tmpBytes() As Byte
                    tmpBytes = ec.GetBytes(keyboardFormat.Prefix)
                    ' An empty encoding result becomes an empty array, so the stored prefix is
                    ' never Nothing.
                    If tmpBytes Is Nothing Then
                        tmpBytes = New Byte() {}
                    ElseIf tmpBytes.Length > 16 Then
                        tmpBytes = tmpBytes.SubArray(0, 16)
                    End If
                    currentSetting.Prefix = tmpBytes
                    ' The suffix goes through the same UTF-8 encoding and 16-byte cut as the
                    ' prefix.
                    tmpBytes = ec.GetBytes(keyboardFormat.Suffix)
                    If tmpBytes Is Nothing Then
                        tmpBytes = New Byte() {}
                    ElseIf tmpBytes.Length > 16 Then
                        tmpBytes = tmpBytes.SubArray(0, 16)
                    End If
                    currentSetting.Suffix = tmpBytes

                    ' The delimiter is copied as given. PostDataDelimiterValid checks it later in
                    ' CheckSettingsValid.
                    currentSetting.PostDataDelimiter = keyboardFormat.Delimiter

                    ' An empty or Nothing separator is stored as byte 0.
                    If String.IsNullOrEmpty(keyboardFormat.FieldSeparator) Then
                        currentSetting.FieldSeparator = CType(0, Byte)
                    Else
                        ' Encoding.Unicode is little-endian UTF-16, so the first byte is the low
                        ' byte of the first character, and the rest of the string is ignored.
                        ' Example: "|" (U+007C) gives 7C, and ";," gives 3B.
                        Dim fieldSeparator As Byte = System.Text.Encoding.Unicode.GetBytes(keyboardFormat.FieldSeparator).SubArray(0, 1)(0)
                        ' Two low-byte values are remapped: &HFF becomes the UTF-8 comma byte, and
                        ' &HFE becomes 0, the same as an empty separator. Example: a first
                        ' character U+00FF yields a comma.
                        If fieldSeparator = CType(&HFF, Byte) Then
                            ' Using Comma
                            currentSetting.FieldSeparator = ec.GetBytes(",")(0)
                        ElseIf fieldSeparator = CType(&HFE, Byte) Then
                            currentSetting.FieldSeparator = CType(0, Byte)
                        Else
                            currentSetting.FieldSeparator = fieldSeparator
                        End If
                    End If
                    ' GTINFormat goes into OutputFormat, which OutputFormatValid checks when the
                    ' set is validated.
                    currentSetting.OutputFormat = keyboardFormat.GTINFormat
                    result = SetAllSettings(temporary, currentSetting)
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Create settings clone.
        ''' </summary>
        ''' <returns>New settings clone.</returns>
        ''' <remarks></remarks>
        Protected Overrides Function CreateSettingsClone(newSettings As Parameters.SettingsBase) As Parameters.SettingsBase
            ' The new instance is sized with EEPROMLength, and SetValueWithAnother copies the
            ' values across. Changing the clone therefore leaves newSettings untouched.
            Dim result As Parameters.TS100.Settings = New Parameters.TS100.Settings(EEPROMLength)
            result.SetValueWithAnother(newSettings)
            Return result
        End Function

        ''' <summary>
        ''' Overwrites the inventory active mode in registerSettingsNow with the one from
        ''' registerSettingsOriginal. All other fields of registerSettingsNow stay as they are.
        ''' </summary>
        Protected Overrides Sub ReverseInventoryMode(registerSettingsNow As Parameters.SettingsBase, _
                                             registerSettingsOriginal As Parameters.SettingsBase)
            CType(registerSettingsNow, Parameters.TS100.Settings).InventoryActiveMode = _
                CType(registerSettingsOriginal, Parameters.TS100.Settings).InventoryActiveMode
        End Sub

        ''' <summary>
        ''' Runs every field check without stopping at the first failure. Each failing check raises
        ''' its own ERR_PARAM OnError with that check's message, so one call can report several
        ''' problems. The result is False if any check failed.
        ''' </summary>
        Protected Overrides Function CheckSettingsValid(ByVal newSettings As Parameters.SettingsBase) As Boolean
            Dim result As Boolean = True
            Dim checkResult As CheckValidResult = Nothing
            Dim trimNewSettings As Parameters.TS100.Settings = CType(newSettings, Parameters.TS100.Settings)

            ' Check some parameter.
            checkResult = Parameters.TS100.Settings.RfPowerValid(trimNewSettings.RfPower)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            ' The single-field checks run in a fixed sequence, and the OnError events arrive in
            ' that same order.
            checkResult = Parameters.TS100.Settings.RfSensitivityValid(trimNewSettings.RfSensitivity)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            checkResult = Parameters.TS100.Settings.QValueValid(trimNewSettings.QValue)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            checkResult = Parameters.TS100.Settings.SessionValid(trimNewSettings.Session)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            checkResult = Parameters.TS100.Settings.TargetValid(trimNewSettings.Target)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            ' Besides the separate session and target checks, the pair is also checked together,
            ' so two values that are each valid can still be rejected in combination.
            checkResult = Parameters.TS100.Settings.SessionAndTargetValid(trimNewSettings.Session, trimNewSettings.Target)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            checkResult = Parameters.TS100.Settings.TagRemovedThresholdValid(trimNewSettings.TagRemovedThreshold)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            checkResult = Parameters.TS100.Settings.InventoryRoundIntervalValid(trimNewSettings.InventoryRoundInterval)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            checkResult = Parameters.TS100.Settings.RxDecodeValid(trimNewSettings.RxDecode)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            checkResult = Parameters.TS100.Settings.LinkFrequencyValid(trimNewSettings.LinkFrequency)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            checkResult = Parameters.TS100.Settings.InventoryActiveModeValid(trimNewSettings.InventoryActiveMode)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            checkResult = Parameters.TS100.Settings.BuzzerOperationModeValid(trimNewSettings.BuzzerOperationMode)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            checkResult = Parameters.TS100.Settings.TagPresentedRepeatIntervalValid(trimNewSettings.TagPresentedRepeatInterval)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            checkResult = Parameters.TS100.Settings.OutputInterfacesValid(trimNewSettings.OutputInterfaces)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            ' The USB interface check comes right before the combination rule below. That rule
            ' depends on both OutputInterfaces and UsbInterface.
            checkResult = Parameters.TS100.Settings.UsbInterfaceValid(trimNewSettings.UsbInterface)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            ' An HID keyboard with a virtual COM port USB interface is refused even when both
            ' values passed their own checks. SetOutputInterface applies the same rule before
            ' writing.
            If trimNewSettings.OutputInterfaces.KeyboardSimulation = Parameters.TS100.KeyboardSimulation.HID AndAlso trimNewSettings.UsbInterface = Parameters.TS100.UsbInterface.VirtualComPort Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            checkResult = Parameters.TS100.Settings.FilterValid(trimNewSettings.Filter)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            checkResult = Parameters.TS100.Settings.BarcodeReadFormatValid(trimNewSettings.BarcodeReadFormat)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            checkResult = Parameters.TS100.Settings.TagMemorySelectionValid(trimNewSettings.TagMemorySelection)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            ' Prefix and suffix arrive here already cut to 16 bytes when they come from
            ' SetKeyboardFormat. Settings built elsewhere are checked only by these validators.
            checkResult = Parameters.TS100.Settings.PrefixValid(trimNewSettings.Prefix)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            checkResult = Parameters.TS100.Settings.SuffixValid(trimNewSettings.Suffix)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            checkResult = Parameters.TS100.Settings.FieldSeparatorValid(trimNewSettings.FieldSeparator)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            checkResult = Parameters.TS100.Settings.PostDataDelimiterValid(trimNewSettings.PostDataDelimiter)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            checkResult = Parameters.TS100.Settings.OutputFormatValid(trimNewSettings.OutputFormat)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            ' The protection, password and EPC-prefix checks cover the fields that
            ' OnWriteOtherSettings and the EEPROM image carry.
            checkResult = Parameters.TS100.Settings.TagProtectionValid(trimNewSettings.TagProtection)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            checkResult = Parameters.TS100.Settings.TagProtectionAccessPasswordValid(trimNewSettings.TagProtectionAccessPassword)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            checkResult = Parameters.TS100.Settings.DeactivateEpcPrefixValid(trimNewSettings.DeactivateEpcPrefix)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            checkResult = Parameters.TS100.Settings.ReactivateEpcPrefixValid(trimNewSettings.ReactivateEpcPrefix)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            checkResult = Parameters.TS100.Settings.TransformEpcStateValid(trimNewSettings.TransformEpcState)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If
            checkResult = Parameters.TS100.Settings.TransformEpcPrefixValid(trimNewSettings.TransformEpcPrefix)
            If Not checkResult.Valid Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, checkResult.ErrorMessage))
            End If

            ' False if any check above failed. Every failure has already raised its own event.
            Return result
        End Function
        ''' <summary>
        ''' Writes the settings kept outside the register image: protection password, remote host,
        ''' Wi-Fi and Bluetooth name. Each is written only when it differs from the EEPROM cache,
        ''' and a failure stops the later writes. With no EEPROM cache nothing is written and True
        ''' is returned.
        ''' </summary>
        Protected Overrides Function OnWriteOtherSettings(newSettings As Parameters.SettingsBase) As Boolean
            Dim result As Boolean = True
            Dim trimNewSettings As Parameters.TS100.Settings = CType(newSettings, Parameters.TS100.Settings)
            ' The comparison always uses the EEPROM copy, because these values have no volatile
            ' version in this class.
            Dim currentSettings As Parameters.TS100.Settings = SettingsMemory(False)
            If currentSettings IsNot Nothing Then
                ' Only write it, if the password is different
                If result Then
                    ' BytesEqual compares the password arrays. Only a difference triggers
                    ' SetTagProtectionAccessPassword, which updates both caches on success.
                    If Not trimNewSettings.TagProtectionAccessPassword.BytesEqual(currentSettings.TagProtectionAccessPassword) Then
                        result = SetTagProtectionAccessPassword(trimNewSettings.TagProtectionAccessPassword)
                    End If
                End If
                ' WiFi: Only write it, if they are different
                If result AndAlso HasWiFi Then
                    ' The remote host is compared with RemoteHostEqual and written with the
                    ' default-timeout overload of SetRemoteHost.
                    If Not RemoteHostEqual(trimNewSettings.RemoteHost, currentSettings.RemoteHost) Then
                        result = SetRemoteHost(trimNewSettings.RemoteHost)
                    End If
                    ' A Nothing WiFi object on either side skips the comparison and the write, so
                    ' such a value never clears the device settings.
                    If result AndAlso Not (trimNewSettings.WiFi Is Nothing OrElse currentSettings.WiFi Is Nothing) Then
                        If Not trimNewSettings.WiFi.ValuesEqual(currentSettings.WiFi) Then
                            result = SetWiFiSettings(trimNewSettings.WiFi)
                        End If
                    End If
                End If
                ' Bluetooth
                If result AndAlso HasBle Then
                    ' Same rule for Bluetooth: both BLE objects must exist. When they differ, only
                    ' the name is sent to the device.
                    If Not (trimNewSettings.BLE Is Nothing OrElse currentSettings.BLE Is Nothing) Then
                        If Not trimNewSettings.BLE.ValuesEqual(currentSettings.BLE) Then
                            result = SetBleDeviceName(trimNewSettings.BLE.Name)
                        End If
                    End If
                End If
            End If
            Return result
        End Function
        ''' <summary>
        ''' Creates an empty Settings of EEPROMLength and fills every property from the EEPROM byte
        ''' image through SetAllPropertiesWithEEPROMBytesInternal.
        ''' </summary>
        Protected Overrides Function CreateSettingsWithBytes(eepromBytes() As Byte) As Parameters.SettingsBase
            Dim result As Parameters.TS100.Settings = New Parameters.TS100.Settings(EEPROMLength)
            result.SetAllPropertiesWithEEPROMBytesInternal(eepromBytes)
            Return result
        End Function
        ''' <summary>
        ''' Fills the settings that the EEPROM image does not hold. A missing protection password
        ''' returns False and skips the Wi-Fi and Bluetooth reads.
        ''' </summary>
        Protected Overrides Function OnReadOtherSettings(settings As Parameters.SettingsBase) As Boolean
            Dim result As Boolean = True
            Dim trimSettings As Parameters.TS100.Settings = CType(settings, Parameters.TS100.Settings)
            ' TagProtectionAccessPassword
            trimSettings.TagProtectionAccessPassword = GetTagProtectionAccessPassword()
            If trimSettings.TagProtectionAccessPassword Is Nothing Then
                result = False
            End If
            ' WiFi
            If result AndAlso HasWiFi Then
                trimSettings.RemoteHost = GetRemoteHost()
                trimSettings.WiFi = GetWiFiSettings()
            End If
            ' Bluetooth
            If result AndAlso HasBle Then
                ' Bluetooth settings come straight from the agent as a whole object. No cache is
                ' changed here.
                trimSettings.BLE = _bleAgent.GetBleSettings()
            End If
            Return result
        End Function
        ''' <summary>
        ''' Blank Settings sized with EEPROMLength, the same size the clone and byte-image factories
        ''' use.
        ''' </summary>
        Protected Overrides Function CreateEmptySettings() As Parameters.SettingsBase
            Return New Parameters.TS100.Settings(EEPROMLength)
        End Function

#End Region


    End Class
End Namespace
