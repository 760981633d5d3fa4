Imports System.Net
Imports com.cyteren.EpcFormat
Imports com.cyteren.Parameters

Namespace com.cyteren
''' <summary>
''' Extends UHF with this reader's features: it builds one agent per feature area on the base's
''' shared _um800l connection and adds register-backed getters and setters for radio, scan, trigger
''' and buzzer options. Each setter follows the same path: validate the value, convert it to one
''' register byte, write it, and only on success update the cached Settings selected by temporary.
''' The temporary flag picks between two caches, a permanent one and a temporary one.
''' </summary>
Public Class TS800
    Inherits UHF

    ''' <summary>
    ''' Raised only from _um800l_OnDeviceEvent for GPIO events. The sender passed on is the module's
    ''' sender, not this TS800 instance.
    ''' </summary>
    Public Event OnIOStateChanged(ByVal sender As Object, ByVal ioEventArgs As Parameters.TS800.IOEventArgs)

    ''' <summary>
    ''' Together with EEPROMLength this gives a parameter image covering addresses 0 to 255. The
    ''' settings factory methods at the end of the class size every Settings object from
    ''' EEPROMLength.
    ''' </summary>
    Protected Overrides ReadOnly Property EEPROMStartAddress As Integer
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' The factory methods pass this value into every Settings constructor, so changing it changes
    ''' the size of every parsed or cloned settings image.
    ''' </summary>
    Protected Overrides ReadOnly Property EEPROMLength As Integer
        Get
            Return 256
        End Get
    End Property

    ''' <summary>
    ''' Hides the base property with a typed view of the same cache, so callers can reach the TS800
    ''' fields without casting. CType throws InvalidCastException if the base cache holds any other
    ''' SettingsBase type. It can be Nothing, which is why every caller below checks it before
    ''' assigning.
    ''' </summary>
    Private Shadows ReadOnly Property SettingsMemory(ByVal temporary As Boolean) As Parameters.TS800.Settings
        Get
            Return CType(MyBase.SettingsMemory(temporary), Parameters.TS800.Settings)
        End Get
    End Property

    ''' <summary>
    ''' The agents are created after MyBase.New because each one takes the base's _um800l instance.
    ''' All of them therefore send their commands through the same module connection.
    ''' </summary>
    Sub New(ByVal timeout As Integer, ByVal retryTimes As Integer)

        MyBase.New(timeout, retryTimes)

        ' Adding each agent to _agents is what gets its errors forwarded by the loop below. An
        ' agent that is created but not added would raise errors to no subscriber.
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
        ' Routes every agent's OnError and OnUM800LError through this object's RaiseOnError and
        ' RaiseUM800LError, so a caller subscribes once on TS800 instead of on each agent. This
        ' must run after all agents are in _agents.
        For Each item In _agents
            AddHandler item.OnError, AddressOf RaiseOnError
            AddHandler item.OnUM800LError, AddressOf RaiseUM800LError

        Next
    End Sub

    ''' <summary>
    ''' Passes 5 and 1 as timeout and retryTimes to the main constructor. The agents and event
    ''' wiring are therefore identical for both constructors.
    ''' </summary>
    Sub New()
        Me.New(5, 1)
    End Sub

#Region "-----TS800Specific"

    ''' <summary>
    ''' These agent fields are assigned only in the constructor. Every public feature method below
    ''' forwards to one of them.
    ''' </summary>
    Private _ioAgent As IoStateTS800Series = Nothing
    Private _controlBuzzerAgent As ControlBuzzerCommon = Nothing
    Private _commandTriggerStateAgent As CommandTriggerState = Nothing
    Private _tagAccessAgent As TagAccess = Nothing
    Private _remoteHostAgent As RemoteHostCommon = Nothing
    Private _wifiAgent As WiFiCommon = Nothing
    Private _bleAgent As BleCommon = Nothing

    ''' <summary>
    ''' Forwards directly to the I/O agent. Whatever that agent returns on failure is returned here
    ''' unchanged.
    ''' </summary>
    Public Function SetIOState(ByVal ioNumber As Parameters.TS800.IONumber, ByVal ioState As IOState) As Boolean
        Return _ioAgent.SetIOState(ioNumber, ioState)
    End Function
    ''' <summary>
    ''' Repackages the agent's series-wide I/O result into the TS800 shape. It returns Nothing when
    ''' the agent returns Nothing, so callers must check before reading pins.
    ''' </summary>
    Public Function GetIOState() As Parameters.TS800.GPIOState
        Dim ioStates As Parameters.TS800.GPIOState = Nothing
        Dim ts800Series = _ioAgent.GetIOState

        If Not ts800Series Is Nothing Then
            ' Outputs 0 to 2 become the first three pins of GPIOState and Inputs(0) the fourth.
            ' Any further entries in the agent's arrays are ignored.
            ioStates = New Parameters.TS800.GPIOState(ts800Series.Outputs(0), ts800Series.Outputs(1), ts800Series.Outputs(2), ts800Series.Inputs(0))
        End If
        Return ioStates
    End Function
    ''' <summary>
    ''' Forwards the buzzer command straight to the buzzer agent. The buzzer mode register (&amp;HA)
    ''' and the settings caches are left untouched.
    ''' </summary>
    Public Function ControlBuzzer(ByVal buzzerAction As Parameters.TS800.BuzzerAction) As Boolean
        Return _controlBuzzerAgent.ControlBuzzer(buzzerAction)
    End Function


    ''' <summary>
    ''' Forwards to the command-trigger agent. The settings caches keep no copy of this state.
    ''' </summary>
    Public Function SetCommandTriggerState(ByVal state As Parameters.TS800.State) As Boolean
        Return _commandTriggerStateAgent.SetCommandTriggerState(state)
    End Function
    ''' <summary>
    ''' Asks the agent each time rather than reading a cache, since no field holds the trigger
    ''' state.
    ''' </summary>
    Public Function GetCommandTriggerState() As Parameters.TS800.State
        Return _commandTriggerStateAgent.GetCommandTriggerState()
    End Function

#Region "-----Read Tag"

    ''' <summary>
    ''' Read the Tag's data that king you want to read.
    ''' </summary>
    ''' <param name="hexAccessPassword">Enter the password for access the Tag</param>
    ''' <param name="memoryBank">Enter the bank's number that king you want to read.</param>
    ''' <param name="startWordAddress">The result will from the word that you identified to Word Address to you identified Word Count.</param>
    ''' <param name="readLength">How many word will be read.</param>
    ''' <returns>if occur error will return Nothing; otherwise return the data(byte[]) that you want</returns>
    ''' <remarks></remarks>
    Public Function ReadTag(ByVal hexAccessPassword As String, ByVal memoryBank As MemoryBank, ByVal startWordAddress As Integer, ByVal readLength As Integer) As Byte()
        ' This overload passes no selected PC+EPC, so the agent alone decides which tag in the
        ' field is accessed.
        Return _tagAccessAgent.ReadTag(hexAccessPassword, memoryBank, startWordAddress, readLength)
    End Function
    ''' <summary>
    ''' Read the Tag's data that king you want to read.
    ''' </summary>
    ''' <param name="hexSelectedPcEpc">Tell the device which Tag you will access</param>
    ''' <param name="hexAccessPassword">Enter the password for access the Tag</param>
    ''' <param name="memoryBank">Enter the bank's number that king you want to read.</param>
    ''' <param name="startWordAddress">The result will from the word that you identified to Word Address to you identified Word Count.</param>
    ''' <param name="readLength">How many word will be read.</param>
    ''' <returns>if occur error will return Nothing; otherwise return the data(byte[]) that you want</returns>
    ''' <remarks></remarks>
    Public Function ReadTag(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal memoryBank As MemoryBank, ByVal startWordAddress As Integer, ByVal readLength As Integer) As Byte()
        ' The hex PC+EPC string tells the agent which single tag to address. All argument checks
        ' happen in the agent.
        Return _tagAccessAgent.ReadTag(hexSelectedPcEpc, hexAccessPassword, memoryBank, startWordAddress, readLength)
    End Function

#End Region

#Region "-----Write Tag"

    ''' <summary>
    ''' Write data to the Tag's bank you want.
    ''' </summary>
    ''' <param name="hexAccessPassword">Enter the password for access the Tag.</param>
    ''' <param name="memoryBank">Enter the bank's number that king you want to write.</param>
    ''' <param name="startWordAddress">The data will write into start from this address</param>
    ''' <param name="data">The data will be written.</param>
    ''' <returns>Return True if write completed.
    ''' Return False if occur error.</returns>
    ''' <remarks></remarks>
    Public Function WriteTag(ByVal hexAccessPassword As String, ByVal memoryBank As MemoryBank, ByVal startWordAddress As Integer, ByVal data() As Byte) As Boolean
        ' Forwards unchanged. The byte array is written starting at startWordAddress, counted in
        ' words, in the chosen bank.
        Return _tagAccessAgent.WriteTag(hexAccessPassword, memoryBank, startWordAddress, data)
    End Function
    ''' <summary>
    ''' Write data to the Tag's bank you want.
    ''' </summary>
    ''' <param name="hexSelectedPcEpc">Tell the device which Tag you will access</param>
    ''' <param name="hexAccessPassword">Enter the password for access the Tag.</param>
    ''' <param name="memoryBank">Enter the bank's number that king you want to write.</param>
    ''' <param name="startWordAddress">The data will write into start from this address</param>
    ''' <param name="data">The data will be written.</param>
    ''' <returns>Return True if write completed.
    ''' Return False if occur error.</returns>
    ''' <remarks></remarks>
    Public Function WriteTag(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal memoryBank As MemoryBank, ByVal startWordAddress As Integer, ByVal data() As Byte) As Boolean
        ' This is the same as the overload above, but it targets the tag whose PC+EPC matches
        ' hexSelectedPcEpc.
        Return _tagAccessAgent.WriteTag(hexSelectedPcEpc, hexAccessPassword, memoryBank, startWordAddress, data)
    End Function

    ''' <summary>
    ''' Update Tag's EPC by you data.
    ''' </summary>
    ''' <param name="hexAccessPassword">Enter the password for access the Tag</param>
    ''' <param name="epcData">Your EPC data</param>
    ''' <returns>Return True if write completed.
    ''' Return False if occur error.</returns>
    ''' <remarks></remarks>
    Public Function WriteEPC(ByVal hexAccessPassword As String, ByVal epcData() As Byte) As Boolean
        ' Forwards the raw EPC bytes. Any PC-word or length handling is done by the agent.
        Return _tagAccessAgent.WriteEPC(hexAccessPassword, epcData)
    End Function
    ''' <summary>
    ''' Update Tag's EPC by you data.
    ''' </summary>
    ''' <param name="hexSelectedPcEpc">Tell the device which Tag you will access</param>
    ''' <param name="hexAccessPassword">Enter the password for access the Tag</param>
    ''' <param name="epcData">Your EPC data</param>
    ''' <returns>Return True if write completed.
    ''' Return False if occur error.</returns>
    ''' <remarks></remarks>
    Public Function WriteEPC(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal epcData() As Byte) As Boolean
        ' Targeted form of WriteEPC. The selected PC+EPC picks the tag and epcData becomes its new
        ' EPC.
        Return _tagAccessAgent.WriteEPC(hexSelectedPcEpc, hexAccessPassword, epcData)
    End Function

    ''' <summary>
    ''' Please use WriteEPC to update EPC quickly.
    ''' Update Tag's EPC by you data.
    ''' </summary>
    ''' <param name="hexSelectedPcEpc">Tell the device which Tag you will access</param>
    ''' <param name="hexAccessPassword">Enter the password for access the tag</param>
    ''' <param name="tagData">Update EPC to the Tag by you</param>
    ''' <returns>Return True if write completed.
    ''' Return False if occur error.</returns>
    Public Function WriteTagEx(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal tagData As SGTIN_96) As Boolean
        ' The WriteTagEx overloads differ only in the static type of tagData (SGTIN_96,
        ' SGTIN_96_EAS, SGTIN_198, UDCTagData). The compiler picks the agent overload from that
        ' type.
        Return _tagAccessAgent.WriteTagEx(hexSelectedPcEpc, hexAccessPassword, tagData)
    End Function
    ''' <summary>
    ''' Please use WriteEPC to update EPC quickly.
    ''' Update Tag's EPC by you data.
    ''' </summary>
    ''' <param name="hexAccessPassword">Enter the password for access the tag</param>
    ''' <param name="tagData">Update EPC to the Tag by you</param>
    ''' <returns>Return True if write completed.
    ''' Return False if occur error.</returns>
    Public Function WriteTagEx(ByVal hexAccessPassword As String, ByVal tagData As SGTIN_96) As Boolean
        ' Untargeted SGTIN_96 form. It forwards the encoder object as is, so the agent turns it
        ' into EPC bytes.
        Return _tagAccessAgent.WriteTagEx(hexAccessPassword, tagData)
    End Function
    ''' <summary>
    ''' Please use WriteEPC to update EPC quickly.
    ''' Update Tag's EPC by you data.
    ''' </summary>
    ''' <param name="hexSelectedPcEpc">Tell the device which Tag you will access</param>
    ''' <param name="hexAccessPassword">Enter the password for access the tag</param>
    ''' <param name="tagData">Update EPC to the Tag by you</param>
    ''' <returns>Return True if write completed.
    ''' Return False if occur error.</returns>
    Public Function WriteTagEx(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal tagData As SGTIN_96_EAS) As Boolean
        ' Targeted SGTIN_96_EAS form. Overload resolution depends on the declared type, so a
        ' variable typed as a base class may pick a different overload.
        Return _tagAccessAgent.WriteTagEx(hexSelectedPcEpc, hexAccessPassword, tagData)
    End Function
    ''' <summary>
    ''' Please use WriteEPC to update EPC quickly.
    ''' Update Tag's EPC by you data.
    ''' </summary>
    ''' <param name="hexAccessPassword">Enter the password for access the tag</param>
    ''' <param name="tagData">Update EPC to the Tag by you</param>
    ''' <returns>Return True if write completed.
    ''' Return False if occur error.</returns>
    Public Function WriteTagEx(ByVal hexAccessPassword As String, ByVal tagData As SGTIN_96_EAS) As Boolean
        ' Untargeted SGTIN_96_EAS form, forwarded unchanged.
        Return _tagAccessAgent.WriteTagEx(hexAccessPassword, tagData)
    End Function
    ''' <summary>
    ''' Please use WriteEPC to update EPC quickly.
    ''' Update Tag's EPC by you data.
    ''' </summary>
    ''' <param name="hexSelectedPcEpc">Tell the device which Tag you will access</param>
    ''' <param name="hexAccessPassword">Enter the password for access the tag</param>
    ''' <param name="tagData">Update EPC to the Tag by you</param>
    ''' <returns>Return True if write completed.
    ''' Return False if occur error.</returns>
    Public Function WriteTagEx(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal tagData As SGTIN_198) As Boolean
        ' Targeted SGTIN_198 form, forwarded unchanged.
        Return _tagAccessAgent.WriteTagEx(hexSelectedPcEpc, hexAccessPassword, tagData)
    End Function
    ''' <summary>
    ''' Please use WriteEPC to update EPC quickly.
    ''' Update Tag's EPC by you data.
    ''' </summary>
    ''' <param name="hexAccessPassword">Enter the password for access the tag</param>
    ''' <param name="tagData">Update EPC to the Tag by you</param>
    ''' <returns>Return True if write completed.
    ''' Return False if occur error.</returns>
    Public Function WriteTagEx(ByVal hexAccessPassword As String, ByVal tagData As SGTIN_198) As Boolean
        ' Untargeted SGTIN_198 form, forwarded unchanged.
        Return _tagAccessAgent.WriteTagEx(hexAccessPassword, tagData)
    End Function
    ''' <summary>
    ''' Please use WriteEPC to update EPC quickly.
    ''' Update Tag's EPC by you data.
    ''' </summary>
    ''' <param name="hexSelectedPcEpc">Tell the device which Tag you will access</param>
    ''' <param name="hexAccessPassword">Enter the password for access the tag</param>
    ''' <param name="tagData">Update EPC to the Tag by you</param>
    ''' <returns>Return True if write completed.
    ''' Return False if occur error.</returns>
    Public Function WriteTagEx(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal tagData As UDCTagData) As Boolean
        ' Targeted UDCTagData form, forwarded unchanged.
        Return _tagAccessAgent.WriteTagEx(hexSelectedPcEpc, hexAccessPassword, tagData)
    End Function
    ''' <summary>
    ''' Please use WriteEPC to update EPC quickly.
    ''' Update Tag's EPC by you data.
    ''' </summary>
    ''' <param name="hexAccessPassword">Enter the password for access the tag</param>
    ''' <param name="tagData">Update EPC to the Tag by you</param>
    ''' <returns>Return True if write completed.
    ''' Return False if occur error.</returns>
    Public Function WriteTagEx(ByVal hexAccessPassword As String, ByVal tagData As UDCTagData) As Boolean
        ' Untargeted UDCTagData form, forwarded unchanged.
        Return _tagAccessAgent.WriteTagEx(hexAccessPassword, tagData)
    End Function

#End Region

#Region "-----Lock Tag"

    ''' <summary>
    ''' Set Tag lock.
    ''' </summary>
    ''' <param name="hexAccessPassword">Enter the password for access the tag</param>
    ''' <param name="lockInfos">Identify the bank that you want and the action each bank apply.</param>
    ''' <returns>Return True if update and write completed.
    ''' Return False if occur error.</returns>
    ''' <remarks></remarks>
    Public Function LockTag(ByVal hexAccessPassword As String, ByVal lockInfos As Dictionary(Of MemoryBank, LockAction)) As Boolean
        ' The dictionary maps each memory bank to its lock action, and the whole map is passed in
        ' one call. Because it is a Dictionary, a bank can appear only once per call.
        Return _tagAccessAgent.LockTag(hexAccessPassword, lockInfos)
    End Function
    ''' <summary>
    ''' Set Tag lock.
    ''' </summary>
    ''' <param name="lockInfos">Identify the bank that you want and the action each bank apply.</param>
    ''' <returns>Return True if update and write completed.
    ''' Return False if occur error.</returns>
    ''' <remarks></remarks>
    Public Function LockTag(ByVal lockInfos As Dictionary(Of MemoryBank, LockAction)) As Boolean
        ' This overload sends no access password. Whatever password the agent uses in its place is
        ' decided by the agent.
        Return _tagAccessAgent.LockTag(lockInfos)
    End Function

    ''' <summary>
    ''' Set Tag kill.
    ''' </summary>
    ''' <param name="hexKillPassword">Enter the password for kill the tag</param>
    ''' <returns>Return True if update and write completed.
    ''' Return False if occur error.</returns>
    Public Function KillTag(ByVal hexKillPassword As String) As Boolean
        ' Forwards only the kill password. The agent handles which tag is killed and any access
        ' step.
        Return _tagAccessAgent.KillTag(hexKillPassword)
    End Function
    ''' <summary>
    ''' Set Tag kill.
    ''' </summary>
    ''' <param name="hexAccessPassword">Enter the password for access the Tag</param>
    ''' <param name="hexKillPassword">Enter the password for kill the tag</param>
    ''' <returns>Return True if update and write completed.
    ''' Return False if occur error.</returns>
    Public Function KillTag(ByVal hexAccessPassword As String, ByVal hexKillPassword As String) As Boolean
        ' Passes both passwords to the agent, with the access password first and the kill password
        ' second.
        Return _tagAccessAgent.KillTag(hexAccessPassword, hexKillPassword)
    End Function

#End Region

    'v2.12.1.1-start
    ''' <summary>
    ''' Set RF Power of the device radio.
    ''' </summary>
    ''' <param name="temporary">The value will work temporarily.</param>
    ''' <param name="rfPower">RF Power of the device radio want to set. Power range: 1(100mW), 2(300mW), 3(500mW)</param>
    ''' <returns>Return True if set completed.
    ''' Return False if occur error.</returns>
    Public Function SetRfPower(ByVal temporary As Boolean, ByVal rfPower As Integer) As Boolean
        ' The result stays False unless the register write runs and succeeds. An invalid value
        ' therefore returns False after raising OnError.
        Dim result As Boolean = False

        ' The ValidResult is kept in a variable here, but its ErrorMessage is not used. The error
        ' raised below carries an empty message.
        Dim validRes = Parameters.TS800.Settings.RfPowerValid(rfPower)

        If validRes.Valid Then
            Dim value As Byte = Parameters.TS800.Settings.RfPowerToByte(rfPower)
            ' RF power lives in register &H0. The temporary flag selects which register set the
            ' base writes.
            result = SetUM800LRegister(temporary, &H0, value)
        Else
            ' This is the only error signal for a bad value. No register is touched and the cache
            ' is left as it was.
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, ""))
        End If

        ' The cache is updated only after a successful write, so a failed write never leaves the
        ' cache showing a value the module does not hold.
        If result Then
            ' Either cache may be Nothing. In that case only the module changes, and the cached
            ' view is filled later by a read.
            If Not Me.SettingsMemory(temporary) Is Nothing Then
                Me.SettingsMemory(temporary).RfPower = rfPower
            End If
        End If

        Return result
    End Function
    ''' <summary>
    ''' Get RF Power of the device radio.
    ''' </summary>
    ''' <param name="temporary">Get the current setting in memory or the default setting in memory.</param>
    ''' <returns>Current RF Power.</returns>
    Public Function GetRfPower(ByVal temporary As Boolean) As Integer
        ' Reads register &H0 from the register set selected by temporary and decodes it with the
        ' same Settings helpers the setter uses to encode.
        Dim val = GetUM800LRegister(temporary, &H0)
        Dim rfPower = Parameters.TS800.Settings.ByteToRfPower(val)

        ' Getters also refresh the cache from the device. After any Get call the cache reflects
        ' the module and not the last value set.
        If Not Me.SettingsMemory(temporary) Is Nothing Then
            Me.SettingsMemory(temporary).RfPower = rfPower
        End If

        Return rfPower
    End Function

    ''' <summary>
    ''' Same set pattern as SetRfPower, using register &amp;H1. The enum value is stored in the
    ''' cache as given.
    ''' </summary>
    Public Function SetRfSensitivity(ByVal temporary As Boolean, ByVal sensitivity As Parameters.TS800.RfSensitivityLevel) As Boolean
        Dim result As Boolean = False
        If Parameters.TS800.Settings.RfSensitivityValid(sensitivity).Valid Then
            Dim value As Byte = Parameters.TS800.Settings.RfSensitivityToByte(sensitivity)
            result = SetUM800LRegister(temporary, &H1, value)
        Else
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, ""))
        End If

        If result Then
            If Not Me.SettingsMemory(temporary) Is Nothing Then
                Me.SettingsMemory(temporary).RfSensitivity = sensitivity
            End If
        End If

        Return result
    End Function
    Public Function GetRfSensitivity(ByVal temporary As Boolean) As Parameters.TS800.RfSensitivityLevel
        ' Decodes register &H1 back to the enum and then overwrites the matching cache field.
        Dim val = GetUM800LRegister(temporary, &H1)
        Dim sensitivity = Parameters.TS800.Settings.ByteToRfSensitivity(val)

        If Not Me.SettingsMemory(temporary) Is Nothing Then
            Me.SettingsMemory(temporary).RfSensitivity = sensitivity
        End If

        Return sensitivity
    End Function

    ''' <summary>
    ''' Session and target share one register (&amp;H3), so both are written together. A change to
    ''' either one needs the other's current value. Only the separate session and target checks run
    ''' here. The SessionAndTargetValid pair check appears only in CheckSettingsValid.
    ''' </summary>
    Public Function SetSessionAndTarget(ByVal temporary As Boolean, ByVal session As Parameters.TS800.Session, ByVal target As Parameters.TS800.Target) As Boolean
        Dim result As Boolean = False

        If Parameters.TS800.Settings.SessionValid(session).Valid AndAlso _
           Parameters.TS800.Settings.TargetValid(target).Valid Then

            ' The byte is built in two steps. SessionToByte starts from 0, and TargetToByte
            ' receives that result so both fields end up packed in the same byte.
            Dim value As Byte = Parameters.TS800.Settings.SessionToByte(session, 0)
            value = Parameters.TS800.Settings.TargetToByte(target, value)
            result = SetUM800LRegister(temporary, &H3, value)
        Else
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, ""))
        End If

        If result Then
            If Not Me.SettingsMemory(temporary) Is Nothing Then
                Me.SettingsMemory(temporary).Session = session
                Me.SettingsMemory(temporary).Target = target
            End If
        End If

        Return result
    End Function
    ''' <summary>
    ''' Both values are decoded from the same byte read once from &amp;H3 and returned through the
    ''' ByRef parameters.
    ''' </summary>
    Public Sub GetSessionAndTarget(ByVal temporary As Boolean, ByRef session As Parameters.TS800.Session, ByRef target As Parameters.TS800.Target)
        Dim val = GetUM800LRegister(temporary, &H3)
        session = Parameters.TS800.Settings.ByteToSession(val)
        target = Parameters.TS800.Settings.ByteToTarget(val)

        If Not Me.SettingsMemory(temporary) Is Nothing Then
            Me.SettingsMemory(temporary).Session = session
            Me.SettingsMemory(temporary).Target = target
        End If
    End Sub

    ''' <summary>
    ''' Q value goes to register &amp;H8. The cache keeps the integer as passed, not the encoded
    ''' byte.
    ''' </summary>
    Public Function SetQValue(ByVal temporary As Boolean, ByVal qValue As Integer) As Boolean
        Dim result As Boolean = False

        If Parameters.TS800.Settings.QValueValid(qValue).Valid Then
            Dim value As Byte = Parameters.TS800.Settings.QValueToByte(qValue)
            result = SetUM800LRegister(temporary, &H8, value)
        Else
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, ""))
        End If

        If result Then
            If Not Me.SettingsMemory(temporary) Is Nothing Then
                Me.SettingsMemory(temporary).QValue = qValue
            End If
        End If

        Return result
    End Function
    Public Function GetQValue(ByVal temporary As Boolean) As Integer
        ' Reads &H8 and decodes it, so a value the module changed by itself shows up here and in
        ' the cache.
        Dim val = GetUM800LRegister(temporary, &H8)
        Dim qValue = Parameters.TS800.Settings.ByteToQValue(val)

        If Not Me.SettingsMemory(temporary) Is Nothing Then
            Me.SettingsMemory(temporary).QValue = qValue
        End If

        Return qValue
    End Function
    'v2.12.1.1-start
    Public Function SetTagRemovedThreshold(ByVal temporary As Boolean, ByVal tagRemovedThreshold As Integer) As Boolean
        ' Register &H13. It follows the same validate, write, then cache order as the other
        ' setters.
        Dim result As Boolean = False

        If Parameters.TS800.Settings.TagRemovedThresholdValid(tagRemovedThreshold).Valid Then
            Dim value As Byte = Parameters.TS800.Settings.TagRemovedThresholdToByte(tagRemovedThreshold)
            result = SetUM800LRegister(temporary, &H13, value)
        Else
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, ""))
        End If

        If result Then
            If Not Me.SettingsMemory(temporary) Is Nothing Then
                Me.SettingsMemory(temporary).TagRemovedThreshold = tagRemovedThreshold
            End If
        End If

        Return result
    End Function
    Public Function GetTagRemovedThreshold(ByVal temporary As Boolean) As Integer
        Dim val = GetUM800LRegister(temporary, &H13)
        ' The decoder's name is ByteToTagRemoveThreshold, not TagRemoved. It is the counterpart of
        ' TagRemovedThresholdToByte.
        Dim tagRemovedThreshold = Parameters.TS800.Settings.ByteToTagRemoveThreshold(val)

        If Not Me.SettingsMemory(temporary) Is Nothing Then
            Me.SettingsMemory(temporary).TagRemovedThreshold = tagRemovedThreshold
        End If

        Return tagRemovedThreshold
    End Function
    'v2.12.1.1-end
    Public Function SetInventoryRoundInterval(ByVal temporary As Boolean, ByVal tenMilliSeconds As Integer) As Boolean
        ' Register &H15. The cache stores tenMilliSeconds exactly as the caller passed it, while
        ' the register holds whatever byte InventoryRoundIntervalToByte produces.
        Dim result As Boolean = False

        If Parameters.TS800.Settings.InventoryRoundIntervalValid(tenMilliSeconds).Valid Then
            Dim value As Byte = Parameters.TS800.Settings.InventoryRoundIntervalToByte(tenMilliSeconds)
            result = SetUM800LRegister(temporary, &H15, value)
        Else
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, ""))
        End If

        If result Then
            If Not Me.SettingsMemory(temporary) Is Nothing Then
                Me.SettingsMemory(temporary).InventoryRoundInterval = tenMilliSeconds
            End If
        End If

        Return result
    End Function
    Public Function GetInventoryRoundInterval(ByVal temporary As Boolean) As Integer
        ' Returns the decoded value in the same units the setter accepts, so a Set followed by a
        ' Get can be compared directly.
        Dim val = GetUM800LRegister(temporary, &H15)
        Dim interval = Parameters.TS800.Settings.ByteToInventoryRoundInterval(val)

        If Not Me.SettingsMemory(temporary) Is Nothing Then
            Me.SettingsMemory(temporary).InventoryRoundInterval = interval
        End If

        Return interval
    End Function

    Public Function SetRxDecode(ByVal temporary As Boolean, ByVal rxDecode As Parameters.TS800.RxDecodeType) As Boolean
        ' RX decode goes to register &H2.
        Dim result As Boolean = False

        If Parameters.TS800.Settings.RxDecodeValid(rxDecode).Valid Then
            Dim value As Byte = Parameters.TS800.Settings.RxDecodeToByte(rxDecode)
            result = SetUM800LRegister(temporary, &H2, value)
        Else
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, ""))
        End If

        If result Then
            If Not Me.SettingsMemory(temporary) Is Nothing Then
                Me.SettingsMemory(temporary).RxDecode = rxDecode
            End If
        End If

        Return result
    End Function
    Public Function GetRxDecode(ByVal temporary As Boolean) As Parameters.TS800.RxDecodeType
        ' The Miller_4 starting value is always replaced on the next lines, so the result comes
        ' only from the register.
        Dim rxDecode As Parameters.TS800.RxDecodeType = Parameters.TS800.RxDecodeType.Miller_4
        Dim val = GetUM800LRegister(temporary, &H2)
        rxDecode = Parameters.TS800.Settings.ByteToRxDecode(val)

        If Not Me.SettingsMemory(temporary) Is Nothing Then
            Me.SettingsMemory(temporary).RxDecode = rxDecode
        End If

        Return rxDecode
    End Function

    Public Function SetLinkFrequency(ByVal temporary As Boolean, ByVal linkFrequency As Parameters.TS800.LinkFrequencyType) As Boolean
        ' Link frequency goes to register &H4.
        Dim result As Boolean = False
        If Parameters.TS800.Settings.LinkFrequencyValid(linkFrequency).Valid Then
            Dim value As Byte = Parameters.TS800.Settings.LinkFrequencyToByte(linkFrequency)
            result = SetUM800LRegister(temporary, &H4, value)
        Else
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, ""))
        End If

        If result Then
            If Not Me.SettingsMemory(temporary) Is Nothing Then
                Me.SettingsMemory(temporary).LinkFrequency = linkFrequency
            End If
        End If

        Return result
    End Function
    Public Function GetLinkFrequency(ByVal temporary As Boolean) As Parameters.TS800.LinkFrequencyType
        Dim val = GetUM800LRegister(temporary, &H4)
        Dim linkFrequency = Parameters.TS800.Settings.ByteToLinkFrequency(val)

        If Not Me.SettingsMemory(temporary) Is Nothing Then
            Me.SettingsMemory(temporary).LinkFrequency = linkFrequency
        End If

        Return linkFrequency
    End Function
    Public Function SetTagPresentedRepeatInterval(ByVal temporary As Boolean, ByVal hundredMilliSeconds As Integer) As Boolean
        ' Register &H14. The value is kept in the caller's hundredMilliSeconds units in the cache.
        Dim result As Boolean = False

        If Parameters.TS800.Settings.TagPresentedRepeatIntervalValid(hundredMilliSeconds).Valid Then
            Dim value As Byte = Parameters.TS800.Settings.TagPresentedRepeatIntervalToByte(hundredMilliSeconds)
            result = SetUM800LRegister(temporary, &H14, value)
        Else
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, ""))
        End If

        If result Then
            If Not Me.SettingsMemory(temporary) Is Nothing Then
                Me.SettingsMemory(temporary).TagPresentedRepeatInterval = hundredMilliSeconds
            End If
        End If

        Return result
    End Function
    Public Function GetTagPresentedRepeatInterval(ByVal temporary As Boolean) As Integer
        Dim val = GetUM800LRegister(temporary, &H14)
        Dim repeatInterval = Parameters.TS800.Settings.ByteToTagPresentedRepeatInterval(val)

        If Not Me.SettingsMemory(temporary) Is Nothing Then
            Me.SettingsMemory(temporary).TagPresentedRepeatInterval = repeatInterval
        End If

        Return repeatInterval
    End Function
    Public Function SetBuzzerOperationMode(ByVal temporary As Boolean, ByVal buzzerOperationMode As Parameters.TS800.BuzzerOperationMode) As Boolean
        ' Register &HA. SetAllSettings calls this with temporary True to silence the buzzer around
        ' a bulk write.
        Dim result As Boolean = False

        If Parameters.TS800.Settings.BuzzerOperationModeValid(buzzerOperationMode).Valid Then
            Dim value As Byte = Parameters.TS800.Settings.BuzzerOperationModeToByte(buzzerOperationMode)
            result = SetUM800LRegister(temporary, &HA, value)
        Else
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, ""))
        End If

        If result Then
            If Not Me.SettingsMemory(temporary) Is Nothing Then
                Me.SettingsMemory(temporary).BuzzerOperationMode = buzzerOperationMode
            End If
        End If

        Return result
    End Function
    Public Function GetBuzzerOperationMode(ByVal temporary As Boolean) As Parameters.TS800.BuzzerOperationMode
        ' SetAllSettings falls back to this read of the temporary register when no temporary cache
        ' exists.
        Dim val = GetUM800LRegister(temporary, &HA)
        Dim operationMode = Parameters.TS800.Settings.ByteToBuzzerOperationMode(val)

        If Not Me.SettingsMemory(temporary) Is Nothing Then
            Me.SettingsMemory(temporary).BuzzerOperationMode = operationMode
        End If

        Return operationMode
    End Function
    Public Function SetTriggerType(ByVal temporary As Boolean, ByVal triggerType As HashSet(Of Parameters.TS800.TriggerType)) As Boolean
        ' The whole set of trigger types is combined into one byte for register &H5. An empty or
        ' duplicate-free set is whatever TriggerTypeValid accepts.
        Dim result As Boolean = False

        If Parameters.TS800.Settings.TriggerTypeValid(triggerType).Valid Then
            Dim value As Byte = Parameters.TS800.Settings.TriggerTypeToByte(triggerType)
            result = SetUM800LRegister(temporary, &H5, value)
        Else
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, ""))
        End If

        If result Then
            If Not Me.SettingsMemory(temporary) Is Nothing Then
                ' The cache keeps a reference to the caller's HashSet, not a copy. Changing that
                ' set afterwards also changes the cached TriggerType.
                Me.SettingsMemory(temporary).TriggerType = triggerType
            End If
        End If

        Return result
    End Function
    Public Function GetTriggerType(ByVal temporary As Boolean) As HashSet(Of Parameters.TS800.TriggerType)
        ' Expands the &H5 byte back into a new HashSet. The returned set and the cached set are
        ' the same object.
        Dim val = GetUM800LRegister(temporary, &H5)
        Dim input = Parameters.TS800.Settings.ByteToTriggerType(val)

        If Not Me.SettingsMemory(temporary) Is Nothing Then
            Me.SettingsMemory(temporary).TriggerType = input
        End If

        Return input
    End Function
    Public Function SetOutputInterface(ByVal temporary As Boolean, ByVal outputInterface As Parameters.TS800.OutputInterface) As Boolean
        ' Output interface goes to register &H16.
        Dim result As Boolean = False

        If Parameters.TS800.Settings.OutputInterfaceValid(outputInterface).Valid Then
            Dim value As Byte = Parameters.TS800.Settings.OutputInterfaceToByte(outputInterface)
            result = SetUM800LRegister(temporary, &H16, value)
        Else
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, ""))
        End If

        If result Then
            If Not Me.SettingsMemory(temporary) Is Nothing Then
                Me.SettingsMemory(temporary).OutputInterface = outputInterface
            End If
        End If

        Return result
    End Function
    Public Function GetOutputInterface(ByVal temporary As Boolean) As Parameters.TS800.OutputInterface
        Dim val = GetUM800LRegister(temporary, &H16)
        Dim interface_ = Parameters.TS800.Settings.ByteToOutputInterface(val)

        If Not Me.SettingsMemory(temporary) Is Nothing Then
            Me.SettingsMemory(temporary).OutputInterface = interface_
        End If

        Return interface_
    End Function
    Public Function SetScanMode(ByVal temporary As Boolean, ByVal mode As Parameters.TS800.ScanMode) As Boolean
        ' Scan mode goes to register &H19.
        Dim result As Boolean = False

        If Parameters.TS800.Settings.ScanModeValid(mode).Valid Then
            Dim value As Byte = Parameters.TS800.Settings.ScanModeToByte(mode)
            result = SetUM800LRegister(temporary, &H19, CByte(mode))
        Else
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, ""))
        End If

        If result Then
            If Not Me.SettingsMemory(temporary) Is Nothing Then
                Me.SettingsMemory(temporary).ScanMode = mode
            End If
        End If

        Return result
    End Function
    Public Function GetScanMode(ByVal temporary As Boolean) As Parameters.TS800.ScanMode
        ' Reads &H19 and decodes it with ByteToScanMode.
        Dim val = GetUM800LRegister(temporary, &H19)
        Dim mode = Parameters.TS800.Settings.ByteToScanMode(val)

        If Not Me.SettingsMemory(temporary) Is Nothing Then
            Me.SettingsMemory(temporary).ScanMode = mode
        End If

        Return mode
    End Function


    Public Function SetInventoryActiveMode(ByVal temporary As Boolean, ByVal activeMode As Parameters.TS800.ActiveMode) As Boolean
        ' Active mode has two targets. A permanent change writes register &H12 and then switches
        ' the module at once, while a temporary change only switches it.
        Dim result As Boolean = False

        If Parameters.TS800.Settings.InventoryActiveModeValid(activeMode).Valid Then
            Dim value As Byte = Parameters.TS800.Settings.InventoryActiveModeToByte(activeMode)
            ' For temporary, no register is written. The result is forced to True so the live
            ' SetActiveMode call below still runs.
            If Not temporary Then
                result = SetUM800LRegister(temporary, &H12, value)         '&H12
            Else
                result = True
            End If

            If result Then
                ' Runs in both cases once the earlier step succeeded. If the register write
                ' failed, the live mode is not changed and False is returned.
                result = _um800l.SetActiveMode(value)
            End If
        Else
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, ""))
        End If

        If result Then
            If Not Me.SettingsMemory(temporary) Is Nothing Then
                ' The cache chosen by temporary is updated only when both steps succeeded.
                Me.SettingsMemory(temporary).InventoryActiveMode = activeMode
            End If
        End If

        Return result
    End Function
    Public Function GetInventoryActiveMode(ByVal temporary As Boolean) As Parameters.TS800.ActiveMode
        ' Reads &H12 from the chosen register set. The mode last applied through SetActiveMode
        ' alone is not read back here.
        Dim val = GetUM800LRegister(temporary, &H12)
        Dim inventoryMode = Parameters.TS800.Settings.ByteToInventoryActiveMode(val)

        If Not Me.SettingsMemory(temporary) Is Nothing Then
            Me.SettingsMemory(temporary).InventoryActiveMode = inventoryMode
        End If

        Return inventoryMode
    End Function

    Public Function SetEventType(ByVal temporary As Boolean, ByVal setting As Parameters.TS800.TagPresentedEvent) As Boolean
        ' Tag-presented event type goes to register &HE.
        Dim result As Boolean = False

        If Parameters.TS800.Settings.EventTypeValid(setting).Valid Then
            Dim value As Byte = Parameters.TS800.Settings.EventTypeToByte(setting)
            result = SetUM800LRegister(temporary, &HE, value)           '&HE
        Else
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, ""))
        End If

        If result Then
            If Not Me.SettingsMemory(temporary) Is Nothing Then
                Me.SettingsMemory(temporary).EventType = setting
            End If
        End If

        Return result
    End Function
    Public Function GetEventType(ByVal temporary As Boolean) As Parameters.TS800.TagPresentedEvent
        Dim val = GetUM800LRegister(temporary, &HE)          '&HE
        ' ByteToEventType's result is converted to TagPresentedEvent, so the cache and the caller
        ' get the enum type.
        Dim setting = CType(Parameters.TS800.Settings.ByteToEventType(val), Parameters.TS800.TagPresentedEvent)

        If Not Me.SettingsMemory(temporary) Is Nothing Then
            Me.SettingsMemory(temporary).EventType = setting
        End If

        Return setting
    End Function

#Region "-----0x17 Remote Host"
    Public Function SetRemoteHost(ByVal connectTimeout200Ms As Integer, ByVal iPEndPoint As IPEndPoint) As Boolean
        ' Without Wi-Fi the call returns False at once. It raises no OnError and sends nothing to
        ' the module.
        Dim result As Boolean = False
        If HasWiFi Then
            result = _remoteHostAgent.SetRemoteHost(connectTimeout200Ms, iPEndPoint)
        End If
        Return result
    End Function
    ''' <summary>
    ''' Set remote host.
    ''' </summary>
    ''' <param name="iPEndPoint">Remote Host IPv4 Address and Port</param>
    ''' <returns>If setting successful, return True. Otherwise, return False.</returns>
    Public Function SetRemoteHost(ByVal iPEndPoint As IPEndPoint) As Boolean
        ' This overload supplies 3 as connectTimeout200Ms and uses the same HasWiFi gate.
        Return SetRemoteHost(3, iPEndPoint)
    End Function

    ''' <summary>
    '''  Get Remote Host
    ''' </summary>
    ''' <returns>Remote Host IPv4 Address and Port</returns>
    Public Function GetRemoteHost() As IPEndPoint
        ' Stays Nothing when the reader has no Wi-Fi. Callers cannot tell that case apart from an
        ' agent that returned Nothing.
        Dim ipEp As IPEndPoint = Nothing
        If HasWiFi Then
            ipEp = _remoteHostAgent.GetRemoteHost()
        End If
        Return ipEp
    End Function
#End Region

#Region "-----0x18 IP & WiFi Settings"
    ''' <summary>
    ''' Returns Nothing on readers without Wi-Fi instead of raising an error.
    ''' </summary>
    Public Function GetWiFiMacAddress() As String
        If HasWiFi = True Then
            Return _wifiAgent.GetWiFiMacAddress()
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Set WiFi settings.
    ''' </summary>
    ''' <param name="wifi"></param>
    ''' <returns>If setting successful, return True. Otherwise, return False.</returns>
    <Obsolete()>
    Public Function SetWiFiSettings(ByVal wifi As WiFiSettings) As Boolean
        ' There is no temporary variant here. On success the same WiFiSettings object is stored in
        ' both caches, so later changes to that object show in both.
        Dim result As Boolean = False
        If HasWiFi = True Then
            result = _wifiAgent.SetWiFiSettings(wifi)
            If result Then
                If Not Me.SettingsMemory(temporary:=False) Is Nothing Then
                    Me.SettingsMemory(temporary:=False).WiFi = wifi
                End If
                If Not Me.SettingsMemory(temporary:=True) Is Nothing Then
                    Me.SettingsMemory(temporary:=True).WiFi = wifi
                End If
            End If
        Else
            result = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Get WiFi settings.
    ''' </summary>
    ''' <returns>WiFi AP SSID and password.</returns>
    <Obsolete()>
    Public Function GetWiFiSettings() As WiFiSettings
        ' Reading also overwrites both caches with the object the agent returned, even when that
        ' object is Nothing.
        If HasWiFi = True Then
            Dim wifi As WiFiSettings = _wifiAgent.GetWiFiSettings()
            If Not Me.SettingsMemory(temporary:=False) Is Nothing Then
                Me.SettingsMemory(temporary:=False).WiFi = wifi
            End If
            If Not Me.SettingsMemory(temporary:=True) Is Nothing Then
                Me.SettingsMemory(temporary:=True).WiFi = wifi
            End If
            Return wifi
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Set WiFi settings.
    ''' </summary>
    ''' <param name="ssid">WiFi AP SSID</param>
    ''' <param name="password">WiFi AP password</param>
    ''' <returns>If setting successful, return True. Otherwise, return False.</returns>
    <Obsolete()>
    Public Function SetWiFiSettings(ByVal ssid As String, ByVal password As String) As Boolean
        ' Builds a WiFiSettings and goes through the main overload so both caches are updated the
        ' same way.
        Return SetWiFiSettings(New WiFiSettings(ssid, password))
    End Function
    ''' <summary>
    ''' Set WiFi settings.
    ''' </summary>
    ''' <param name="ssid">WiFi AP SSID</param>
    ''' <param name="password">WiFi AP password</param>
    ''' <param name="ip">IPv4 Address</param>
    ''' <param name="gateway">IPv4 Gateway Address</param>
    ''' <param name="subnetMask">IPv4 Subnet Mask</param>
    ''' <returns>If setting successful, return True. Otherwise, return False.</returns>
    <Obsolete()>
    Public Function SetWiFiSettings(ByVal ssid As String, ByVal password As String, ByVal ip As IPAddress, ByVal gateway As IPAddress, ByVal subnetMask As IPAddress) As Boolean
        ' Static addressing variant. It builds the settings object from the five values and reuses
        ' the main overload.
        Return SetWiFiSettings(New WiFiSettings(ssid, password, ip, gateway, subnetMask))
    End Function

    ''' <summary>
    ''' Get available wifi AP (list of strings)
    ''' </summary>
    ''' <returns>List of available WiFi AP SSID.</returns>
    Public Function GetWiFiApList() As List(Of String)
        ' Returns the agent's SSID list, or Nothing when the reader has no Wi-Fi.
        Dim apList As List(Of String) = Nothing
        If HasWiFi = True Then
            apList = _wifiAgent.GetWiFiApList()
        End If
        Return apList
    End Function
    ''' <summary>
    ''' Get available wifi AP (list of APs with signal strengths)
    ''' </summary>
    ''' <returns>List(Of WiFiAp)</returns>
    Public Function GetWiFiApDetailList() As List(Of WiFiAp)
        ' Detail variant of the access point list. It is Nothing without Wi-Fi.
        If HasWiFi Then
            Return _wifiAgent.GetWiFiApDetailList()
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Get IPv4 address.
    ''' </summary>
    ''' <returns>IPv4 Address.</returns>
    Public Function GetIpAddress() As IPAddress
        ' Gated on HasWiFi like every Wi-Fi call. Nothing means either no Wi-Fi or no address
        ' returned by the agent.
        If HasWiFi = True Then
            Return _wifiAgent.GetIpAddress()
        End If
        Return Nothing
    End Function
#End Region

#Region "-----0x19~0x22  Bluetooth Settings"

    ''' <summary>
    ''' Get Bluetooth MAC address.
    ''' </summary>
    ''' <returns>Bluetooth MAC Address.</returns>
    Public Function GetBleMacAddress() As String
        ' Bluetooth calls are gated on HasBle and return Nothing on readers without it.
        If HasBle = True Then
            Return _bleAgent.GetBleMacAddress()
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Get Bluetooth ROM version.
    ''' </summary>
    ''' <returns>Bluetooth ROM Version.</returns>
    Public Function GetBleRomVersion() As String
        ' Same HasBle gate, forwarded unchanged.
        If HasBle = True Then
            Return _bleAgent.GetBleRomVersion()
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Set Bluetooth device name.
    ''' </summary>
    ''' <param name="name">Bluetooth device name. (character string)</param>
    ''' <returns>If setting successful, return True. Otherwise, return False.</returns>
    <Obsolete()>
    Public Function SetBleDeviceName(ByVal name As String) As Boolean
        ' On success only the Name of the cached BLE objects is changed, in both the permanent and
        ' temporary caches.
        Dim result As Boolean = False
        If HasBle = True Then
            result = _bleAgent.SetBleDeviceName(name)
            If result Then
                If Not Me.SettingsMemory(temporary:=False) Is Nothing Then
                    Me.SettingsMemory(temporary:=False).BLE.Name = name
                End If
                If Not Me.SettingsMemory(temporary:=True) Is Nothing Then
                    Me.SettingsMemory(temporary:=True).BLE.Name = name
                End If
            End If
        Else
            result = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Get Bluetooth device name.
    ''' </summary>
    ''' <returns>Bluetooth device name. (character string)</returns>
    <Obsolete()>
    Public Function GetBleDeviceName() As String
        ' Unlike GetWiFiSettings, this read does not refresh the caches.
        If HasBle = True Then
            Return _bleAgent.GetBleDeviceName()
        End If
        Return Nothing
    End Function

#End Region

#End Region

#Region "-----Settings"

    ''' <summary>
    ''' Write settings to UHF module.
    ''' </summary>
    ''' <param name="temporary">Whether the settings should be written to parameter's registers temporarily.</param>
    ''' <param name="newSettings">New settings to write to UHF module.</param>
    ''' <returns>If writing successful, return True. Otherwise, return False.</returns>
    ''' <remarks></remarks>
    Public Overloads Function SetAllSettings(ByVal temporary As Boolean, _
                                      ByVal newSettings As Parameters.TS800.Settings) _
                                      As Boolean
        ' Wraps the base bulk write so the buzzer is off while every register is written, then
        ' puts back the buzzer mode that should be active afterwards.
        Dim buzzerOperationModeOriginal = Parameters.TS800.BuzzerOperationMode.OFF
        Dim setBuzzerOperationModeOff As Boolean = False

        ' For a temporary write, the mode to restore is the one in newSettings. For a permanent
        ' write, it is the mode currently in the temporary registers, taken from the temporary
        ' cache or read from the module if no cache exists.
        If temporary Then
            buzzerOperationModeOriginal = newSettings.BuzzerOperationMode
        Else
            If Not Me.SettingsMemory(temporary:=True) Is Nothing Then
                buzzerOperationModeOriginal = Me.SettingsMemory(temporary:=True).BuzzerOperationMode
            Else
                buzzerOperationModeOriginal = Me.GetBuzzerOperationMode(temporary:=True)
            End If
        End If

        ' A zero mode needs no muting, so the buzzer is neither switched off nor restored.
        If buzzerOperationModeOriginal <> 0 Then
            ' Only the temporary register is changed. The permanent buzzer setting written by the
            ' base is unaffected by this step.
            Me.SetBuzzerOperationMode(temporary:=True, buzzerOperationMode:=Parameters.TS800.BuzzerOperationMode.OFF)
            setBuzzerOperationModeOff = True
        End If

        ' The base method does the actual bulk write. Its result is returned unchanged whatever
        ' happens with the buzzer.
        Dim result = MyBase.SetAllSettings(temporary, newSettings)

        ' The restore runs even if the bulk write failed. For example, with temporary False and a
        ' nonzero mode in the temporary cache: the buzzer is set OFF, the base write runs, and
        ' then that mode is written back.
        If setBuzzerOperationModeOff Then
            Me.SetBuzzerOperationMode(temporary:=True, buzzerOperationMode:=buzzerOperationModeOriginal)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Read settings from UHF module.
    ''' </summary>
    ''' <param name="temporary">Whether the settings should be read from parameter's registers temporarily.</param>
    ''' <param name="forceRead">Whether the settings should be read from the module again.</param>
    ''' <returns>UHF module's settings parsed as TS800 settings.</returns>
    Public Overloads Function GetAllSettings(ByVal temporary As Boolean, Optional ByVal forceRead As Boolean = False) As Parameters.TS800.Settings
        ' Only narrows the base result to the TS800 type. CType passes Nothing through and throws
        ' InvalidCastException for any other settings type.
        Dim settings As Parameters.SettingsBase = MyBase.GetAllSettings(temporary, forceRead)
        Return CType(settings, Parameters.TS800.Settings)
    End Function

    ''' <summary>
    ''' Check whether the all settings that are going to be written to module are in valid ranges.
    ''' </summary>
    ''' <param name="newSettings">New settings to write to UHF module.</param>
    ''' <returns>If all the settings are in valid ranges, return True. Otherwise, return False.</returns>
    ''' <remarks></remarks>
    Protected Overrides Function CheckSettingsValid(ByVal newSettings As Parameters.SettingsBase) As Boolean
        ' Every check runs even after one fails, so each bad field raises its own OnError with its
        ' message and the caller sees all problems at once.
        Dim result As Boolean = True
        Dim validRes As CheckValidResult = Nothing
        ' The cast throws InvalidCastException if the base hands over a settings object of another
        ' type.
        Dim eS = CType(newSettings, Parameters.TS800.Settings)

        'RFPower Check Valid
        validRes = Parameters.TS800.Settings.RfPowerValid(eS.RfPower)
        If Not validRes.Valid Then
            result = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validRes.ErrorMessage))
        End If


        validRes = Parameters.TS800.Settings.RfSensitivityValid(eS.RfSensitivity)
        If Not validRes.Valid Then
            result = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validRes.ErrorMessage))
        End If

        validRes = Parameters.TS800.Settings.QValueValid(eS.QValue)
        If Not validRes.Valid Then
            result = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validRes.ErrorMessage))
        End If

        validRes = Parameters.TS800.Settings.SessionValid(eS.Session)
        If Not validRes.Valid Then
            result = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validRes.ErrorMessage))
        End If

        validRes = Parameters.TS800.Settings.TargetValid(eS.Target)
        If Not validRes.Valid Then
            result = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validRes.ErrorMessage))
        End If

        ' This pair check adds to the two separate checks above. A session and target that are
        ' each valid can still be rejected together here.
        validRes = Parameters.TS800.Settings.SessionAndTargetValid(eS.Session, eS.Target)
        If Not validRes.Valid Then
            result = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validRes.ErrorMessage))
        End If

        'v2.12.1.1-start
        validRes = Parameters.TS800.Settings.TagRemovedThresholdValid(eS.TagRemovedThreshold)
        If Not validRes.Valid Then
            result = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validRes.ErrorMessage))
        End If
        'v2.12.1.1-end

        validRes = Parameters.TS800.Settings.InventoryRoundIntervalValid(eS.InventoryRoundInterval)
        If Not validRes.Valid Then
            result = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validRes.ErrorMessage))
        End If

        validRes = Parameters.TS800.Settings.RxDecodeValid(eS.RxDecode)
        If Not validRes.Valid Then
            result = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validRes.ErrorMessage))
        End If

        validRes = Parameters.TS800.Settings.LinkFrequencyValid(eS.LinkFrequency)
        If Not validRes.Valid Then
            result = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validRes.ErrorMessage))
        End If

        validRes = Parameters.TS800.Settings.EventTypeValid(eS.EventType)
        If Not validRes.Valid Then
            result = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validRes.ErrorMessage))
        End If

        validRes = Parameters.TS800.Settings.InventoryActiveModeValid(eS.InventoryActiveMode)
        If Not validRes.Valid Then
            result = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validRes.ErrorMessage))
        End If

        validRes = Parameters.TS800.Settings.BuzzerOperationModeValid(eS.BuzzerOperationMode)
        If Not validRes.Valid Then
            result = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validRes.ErrorMessage))
        End If

        validRes = Parameters.TS800.Settings.TagPresentedRepeatIntervalValid(eS.TagPresentedRepeatInterval)
        If Not validRes.Valid Then
            result = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validRes.ErrorMessage))
        End If

        validRes = Parameters.TS800.Settings.OutputInterfaceValid(eS.OutputInterface)
        If Not validRes.Valid Then
            result = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validRes.ErrorMessage))
        End If

        validRes = Parameters.TS800.Settings.ScanModeValid(eS.ScanMode)
        If Not validRes.Valid Then
            result = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validRes.ErrorMessage))
        End If

        validRes = Parameters.TS800.Settings.TriggerTypeValid(eS.TriggerType)
        If Not validRes.Valid Then
            result = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, validRes.ErrorMessage))
        End If

        ' False if any single check failed. No settings are changed by this method.
        Return result
    End Function

    ''' <summary>
    ''' Write other settings to UHF module.
    ''' </summary>
    ''' <param name="newSettings">New TS800 settings to write to UHF module.</param>
    ''' <returns>If all settings are successfully written, return True. Otherwise, return False.</returns>
    ''' <remarks></remarks>
    Protected Overrides Function OnWriteOtherSettings(ByVal newSettings As Parameters.SettingsBase) As Boolean
        ' Writes the settings that do not live in the parameter registers: remote host, Wi-Fi and
        ' the Bluetooth name. It sends only what differs from the permanent cache, and stops at
        ' the first failure.
        Dim result As Boolean = True
        Dim eS = CType(newSettings, Parameters.TS800.Settings)
        ' The comparison is always against the permanent cache, whatever temporary flag the bulk
        ' write used.
        Dim eS_original = Me.SettingsMemory(temporary:=False)

        ' With no permanent cache, nothing is compared or written and the method returns True.
        If Not eS_original Is Nothing Then
            If result Then
                'IPSettings
                If HasWiFi Then
                    ' The remote host is sent only when it differs from the cached one, which
                    ' avoids a needless command to the module.
                    If Not RemoteHostEqual(eS.RemoteHost, eS_original.RemoteHost) Then
                        result = Me.SetRemoteHost(eS.RemoteHost)
                    End If
                    If result Then
                        ' When either side has no WiFi object, Wi-Fi is skipped rather than
                        ' treated as a change.
                        If Not eS.WiFi Is Nothing AndAlso Not eS_original.WiFi Is Nothing Then
                            If Not eS.WiFi.ValuesEqual(eS_original.WiFi) Then
                                ' SetWiFiSettings updates both caches on success, so the next
                                ' comparison sees the new values.
                                result = Me.SetWiFiSettings(eS.WiFi)
                            End If
                        End If
                    End If
                End If
            End If

            ' Bluetooth is attempted only if the Wi-Fi steps succeeded or were skipped.
            If result Then
                If HasBle = True Then
                    If Not eS.BLE Is Nothing AndAlso Not eS_original.BLE Is Nothing Then
                        If Not eS.BLE.ValuesEqual(eS_original.BLE) Then
                            ' Only the name is sent, even when some other BLE value differs.
                            result = Me.SetBleDeviceName(eS.BLE.Name)
                        End If
                    End If
                End If
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Read other settings from UHF module.
    ''' </summary>
    ''' <param name="settings">UHF module's other settings parsed as TS800 settings.</param>
    ''' <returns>If all settings are successfully read, return True. Otherwise, return False.</returns>
    ''' <remarks></remarks>
    Protected Overrides Function OnReadOtherSettings(ByVal settings As Parameters.SettingsBase) As Boolean
        ' The result is never set to False, so this method always returns True. Failed reads show
        ' up as Nothing fields and as agent errors.
        Dim result As Boolean = True
        Dim eS = CType(settings, Parameters.TS800.Settings)

        'IPSettings
        If result Then
            If HasWiFi Then
                ' Reading the remote host and Wi-Fi through the public getters keeps the HasWiFi
                ' gate. GetWiFiSettings also rewrites both caches.
                eS.RemoteHost = Me.GetRemoteHost()
                eS.WiFi = Me.GetWiFiSettings()
            End If
        End If

        If result Then
            If HasBle = True Then
                ' This reads the whole BLE settings object from the agent directly, not only the
                ' name that GetBleDeviceName returns.
                eS.BLE = _bleAgent.GetBleSettings()
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Builds a TS800 Settings sized by EEPROMLength and fills every property from the raw EEPROM
    ''' bytes.
    ''' </summary>
    Protected Overrides Function CreateSettingsWithBytes(ByVal eepromBytes() As Byte) As Parameters.SettingsBase
        Dim settings = New Parameters.TS800.Settings(Me.EEPROMLength)
        settings.SetAllPropertiesWithEEPROMBytesInternal(eepromBytes)

        Return settings
    End Function

    ''' <summary>
    ''' Returns a separate Settings object filled by SetValueWithAnother, so later edits to
    ''' newSettings do not affect the clone.
    ''' </summary>
    Protected Overrides Function CreateSettingsClone(ByVal newSettings As Parameters.SettingsBase) As Parameters.SettingsBase
        Dim clonedSettings = New Parameters.TS800.Settings(Me.EEPROMLength)
        clonedSettings.SetValueWithAnother(newSettings)
        Return clonedSettings
    End Function

    ''' <summary>
    ''' Copies back only InventoryActiveMode from the original settings into the current ones. No
    ''' other field is touched.
    ''' </summary>
    Protected Overrides Sub ReverseInventoryMode(ByVal registerSettingsNow As Parameters.SettingsBase, _
                                                  ByVal registerSettingsOriginal As Parameters.SettingsBase)
        CType(registerSettingsNow, Parameters.TS800.Settings).InventoryActiveMode = CType(registerSettingsOriginal, Parameters.TS800.Settings).InventoryActiveMode
    End Sub

    ''' <summary>
    ''' An empty settings object of the same size as the others, for callers that fill it field by
    ''' field.
    ''' </summary>
    Protected Overrides Function CreateEmptySettings() As SettingsBase
        Return New Parameters.TS800.Settings(Me.EEPROMLength)
    End Function

#End Region

#Region "-----UM800L Device Events"

    ''' <summary>
    ''' Handles every device event from the module but acts only on GPIO events. All other sources
    ''' are ignored.
    ''' </summary>
    Private Sub _um800l_OnDeviceEvent(ByVal sender As Object, ByVal deviceEvent As DeviceEventArgsBase) Handles _um800l.OnDeviceEvent
        If deviceEvent.SourceID = DeviceEventArgsBase.DeviceSourceIDConstants.GPIO Then
            ' The cast throws InvalidCastException if a GPIO-sourced event is not a
            ' GPIOStatusChangedArgs.
            Dim gpioDeviceEvent = CType(deviceEvent, GPIOStatusChangedArgs)
            ' The event always reports Input_Pin_0. No other pin number is ever produced here.
            Dim pinNumber As Parameters.TS800.IONumber = Parameters.TS800.IONumber.Input_Pin_0
            ' The pin state is bit 4 of Status. For example, &H1F shifted right 4 gives 1 and And
            ' 1 gives 1, while &H0F gives 0.
            Dim pinState = CType((gpioDeviceEvent.Status >> 4) And 1, IOState)
            Dim stateArgs = New Parameters.TS800.IOEventArgs(pinNumber, pinState)
            ' The module's sender is passed through unchanged, and the event is raised on the
            ' thread that delivered the device event.
            RaiseEvent OnIOStateChanged(sender, stateArgs)
        End If
    End Sub

#End Region

End Class
End Namespace
