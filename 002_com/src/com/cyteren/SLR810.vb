Namespace com.cyteren
Public Class SLR810
    Inherits UHF
#Region "Members"
    ''' <summary>
    ''' Sends buzzer actions. ControlBuzzer wraps it so that the buzzer operation mode is On while
    ''' an action runs.
    ''' </summary>
    Private _controlBuzzerAgent As ControlBuzzerCommon = Nothing
    ''' <summary>
    ''' Every ReadTag, WriteTag and WriteEPC overload forwards its arguments to this agent
    ''' unchanged.
    ''' </summary>
    Private _tagAccessAgent As TagAccess = Nothing
#End Region

#Region "Properties"

    ''' <summary>
    ''' With a start of 0 and a length of 297, the EEPROM window covers bytes 0 through 296.
    ''' </summary>
    Protected Overrides ReadOnly Property EEPROMStartAddress() As Integer
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Every SLR810 settings object created below is sized with this length.
    ''' </summary>
    Protected Overrides ReadOnly Property EEPROMLength() As Integer
        Get
            Return 297
        End Get
    End Property

    ''' <summary>
    ''' Returns the base accessor typed as SLR810 settings, one cached copy per value of temporary.
    ''' It can be Nothing, so every caller checks it before reading or writing a field.
    ''' </summary>
    Private Shadows ReadOnly Property SettingsMemory(ByVal temporary As Boolean) As Parameters.SLR810.Settings
        Get
            Return MyBase.SettingsMemory(temporary)
        End Get
    End Property

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Both agents share _um800l with the base class and are added to _agents before the loop
    ''' below. The loop then wires the error events of every agent in the list to this device,
    ''' including any agents already in it.
    ''' </summary>
    Public Sub New(ByVal timeout As Integer, ByVal retryTimes As Integer)
        MyBase.New(timeout, retryTimes)

        _tagAccessAgent = New TagAccess(_um800l)
        _agents.Add(_tagAccessAgent)

        _controlBuzzerAgent = New ControlBuzzerCommon(_um800l)
        _agents.Add(_controlBuzzerAgent)

        For Each agent As AgentBase In _agents
            AddHandler agent.OnError, AddressOf RaiseOnError
            ' UM800L errors from any agent are re-raised with code 0, whichever agent reported
            ' them.
            AddHandler agent.OnUM800LError, Sub()
                                                RaiseUM800LError(0)
                                            End Sub
        Next
    End Sub

    ''' <summary>
    ''' Defaults to a timeout of 5 and 1 retry.
    ''' </summary>
    Public Sub New()
        Me.New(5, 1)
    End Sub

#End Region

#Region "Methods"
    'Public Methods
    Public Function ControlBuzzer(ByVal buzzerAction As Parameters.SLR810.BuzzerAction) As Boolean
        ' The buzzer action is only sent while the buzzer operation mode is On. The current mode
        ' comes from the cached temporary settings if they exist; otherwise it is read from
        ' register &HA, which also fills the cache. Example: the mode is Off, so it is set to On,
        ' the action is sent, and the mode is set back to Off. The action's result is returned and
        ' the result of the restore write is ignored.
        Dim buzzerOperationMode As Parameters.SLR810.BuzzerOperationMode = Parameters.SLR810.BuzzerOperationMode.Off
        Dim buzzerOperationModeCanceled As Boolean = False
        If Not Me.SettingsMemory(True) Is Nothing Then
            buzzerOperationMode = Me.SettingsMemory(True).BuzzerOperationMode
        Else
            buzzerOperationMode = GetBuzzerOperationMode(True)
        End If

        ' The flag is set only when the mode was changed, so a mode that is already On causes no
        ' extra register writes.
        If buzzerOperationMode <> Parameters.SLR810.BuzzerOperationMode.On Then
            SetBuzzerOperationMode(True, Parameters.SLR810.BuzzerOperationMode.On)
            buzzerOperationModeCanceled = True
        End If

        Dim result As Boolean = _controlBuzzerAgent.ControlBuzzer(buzzerAction)

        ' The previous mode is restored even if the buzzer action failed.
        If buzzerOperationModeCanceled Then
            SetBuzzerOperationMode(True, buzzerOperationMode)
        End If
        Return result
    End Function

    Public Function ReadTag(ByVal hexAccessPassword As String, ByVal memoryBank As Parameters.MemoryBank, ByVal startWordAddress As Integer, ByVal readLength As Integer) As Byte()
        Return _tagAccessAgent.ReadTag(hexAccessPassword, memoryBank, startWordAddress, readLength)
    End Function
    Public Function ReadTag(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal memoryBank As Parameters.MemoryBank, ByVal startWordAddress As Integer, ByVal readLength As Integer) As Byte()
        Return _tagAccessAgent.ReadTag(hexSelectedPcEpc, hexAccessPassword, memoryBank, startWordAddress, readLength)
    End Function
    Public Function WriteTag(ByVal hexAccessPassword As String, ByVal memoryBank As Parameters.MemoryBank, ByVal startWordAddress As Integer, ByVal data As Byte()) As Boolean
        Return _tagAccessAgent.WriteTag(hexAccessPassword, memoryBank, startWordAddress, data)
    End Function
    Public Function WriteTag(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal memoryBank As Parameters.MemoryBank, ByVal startWordAddress As Integer, ByVal data As Byte()) As Boolean
        Return _tagAccessAgent.WriteTag(hexSelectedPcEpc, hexAccessPassword, memoryBank, startWordAddress, data)
    End Function
    Public Function WriteEPC(ByVal hexAccessPassword As String, ByVal epcData As Byte()) As Boolean
        Return _tagAccessAgent.WriteEPC(hexAccessPassword, epcData)
    End Function
    Public Function WriteEPC(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal epcData As Byte()) As Boolean
        Return _tagAccessAgent.WriteEPC(hexSelectedPcEpc, hexAccessPassword, epcData)
    End Function

    'General Routines
    Public Function SetInventoryActiveMode(ByVal temporary As Boolean, ByVal activeMode As Parameters.SLR810.ActiveMode) As Boolean
        ' An invalid mode raises ERR_PARAM and returns False without any device traffic.
        Dim result As Boolean = False
        If Parameters.SLR810.Settings.InventoryActiveModeValid(activeMode).Valid Then
            Dim aByteToSet As Byte = Parameters.SLR810.Settings.InventoryActiveModeToByte(activeMode)
            ' For a persistent change, register &H12 is written and then EnterAutoMode(0) is
            ' called; if either fails, the live mode is not switched. The temporary path skips the
            ' register and only switches the live mode.
            If Not temporary Then
                result = SetUM800LRegister(temporary, &H12, aByteToSet)
                If result Then
                    result = EnterAutoMode(0)
                End If
            Else
                result = True
            End If

            If result Then
                ' The byte encoded for register &H12 is cast directly to UM800L.ActiveMode, so the
                ' settings encoding and that enum must use the same numbers.
                result = _um800l.SetActiveMode(CType(aByteToSet, UM800L.ActiveMode))
            End If
        Else
            RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
        End If
        ' The cache is updated only after every device step has succeeded, so it never holds a
        ' mode the device refused.
        If result Then
            If Not SettingsMemory(temporary) Is Nothing Then
                SettingsMemory(temporary).InventoryActiveMode = activeMode
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Reads register &amp;H12 and decodes it with ByteToInventoryActiveMode. The cache is
    ''' overwritten with whatever the decode returns.
    ''' </summary>
    Public Function GetInventoryActiveMode(ByVal temporary As Boolean) As Parameters.SLR810.ActiveMode
        Dim resultByte As Byte = GetUM800LRegister(temporary, &H12)
        Dim result As Parameters.SLR810.ActiveMode = Parameters.SLR810.Settings.ByteToInventoryActiveMode(resultByte)
        If Not SettingsMemory(temporary) Is Nothing Then
            SettingsMemory(temporary).InventoryActiveMode = result
        End If
        Return result
    End Function

    ''' <summary>
    ''' Uses the same validate, write and cache pattern as SetInventoryActiveMode on register
    ''' &amp;HA, but with no auto-mode step and no live switch.
    ''' </summary>
    Private Function SetBuzzerOperationMode(ByVal temporary As Boolean, ByVal buzzerOperationMode As Parameters.SLR810.BuzzerOperationMode) As Boolean
        Dim result As Boolean = False
        If Parameters.SLR810.Settings.BuzzerOperationModeValid(buzzerOperationMode).Valid Then
            Dim aByteToSet As Byte = Parameters.SLR810.Settings.BuzzerOperationModeToByte(buzzerOperationMode)
            result = SetUM800LRegister(temporary, &HA, aByteToSet)
        Else
            RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
        End If
        If result Then
            If Not SettingsMemory(temporary) Is Nothing Then
                SettingsMemory(temporary).BuzzerOperationMode = buzzerOperationMode
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Reads register &amp;HA and also refreshes the cache; ControlBuzzer and SetAllSettings rely
    ''' on this when no cached copy exists yet.
    ''' </summary>
    Private Function GetBuzzerOperationMode(ByVal temporary As Boolean) As Parameters.SLR810.BuzzerOperationMode
        Dim resultByte As Byte = GetUM800LRegister(temporary, &HA)
        Dim result As Parameters.SLR810.BuzzerOperationMode = Parameters.SLR810.Settings.ByteToBuzzerOperationMode(resultByte)
        If Not SettingsMemory(temporary) Is Nothing Then
            SettingsMemory(temporary).BuzzerOperationMode = result
        End If
        Return result
    End Function


    ''' <summary>
    ''' Sets the temporary buzzer mode to Off during the base bulk write. Afterwards it sets the new
    ''' settings' buzzer mode in the temporary registers, unless that mode is Off. Example: current
    ''' On, new Pulse-like mode X, gives Off, then the write, then X. Current On, new Off, gives
    ''' Off, then the write, and nothing more.
    ''' </summary>
    Public Function SetAllSettings(ByVal temporary As Boolean, ByVal newSettings As Parameters.SLR810.Settings) As Boolean
        Dim buzzerOperationMode As Parameters.SLR810.BuzzerOperationMode = Parameters.SLR810.BuzzerOperationMode.Off

        If Not Me.SettingsMemory(True) Is Nothing Then
            buzzerOperationMode = Me.SettingsMemory(True).BuzzerOperationMode
        Else
            buzzerOperationMode = GetBuzzerOperationMode(True)
        End If

        If buzzerOperationMode <> Parameters.SLR810.BuzzerOperationMode.Off Then
            SetBuzzerOperationMode(True, Parameters.SLR810.BuzzerOperationMode.Off)
        End If

        ' The returned result reflects only this bulk write; the buzzer register writes around it
        ' are not checked.
        Dim result As Boolean = MyBase.SetAllSettings(temporary, newSettings)
        If newSettings.BuzzerOperationMode <> Parameters.SLR810.BuzzerOperationMode.Off Then
            SetBuzzerOperationMode(True, newSettings.BuzzerOperationMode)
        End If
        Return result
    End Function

    Public Function GetAllSettings(ByVal temporary As Boolean, Optional ByVal forceRead As Boolean = False) As Parameters.SLR810.Settings
        Dim result As Parameters.SettingsBase = MyBase.GetAllSettings(temporary, forceRead)
        ' DirectCast passes Nothing through. It throws InvalidCastException if the base returns a
        ' settings object of any other type.
        Return DirectCast(result, Parameters.SLR810.Settings)
    End Function

    ''' <summary>
    ''' Every settings object is accepted; no field ranges are checked at this level.
    ''' </summary>
    Protected Overrides Function CheckSettingsValid(ByVal newSettings As Parameters.SettingsBase) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' This model needs no device writes beyond the base write, so this always reports success.
    ''' </summary>
    Protected Overrides Function OnWriteOtherSettings(ByVal newSettings As Parameters.SettingsBase) As Boolean
        Dim result As Boolean = True
        Dim newSlr810 As Parameters.SLR810.Settings = newSettings
        Dim oldSlr810 As Parameters.SLR810.Settings = Me.SettingsMemory(False)
        Return result
    End Function

    ''' <summary>
    ''' The object is sized by EEPROMLength and then filled from the raw EEPROM image.
    ''' </summary>
    Protected Overrides Function CreateSettingsWithBytes(ByVal eepromBytes() As Byte) As Parameters.SettingsBase
        Dim SLR810Settings As Parameters.SLR810.Settings = New Parameters.SLR810.Settings(EEPROMLength)
        SLR810Settings.SetAllPropertiesWithEEPROMBytesInternal(eepromBytes)
        Return SLR810Settings
    End Function

    ''' <summary>
    ''' No extra reads for this model; always returns True.
    ''' </summary>
    Protected Overrides Function OnReadOtherSettings(ByVal settings As Parameters.SettingsBase) As Boolean
        Dim result As Boolean = True
        Dim SLR810Settings As Parameters.SLR810.Settings = settings
        Return result
    End Function

    ''' <summary>
    ''' Returns a new SLR810 object whose values are set from newSettings by SetValueWithAnother.
    ''' </summary>
    Protected Overrides Function CreateSettingsClone(ByVal newSettings As Parameters.SettingsBase) As Parameters.SettingsBase
        Dim SLR810Settings As Parameters.SLR810.Settings = New Parameters.SLR810.Settings(EEPROMLength)
        SLR810Settings.SetValueWithAnother(newSettings)
        Return SLR810Settings
    End Function

    ''' <summary>
    ''' Only InventoryActiveMode is taken back from the original; every other field of
    ''' registerSettingsNow keeps its current value.
    ''' </summary>
    Protected Overrides Sub ReverseInventoryMode(ByVal registerSettingsNow As Parameters.SettingsBase, ByVal registerSettingsOriginal As Parameters.SettingsBase)
        Dim registerSettingsNowSlr810 As Parameters.SLR810.Settings = registerSettingsNow
        Dim registerSettingsOriginalSlr810 As Parameters.SLR810.Settings = registerSettingsOriginal
        registerSettingsNowSlr810.InventoryActiveMode = registerSettingsOriginalSlr810.InventoryActiveMode
    End Sub

    Protected Overrides Function CreateEmptySettings() As Parameters.SettingsBase
        Return New Parameters.SLR810.Settings(EEPROMLength)
    End Function

#End Region
End Class
End Namespace
