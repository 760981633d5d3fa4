Imports System.Net

Namespace com.cyteren
    ''' <summary>
    ''' The system class of the Article 0250
    ''' </summary>
    Public Class UR0250
        Inherits UHF

#Region "Events and Agents"
        ''' <summary>
        ''' When the state of IO is changed, this event will be triggered.
        ''' </summary>
        ''' <param name="sender">The sender object</param>
        ''' <param name="ioEventArgs">The IO pin number and state (on or off)</param>
        Public Event OnIOStateChanged(ByVal sender As Object, ByVal ioEventArgs As com.cyteren.Parameters.UR0250.IOEventArgs)

        ''' <summary>
        ''' Agent for IO
        ''' </summary>
        Private _ioAgent As IoStateTS800Series = Nothing

        ''' <summary>
        ''' Agent for buzzer
        ''' </summary>
        Private _controlBuzzerAgent As ControlBuzzerCommon = Nothing

        ''' <summary>
        ''' Agent for trigger
        ''' </summary>
        Private _commandTriggerStateAgent As CommandTriggerState = Nothing

        ''' <summary>
        ''' Agent for tag access
        ''' </summary>
        Private _tagAccessAgent As TagAccess = Nothing

        ''' <summary>
        ''' Agent for remote host
        ''' </summary>
        Private _remoteHostAgent As RemoteHostCommon = Nothing

        ''' <summary>
        ''' Agent for wifi
        ''' </summary>
        Private _wifiAgent As WiFiCommon = Nothing

        ''' <summary>
        ''' Agent for ble
        ''' </summary>
        Private _bleAgent As BleCommon = Nothing

#End Region 'Events and Agents

#Region "Overriden Methods"

        ''' <summary>
        ''' Gets the EEPROM bytes array's start address
        ''' </summary>
        Protected Overrides ReadOnly Property EEPROMStartAddress() As Integer
            Get
                ' Start offset 0 is the base of the EEPROM block whose size EEPROMLength gives.
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Gets the EEPROM bytes array's length
        ''' </summary>
        Protected Overrides ReadOnly Property EEPROMLength() As Integer
            Get
                ' The 297 returned here also sizes every Settings object built by
                ' CreateSettingsWithBytes, CreateSettingsClone and CreateEmptySettings, so those
                ' objects always match this block size.
                Return 297
            End Get
        End Property

        ''' <summary>
        ''' Gets the settings memory as settings of the Article 0250
        ''' </summary>
        Private Shadows ReadOnly Property SettingsMemory(ByVal temporary As Boolean) As Parameters.UR0250.Settings
            Get
                ' Returns the base class's cached settings for the chosen store, typed as UR0250
                ' Settings. A Nothing cache passes through the cast unchanged, which is why every
                ' caller checks IsNot Nothing before writing. A cached object of any other
                ' settings type makes the cast throw InvalidCastException.
                Return CType(MyBase.SettingsMemory(temporary), Parameters.UR0250.Settings)
            End Get
        End Property

        ''' <summary>
        ''' Passes timeout and retryTimes to the base constructor. It then builds one agent per
        ''' feature, all sharing the same _um800l link, and records each in _agents. Every agent
        ''' must be in the list before the loop below runs, because only agents already listed get
        ''' their error events forwarded.
        ''' </summary>
        Public Sub New(timeout As Integer, retryTimes As Integer)
            MyBase.New(timeout, retryTimes)

            _tagAccessAgent = New TagAccess(_um800l)
            _agents.Add(_tagAccessAgent)

            _ioAgent = New IoStateTS800Series(_um800l)
            _agents.Add(_ioAgent)

            _controlBuzzerAgent = New ControlBuzzerCommon(_um800l)
            _agents.Add(_controlBuzzerAgent)

            _commandTriggerStateAgent = New CommandTriggerState(_um800l)
            _agents.Add(_commandTriggerStateAgent)

            _remoteHostAgent = New RemoteHostCommon(_um800l)
            _agents.Add(_remoteHostAgent)

            _wifiAgent = New WiFiCommon(_um800l)
            _agents.Add(_wifiAgent)

            _bleAgent = New BleCommon(_um800l)
            _agents.Add(_bleAgent)

            ' Routes each agent's OnError and OnUM800LError to this class's RaiseOnError and
            ' RaiseUM800LError. Callers can then subscribe once on the reader instead of on every
            ' agent.
            For Each subAgent As AgentBase In _agents
                AddHandler subAgent.OnError, AddressOf RaiseOnError
                AddHandler subAgent.OnUM800LError, AddressOf RaiseUM800LError
            Next
        End Sub

        ''' <summary>
        ''' Passes 5 as timeout and 1 as retryTimes to the main constructor, so every agent is built
        ''' the same way.
        ''' </summary>
        Public Sub New()
            Me.New(5, 1)

        End Sub

#Region "Public Methods"
        ''' <summary>
        ''' Converts the public pin enum to the agent's IONumber by a plain cast, so the two enums
        ''' must keep the same underlying values. The agent's Boolean result is returned unchanged.
        ''' </summary>
        Public Function SetIOState(ByVal ioNumber As Parameters.UR0250.IONumber, ByVal ioState As Parameters.IOState) As Boolean
            Return _ioAgent.SetIOState(CType(ioNumber, IoStateTS800Series.IONumber), ioState)
        End Function

        ''' <summary>
        ''' Returns Nothing when the agent read gives Nothing. Otherwise it copies outputs 0 to 2
        ''' and input 0 into the public type. The agent state must therefore hold at least three
        ''' outputs and one input, or the indexing throws.
        ''' </summary>
        Public Function GetIOState() As Parameters.UR0250.GPIOState
            Dim agentState As IoStateTS800Series.GPIOState = _ioAgent.GetIOState()
            Dim result As Parameters.UR0250.GPIOState = Nothing

            If agentState IsNot Nothing Then
                result = New Parameters.UR0250.GPIOState(agentState.Outputs(0), agentState.Outputs(1), agentState.Outputs(2), agentState.Inputs(0))
            End If

            Return result
        End Function

        ''' <summary>
        ''' The buzzer action is passed as its Integer value, so the public enum values go straight
        ''' to the agent as they stand.
        ''' </summary>
        Public Function ControlBuzzer(ByVal buzzerAction As Parameters.UR0250.BuzzerAction) As Boolean
            Return _controlBuzzerAgent.ControlBuzzer(CInt(buzzerAction))
        End Function

        ''' <summary>
        ''' Casts between the public State enum and the agent's State enum in both directions, so
        ''' their underlying values must stay aligned.
        ''' </summary>
        Public Function SetCommandTriggerState(ByVal state As Parameters.UR0250.State) As Boolean
            Return _commandTriggerStateAgent.SetCommandTriggerState(CType(state, CommandTriggerState.State))
        End Function

        ''' <summary>
        ''' Whatever value the agent returns is cast as it stands, including values that no member
        ''' of the public enum names.
        ''' </summary>
        Public Function GetCommandTriggerState() As Parameters.UR0250.State
            Return CType(_commandTriggerStateAgent.GetCommandTriggerState(), Parameters.UR0250.State)
        End Function

        ''' <summary>
        ''' Every tag access call forwards directly to the tag access agent with its arguments
        ''' unchanged. Overloads without hexSelectedPcEpc pass no tag selection. Overloads with it
        ''' pass the selecting PC+EPC hex string through.
        ''' </summary>
        Public Function ReadTag(ByVal hexAccessPassword As String, ByVal memoryBank As Parameters.MemoryBank, ByVal startWordAddress As Integer, ByVal readLength As Integer) As Byte()
            Return _tagAccessAgent.ReadTag(hexAccessPassword, memoryBank, startWordAddress, readLength)
        End Function

        Public Function ReadTag(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal memoryBank As Parameters.MemoryBank, ByVal startWordAddress As Integer, ByVal readLength As Integer) As Byte()
            Return _tagAccessAgent.ReadTag(hexSelectedPcEpc, hexAccessPassword, memoryBank, startWordAddress, readLength)
        End Function

        ''' <summary>
        ''' Passes the data bytes and start word address straight to the agent, which returns True
        ''' or False for the write.
        ''' </summary>
        Public Function WriteTag(ByVal hexAccessPassword As String, ByVal memoryBank As Parameters.MemoryBank, ByVal startWordAddress As Integer, ByVal data() As Byte) As Boolean
            Return _tagAccessAgent.WriteTag(hexAccessPassword, memoryBank, startWordAddress, data)
        End Function

        Public Function WriteTag(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal memoryBank As Parameters.MemoryBank, ByVal startWordAddress As Integer, ByVal data() As Byte) As Boolean
            Return _tagAccessAgent.WriteTag(hexSelectedPcEpc, hexAccessPassword, memoryBank, startWordAddress, data)
        End Function

        ''' <summary>
        ''' Writes only the EPC; the other overload first selects the tag by its current PC+EPC
        ''' string.
        ''' </summary>
        Public Function WriteEPC(ByVal hexAccessPassword As String, ByVal epcData() As Byte) As Boolean
            Return _tagAccessAgent.WriteEPC(hexAccessPassword, epcData)
        End Function

        Public Function WriteEPC(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal epcData() As Byte) As Boolean
            Return _tagAccessAgent.WriteEPC(hexSelectedPcEpc, hexAccessPassword, epcData)
        End Function

        ''' <summary>
        ''' There is one pair of WriteTagEx overloads per tag data type: SGTIN_96, SGTIN_96_EAS,
        ''' SGTIN_198 and UDCTagData. The static type of tagData picks the matching agent method at
        ''' compile time.
        ''' </summary>
        Public Function WriteTagEx(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal tagData As EpcFormat.SGTIN_96) As Boolean
            Return _tagAccessAgent.WriteTagEx(hexSelectedPcEpc, hexAccessPassword, tagData)
        End Function

        Public Function WriteTagEx(ByVal hexAccessPassword As String, ByVal tagData As EpcFormat.SGTIN_96) As Boolean
            Return _tagAccessAgent.WriteTagEx(hexAccessPassword, tagData)
        End Function

        Public Function WriteTagEx(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal tagData As EpcFormat.SGTIN_96_EAS) As Boolean
            Return _tagAccessAgent.WriteTagEx(hexSelectedPcEpc, hexAccessPassword, tagData)
        End Function

        Public Function WriteTagEx(ByVal hexAccessPassword As String, ByVal tagData As EpcFormat.SGTIN_96_EAS) As Boolean
            Return _tagAccessAgent.WriteTagEx(hexAccessPassword, tagData)
        End Function

        Public Function WriteTagEx(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal tagData As EpcFormat.SGTIN_198) As Boolean
            Return _tagAccessAgent.WriteTagEx(hexSelectedPcEpc, hexAccessPassword, tagData)
        End Function

        Public Function WriteTagEx(ByVal hexAccessPassword As String, ByVal tagData As EpcFormat.SGTIN_198) As Boolean
            Return _tagAccessAgent.WriteTagEx(hexAccessPassword, tagData)
        End Function

        Public Function WriteTagEx(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal tagData As UDCTagData) As Boolean
            Return _tagAccessAgent.WriteTagEx(hexSelectedPcEpc, hexAccessPassword, tagData)
        End Function

        Public Function WriteTagEx(ByVal hexAccessPassword As String, ByVal tagData As UDCTagData) As Boolean
            Return _tagAccessAgent.WriteTagEx(hexAccessPassword, tagData)
        End Function

        ''' <summary>
        ''' lockInfos maps each memory bank to its lock action. The overload without a password
        ''' passes only the dictionary to the agent.
        ''' </summary>
        Public Function LockTag(ByVal hexAccessPassword As String, ByVal lockInfos As Dictionary(Of Parameters.MemoryBank, Parameters.LockAction)) As Boolean
            Return _tagAccessAgent.LockTag(hexAccessPassword, lockInfos)
        End Function

        Public Function LockTag(ByVal lockInfos As Dictionary(Of Parameters.MemoryBank, Parameters.LockAction)) As Boolean
            Return _tagAccessAgent.LockTag(lockInfos)
        End Function

        ''' <summary>
        ''' One overload sends only the kill password. The other also sends the access password, and
        ''' both go through the agent as hex strings.
        ''' </summary>
        Public Function KillTag(ByVal hexKillPassword As String) As Boolean
            Return _tagAccessAgent.KillTag(hexKillPassword)
        End Function

        Public Function KillTag(ByVal hexAccessPassword As String, ByVal hexKillPassword As String) As Boolean
            Return _tagAccessAgent.KillTag(hexAccessPassword, hexKillPassword)
        End Function

        ''' <summary>
        ''' Shows the pattern every register setter follows. The value is validated first, and an
        ''' invalid one raises ERR_PARAM with an empty message and returns False without contacting
        ''' the device. A valid value is turned into one byte by RfPowerToByte and written to
        ''' register 0 of the store that temporary selects. The matching cache is updated only after
        ''' a successful write, and only if that cache has been loaded.
        ''' </summary>
        Public Function SetRfPower(ByVal temporary As Boolean, ByVal rfPower As Integer) As Boolean
            Dim result As Boolean = False

            If Parameters.UR0250.Settings.RfPowerValid(rfPower).Valid Then
                Dim value As Byte = Parameters.UR0250.Settings.RfPowerToByte(rfPower)
                result = SetUM800LRegister(temporary, 0, value)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If

            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then SettingsMemory(temporary).RfPower = rfPower
            End If

            Return result
        End Function

        ''' <summary>
        ''' Shows the pattern every register getter follows. It reads register 0 from the chosen
        ''' store, decodes it with ByteToRfPower, and writes the decoded value back into the
        ''' matching cache. Later SettingsMemory reads then agree with the device.
        ''' </summary>
        Public Function GetRfPower(ByVal temporary As Boolean) As Integer
            Dim value As Byte = GetUM800LRegister(temporary, 0)
            Dim result As Integer = Parameters.UR0250.Settings.ByteToRfPower(value)

            If SettingsMemory(temporary) IsNot Nothing Then SettingsMemory(temporary).RfPower = result

            Return result
        End Function

        ''' <summary>
        ''' Follows the same validate, convert, write, then cache pattern as SetRfPower, using
        ''' register 1.
        ''' </summary>
        Public Function SetRfSensitivity(ByVal temporary As Boolean, ByVal sensitivity As Parameters.UR0250.RfSensitivityLevel) As Boolean
            Dim result As Boolean = False

            If Parameters.UR0250.Settings.RfSensitivityValid(sensitivity).Valid Then
                Dim value As Byte = Parameters.UR0250.Settings.RfSensitivityToByte(sensitivity)
                result = SetUM800LRegister(temporary, 1, value)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If

            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then SettingsMemory(temporary).RfSensitivity = sensitivity
            End If

            Return result
        End Function

        ''' <summary>
        ''' Decodes register 1 with ByteToRfSensitivity and refreshes the cached RfSensitivity of
        ''' the chosen store.
        ''' </summary>
        Public Function GetRfSensitivity(ByVal temporary As Boolean) As Parameters.UR0250.RfSensitivityLevel
            Dim value As Byte = GetUM800LRegister(temporary, 1)
            Dim result As Parameters.UR0250.RfSensitivityLevel = Parameters.UR0250.Settings.ByteToRfSensitivity(value)

            If SettingsMemory(temporary) IsNot Nothing Then SettingsMemory(temporary).RfSensitivity = result

            Return result
        End Function

        ''' <summary>
        ''' Session and target share register 3. Both must pass their own checks, or nothing is
        ''' written and a single ERR_PARAM is raised.
        ''' </summary>
        Public Function SetSessionAndTarget(ByVal temporary As Boolean, ByVal session As Parameters.UR0250.Session, ByVal target As Parameters.UR0250.Target) As Boolean
            Dim result As Boolean = False

            If Parameters.UR0250.Settings.SessionValid(session).Valid AndAlso Parameters.UR0250.Settings.TargetValid(target).Valid Then
                ' SessionToByte places the session into a zero byte, and TargetToByte then merges
                ' the target into that same byte. One register write therefore sets both without
                ' one clearing the other.
                Dim value As Byte = Parameters.UR0250.Settings.SessionToByte(session, 0)
                value = Parameters.UR0250.Settings.TargetToByte(target, value)
                result = SetUM800LRegister(temporary, 3, value)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If

            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then
                    SettingsMemory(temporary).Session = session
                    SettingsMemory(temporary).Target = target
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Returns both values through ByRef parameters, decoding each from the one byte in
        ''' register 3. Both cached fields are refreshed together so they cannot drift apart.
        ''' </summary>
        Public Sub GetSessionAndTarget(ByVal temporary As Boolean, ByRef session As Parameters.UR0250.Session, ByRef target As Parameters.UR0250.Target)
            Dim value As Byte = GetUM800LRegister(temporary, 3)
            session = Parameters.UR0250.Settings.ByteToSession(value)
            target = Parameters.UR0250.Settings.ByteToTarget(value)

            If SettingsMemory(temporary) IsNot Nothing Then
                SettingsMemory(temporary).Session = session
                SettingsMemory(temporary).Target = target
            End If
        End Sub

        ''' <summary>
        ''' Uses the same pattern as SetRfPower, writing the byte from QValueToByte to register 8.
        ''' </summary>
        Public Function SetQValue(ByVal temporary As Boolean, ByVal qValue As Integer) As Boolean
            Dim result As Boolean = False

            If Parameters.UR0250.Settings.QValueValid(qValue).Valid Then
                Dim value As Byte = Parameters.UR0250.Settings.QValueToByte(qValue)
                result = SetUM800LRegister(temporary, 8, value)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If

            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then SettingsMemory(temporary).QValue = qValue
            End If

            Return result
        End Function

        ''' <summary>
        ''' Decodes register 8 with ByteToQValue and refreshes the cached QValue.
        ''' </summary>
        Public Function GetQValue(ByVal temporary As Boolean) As Integer
            Dim value As Byte = GetUM800LRegister(temporary, 8)
            Dim result As Integer = Parameters.UR0250.Settings.ByteToQValue(value)

            If SettingsMemory(temporary) IsNot Nothing Then SettingsMemory(temporary).QValue = result

            Return result
        End Function

        ''' <summary>
        ''' Uses the same pattern as SetRfPower with register 19. The cache stores the caller's
        ''' integer, not the converted byte.
        ''' </summary>
        Public Function SetTagRemovedThreshold(ByVal temporary As Boolean, ByVal tagRemovedThreshold As Integer) As Boolean
            Dim result As Boolean = False

            If Parameters.UR0250.Settings.TagRemovedThresholdValid(tagRemovedThreshold).Valid Then
                Dim value As Byte = Parameters.UR0250.Settings.TagRemovedThresholdToByte(tagRemovedThreshold)
                result = SetUM800LRegister(temporary, 19, value)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If

            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then SettingsMemory(temporary).TagRemovedThreshold = tagRemovedThreshold
            End If

            Return result
        End Function

        ''' <summary>
        ''' Register 19 is decoded by ByteToTagRemoveThreshold, whose name is spelled differently
        ''' from the setter's converter.
        ''' </summary>
        Public Function GetTagRemovedThreshold(ByVal temporary As Boolean) As Integer
            Dim value As Byte = GetUM800LRegister(temporary, 19)
            Dim result As Integer = Parameters.UR0250.Settings.ByteToTagRemoveThreshold(value)

            If SettingsMemory(temporary) IsNot Nothing Then SettingsMemory(temporary).TagRemovedThreshold = result

            Return result
        End Function

        ''' <summary>
        ''' The argument is validated and cached in tenMilliSeconds units as given. Only
        ''' InventoryRoundIntervalToByte turns it into the byte written to register 21.
        ''' </summary>
        Public Function SetInventoryRoundInterval(ByVal temporary As Boolean, ByVal tenMilliSeconds As Integer) As Boolean
            Dim result As Boolean = False

            If Parameters.UR0250.Settings.InventoryRoundIntervalValid(tenMilliSeconds).Valid Then
                Dim value As Byte = Parameters.UR0250.Settings.InventoryRoundIntervalToByte(tenMilliSeconds)
                result = SetUM800LRegister(temporary, 21, value)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If

            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then SettingsMemory(temporary).InventoryRoundInterval = tenMilliSeconds
            End If

            Return result
        End Function

        ''' <summary>
        ''' Decodes register 21 back to tenMilliSeconds units with ByteToInventoryRoundInterval and
        ''' refreshes the cache.
        ''' </summary>
        Public Function GetInventoryRoundInterval(ByVal temporary As Boolean) As Integer
            Dim value As Byte = GetUM800LRegister(temporary, 21)
            Dim result As Integer = Parameters.UR0250.Settings.ByteToInventoryRoundInterval(value)

            If SettingsMemory(temporary) IsNot Nothing Then SettingsMemory(temporary).InventoryRoundInterval = result

            Return result
        End Function

        ''' <summary>
        ''' Uses the same pattern as SetRfPower with register 2 and RxDecodeToByte.
        ''' </summary>
        Public Function SetRxDecode(ByVal temporary As Boolean, ByVal rxDecode As Parameters.UR0250.RxDecodeType) As Boolean
            Dim result As Boolean = False

            If Parameters.UR0250.Settings.RxDecodeValid(rxDecode).Valid Then
                Dim value As Byte = Parameters.UR0250.Settings.RxDecodeToByte(rxDecode)
                result = SetUM800LRegister(temporary, 2, value)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If

            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then SettingsMemory(temporary).RxDecode = rxDecode
            End If

            Return result
        End Function

        Public Function GetRxDecode(ByVal temporary As Boolean) As Parameters.UR0250.RxDecodeType
            Dim result As Parameters.UR0250.RxDecodeType = Parameters.UR0250.RxDecodeType.Miller_4
            ' The Miller_4 starting value is always replaced by the decoded register value on the
            ' next line.
            Dim value As Byte = GetUM800LRegister(temporary, 2)
            result = Parameters.UR0250.Settings.ByteToRxDecode(value)

            If SettingsMemory(temporary) IsNot Nothing Then SettingsMemory(temporary).RxDecode = result

            Return result
        End Function

        ''' <summary>
        ''' Uses the same pattern as SetRfPower with register 4 and LinkFrequencyToByte.
        ''' </summary>
        Public Function SetLinkFrequency(ByVal temporary As Boolean, ByVal linkFrequency As Parameters.UR0250.LinkFrequencyType) As Boolean
            Dim result As Boolean = False

            If Parameters.UR0250.Settings.LinkFrequencyValid(linkFrequency).Valid Then
                Dim value As Byte = Parameters.UR0250.Settings.LinkFrequencyToByte(linkFrequency)
                result = SetUM800LRegister(temporary, 4, value)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If

            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then SettingsMemory(temporary).LinkFrequency = linkFrequency
            End If

            Return result
        End Function

        ''' <summary>
        ''' Decodes register 4 with ByteToLinkFrequency and refreshes the cached LinkFrequency.
        ''' </summary>
        Public Function GetLinkFrequency(ByVal temporary As Boolean) As Parameters.UR0250.LinkFrequencyType
            Dim value As Byte = GetUM800LRegister(temporary, 4)
            Dim result As Parameters.UR0250.LinkFrequencyType = Parameters.UR0250.Settings.ByteToLinkFrequency(value)

            If SettingsMemory(temporary) IsNot Nothing Then SettingsMemory(temporary).LinkFrequency = result

            Return result
        End Function

        ''' <summary>
        ''' Writes register 10 and updates the cache on success. It is private and is used by
        ''' SetAllSettings to switch the temporary buzzer mode off and back around a full write.
        ''' </summary>
        Private Function SetBuzzerOperationMode(ByVal temporary As Boolean, ByVal buzzerOperationMode As Parameters.UR0250.BuzzerOperationMode) As Boolean
            Dim result As Boolean = False

            If Parameters.UR0250.Settings.BuzzerOperationModeValid(buzzerOperationMode).Valid Then
                Dim value As Byte = Parameters.UR0250.Settings.BuzzerOperationModeToByte(buzzerOperationMode)
                result = SetUM800LRegister(temporary, 10, value)
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If

            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then SettingsMemory(temporary).BuzzerOperationMode = buzzerOperationMode
            End If

            Return result
        End Function

        ''' <summary>
        ''' SetAllSettings calls this with True when no temporary cache is loaded, so it reads the
        ''' live register 10 instead of a cached value.
        ''' </summary>
        Private Function GetBuzzerOperationMode(ByVal temporary As Boolean) As Parameters.UR0250.BuzzerOperationMode
            Dim value As Byte = GetUM800LRegister(temporary, 10)
            Dim result As Parameters.UR0250.BuzzerOperationMode = Parameters.UR0250.Settings.ByteToBuzzerOperationMode(value)

            If SettingsMemory(temporary) IsNot Nothing Then SettingsMemory(temporary).BuzzerOperationMode = result

            Return result
        End Function

        ''' <summary>
        ''' Works in two stages. For a persistent change (temporary False), the byte is first
        ''' written to register 18, and only if that succeeds is the same byte sent to
        ''' _um800l.SetActiveMode. For a temporary change the register write is skipped and only
        ''' SetActiveMode runs. In both cases the cache is updated only when the final step
        ''' succeeds.
        ''' </summary>
        Public Function SetInventoryActiveMode(ByVal temporary As Boolean, ByVal activeMode As Parameters.UR0250.ActiveMode) As Boolean
            Dim result As Boolean = False

            If Parameters.UR0250.Settings.InventoryActiveModeValid(activeMode).Valid Then
                Dim value As Byte = Parameters.UR0250.Settings.InventoryActiveModeToByte(activeMode)
                If Not temporary Then
                    result = SetUM800LRegister(temporary, 18, value)
                Else
                    result = True
                End If

                If result Then
                    ' The byte is cast to UM800L.ActiveMode, so InventoryActiveModeToByte must
                    ' produce values that enum defines.
                    result = _um800l.SetActiveMode(CType(value, UM800L.ActiveMode))
                End If
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If

            If result Then
                If SettingsMemory(temporary) IsNot Nothing Then SettingsMemory(temporary).InventoryActiveMode = activeMode
            End If

            Return result
        End Function

        ''' <summary>
        ''' Reads register 18 even for temporary, so what it returns is the register value, not
        ''' necessarily the mode last applied through SetActiveMode.
        ''' </summary>
        Public Function GetInventoryActiveMode(ByVal temporary As Boolean) As Parameters.UR0250.ActiveMode
            Dim value As Byte = GetUM800LRegister(temporary, 18)
            Dim result As Parameters.UR0250.ActiveMode = Parameters.UR0250.Settings.ByteToInventoryActiveMode(value)

            If SettingsMemory(temporary) IsNot Nothing Then SettingsMemory(temporary).InventoryActiveMode = result

            Return result
        End Function

        ''' <summary>
        ''' Returns False without contacting the device when HasWiFi is False, and otherwise returns
        ''' the agent's result. Unlike the register setters, it leaves the settings caches
        ''' untouched. OnWriteOtherSettings is its caller.
        ''' </summary>
        Private Function SetRemoteHost(ByVal connectTimeout200Ms As Integer, ByVal iPEndPoint As IPEndPoint) As Boolean
            Dim result As Boolean = False

            If HasWiFi Then
                result = _remoteHostAgent.SetRemoteHost(connectTimeout200Ms, iPEndPoint)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Passes 3 as connectTimeout200Ms to the main overload.
        ''' </summary>
        Private Function SetRemoteHost(ByVal iPEndPoint As IPEndPoint) As Boolean
            Return SetRemoteHost(3, iPEndPoint)
        End Function

        ''' <summary>
        ''' Returns Nothing on a reader without WiFi. OnReadOtherSettings stores the result as it
        ''' is, so RemoteHost can end up Nothing.
        ''' </summary>
        Private Function GetRemoteHost() As IPEndPoint
            Dim result As IPEndPoint = Nothing

            If HasWiFi Then
                result = _remoteHostAgent.GetRemoteHost()
            End If

            Return result
        End Function

        ''' <summary>
        ''' A Nothing result comes either from a reader without WiFi or from the agent itself.
        ''' Callers cannot tell the two apart.
        ''' </summary>
        Public Function GetWiFiMacAddress() As String
            If HasWiFi Then
                Return _wifiAgent.GetWiFiMacAddress()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' WiFi settings are not split by store. After a successful write, the same object goes
        ''' into both the persistent and the temporary cache, each only if it has been loaded. The
        ''' caches then hold the caller's object reference rather than a copy.
        ''' </summary>
        Private Function SetWiFiSettings(ByVal wifi As Parameters.WiFiSettings) As Boolean
            Dim result As Boolean = False

            If HasWiFi Then
                result = _wifiAgent.SetWiFiSettings(wifi)
                If result Then
                    If SettingsMemory(False) IsNot Nothing Then SettingsMemory(False).WiFi = wifi
                    If SettingsMemory(True) IsNot Nothing Then SettingsMemory(True).WiFi = wifi
                End If
            Else
                result = False
            End If

            Return result
        End Function

        ''' <summary>
        ''' Still called by OnReadOtherSettings. It stores the agent's result in both caches even
        ''' when that result is Nothing.
        ''' </summary>
        <Obsolete()>
        Private Function GetWiFiSettings() As Parameters.WiFiSettings
            If HasWiFi Then
                Dim wifi As Parameters.WiFiSettings = _wifiAgent.GetWiFiSettings()
                If SettingsMemory(False) IsNot Nothing Then SettingsMemory(False).WiFi = wifi
                If SettingsMemory(True) IsNot Nothing Then SettingsMemory(True).WiFi = wifi
                Return wifi
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Wraps the SSID and password in a new WiFiSettings and defers to the main overload, so
        ''' the HasWiFi and caching rules are the same.
        ''' </summary>
        <Obsolete()>
        Private Function SetWiFiSettings(ByVal ssid As String, ByVal password As String) As Boolean
            Return SetWiFiSettings(New Parameters.WiFiSettings(ssid, password))
        End Function

        ''' <summary>
        ''' Builds WiFiSettings with explicit IP, gateway and subnet mask values, then uses the same
        ''' single write path as the other overloads.
        ''' </summary>
        <Obsolete()>
        Private Function SetWiFiSettings(ByVal ssid As String, ByVal password As String, ByVal ip As IPAddress, ByVal gateway As IPAddress, ByVal subnetMask As IPAddress) As Boolean
            Return SetWiFiSettings(New Parameters.WiFiSettings(ssid, password, ip, gateway, subnetMask))
        End Function

        ''' <summary>
        ''' Returns Nothing when HasWiFi is False; otherwise returns the agent's list as it stands.
        ''' </summary>
        Public Function GetWiFiApList() As List(Of String)
            If HasWiFi Then
                Return _wifiAgent.GetWiFiApList()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Follows the same HasWiFi rule, returning WiFiAp entries instead of plain strings.
        ''' </summary>
        Public Function GetWiFiApDetailList() As List(Of WiFiAp)
            If HasWiFi Then
                Return _wifiAgent.GetWiFiApDetailList()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Returns Nothing on a reader without WiFi, without contacting the device.
        ''' </summary>
        Public Function GetIpAddress() As IPAddress
            If HasWiFi Then
                Return _wifiAgent.GetIpAddress()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' BLE getters return Nothing when HasBle is False, the same way the WiFi getters handle a
        ''' reader without WiFi.
        ''' </summary>
        Public Function GetBleMacAddress() As String
            If HasBle Then
                Return _bleAgent.GetBleMacAddress()
            Else
                Return Nothing
            End If
        End Function

        Public Function GetBleRomVersion() As String
            If HasBle Then
                Return _bleAgent.GetBleRomVersion()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Called by OnWriteOtherSettings. After a successful write it sets the name inside the BLE
        ''' object of each loaded cache, which requires that cache's BLE to be non-Nothing.
        ''' </summary>
        <Obsolete()>
        Private Function SetBleDeviceName(ByVal name As String) As Boolean
            Dim result As Boolean = False

            If HasBle Then
                result = _bleAgent.SetBleDeviceName(name)
                If result Then
                    If SettingsMemory(False) IsNot Nothing Then SettingsMemory(False).BLE.Name = name
                    If SettingsMemory(True) IsNot Nothing Then SettingsMemory(True).BLE.Name = name
                End If
            Else
                result = False
            End If

            Return result
        End Function

        ''' <summary>
        ''' Returns Nothing on a reader without BLE; otherwise returns the agent's reply.
        ''' </summary>
        <Obsolete()>
        Private Function GetBleDeviceName() As String
            If HasBle Then
                Return _bleAgent.GetBleDeviceName()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Keeps the temporary buzzer mode at OFF while the base class writes all settings, then
        ''' writes the chosen mode back. The return value is only the base write's result; the
        ''' outcomes of the two buzzer writes are not included.
        ''' </summary>
        Public Overloads Function SetAllSettings(ByVal temporary As Boolean, ByVal newSettings As Parameters.UR0250.Settings) As Boolean
            Dim buzzerMode As Parameters.UR0250.BuzzerOperationMode = Parameters.UR0250.BuzzerOperationMode.OFF
            Dim buzzerTurnedOff As Boolean = False

            ' For a temporary write, the mode restored afterwards is the new settings' mode, so it
            ' is the one left active. For a persistent write, the current temporary mode is kept,
            ' taken from the temporary cache or, if none is loaded, read from register 10.
            If temporary Then
                buzzerMode = newSettings.BuzzerOperationMode
            Else
                If SettingsMemory(True) IsNot Nothing Then
                    buzzerMode = SettingsMemory(True).BuzzerOperationMode
                Else
                    buzzerMode = GetBuzzerOperationMode(True)
                End If
            End If

            ' The buzzer is touched only when the chosen mode's numeric value is not 0, and always
            ' in the temporary store. Example: a persistent write with a temporary mode of value 2
            ' writes OFF, runs the base write, then writes 2 back. A mode of value 0 makes no
            ' buzzer writes at all.
            If buzzerMode <> 0 Then
                SetBuzzerOperationMode(True, Parameters.UR0250.BuzzerOperationMode.OFF)
                buzzerTurnedOff = True
            End If

            Dim result As Boolean = MyBase.SetAllSettings(temporary, newSettings)

            If buzzerTurnedOff Then
                SetBuzzerOperationMode(True, buzzerMode)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Returns the base result cast to UR0250 Settings. A Nothing from the base passes through
        ''' as Nothing.
        ''' </summary>
        Public Shadows Function GetAllSettings(ByVal temporary As Boolean, Optional ByVal forceRead As Boolean = False) As Parameters.UR0250.Settings
            Dim settings As Parameters.SettingsBase = MyBase.GetAllSettings(temporary, forceRead)
            Return CType(settings, Parameters.UR0250.Settings)
        End Function
#End Region 'Public Methods

        ''' <summary>
        ''' Handles only GPIO-source device events and ignores every other source.
        ''' </summary>
        Private Sub _um800l_OnDeviceEvent(sender As Object, deviceEvent As DeviceEventArgsBase) Handles _um800l.OnDeviceEvent
            If deviceEvent.SourceID = DeviceEventArgsBase.DeviceSourceIDConstants.GPIO Then
                Dim gpioArg As GPIOStatusChangedArgs = CType(deviceEvent, GPIOStatusChangedArgs)

                ' Always reports Input_Pin_0, the single input that GetIOState also exposes.
                Dim IONum As Parameters.UR0250.IONumber = Parameters.UR0250.IONumber.Input_Pin_0

                ' The pin level is bit 4 of Status. For example, Status &H10 gives 1, and &H2F
                ' gives 0 because &H2F >> 4 is 2 and 2 And 1 is 0. The resulting 0 or 1 is cast
                ' straight to IOState.
                Dim IOState As Parameters.IOState = CType((gpioArg.Status >> 4) And &H1, Parameters.IOState)
                Dim ioe As New Parameters.UR0250.IOEventArgs(IONum, IOState)

                ' Passes on the sender of the device event rather than this reader object.
                RaiseEvent OnIOStateChanged(sender, ioe)
            End If
        End Sub

        ''' <summary>
        ''' Runs every check even after one fails, raising one ERR_PARAM per failed check with that
        ''' check's message. A single call can therefore raise several errors, and it returns False
        ''' if any check failed. The cast requires newSettings to be a UR0250 Settings.
        ''' </summary>
        Protected Overrides Function CheckSettingsValid(ByVal newSettings As Parameters.SettingsBase) As Boolean
            Dim valid As Boolean = True
            Dim validResult As CheckValidResult = Nothing

            Dim setting As Parameters.UR0250.Settings = CType(newSettings, Parameters.UR0250.Settings)

            '' Check RF Power
            validResult = Parameters.UR0250.Settings.RfPowerValid(setting.RfPower)
            ' Every block below follows the same pattern: a failed check clears valid and reports
            ' its own message, but later checks still run.
            If Not validResult.Valid Then
                valid = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, validResult.ErrorMessage))
            End If

            '' Check Rf Sensitivity
            validResult = Parameters.UR0250.Settings.RfSensitivityValid(setting.RfSensitivity)
            If Not validResult.Valid Then
                valid = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, validResult.ErrorMessage))
            End If

            '' Check Q Value
            validResult = Parameters.UR0250.Settings.QValueValid(setting.QValue)
            If Not validResult.Valid Then
                valid = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, validResult.ErrorMessage))
            End If

            '' Check Session
            validResult = Parameters.UR0250.Settings.SessionValid(setting.Session)
            If Not validResult.Valid Then
                valid = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, validResult.ErrorMessage))
            End If


            '' Check Target
            validResult = Parameters.UR0250.Settings.TargetValid(setting.Target)
            If Not validResult.Valid Then
                valid = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, validResult.ErrorMessage))
            End If

            '' Check Session and Target
            validResult = Parameters.UR0250.Settings.SessionAndTargetValid(setting.Session, setting.Target)
            ' The pair can be rejected even when session and target each passed their own checks
            ' above.
            If Not validResult.Valid Then
                valid = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, validResult.ErrorMessage))
            End If


            '' Check TagRemovedThreshold
            validResult = Parameters.UR0250.Settings.TagRemovedThresholdValid(setting.TagRemovedThreshold)
            If Not validResult.Valid Then
                valid = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, validResult.ErrorMessage))
            End If

            '' Check InventoryRoundInterval
            validResult = Parameters.UR0250.Settings.InventoryRoundIntervalValid(setting.InventoryRoundInterval)
            If Not validResult.Valid Then
                valid = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, validResult.ErrorMessage))
            End If

            '' Check RxDecode
            validResult = Parameters.UR0250.Settings.RxDecodeValid(setting.RxDecode)
            If Not validResult.Valid Then
                valid = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, validResult.ErrorMessage))
            End If

            '' Check LinkFrequency
            validResult = Parameters.UR0250.Settings.LinkFrequencyValid(setting.LinkFrequency)
            If Not validResult.Valid Then
                valid = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, validResult.ErrorMessage))
            End If

            '' Check EventType
            '' Phantom property, need combined with output interface to check
            validResult = Parameters.UR0250.Settings.EventTypeValid(setting.EventType, setting.OutputInterface)
            ' Because OutputInterface feeds this check, an invalid OutputInterface can cause a
            ' failure both here and in its own check further down.
            If Not validResult.Valid Then
                valid = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, validResult.ErrorMessage))
            End If


            '' Check InventoryActiveMode
            validResult = Parameters.UR0250.Settings.InventoryActiveModeValid(setting.InventoryActiveMode)
            If Not validResult.Valid Then
                valid = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, validResult.ErrorMessage))
            End If

            '' Check BuzzerOperationMode
            validResult = Parameters.UR0250.Settings.BuzzerOperationModeValid(setting.BuzzerOperationMode)
            If Not validResult.Valid Then
                valid = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, validResult.ErrorMessage))
            End If


            '' Check TagPresentedRepeatInterval
            validResult = Parameters.UR0250.Settings.TagPresentedRepeatIntervalValid(setting.TagPresentedRepeatInterval)
            If Not validResult.Valid Then
                valid = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, validResult.ErrorMessage))
            End If

            '' Check Output Interface
            validResult = Parameters.UR0250.Settings.OutputInterfaceValid(setting.OutputInterface)
            If Not validResult.Valid Then
                valid = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, validResult.ErrorMessage))
            End If

            '' Check Scan Mode
            validResult = Parameters.UR0250.Settings.ScanModeValid(setting.ScanMode)
            If Not validResult.Valid Then
                valid = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, validResult.ErrorMessage))
            End If

            '' Check Trigger Type
            validResult = Parameters.UR0250.Settings.TriggerTypeValid(setting.TriggerType)
            If Not validResult.Valid Then
                valid = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, validResult.ErrorMessage))
            End If


            ' True only when no check above failed.
            Return valid
        End Function

        ''' <summary>
        ''' Writes only the non-register settings that differ from the persistent cache. If no
        ''' persistent cache is loaded, nothing is written and True is returned. Each step runs only
        ''' while result is still True, so the first failing step skips the rest and its False is
        ''' returned.
        ''' </summary>
        Protected Overrides Function OnWriteOtherSettings(ByVal newSettings As Parameters.SettingsBase) As Boolean
            Dim result As Boolean = True
            Dim setting As Parameters.UR0250.Settings = CType(newSettings, Parameters.UR0250.Settings)
            Dim original As Parameters.UR0250.Settings = Me.SettingsMemory(False)

            If original IsNot Nothing Then

                '' Set Remote Host
                If result AndAlso HasWiFi Then
                    ' The remote host is written only when RemoteHostEqual reports a difference
                    ' from the cached value.
                    If Not RemoteHostEqual(setting.RemoteHost, original.RemoteHost) Then
                        result = SetRemoteHost(setting.RemoteHost)
                    End If

                    '' Set WiFi
                    If result AndAlso setting.WiFi IsNot Nothing AndAlso original.WiFi IsNot Nothing Then
                        If Not setting.WiFi.ValuesEqual(original.WiFi) Then
                            result = SetWiFiSettings(setting.WiFi)
                        End If
                    End If
                End If

                '' Set BLE Settings
                If result AndAlso HasBle Then
                    ' The whole BLE object is compared, but when any compared value differs only
                    ' its name is sent to the device.
                    If setting.BLE IsNot Nothing AndAlso original.BLE IsNot Nothing Then
                        If Not setting.BLE.ValuesEqual(original.BLE) Then
                            result = SetBleDeviceName(setting.BLE.Name)
                        End If
                    End If

                End If

            End If

            Return result
        End Function

        ''' <summary>
        ''' Fills the remote host, WiFi and BLE fields of settings from the device for whichever
        ''' radios are present. result is never set to False here, so the method returns True.
        ''' </summary>
        Protected Overrides Function OnReadOtherSettings(ByVal settings As Parameters.SettingsBase) As Boolean
            Dim result As Boolean = True

            Dim setting As Parameters.UR0250.Settings = CType(settings, Parameters.UR0250.Settings)

            '' Read Remote Host
            If result AndAlso HasWiFi Then
                ' On a reader without WiFi, RemoteHost and WiFi keep whatever values settings
                ' already held.
                setting.RemoteHost = GetRemoteHost()

                '' Read WiFi Settings Info
                setting.WiFi = GetWiFiSettings()
                If setting.WiFi Is Nothing Then
                End If
            End If

            '' Read BLE Settings
            If result AndAlso HasBle Then
                ' BLE values come straight from the agent's GetBleSettings, not from the obsolete
                ' name getter.
                setting.BLE = _bleAgent.GetBleSettings()

                If setting.BLE Is Nothing Then
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Sizes the new settings to EEPROMLength and hands the raw bytes to the settings object,
        ''' which fills its own properties from them.
        ''' </summary>
        Protected Overrides Function CreateSettingsWithBytes(ByVal eepromBytes() As Byte) As Parameters.SettingsBase
            Dim setting As New Parameters.UR0250.Settings(EEPROMLength)
            setting.SetAllPropertiesWithEEPROMBytesInternal(eepromBytes)

            Return setting
        End Function

        ''' <summary>
        ''' Returns a new Settings object filled by SetValueWithAnother rather than newSettings
        ''' itself.
        ''' </summary>
        Protected Overrides Function CreateSettingsClone(ByVal newSettings As Parameters.SettingsBase) As Parameters.SettingsBase
            Dim setting As New Parameters.UR0250.Settings(EEPROMLength)
            setting.SetValueWithAnother(newSettings)

            Return setting
        End Function

        ''' <summary>
        ''' Copies only InventoryActiveMode from the original register settings into the current
        ''' ones, leaving every other field as it is. Both arguments must be UR0250 Settings or the
        ''' casts throw.
        ''' </summary>
        Protected Overrides Sub ReverseInventoryMode(ByVal registerSettingsNow As Parameters.SettingsBase, ByVal registerSettingsOriginal As Parameters.SettingsBase)
            CType(registerSettingsNow, Parameters.UR0250.Settings).InventoryActiveMode = _
                CType(registerSettingsOriginal, Parameters.UR0250.Settings).InventoryActiveMode
        End Sub

        ''' <summary>
        ''' Builds a Settings object of the same EEPROMLength size as the other factories, with no
        ''' values read from the device.
        ''' </summary>
        Protected Overrides Function CreateEmptySettings() As Parameters.SettingsBase
            Return New Parameters.UR0250.Settings(EEPROMLength)
        End Function
#End Region


    End Class

End Namespace
