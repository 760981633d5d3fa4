Imports System.Collections.Generic
Imports System.Text
Imports com.cyteren.Extensions

Namespace com.cyteren
''' <summary>
''' SR5 reader that passes an address to the UHF base. It parses ID card replies from the raw
''' monitor stream into OnNewIdCard, and reads and writes G-sensor settings with DirectIo command
''' &amp;HDC alongside the EEPROM settings.
''' </summary>
Public Class SR5
    Inherits UHF
    ''' <summary>
    ''' The ordinals of these enums (0, 1, 2, …) are sent as raw bytes in the DeviceControlCommand
    ''' parameter list, so reordering members changes the bytes on the wire.
    ''' </summary>
    Private Enum DeviceControlConfigModes
        SetRegister
        SetRegisterAndEEPROM
        GetRegister
        GetEEPROM
    End Enum
    Private Enum DeviceControlFunctions
        Config
        _Get
        _Set
    End Enum
    Private Enum DeviceControlTargets
        GPIO
        Trigger
        GSensor
    End Enum
    ''' <summary>
    ''' Selects the G-sensor field after the config mode byte: Enable is 0 and Threshold is 1.
    ''' </summary>
    Private Enum GSensorParameters
        Enable
        Threshold
        AlarmTimerCounterValue
    End Enum

    ''' <summary>
    ''' The command code passed to DirectIo by every G-sensor request below.
    ''' </summary>
    Private Const DeviceControlCommand As Integer = &HDC
    ''' <summary>
    ''' Raised from _um800l_OnMonitor once for each ID card reply it parses.
    ''' </summary>
    Public Event OnNewIdCard As Action(Of IdCard)

    Private _osdpAddress As Byte
    Public Property OsdpAddress As Byte
        Get
            Return _osdpAddress
        End Get
        Private Set(ByVal value As Byte)
            _osdpAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Subscribes to the monitor stream so that ID card replies passing through _um800l are parsed
    ''' here.
    ''' </summary>
    Public Sub New(ByVal address As Byte, ByVal timeout As Integer, ByVal retryTimes As Integer)
        MyBase.New(timeout, retryTimes, address)
        AddHandler _um800l.OnMonitor, New GNetPlus.OnMonitorEventHandler(AddressOf _um800l_OnMonitor)
    End Sub
    ''' <summary>
    ''' Defaults to a timeout of 3 and 1 retry.
    ''' </summary>
    Public Sub New(ByVal address As Byte)
        Me.New(address, 3, 1)
    End Sub

    ''' <summary>
    ''' Frame layout: byte 2 must be &amp;H11 and byte 4 must be &amp;H62. From offset 5 come two
    ''' length-prefixed fields and then a bit count. The bit field is skipped by (bits-1)\8+1 bytes;
    ''' for example, 10 bits skips 2 bytes.
    ''' </summary>
    Private Sub _um800l_OnMonitor(ByVal sender As Object, ByVal iType As GNetPlus.CommMonitorTypeConstants, ByVal iEvent As GNetPlus.CommMonitorEventConstants, ByVal bBuffer() As Byte)
        ' Any exception, such as an index past the end of a short frame, is swallowed here. A
        ' malformed frame therefore never leaves the monitor handler.
        Try
            Dim msg As String = bBuffer.BytesToDebugString()
            If iType = GNetPlus.CommMonitorTypeConstants.comMonitorGNetPlus Then
                If iEvent = GNetPlus.CommMonitorEventConstants.comEvInput Then
                    ' A length above 6 guarantees that bytes 2, 4 and 5 exist. Later offsets are
                    ' not bounds-checked and depend on the Catch.
                    If bBuffer.Length > 6 Then
                        If bBuffer(2) = &H11 Then ' ACU
                            If bBuffer(4) = &H62 Then 'Reply ID Card Data
                                Dim address As Integer = bBuffer(3)
                                Dim pos As Integer = 5
                                Dim sLen As Integer = bBuffer(pos)
                                pos += sLen + 1
                                Dim cLen As Integer = bBuffer(pos)
                                pos += cLen + 1
                                Dim bLen As Byte = bBuffer(pos)
                                pos += 1
                                If bLen > 0 Then pos += (bLen - 1) \ 8 + 1

                                Dim cardType As Byte = bBuffer(pos)
                                ' Only card type &HBF raises the event. The ID and the name are
                                ' read as ASCII strings, each prefixed by a one-byte length.
                                If cardType = &HBF Then
                                    pos += 1
                                    Dim idLen As Integer = bBuffer(pos)
                                    pos += 1
                                    Dim idData() As Byte = bBuffer.SubArray(pos, idLen)
                                    ' ASCII decoding turns any byte above &H7F into '?'.
                                    Dim cardId As String = System.Text.Encoding.ASCII.GetString(idData)
                                    pos += idLen
                                    Dim nameLen As Integer = bBuffer(pos)
                                    pos += 1
                                    Dim nameData() As Byte = bBuffer.SubArray(pos, nameLen)
                                    Dim cardName As String = System.Text.Encoding.ASCII.GetString(nameData)
                                    Dim cardInfo As New IdCard
                                    cardInfo.Id = cardId
                                    cardInfo.Name = cardName
                                    RaiseEvent OnNewIdCard(cardInfo)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub


#Region "Properties"

    Protected Overrides ReadOnly Property EEPROMStartAddress() As Integer
        Get
            Return 0
        End Get
    End Property
    Protected Overrides ReadOnly Property EEPROMLength() As Integer
        Get
            Return 297
        End Get
    End Property
    ''' <summary>
    ''' Only InventoryActiveMode is restored from the original settings.
    ''' </summary>
    Protected Overrides Sub ReverseInventoryMode(ByVal registerSettingsNow As Parameters.SettingsBase, ByVal registerSettingsOriginal As Parameters.SettingsBase)
        Dim registerSettingsNowSr5 As Parameters.SR5.Settings = registerSettingsNow
        Dim registerSettingsOriginalSr5 As Parameters.SR5.Settings = registerSettingsOriginal
        registerSettingsNowSr5.InventoryActiveMode = registerSettingsOriginalSr5.InventoryActiveMode
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Every settings object is accepted without range checks.
    ''' </summary>
    Protected Overrides Function CheckSettingsValid(ByVal newSettings As Parameters.SettingsBase) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' The request is target, function, mode and parameter, followed by the encoded value. Success
    ''' requires a 5-byte reply whose byte 1 is &amp;H6. This uses SetRegister, so the EEPROM copy
    ''' is not written.
    ''' </summary>
    Private Function SetGSensorEnable(ByVal enable As Boolean) As Boolean
        Dim result As Boolean = False

        Dim params As New List(Of Byte)
        params.Add(DeviceControlTargets.GSensor)
        params.Add(DeviceControlFunctions.Config)
        params.Add(DeviceControlConfigModes.SetRegister)
        params.Add(GSensorParameters.Enable)
        params.AddRange(Parameters.SR5.Settings.GSensorEnableToByte(enable))
        Dim ret As Byte() = DirectIo(DeviceControlCommand, params.ToArray())
        If Not ret Is Nothing AndAlso ret.Length = 5 Then
            If ret(1) = &H6 Then
                result = True
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' A 2-byte reply means enabled unless both bytes are 0. Nothing or any other length returns
    ''' False, which looks the same as disabled.
    ''' </summary>
    Private Function GetGSensorEnable() As Boolean
        Dim result As Boolean = False

        Dim params As New List(Of Byte)
        params.Add(DeviceControlTargets.GSensor)
        params.Add(DeviceControlFunctions.Config)
        params.Add(DeviceControlConfigModes.GetRegister)
        params.Add(GSensorParameters.Enable)
        Dim ret As Byte() = DirectIo(DeviceControlCommand, params.ToArray())
        If Not ret Is Nothing AndAlso ret.Length = 2 Then
            If ret(0) = 0 AndAlso ret(1) = 0 Then
                result = False
            Else
                result = True
            End If
        End If
        Return result
    End Function
    Private Function SetGSensorThreshold(ByVal threshold As Integer) As Boolean
        Dim result As Boolean = False
        Dim params As New List(Of Byte)
        params.Add(DeviceControlTargets.GSensor)
        params.Add(DeviceControlFunctions.Config)
        params.Add(DeviceControlConfigModes.SetRegister)
        params.Add(GSensorParameters.Threshold)
        params.AddRange(Parameters.SR5.Settings.GSensorThresholdToByte(threshold))
        Dim ret As Byte() = DirectIo(DeviceControlCommand, params.ToArray())
        If Not ret Is Nothing AndAlso ret.Length = 5 Then
            If ret(1) = &H6 Then
                result = True
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' The reply is big-endian. Example: {&amp;H01, &amp;H2C} gives 1*256 Or 44 = 300. A missing or
    ''' wrong-length reply returns 0.
    ''' </summary>
    Private Function GetGSensorThreshold() As Integer
        Dim result As Integer
        Dim params As New List(Of Byte)
        params.Add(DeviceControlTargets.GSensor)
        params.Add(DeviceControlFunctions.Config)
        params.Add(DeviceControlConfigModes.GetRegister)
        params.Add(GSensorParameters.Threshold)
        Dim ret As Byte() = DirectIo(DeviceControlCommand, params.ToArray())
        If Not ret Is Nothing AndAlso ret.Length = 2 Then
            result = ret(0) * &H100 Or ret(1)
        End If
        Return result
    End Function


    ''' <summary>
    ''' Writes only the G-sensor fields that differ from the cached persistent copy. With no cached
    ''' copy, nothing is written and True is returned. The threshold is only attempted if the enable
    ''' write succeeded or was not needed.
    ''' </summary>
    Protected Overrides Function OnWriteOtherSettings(ByVal newSettings As Parameters.SettingsBase) As Boolean
        Dim result As Boolean = True
        Dim newSr5 As Parameters.SR5.Settings = newSettings
        Dim oldSr5 As Parameters.SR5.Settings = Me.SettingsMemory(False)

        If Not oldSr5 Is Nothing Then
            If result Then
                'GSensor related
                If Not newSr5.GSensorEnable = oldSr5.GSensorEnable Then
                    result = SetGSensorEnable(newSr5.GSensorEnable)
                End If
                If result Then
                    If Not newSr5.GSensorThreshold = oldSr5.GSensorThreshold Then
                        result = SetGSensorThreshold(newSr5.GSensorThreshold)
                    End If
                End If
            End If
        End If

        Return result
    End Function

    Protected Overrides Function CreateSettingsClone(ByVal newSettings As Parameters.SettingsBase) As Parameters.SettingsBase
        Dim result As Parameters.SR5.Settings = New Parameters.SR5.Settings(EEPROMLength)
        result.SetValueWithAnother(newSettings)
        Return result
    End Function

    Protected Overrides Function CreateEmptySettings() As Parameters.SettingsBase
        Return New Parameters.SR5.Settings(EEPROMLength)
    End Function

    Protected Overrides Function CreateSettingsWithBytes(ByVal bytes() As Byte) As Parameters.SettingsBase
        Dim result As Parameters.SR5.Settings = New Parameters.SR5.Settings(EEPROMLength)
        result.SetAllPropertiesWithEEPROMBytesInternal(bytes)
        Return result
    End Function
    ''' <summary>
    ''' Always fills the G-sensor fields from live register reads. A failed read leaves False or 0
    ''' in the field, and the method still returns True.
    ''' </summary>
    Protected Overrides Function OnReadOtherSettings(ByVal settings As Parameters.SettingsBase) As Boolean
        Dim result As Boolean = True
        Dim sr5Settings As Parameters.SR5.Settings = settings

        'GSensor related
        If result Then
            sr5Settings.GSensorEnable = GetGSensorEnable()
            sr5Settings.GSensorThreshold = GetGSensorThreshold()
        End If
        Return result
    End Function

    ''' <summary>
    ''' The typed parameter limits callers to SR5 settings; the base does all of the work.
    ''' </summary>
    Public Function SetAllSettings(ByVal temporary As Boolean, ByVal newSettings As Parameters.SR5.Settings) As Boolean

        Dim result As Boolean = MyBase.SetAllSettings(temporary, newSettings)
        Return result
    End Function
    Public Function GetAllSettings(ByVal temporary As Boolean, Optional ByVal forceRead As Boolean = False) As Parameters.SR5.Settings
        Dim result As Parameters.SettingsBase = MyBase.GetAllSettings(temporary, forceRead)
        ' Returning SettingsBase as SR5.Settings is an implicit narrowing conversion. It fails
        ' with InvalidCastException if the base returns another settings type.
        Return result
    End Function

#End Region

End Class
End Namespace
