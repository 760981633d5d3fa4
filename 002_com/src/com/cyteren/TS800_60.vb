Imports com.cyteren.Parameters
Imports com.cyteren.Extensions

Namespace com.cyteren
    ''' <summary>
    ''' Device driver that adds this reader's own behaviour on top of UHF. The constructor builds
    ''' one agent per feature area over the shared _um800l link, and most public calls pass straight
    ''' to them. The class keeps two cached Settings objects, temporary and persistent, in step
    ''' after each successful read or write. It also supplies the settings hooks that are declared
    ''' as overrides. Wi-Fi and BLE calls check HasWiFi and HasBle first and return Nothing or False
    ''' when the feature is missing, without raising an error.
    ''' </summary>
    Public Class TS800_60
        Inherits UHF

#Region "Properties, Local variables"
        ''' <summary>
        ''' Raised from the device-event handler at the end of this class when the link reports a
        ''' GPIO change. The sender passed on is the one received from _um800l, not this instance.
        ''' </summary>
        Public Event OnIOStateChanged(sender As Object, ioEventArgs As com.cyteren.Parameters.TS800_60.IOEventArgs)
        ''' <summary>
        ''' The agent fields below are set once in the constructor and all bound to the same
        ''' _um800l. Each is also held in _agents, so their error events can be wired in one loop.
        ''' </summary>
        Private _ioAgent As IoStateTS800Series = Nothing
        Private _controlBuzzerAgent As ControlBuzzerCommon = Nothing
        Private _commandTriggerStateAgent As CommandTriggerState = Nothing
        Private _tagAccessAgent As TagAccess = Nothing
        Private _remoteHostAgent As RemoteHostCommon = Nothing
        Private _wifiAgent As WiFiCommon = Nothing
        Private _bleAgent As BleCommon = Nothing

#End Region ' Properties, Local variables

#Region "Constructors"
        ''' <summary>
        ''' Initial an instance of TS800_60
        ''' </summary>
        ''' <param name="timeout">Command timeout unit is second</param>
        ''' <param name="retryTimes">Command retry times</param>
        ''' <remarks></remarks>
        Public Sub New(timeout As Int32, retryTimes As Int32)
            ' VB requires MyBase.New to come first. Every agent built below is then handed the
            ' same _um800l, so all commands travel over one link.
            MyBase.New(timeout, retryTimes)

            ' The tag access agent is added to _agents first, so it is the first one the
            ' error-wiring loop visits.
            _tagAccessAgent = New TagAccess(Me._um800l)
            _agents.Add(_tagAccessAgent)

            _ioAgent = New IoStateTS800Series(Me._um800l)
            _agents.Add(_ioAgent)
            _controlBuzzerAgent = New ControlBuzzerCommon(Me._um800l)
            _agents.Add(_controlBuzzerAgent)
            _commandTriggerStateAgent = New CommandTriggerState(Me._um800l)
            _agents.Add(_commandTriggerStateAgent)
            _remoteHostAgent = New RemoteHostCommon(Me._um800l)
            _agents.Add(_remoteHostAgent)
            _wifiAgent = New WiFiCommon(Me._um800l)
            _agents.Add(_wifiAgent)
            _bleAgent = New BleCommon(Me._um800l)
            _agents.Add(_bleAgent)



            ' Each agent's OnError goes straight to RaiseOnError with that agent's own arguments.
            ' OnUM800LError is caught by a lambda that drops whatever the agent passes and always
            ' reports code 0. Callers therefore cannot tell which agent raised that event, or why,
            ' from the event alone.
            For Each agent In _agents
                AddHandler agent.OnError, AddressOf RaiseOnError
                AddHandler agent.OnUM800LError, Sub() RaiseUM800LError(0)
            Next
        End Sub

        ''' <summary>
        ''' Initial an instance of TS800_60, set 5 second timeout and 1 retry times by default
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            Me.New(5, 1)
        End Sub
#End Region ' Constructors

#Region "Internal Functions"
        ''' <summary>
        ''' Start offset of the settings block. EEPROMLength below gives its size.
        ''' </summary>
        Protected Overrides ReadOnly Property EEPROMStartAddress As Int32
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' This value is passed to every TS800_60.Settings constructor in this class (clone, parse
        ''' and empty), so all three agree on the block size.
        ''' </summary>
        Protected Overrides ReadOnly Property EEPROMLength As Int32
            Get
                Return 288
            End Get
        End Property

        ''' <summary>
        ''' Typed view of the base cache: True selects the temporary copy and False the persistent
        ''' one. Either may be Nothing, which is why every writer below checks before assigning.
        ''' </summary>
        Private ReadOnly Property SettingsMemory(temporary As Boolean) As Parameters.TS800_60.Settings
            Get
                Return MyBase.m_SettingsMemory(temporary)
            End Get
        End Property
#End Region

#Region "TS800_Series-only Functions"
        ''' <summary>
        ''' Pass-through: the result and any error events come from the IO agent, and nothing is
        ''' cached.
        ''' </summary>
        Public Function SetIOState(ioNumber As Parameters.TS800_60.IONumber, ioState As Parameters.IOState) As Boolean

            Return _ioAgent.SetIOState(ioNumber, ioState)
        End Function

        Public Function GetIOState() As Parameters.TS800_60.GPIOState

            ' The agent's raw state is repackaged into a GPIOState built from output pins 0, 1 and
            ' 2 and input pin 0. The method returns Nothing when the agent returns Nothing.
            Dim ioStateOri = _ioAgent.GetIOState()
            Dim state As Parameters.TS800_60.GPIOState = Nothing
            If ioStateOri IsNot Nothing Then
                ' Requires the raw state to hold at least three outputs and one input, because
                ' fixed indexes are read.
                state = New Parameters.TS800_60.GPIOState(ioStateOri.Outputs(0), ioStateOri.Outputs(1), ioStateOri.Outputs(2), ioStateOri.Inputs(0))
            End If

            Return state
        End Function

        ''' <summary>
        ''' Pass-through: the buzzer action goes straight to the agent, and nothing is cached.
        ''' </summary>
        Public Function ControlBuzzer(buzzerAction As Parameters.TS800_60.BuzzerAction) As Boolean

            Return _controlBuzzerAgent.ControlBuzzer(buzzerAction)
        End Function

        ''' <summary>
        ''' Set and get of the command trigger state are both pass-throughs. No cache holds this
        ''' value.
        ''' </summary>
        Public Function SetCommandTriggerState(state As Parameters.TS800_60.State) As Boolean

            Return _commandTriggerStateAgent.SetCommandTriggerState(state)
        End Function

        Public Function GetCommandTriggerState() As Parameters.TS800_60.State

            Return _commandTriggerStateAgent.GetCommandTriggerState()
        End Function

        ''' <summary>
        ''' Validates the mode first; an invalid mode raises ERR_PARAM and returns False. A
        ''' persistent change writes register &amp;H12, and the live SetActiveMode call runs only if
        ''' that write succeeded. A temporary change skips the register and goes straight to the
        ''' live call. The cache for the chosen flag is updated only after the live call succeeds,
        ''' so a failed step leaves the cache as it was.
        ''' </summary>
        Public Function SetInventoryActiveMode(temporary As Boolean, activeMode As Parameters.TS800_60.ActiveMode) As Boolean

            Dim ret As Boolean = False
            Dim checkResult = Parameters.TS800_60.Settings.InventoryActiveModeValid(activeMode)
            If checkResult.Valid Then
                Dim byteValue As Byte = Parameters.TS800_60.Settings.InventoryActiveModeToByte(activeMode)
                If Not temporary Then
                    ret = SetUM800LRegister(temporary, &H12, byteValue)
                Else
                    ret = True
                End If

                If ret Then
                    ' Reached on both paths: after a successful register write, or at once when
                    ' temporary is True because ret was preset.
                    ret = Me._um800l.SetActiveMode(byteValue)
                End If
            Else
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, ""))
            End If
            If ret Then
                If Me.SettingsMemory(temporary) IsNot Nothing Then
                    Me.SettingsMemory(temporary).InventoryActiveMode = activeMode
                End If
            End If
            Return ret
        End Function

        ''' <summary>
        ''' Writes register &amp;HA through SetUM800LRegister, passing the temporary flag through.
        ''' On success it copies the new mode into the matching cache. SetAllSettings uses this to
        ''' silence the buzzer around a bulk write.
        ''' </summary>
        Friend Function [SetBuzzerOperationMode](temporary As Boolean, buzzerOperationMode As Parameters.TS800_60.BuzzerOperationMode) As Boolean

            Dim ret As Boolean = False
            Dim checkResult = Parameters.TS800_60.Settings.BuzzerOperationModeValid(buzzerOperationMode)
            If checkResult.Valid Then
                Dim byteValue As Byte = Parameters.TS800_60.Settings.BuzzerOperationModeToByte(buzzerOperationMode)
                ret = Me.SetUM800LRegister(temporary, &HA, byteValue)
            Else
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, ""))
            End If
            If ret Then
                If Me.SettingsMemory(temporary) IsNot Nothing Then
                    Me.SettingsMemory(temporary).BuzzerOperationMode = buzzerOperationMode
                End If
            End If
            Return ret
        End Function

        ''' <summary>
        ''' Reads register &amp;HA for the given flag and converts the byte with
        ''' ByteToBuzzerOperationMode. The result is stored in the matching cache before it is
        ''' returned. SetAllSettings calls this with True when no temporary cache exists.
        ''' </summary>
        Friend Function [GetBuzzerOperationMode](temporary As Boolean) As Parameters.TS800_60.BuzzerOperationMode

            Dim value As Byte = Me.GetUM800LRegister(temporary, &HA)
            Dim buzzerOperationMode As Parameters.TS800_60.BuzzerOperationMode = Parameters.TS800_60.Settings.ByteToBuzzerOperationMode(value)

            If Me.SettingsMemory(temporary) IsNot Nothing Then
                Me.SettingsMemory(temporary).BuzzerOperationMode = buzzerOperationMode
            End If

            Return buzzerOperationMode
        End Function

        ''' <summary>
        ''' Read tag data in connected tag
        ''' </summary>
        ''' <param name="hexAccessPassword"></param>
        ''' <param name="memoryBank"></param>
        ''' <param name="startWordAddress"></param>
        ''' <param name="readLength"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ReadTag(hexAccessPassword As String, memoryBank As Parameters.MemoryBank, startWordAddress As Int32, readLength As Int32) As Byte()

            ' This overload has no selector, so it acts on the tag in the field. The bytes and any
            ' error events come from the tag access agent.
            Return _tagAccessAgent.ReadTag(hexAccessPassword, memoryBank, startWordAddress, readLength)
        End Function

        ''' <summary>
        ''' Read tag data in designed tag
        ''' </summary>
        ''' <param name="hexSelectedPcEpc"></param>
        ''' <param name="hexAccessPassword"></param>
        ''' <param name="memoryBank"></param>
        ''' <param name="startWordAddress"></param>
        ''' <param name="readLength"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ReadTag(hexSelectedPcEpc As String, hexAccessPassword As String, memoryBank As Parameters.MemoryBank, startWordAddress As Int32, readLength As Int32) As Byte()

            ' Same read, but hexSelectedPcEpc names the tag to address.
            Return _tagAccessAgent.ReadTag(hexSelectedPcEpc, hexAccessPassword, memoryBank, startWordAddress, readLength)
        End Function

        ''' <summary>
        ''' Write tag data in connected tag
        ''' </summary>
        ''' <param name="hexAccessPassword"></param>
        ''' <param name="memoryBank"></param>
        ''' <param name="startWordAddress"></param>
        ''' <param name="data"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function WriteTag(hexAccessPassword As String, memoryBank As Parameters.MemoryBank, startWordAddress As Int32, data As Byte()) As Boolean

            ' Write without a selector. The agent does the word addressing and reports errors.
            Return _tagAccessAgent.WriteTag(hexAccessPassword, memoryBank, startWordAddress, data)
        End Function

        ''' <summary>
        ''' Write tag data in designed tag
        ''' </summary>
        ''' <param name="hexSelectedPcEpc"></param>
        ''' <param name="hexAccessPassword"></param>
        ''' <param name="memoryBank"></param>
        ''' <param name="startWordAddress"></param>
        ''' <param name="data"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function WriteTag(hexSelectedPcEpc As String, hexAccessPassword As String, memoryBank As Parameters.MemoryBank, startWordAddress As Int32, data As Byte()) As Boolean

            ' Write addressed to the tag named by hexSelectedPcEpc.
            Return _tagAccessAgent.WriteTag(hexSelectedPcEpc, hexAccessPassword, memoryBank, startWordAddress, data)
        End Function

        ''' <summary>
        ''' Use WriteTag instead, will do all code change to WriteTag
        ''' </summary>
        ''' <param name="hexAccessPassword"></param>
        ''' <param name="epcData"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function WriteEPC(hexAccessPassword As String, epcData() As Byte) As Boolean

            ' Pass-through to the agent's EPC write for the tag in the field.
            Return _tagAccessAgent.WriteEPC(hexAccessPassword, epcData)
        End Function

        ''' <summary>
        ''' Use WriteTag instead, will do all code change to WriteTag
        ''' </summary>
        ''' <param name="hexSelectedPcEpc"></param>
        ''' <param name="hexAccessPassword"></param>
        ''' <param name="epcData"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function WriteEPC(hexSelectedPcEpc As String, hexAccessPassword As String, epcData() As Byte) As Boolean

            ' EPC write addressed to the tag named by hexSelectedPcEpc.
            Return _tagAccessAgent.WriteEPC(hexSelectedPcEpc, hexAccessPassword, epcData)
        End Function

        ''' <summary>
        ''' The WriteTagEx overloads hand a typed payload (SGTIN_96, SGTIN_96_EAS, SGTIN_198 or
        ''' UDCTagData) to the agent. Each type has a selected-tag form and a form without
        ''' hexSelectedPcEpc. Encoding into tag memory happens in the agent.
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

        ''' <summary>
        ''' Each dictionary entry pairs a memory bank with the lock action to apply to it. This
        ''' overload also sends an access password.
        ''' </summary>
        Public Function LockTag(hexAccessPassword As String, lockInfos As Dictionary(Of Parameters.MemoryBank, Parameters.LockAction)) As Boolean

            Return _tagAccessAgent.LockTag(hexAccessPassword, lockInfos)
        End Function

        ''' <summary>
        ''' Same lock request without an access password.
        ''' </summary>
        Public Function LockTag(lockInfos As Dictionary(Of Parameters.MemoryBank, Parameters.LockAction)) As Boolean

            Return _tagAccessAgent.LockTag(lockInfos)
        End Function

        ''' <summary>
        ''' Kill using only the kill password.
        ''' </summary>
        Public Function KillTag(hexKillPassword As String) As Boolean

            Return _tagAccessAgent.KillTag(hexKillPassword)
        End Function

        ''' <summary>
        ''' Kill that also sends an access password.
        ''' </summary>
        Public Function KillTag(hexAccessPassword As String, hexKillPassword As String) As Boolean

            Return _tagAccessAgent.KillTag(hexAccessPassword, hexKillPassword)
        End Function

        ''' <summary>
        ''' The privacy calls always address a tag through hexSelectedPcEpc. They go straight to the
        ''' agent, and nothing is cached.
        ''' </summary>
        Public Function SetTagPrivacyUntraceable(hexSelectedPcEpc As String, hexAccessPassword As String, untraceableInfo As Parameters.UntraceableInfo) As Boolean

            Return _tagAccessAgent.SetTagPrivacyUntraceable(hexSelectedPcEpc, hexAccessPassword, untraceableInfo)
        End Function

        ''' <summary>
        ''' Writes the ImpinjQtWrite values to the selected tag.
        ''' </summary>
        Public Function SetTagPrivacyImpinjQt(hexSelectedPcEpc As String, hexAccessPassword As String, impinjQt As Parameters.ImpinjQtWrite) As Boolean

            Return _tagAccessAgent.SetTagPrivacyImpinjQt(hexSelectedPcEpc, hexAccessPassword, impinjQt)
        End Function

        ''' <summary>
        ''' Reads the selected tag's ImpinjQtConfig back through the agent.
        ''' </summary>
        Public Function GetTagPrivacyImpinjQt(hexSelectedPcEpc As String, hexAccessPassword As String) As Parameters.ImpinjQtConfig

            Return _tagAccessAgent.GetTagPrivacyImpinjQt(hexSelectedPcEpc, hexAccessPassword)
        End Function

        ''' <summary>
        ''' Short-range privacy setting for the selected tag, passed through unchanged.
        ''' </summary>
        Public Function SetTagPrivacyImpinjShortRange(hexSelectedPcEpc As String, hexAccessPassword As String, impinjShortRange As Parameters.ImpinjShortRange) As Boolean

            Return _tagAccessAgent.SetTagPrivacyImpinjShortRange(hexSelectedPcEpc, hexAccessPassword, impinjShortRange)
        End Function

        ''' <summary>
        ''' Validates the password, converts it with TagProtectionAccessPasswordToBytes and writes
        ''' device data item &amp;H5; an invalid value raises ERR_PARAM and returns False. This item
        ''' has no temporary variant here, so on success both caches get the caller's own array.
        ''' Later changes the caller makes to that array therefore show up in the caches.
        ''' </summary>
        Friend Function SetTagProtectionAccessPassword(tagProtectionAccessPassword As Byte()) As Boolean

            Dim ret As Boolean = False
            Dim checkResult = Parameters.TS800_60.Settings.TagProtectionAccessPasswordValid(tagProtectionAccessPassword)
            If checkResult.Valid Then
                Dim data As Byte() = Parameters.TS800_60.Settings.TagProtectionAccessPasswordToBytes(tagProtectionAccessPassword)
                ret = Me._um800l.SetDeviceData(&H5, data)
            Else
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, ""))
            End If

            If ret Then
                If Me.SettingsMemory(False) IsNot Nothing Then
                    Me.SettingsMemory(False).TagProtectionAccessPassword = tagProtectionAccessPassword
                End If
                If Me.SettingsMemory(True) IsNot Nothing Then
                    Me.SettingsMemory(True).TagProtectionAccessPassword = tagProtectionAccessPassword
                End If
            End If
            Return ret
        End Function

        ''' <summary>
        ''' Reads device data item &amp;H5 and clones its bytes, so the caches do not share the
        ''' array held by the DeviceData result. The same clone goes into both caches and is
        ''' returned. When the read gives no data, it returns Nothing and leaves the caches
        ''' untouched, and OnReadOtherSettings treats that as a failure.
        ''' </summary>
        Friend Function GetTagProtectionAccessPassword() As Byte()

            Dim tagProtectionState As String = ""
            Dim result As UM800L.DeviceData = _um800l.GetDeviceData(&H5)
            Dim tagProtectionAccessPassword As Byte() = Nothing
            If result IsNot Nothing AndAlso result.Datas IsNot Nothing Then
                tagProtectionAccessPassword = CType(result.Datas.Clone(), Byte())
                If Me.SettingsMemory(False) IsNot Nothing Then
                    Me.SettingsMemory(False).TagProtectionAccessPassword = tagProtectionAccessPassword
                End If
                If Me.SettingsMemory(True) IsNot Nothing Then
                    Me.SettingsMemory(True).TagProtectionAccessPassword = tagProtectionAccessPassword
                End If
            End If
            Return tagProtectionAccessPassword
        End Function

        ''' <summary>
        ''' Without Wi-Fi this returns False and raises no error event. connectTimeout200Ms counts
        ''' steps of 200 ms. On success both caches get the same iPEndPoint.
        ''' </summary>
        Public Function SetRemoteHost(connectTimeout200Ms As Int32, iPEndPoint As Net.IPEndPoint) As Boolean

            Dim ret As Boolean = False
            If Me.HasWiFi Then
                ret = Me._remoteHostAgent.SetRemoteHost(connectTimeout200Ms, iPEndPoint)
                If ret Then
                    If Me.SettingsMemory(False) IsNot Nothing Then
                        Me.SettingsMemory(False).RemoteHost = iPEndPoint
                    End If
                    If Me.SettingsMemory(True) IsNot Nothing Then
                        Me.SettingsMemory(True).RemoteHost = iPEndPoint
                    End If
                End If
            End If
            Return ret
        End Function

        ''' <summary>
        ''' Notice : A non-zero value for connectTimeout200Ms times 200ms will replace the original time.
        ''' </summary>
        ''' <param name="iPEndPoint"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function SetRemoteHost(iPEndPoint As Net.IPEndPoint) As Boolean

            ' Three steps: 3 × 200 ms = 600 ms. OnWriteOtherSettings uses this overload when the
            ' remote host differs from the cache.
            Return SetRemoteHost(3, iPEndPoint)
        End Function

        ''' <summary>
        ''' Returns Nothing when the device has no Wi-Fi. Nothing is cached here;
        ''' OnReadOtherSettings stores the result itself.
        ''' </summary>
        Friend Function GetRemoteHost() As Net.IPEndPoint

            Dim ipEndPoint As Net.IPEndPoint = Nothing
            If Me.HasWiFi Then
                ipEndPoint = Me._remoteHostAgent.GetRemoteHost()
            End If
            Return ipEndPoint
        End Function

        ''' <summary>
        ''' Returns Nothing when the device has no Wi-Fi. Otherwise the agent supplies the string.
        ''' </summary>
        Public Function GetWiFiMacAddress() As String

            If Me.HasWiFi Then
                Return Me._wifiAgent.GetWiFiMacAddress()
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' On success the same WiFiSettings object is stored in both caches. OnWriteOtherSettings
        ''' calls this when the Wi-Fi values differ from the persistent cache.
        ''' </summary>
        <Obsolete> _
        Friend Function SetWiFiSettings(wifi As Parameters.WiFiSettings) As Boolean

            Dim ret As Boolean = False
            If Me.HasWiFi Then
                ret = Me._wifiAgent.SetWiFiSettings(wifi)
                If ret Then
                    If Me.SettingsMemory(False) IsNot Nothing Then
                        Me.SettingsMemory(False).WiFi = wifi
                    End If
                    If Me.SettingsMemory(True) IsNot Nothing Then
                        Me.SettingsMemory(True).WiFi = wifi
                    End If
                End If
            Else
                ret = False
            End If
            Return ret
        End Function

        ''' <summary>
        ''' GetWiFiSettings won't solve SSID with Chinese
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Obsolete> _
        Friend Function GetWiFiSettings() As Parameters.WiFiSettings

            ' The agent's result is written into both caches even when it is Nothing, which clears
            ' any Wi-Fi settings cached before. OnReadOtherSettings calls this and accepts
            ' Nothing.
            If Me.HasWiFi Then
                Dim wifi = Me._wifiAgent.GetWiFiSettings()
                If Me.SettingsMemory(False) IsNot Nothing Then
                    Me.SettingsMemory(False).WiFi = wifi
                End If
                If Me.SettingsMemory(True) IsNot Nothing Then
                    Me.SettingsMemory(True).WiFi = wifi
                End If
                Return wifi
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Builds a WiFiSettings from SSID and password alone and goes through the object overload,
        ''' so the Wi-Fi check and the caching are the same.
        ''' </summary>
        <Obsolete> _
        Friend Function SetWiFiSettings(ssid As String, password As String) As Boolean

            Return SetWiFiSettings(New Parameters.WiFiSettings(ssid, password))
        End Function

        ''' <summary>
        ''' Same as above, adding a static IP address, gateway and subnet mask.
        ''' </summary>
        <Obsolete> _
        Friend Function SetWiFiSettings(ssid As String, password As String, ip As System.Net.IPAddress, gateway As System.Net.IPAddress, subnetMask As System.Net.IPAddress) As Boolean

            Return SetWiFiSettings(New Parameters.WiFiSettings(ssid, password, ip, gateway, subnetMask))
        End Function

        ''' <summary>
        ''' Returns Nothing without Wi-Fi; otherwise the agent's list is returned as is.
        ''' </summary>
        Public Function GetWiFiApList() As List(Of String)

            If Me.HasWiFi Then
                Return Me._wifiAgent.GetWiFiApList()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Detailed access point list. Like the plain list, it is Nothing when the device has no
        ''' Wi-Fi.
        ''' </summary>
        Public Function GetWiFiApDetailList() As List(Of WiFiAp)

            If Me.HasWiFi Then
                Return Me._wifiAgent.GetWiFiApDetailList()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Returns Nothing without Wi-Fi. The address comes from the agent and is not cached.
        ''' </summary>
        Public Function GetIpAddress() As Net.IPAddress

            If Me.HasWiFi Then
                Return Me._wifiAgent.GetIpAddress()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Returns Nothing when the device has no BLE, and so does the ROM version call below.
        ''' </summary>
        Public Function GetBleMacAddress() As String

            If Me.HasBle Then
                Return Me._bleAgent.GetBleMacAddress()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' The version string comes from the BLE agent and is not cached.
        ''' </summary>
        Public Function GetBleRomVersion() As String

            If Me.HasBle Then
                Return Me._bleAgent.GetBleRomVersion()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' On success the name is written into the BLE object of each non-Nothing cache. The other
        ''' fields of the cached BLE object are left as they are. OnWriteOtherSettings calls this
        ''' when BLE values differ.
        ''' </summary>
        <Obsolete> _
        Friend Function SetBleDeviceName(name As String) As Boolean

            Dim ret As Boolean = False
            If Me.HasBle Then
                ret = Me._bleAgent.SetBleDeviceName(name)
                If ret Then
                    If Me.SettingsMemory(False) IsNot Nothing AndAlso Me.SettingsMemory(False).BLE IsNot Nothing Then
                        Me.SettingsMemory(False).BLE.Name = name
                    End If
                    If Me.SettingsMemory(True) IsNot Nothing AndAlso Me.SettingsMemory(True).BLE IsNot Nothing Then
                        Me.SettingsMemory(True).BLE.Name = name
                    End If
                End If
            Else
                ret = False
            End If
            Return ret
        End Function

        ''' <summary>
        ''' Returns Nothing without BLE. Unlike GetWiFiSettings, it leaves the caches untouched.
        ''' </summary>
        <Obsolete> _
        Friend Function GetBleDeviceName() As String

            If Me.HasBle Then
                Return Me._bleAgent.GetBleDeviceName()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' This setting function will disable the auto gpio ouput first to avoid the auto gpio ouput has higher priority than gpio ouput after setting this setting.
        ''' </summary>
        ''' <param name="temporary"></param>
        ''' <param name="newSettings"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Function SetAllSettings(temporary As Boolean, newSettings As Parameters.TS800_60.Settings) As Boolean

            ' The mode to restore afterwards is the one that will be in force as temporary. For a
            ' temporary write that is the mode in newSettings. Otherwise it is the cached
            ' temporary mode or, when none is cached, the mode read from the device.
            Dim originalBuzzerControlMode As Parameters.TS800_60.BuzzerOperationMode = Parameters.TS800_60.BuzzerOperationMode.[OFF]
            Dim isSettingBuzzerOperationModeOFF As Boolean = False
            If temporary Then
                originalBuzzerControlMode = newSettings.BuzzerOperationMode
            Else
                If Me.SettingsMemory(True) IsNot Nothing Then
                    originalBuzzerControlMode = Me.SettingsMemory(True).BuzzerOperationMode
                Else
                    originalBuzzerControlMode = Me.GetBuzzerOperationMode(True)
                End If
            End If

            ' Only ON, PERIOD_4_SEC and PERIOD_ERROR_4_SEC trigger the switch. For example, a
            ' persistent write while the temporary mode is PERIOD_4_SEC sets OFF as temporary,
            ' does the write, then sets PERIOD_4_SEC back. Any other mode leaves the buzzer alone.
            If originalBuzzerControlMode = Parameters.TS800_60.BuzzerOperationMode.[ON] OrElse originalBuzzerControlMode = Parameters.TS800_60.BuzzerOperationMode.PERIOD_4_SEC OrElse originalBuzzerControlMode = Parameters.TS800_60.BuzzerOperationMode.PERIOD_ERROR_4_SEC Then
                Me.[SetBuzzerOperationMode](True, Parameters.TS800_60.BuzzerOperationMode.[OFF])
                isSettingBuzzerOperationModeOFF = True
            End If

            ' The bulk write is done by the base class, with the buzzer already off when needed.
            Dim ret As Boolean = MyBase.SetAllSettings(temporary, newSettings)

            ' If needed, revert the buzzer control mode
            If isSettingBuzzerOperationModeOFF Then
                ' The mode is restored whether or not the bulk write succeeded. The result of this
                ' call does not change ret.
                Me.[SetBuzzerOperationMode](True, originalBuzzerControlMode)
            End If

            Return ret
        End Function

        ''' <summary>
        ''' forceRead is passed through to the base. The cast gives Nothing when the base returns
        ''' Nothing.
        ''' </summary>
        Public Overloads Function GetAllSettings(temporary As Boolean, Optional forceRead As Boolean = False) As Parameters.TS800_60.Settings

            Dim settings As Parameters.SettingsBase = MyBase.GetAllSettings(temporary, forceRead)
            Return CType(settings, Parameters.TS800_60.Settings)
        End Function

        ''' <summary>
        ''' Needs an open connection; otherwise it raises ERR_GNETPLUS_PORTCLOSE and returns False.
        ''' It starts from the current settings, with temporary choosing the cache and no forced
        ''' read. It then sets the plain tag-presented event, limits the filter to RAW_DATA and
        ''' outputs PC and EPC, plus TID when OutputTID is set. The whole block is written to the
        ''' store temporary chooses.
        ''' </summary>
        Public Function SetOutputTagData(temporary As Boolean, data As Parameters.TS800_60.TagRawData) As Boolean

            Dim ret As Boolean = False
            If Not Me.IsConnected Then
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_GNETPLUS_PORTCLOSE, ""))
                Return False
            End If

            Dim settings = GetAllSettings(temporary, False)
            If settings IsNot Nothing Then
                ' OutputTID drives both the event and the memory selection below, so the two stay
                ' consistent.
                settings.EventType = New Parameters.TS800_60.TagPresentedEvent(data.OutputTagRemovalEvent, data.OutputTID)

                Dim FilterSetting As New HashSet(Of Parameters.TS800_60.TagDataEncodeType)
                FilterSetting.Add(Parameters.TS800_60.TagDataEncodeType.RAW_DATA)
                ' Replaces the filter set entirely, so any decoded types enabled before are
                ' dropped.
                settings.Filter = FilterSetting

                Dim tags As New HashSet(Of Parameters.TS800_60.MemoryBankSelection)
                tags.Add(Parameters.TS800_60.MemoryBankSelection.PC)
                tags.Add(Parameters.TS800_60.MemoryBankSelection.EPC)
                If data.OutputTID Then
                    tags.Add(Parameters.TS800_60.MemoryBankSelection.TID)
                End If
                settings.TagMemorySelection = tags

                ' When the settings cannot be read, ret stays False and no extra error is raised
                ' here.
                ret = SetAllSettings(temporary, settings)
            End If

            Return ret
        End Function

        ''' <summary>
        ''' Same connection check and settings read as the raw overload. One filter type is added
        ''' per enabled priority (UDC, EAN_UPC_EAS, EAN_UPC, RAW_DATA), the extended event type is
        ''' set, and the block is written as in the raw overload. With no priority enabled, the
        ''' filter becomes an empty set, which FilterValid then judges.
        ''' </summary>
        Public Function SetOutputTagData(temporary As Boolean, data As Parameters.TS800_60.TagDecodedData) As Boolean

            Dim ret As Boolean = False
            If Not Me.IsConnected Then
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_GNETPLUS_PORTCLOSE, ""))
                Return False
            End If

            Dim settings = GetAllSettings(temporary, False)
            If settings IsNot Nothing Then
                settings.EventType = New Parameters.TS800_60.TagPresentedEventEx()

                Dim FilterSetting As New HashSet(Of Parameters.TS800_60.TagDataEncodeType)
                If data.Priority1_UDC.Enabled Then
                    FilterSetting.Add(Parameters.TS800_60.TagDataEncodeType.UDC)
                End If
                If data.Priority2_SGTIN_EAS.Enabled Then
                    FilterSetting.Add(Parameters.TS800_60.TagDataEncodeType.EAN_UPC_EAS)
                End If
                If data.Priority3_SGTIN.Enabled Then
                    FilterSetting.Add(Parameters.TS800_60.TagDataEncodeType.EAN_UPC)
                End If
                If data.Priority4_RawData.Enabled Then
                    FilterSetting.Add(Parameters.TS800_60.TagDataEncodeType.RAW_DATA)
                End If
                settings.Filter = FilterSetting

                ' Set decode output format,if the filter includes EAN_UPC(12), EAN_UPC_EAS(12+1)
                If data.Priority3_SGTIN.Enabled Then
                    ' When SGTIN is disabled, the BarcodeReadFormat read from the settings is
                    ' kept.
                    settings.BarcodeReadFormat = data.Priority3_SGTIN.BarcodeType
                End If

                ' Set raw tag data output tag memory
                If data.Priority4_RawData.Enabled Then
                    ' When raw data is disabled, TagMemorySelection keeps its previous value.
                    Dim tags As New HashSet(Of Parameters.TS800_60.MemoryBankSelection)
                    'ASCII format cannot use with EPC, PC, TID together
                    If data.Priority4_RawData.Ascii Then
                        ' Ascii takes precedence: once it is set, the PC, EPC and TID flags are
                        ' ignored.
                        tags.Add(Parameters.TS800_60.MemoryBankSelection.EPC_ASCII)
                    Else
                        If data.Priority4_RawData.PC = True Then
                            tags.Add(Parameters.TS800_60.MemoryBankSelection.PC)
                        End If
                        If data.Priority4_RawData.EPC = True Then
                            tags.Add(Parameters.TS800_60.MemoryBankSelection.EPC)
                        End If
                        If data.Priority4_RawData.TID = True Then
                            tags.Add(Parameters.TS800_60.MemoryBankSelection.TID)
                        End If
                    End If
                    settings.TagMemorySelection = tags
                End If

                ret = SetAllSettings(temporary, settings)
            End If

            Return ret
        End Function

        ''' <summary>
        ''' Same connection check and settings read as above. The keyboard format is copied into the
        ''' prefix, suffix, delimiter, separator and output-format fields, and the block is written
        ''' to the store temporary chooses.
        ''' </summary>
        Public Function SetKeyboardFormat(temporary As Boolean, keyboardFormat As Parameters.TS800_60.KeyboardFormat) As Boolean

            Dim ret As Boolean = False
            If Not Me.IsConnected Then
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_GNETPLUS_PORTCLOSE, ""))
                Return False
            End If

            Dim settings = GetAllSettings(temporary, False)
            If settings IsNot Nothing Then
                Dim Encoding As System.Text.Encoding = System.Text.Encoding.UTF8
                ' The maximum length for Prefix and Suffix are 16
                Dim newValue As Byte() = Encoding.GetBytes(keyboardFormat.Prefix)
                ' The limit counts UTF-8 bytes, not characters. A prefix that encodes to 20 bytes
                ' keeps bytes 0 to 15.
                If newValue Is Nothing Then
                    newValue = New Byte() {}
                ElseIf newValue.Length > 16 Then
                    newValue = newValue.SubArray(0, 16)
                End If
                settings.Prefix = newValue

                ' The suffix gets the same conversion and 16-byte cut.
                newValue = Encoding.GetBytes(keyboardFormat.Suffix)
                If newValue Is Nothing Then
                    newValue = New Byte() {}
                ElseIf newValue.Length > 16 Then
                    newValue = newValue.SubArray(0, 16)
                End If
                settings.Suffix = newValue

                ' The delimiter is stored unchanged and judged later by PostDataDelimiterValid.
                settings.PostDataDelimiter = keyboardFormat.Delimiter

                ' Special Case. The Value for Separator = 0xFF(255) is ',' (Comma),  Separator = 0xFE(254) is ' ' (Space)
                If String.IsNullOrEmpty(keyboardFormat.FieldSeparator) Then
                    settings.FieldSeparator = 0      ' None
                Else
                    ' Only the first byte of the UTF-16 little-endian encoding is kept, which is
                    ' the low byte of the first character. For example, ";" (U+003B) gives &H3B,
                    ' and any further characters are ignored.
                    Dim fieldSeparatorValue As Byte = System.Text.Encoding.Unicode.GetBytes(keyboardFormat.FieldSeparator).SubArray(0, 1)(0)
                    ' A low byte of 255 becomes the UTF-8 comma byte &H2C. A low byte of 254
                    ' stores 0, the same value as an empty separator. Every other low byte is
                    ' stored as is.
                    If fieldSeparatorValue = 255 Then
                        settings.FieldSeparator = Encoding.GetBytes(",")(0)
                    ElseIf fieldSeparatorValue = 254 Then
                        settings.FieldSeparator = 0            ' None
                    Else
                        settings.FieldSeparator = fieldSeparatorValue
                    End If
                End If

                ' GTINFormat goes into OutputFormat without checks; OutputFormatValid judges it
                ' later.
                settings.OutputFormat = keyboardFormat.GTINFormat

                ret = SetAllSettings(temporary, settings)
            End If

            Return ret
        End Function
#End Region

#Region "Abstract functions overridden"
        ''' <summary>
        ''' Copies the values with SetValueWithAnother into a fresh Settings sized by EEPROMLength,
        ''' so the result does not share the caller's object.
        ''' </summary>
        Protected Overrides Function CreateSettingsClone(newSettings As Parameters.SettingsBase) As Parameters.SettingsBase

            Dim ret = New Parameters.TS800_60.Settings(Me.EEPROMLength)
            ret.SetValueWithAnother(newSettings)

            Return ret
        End Function

        ''' <summary>
        ''' Copies only InventoryActiveMode from the original onto the current settings. No other
        ''' field is reverted here.
        ''' </summary>
        Protected Overrides Sub ReverseInventoryMode(registerSettingsNow As Parameters.SettingsBase, registerSettingsOriginal As Parameters.SettingsBase)

            DirectCast(registerSettingsNow, Parameters.TS800_60.Settings).InventoryActiveMode = DirectCast(registerSettingsOriginal, Parameters.TS800_60.Settings).InventoryActiveMode
        End Sub

        ''' <summary>
        ''' Runs every check without stopping at the first failure, so one call can raise several
        ''' ERR_PARAM events, one per invalid field. It returns False if any check failed. The cast
        ''' requires a TS800_60.Settings instance.
        ''' </summary>
        Protected Overrides Function CheckSettingsValid(newSettings As Parameters.SettingsBase) As Boolean

            Dim ret As Boolean = True
            Dim r As CheckValidResult = Nothing
            Dim newTS800_60Settings As Parameters.TS800_60.Settings = CType(newSettings, Parameters.TS800_60.Settings)

            r = Parameters.TS800_60.Settings.RfPowerValid(newTS800_60Settings.RfPower)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.RfSensitivityValid(newTS800_60Settings.RfSensitivity)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.QValueValid(newTS800_60Settings.QValue)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.SessionValid(newTS800_60Settings.Session)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.TargetValid(newTS800_60Settings.Target)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            ' Session and target are also checked as a pair, whether or not each passed on its
            ' own.
            r = Parameters.TS800_60.Settings.SessionAndTargetValid(newTS800_60Settings.Session, newTS800_60Settings.Target)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.TagRemovedThresholdValid(newTS800_60Settings.TagRemovedThreshold)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.InventoryRoundIntervalValid(newTS800_60Settings.InventoryRoundInterval)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.RxDecodeValid(newTS800_60Settings.RxDecode)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.LinkFrequencyValid(newTS800_60Settings.LinkFrequency)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.InventoryActiveModeValid(newTS800_60Settings.InventoryActiveMode)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.BuzzerOperationModeValid(newTS800_60Settings.BuzzerOperationMode)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.TagPresentedRepeatIntervalValid(newTS800_60Settings.TagPresentedRepeatInterval)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.OutputInterfacesValid(newTS800_60Settings.OutputInterfaces)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.UsbInterfaceValid(newTS800_60Settings.UsbInterface)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            ' Cross-field rule: HID keyboard simulation is rejected together with the
            ' VirtualComPort USB interface, even when each value passed its own check.
            If newTS800_60Settings.OutputInterfaces.KeyboardSimulation = Parameters.TS800_60.KeyboardSimulation.HID AndAlso newTS800_60Settings.UsbInterface = Parameters.TS800_60.UsbInterface.VirtualComPort Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, "HID keyboard simulation cannot be used with the VirtualComPort USB interface"))
            End If

            r = Parameters.TS800_60.Settings.FilterValid(newTS800_60Settings.Filter)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.BarcodeReadFormatValid(newTS800_60Settings.BarcodeReadFormat)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.TagMemorySelectionValid(newTS800_60Settings.TagMemorySelection)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.PrefixValid(newTS800_60Settings.Prefix)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.SuffixValid(newTS800_60Settings.Suffix)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.FieldSeparatorValid(newTS800_60Settings.FieldSeparator)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.PostDataDelimiterValid(newTS800_60Settings.PostDataDelimiter)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.OutputFormatValid(newTS800_60Settings.OutputFormat)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.TagProtectionValid(newTS800_60Settings.TagProtection)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.TagProtectionAccessPasswordValid(newTS800_60Settings.TagProtectionAccessPassword)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.DeactivateEpcPrefixValid(newTS800_60Settings.DeactivateEpcPrefix)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.ReactivateEpcPrefixValid(newTS800_60Settings.ReactivateEpcPrefix)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If


            r = Parameters.TS800_60.Settings.TransformEpcStateValid(newTS800_60Settings.TransformEpcState)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            r = Parameters.TS800_60.Settings.TransformEpcPrefixValid(newTS800_60Settings.TransformEpcPrefix)
            If Not r.Valid Then
                ret = False
                RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, r.ErrorMessage))
            End If

            Return ret
        End Function

        ''' <summary>
        ''' Writes the settings that sit outside the register block, comparing each against the
        ''' persistent cache. The order is the tag protection password, then the remote host and
        ''' Wi-Fi when present, then the BLE name. Each step runs only if every earlier step
        ''' succeeded, and only values that differ are sent. With no persistent cache, nothing is
        ''' written and True is returned.
        ''' </summary>
        Protected Overrides Function OnWriteOtherSettings(newSettings As Parameters.SettingsBase) As Boolean

            Dim ret As Boolean = True
            Dim newTs800_60Settings = CType(newSettings, Parameters.TS800_60.Settings)
            Dim originalTS800_60Settings = Me.SettingsMemory(False)
            If originalTS800_60Settings IsNot Nothing Then
                ' Bytes are compared with BytesEqual. On success, the setter updates both caches
                ' itself.
                If ret AndAlso Not newTs800_60Settings.TagProtectionAccessPassword.BytesEqual(originalTS800_60Settings.TagProtectionAccessPassword) Then
                    ret = SetTagProtectionAccessPassword(newTs800_60Settings.TagProtectionAccessPassword)
                End If
                If ret AndAlso Me.HasWiFi Then
                    If Not RemoteHostEqual(newTs800_60Settings.RemoteHost, originalTS800_60Settings.RemoteHost) Then
                        ' Uses the overload with the 600 ms default connect timeout.
                        ret = SetRemoteHost(newTs800_60Settings.RemoteHost)
                    End If
                    ' Wi-Fi is written only when both the new and cached values exist and differ.
                    ' A new Wi-Fi object is not sent when none is cached.
                    If ret AndAlso newTs800_60Settings.WiFi IsNot Nothing AndAlso originalTS800_60Settings.WiFi IsNot Nothing AndAlso Not newTs800_60Settings.WiFi.ValuesEqual(originalTS800_60Settings.WiFi) Then
                        ret = SetWiFiSettings(newTs800_60Settings.WiFi)
                    End If
                End If
                If ret AndAlso Me.HasBle Then
                    If newTs800_60Settings.BLE IsNot Nothing AndAlso originalTS800_60Settings.BLE IsNot Nothing AndAlso Not newTs800_60Settings.BLE.ValuesEqual(originalTS800_60Settings.BLE) Then
                        ' Only the name is sent, even when other BLE values differ.
                        ret = SetBleDeviceName(newTs800_60Settings.BLE.Name)
                    End If
                End If
            End If

            Return ret
        End Function

        ''' <summary>
        ''' Parses the raw block with SetAllPropertiesWithEEPROMBytesInternal into a new Settings
        ''' sized by EEPROMLength.
        ''' </summary>
        Protected Overrides Function CreateSettingsWithBytes(eepromBytes() As Byte) As Parameters.SettingsBase

            Dim ret As New Parameters.TS800_60.Settings(Me.EEPROMLength)
            ret.SetAllPropertiesWithEEPROMBytesInternal(eepromBytes)

            Return ret
        End Function

        ''' <summary>
        ''' Fills in the parts outside the register block. The tag protection password is required:
        ''' without it ret is False and the Wi-Fi and BLE reads are skipped. The remote host, Wi-Fi
        ''' and BLE may come back as Nothing without causing a failure.
        ''' </summary>
        Protected Overrides Function OnReadOtherSettings(settings As Parameters.SettingsBase) As Boolean

            Dim ret As Boolean = True
            With DirectCast(settings, Parameters.TS800_60.Settings)
                ' GetTagProtectionAccessPassword also refreshes both caches as a side effect of
                ' this read.
                .TagProtectionAccessPassword = Me.GetTagProtectionAccessPassword()
                If .TagProtectionAccessPassword Is Nothing Then
                    ret = False
                End If

                If ret AndAlso Me.HasWiFi Then
                    .RemoteHost = Me.GetRemoteHost()
                    ' GetWiFiSettings also writes its result, even Nothing, into both caches.
                    .WiFi = Me.GetWiFiSettings()
                    If .WiFi Is Nothing Then
                        ' WiFi settings is not a must value
                    End If
                End If

                If ret AndAlso Me.HasBle Then
                    ' Read straight from the agent rather than through GetBleDeviceName, so the
                    ' caches are not touched here.
                    .BLE = _bleAgent.GetBleSettings()
                    If .BLE Is Nothing Then
                        ' Ble settings is not a must value
                    End If
                End If
            End With

            Return ret
        End Function

        ''' <summary>
        ''' A blank Settings sized by EEPROMLength, with no values read from the device.
        ''' </summary>
        Protected Overrides Function CreateEmptySettings() As Parameters.SettingsBase

            Return New Parameters.TS800_60.Settings(EEPROMLength)
        End Function
#End Region

#Region "Event Handle"

        ''' <summary>
        ''' Receives every device event from the link but acts only on GPIO ones; other sources are
        ''' ignored here. The pin reported is always Input_Pin_0.
        ''' </summary>
        Private Sub _um800l_OnDeviceEvent(sender As Object, deviceEvent As DeviceEventArgsBase) Handles _um800l.OnDeviceEvent
            If deviceEvent.SourceID = DeviceEventArgsBase.DeviceSourceIDConstants.GPIO Then
                Dim pinNumber As Parameters.TS800_60.IONumber
                Dim pinState As Parameters.IOState
                ' Implicit narrowing conversion: a GPIO event that is not a GPIOStatusChangedArgs
                ' would throw InvalidCastException.
                Dim gpioArgs As GPIOStatusChangedArgs = deviceEvent

                pinNumber = Parameters.TS800_60.IONumber.Input_Pin_0
                ' Takes bit 4 of Status. For example, &H13 gives (&H13 >> 4) And 1 = 1, while &H0F
                ' gives 0. The 0 or 1 is then cast to IOState.
                pinState = CType(((gpioArgs.Status >> 4) And &H1), Parameters.IOState)

                Dim ioEventArgs As New Parameters.TS800_60.IOEventArgs(pinNumber, pinState)
                ' Raised on the thread that delivered the link event, with the link's sender
                ' rather than Me.
                RaiseEvent OnIOStateChanged(sender, ioEventArgs)
            End If
        End Sub
#End Region
    End Class

End Namespace
