Imports System.Net
Imports System.Threading
Imports com.cyteren.Extensions

Namespace com.cyteren

    Partial Public MustInherit Class UHF

#Region "Const & Events"

        Public Const DEFAULT_PASSWORD As String = "00000000"

        Public Const PreviousEPC As String = "PREVIOUS EPC"

        ''' <summary>
        ''' Read once per instance from the executing assembly. SdkVersion is built from it when the
        ''' instance is constructed.
        ''' </summary>
        Private VERSION_NUMBER As Version = System.Reflection.Assembly.GetExecutingAssembly.GetName().Version

        Public ReadOnly Property SdkVersion As String = "V" & VERSION_NUMBER.Major & "." & VERSION_NUMBER.Minor & "." & VERSION_NUMBER.Build

        Public Event OnConnectionStateChanged(sender As Object, newConnectionState As ConnectionStateChangedEventArgs)

        Public Event OnTagPresented(sender As Object, tagInformation As Parameters.TagInformationFormat)

        Public Event OnTagRemoved(sender As Object, tagInformation As Parameters.TagInformationFormat)

        ''' <summary>
        ''' Raised instead of OnTagPresented when the reported tag is a TagDecodeInfo. A given tag
        ''' report goes to exactly one of the two events.
        ''' </summary>
        Public Event OnTagPresentedEx(sender As Object, tagDecodeInformation As Parameters.DecodedTagData)

        Public Event OnTagRemovedEx(sender As Object, tagInformation As Parameters.DecodedTagData)

        <Obsolete()> _
        Public Event OnErrorOccurred(errorCode As Parameters.ErrorCode, errorMessage As String)

        ''' <summary>
        ''' Raised by RaiseOnError together with the obsolete OnErrorOccurred. ErrorCode has already
        ''' been updated by then, so handlers can read ErrorCode and ErrorMessage.
        ''' </summary>
        Public Event OnError(sender As Object, args As ErrorEventArgs)


        ''' <summary>
        ''' Cache of the last known temporary (register) settings image. When it is Nothing,
        ''' GetAllSettings reads the device and SetAllSettings writes the full image instead of only
        ''' the differences.
        ''' </summary>
        Private _SettingsMemoryRegister As Parameters.SettingsBase
        ''' <summary>
        ''' Cache of the permanent settings image. It is cleared together with the register cache on
        ''' disconnect and after any failed SetAllSettings.
        ''' </summary>
        Private _SettingsMemoryEEPROM As Parameters.SettingsBase

#End Region


#Region "Property"

        ''' <summary>
        ''' The flag selects the cache: True gives the register copy and False the permanent copy.
        ''' GetAllSettings and SetAllSettings both go through here, so a Nothing on either side
        ''' forces a full device read or a full write next time.
        ''' </summary>
        Protected Property SettingsMemory(temporary As Boolean) As Parameters.SettingsBase
            Get
                If temporary Then
                    Return _SettingsMemoryRegister
                Else
                    Return _SettingsMemoryEEPROM
                End If

            End Get
            Set(ByVal value As Parameters.SettingsBase)
                If temporary Then
                    _SettingsMemoryRegister = value
                Else
                    _SettingsMemoryEEPROM = value
                End If
            End Set
        End Property

        Private _productName As String = String.Empty
        Public Property ProductName As String
            Get
                Return _productName
            End Get
            Private Set(ByVal value As String)
                ' A Nothing assignment is ignored, so ProductName keeps its previous value, which
                ' is an empty string at start.
                If value IsNot Nothing Then
                    _productName = value
                End If
            End Set
        End Property

        Private _HasWiFi As Boolean
        Public Property HasWiFi As Boolean
            Get
                Return _HasWiFi
            End Get
            Private Set(ByVal value As Boolean)
                _HasWiFi = value
            End Set
        End Property

        Private _hasBle As Boolean
        Public Property HasBle As Boolean
            Get
                Return _hasBle
            End Get
            Private Set(ByVal value As Boolean)
                _hasBle = value
            End Set
        End Property

        Private _hasBleKeyboard As Boolean
        Public Property HasBleKeyboard As Boolean
            Get
                Return _hasBleKeyboard
            End Get
            Private Set(ByVal value As Boolean)
                _hasBleKeyboard = value
            End Set
        End Property

        Private _frequencyLocked As Boolean
        ''' <summary>
        ''' Set during Connect from bit 0 of the first byte of the device-data reply. It keeps its
        ''' last value after a disconnect.
        ''' </summary>
        Public Property FrequencyLocked As Boolean
            Get
                Return _frequencyLocked
            End Get
            Private Set(ByVal value As Boolean)
                _frequencyLocked = value
            End Set
        End Property

        <Obsolete()> _
        Public ReadOnly Property DeviceName As String
            Get
                Return _productName
            End Get
        End Property

        Private _portName As String = String.Empty
        Public Property PortName As String
            Get
                Return _portName
            End Get
            Private Set(ByVal value As String)
                _portName = value
            End Set
        End Property

        ''' <summary>
        ''' Every device exchange in this class goes through this object. WithEvents lets the
        ''' Handles clauses below receive its monitor and tag events.
        ''' </summary>
        Friend WithEvents _um800l As UM800L
        Friend _deviceInfo As DeviceInfo = Nothing
        ''' <summary>
        ''' Candidate rates for automatic detection, tried in list order from fastest to slowest.
        ''' </summary>
        Private _baudrateList As List(Of String)
        ''' <summary>
        ''' When True, RaiseUM800LError returns at once and no error events are raised.
        ''' </summary>
        Private _disableErrorEvent As Boolean = False

        ''' <summary>
        ''' DisconnectHandler clears each agent's memory, so nothing from one connection carries
        ''' into the next.
        ''' </summary>
        Friend _agents As New List(Of AgentBase)

#End Region


#Region "Constructors"


        Public Sub New(ByVal timeout As Integer, ByVal retryTimes As Integer)
            ' Built from the SdkOption.UsbDevicePrefix device string plus an extra BLE client
            ' transport, so one instance can reach both serial and Bluetooth ports.
            _um800l = New UM800L(String.Format("{0} (Name)", SdkOption.UsbDevicePrefix))
            ' The timeout argument is multiplied by 1000 before being stored. Connect overrides
            ' this value briefly during baud detection and then restores it.
            _um800l.Timeout = timeout * 1000
            _um800l.GNetRetry = retryTimes
            Dim bleMSComm = New BLEClientComm()
            _um800l.AddMSComm(bleMSComm)
            _baudrateList = New List(Of String)() _
                From {
                "115200",
                "57600",
                "38400",
                "19200",
                "9600",
                "4800",
                "2400"}
            ' Monitoring all traffic makes the transport raise OnMonitor, which _um800l_OnMonitor
            ' receives.
            _um800l.GNetPlus.CommMonitorType = GNetPlus.CommMonitorTypeConstants.comMonitorAll
            AddHandler _um800l.OnPort, Sub(ByVal sender As Object, ByVal iAction As IMSComm.CommPortEventConstants, ByVal CommPort As String)
                                           ' The port is matched by prefix, so a stored name that
                                           ' begins with the reported port counts. Only the
                                           ' remove-and-closed action triggers the disconnect
                                           ' path, and the host is notified after local state has
                                           ' been cleared.
                                           If Me.PortName.StartsWith(CommPort) AndAlso iAction = IMSComm.CommPortEventConstants.comEvRemoveClosed Then
                                               DisconnectHandler()
                                               Host.RaiseComportEvent(iAction, CommPort)
                                           End If
                                       End Sub
        End Sub

        Friend Sub New(ByVal timeout As Integer, ByVal retryTimes As Integer, ByVal osdpAddress As Byte)
            ' Uses a single plain serial transport with no BLE client.
            _um800l = New UM800L(New IMSComm() {New MSComm()})
            _um800l.Timeout = timeout * 1000
            _um800l.GNetRetry = retryTimes
            _um800l.GNetPlus.CommMonitorType = GNetPlus.CommMonitorTypeConstants.comMonitorAll
            AddHandler _um800l.OnPort, Sub(ByVal sender As Object, ByVal iAction As IMSComm.CommPortEventConstants, ByVal CommPort As String)
                                           ' Unlike the public constructor, the reported port must
                                           ' equal the stored name exactly.
                                           If CommPort = Me.PortName AndAlso iAction = IMSComm.CommPortEventConstants.comEvRemoveClosed Then
                                               DisconnectHandler()
                                               Host.RaiseComportEvent(iAction, CommPort)
                                           End If
                                       End Sub
        End Sub

#End Region


        ''' <summary>
        ''' Shared by Disconnect and both port-removed handlers. It drops both settings caches so
        ''' the next read comes from the device, clears agent memory, then raises Disconnected.
        ''' </summary>
        Private Sub DisconnectHandler()
            Me.SettingsMemory(True) = Nothing
            Me.SettingsMemory(False) = Nothing

            For Each agent As AgentBase In _agents
                agent.ClearMemory()
            Next

            RaiseEvent OnConnectionStateChanged(Me, New ConnectionStateChangedEventArgs(Parameters.ConnectionStates.Disconnected))
        End Sub

        ''' <summary>
        ''' Any non-numeric baudrate, including the default "AUTO", selects automatic detection.
        ''' Success needs an open port and a non-empty device-data reply. Connected or Disconnected
        ''' is raised on every call and always matches the return value.
        ''' </summary>
        Public Function Connect(ByVal portName As String, Optional ByVal baudrate As String = "AUTO") As Boolean
            Dim bestResult = False

            ' Stored before opening so the OnPort handlers can recognise this port if it is
            ' removed during or after the attempt.
            _portName = portName
            _um800l.GNetPlus.GNetEvent = GNetPlus.GNetEventConstants.GNetEvent_Both
            _um800l.CommPort = portName
            ' A numeric string goes straight to Settings, and only that single rate is tried.
            If IsNumeric(baudrate) Then
                _um800l.Settings = baudrate
                _um800l.PortOpen = True
                bestResult = _um800l.PortOpen
            Else
                Dim origTimeout As Integer = _um800l.Timeout
                ' Shortened so each failing rate gives up quickly. The stored value is put back
                ' after the loop whether or not a rate was found.
                _um800l.Timeout = 200
                ' Stops at the first rate for which the port reports open. If none opens,
                ' bestResult stays False and _deviceInfo is reset below.
                For index = 0 To _baudrateList.Count - 1
                    _um800l.Settings = _baudrateList(index)
                    _um800l.PortOpen = True
                    If _um800l.PortOpen Then
                        bestResult = True
                        Exit For
                    End If
                Next
                _um800l.Timeout = origTimeout
            End If

            If bestResult Then
                Dim response = _um800l.GetDeviceData(254)
                ' An empty or missing reply turns an opened port into a failed connection, and the
                ' port is closed again.
                If response.Datas IsNot Nothing AndAlso response.Datas.Length >= 1 Then
                    ' The reader counts as locked when bit 0 of the first data byte is clear: a
                    ' first byte of 0x02 gives True and 0x03 gives False.
                    _frequencyLocked = CBool((response.Datas(0) And &H1) <= 0)

                    _deviceInfo = _um800l.GetDeviceInfo()
                    If _deviceInfo IsNot Nothing Then

                        ' Takes the leading run of word characters and hyphens, which must be
                        ' followed by whitespace: a full ROM version "Model-A 1.2.3" gives
                        ' ProductName "Model-A". If there is no such match, the device name is
                        ' used instead.
                        Dim rg As New Text.RegularExpressions.Regex("^([-\w]+)\s+.*")
                        Dim rgMatch = rg.Match(_deviceInfo.ROMFullVersion)
                        If rgMatch.Success Then
                            Me.ProductName = rgMatch.Groups(1).Value
                        Else
                            Me.ProductName = _deviceInfo.DeviceName
                        End If

                        Dim hardwareVer As String = _deviceInfo.HardwardVersion
                        ' The capabilities come from a comma-separated list between the first "["
                        ' and the first "]" of the hardware version string.
                        Dim startIndex As Integer = hardwareVer.IndexOf("[")
                        Dim endIndex As Integer = hardwareVer.IndexOf("]")

                        If startIndex >= 0 AndAlso endIndex >= 0 AndAlso endIndex - startIndex >= 0 Then

                            ' Elements must match exactly. "[B,W]" makes keyboard, BLE and Wi-Fi
                            ' all True, and "[BG]" gives BLE only. "[]" yields a single empty
                            ' element, so all three are False.
                            Dim flags = hardwareVer.Substring(startIndex + 1, endIndex - startIndex - 1).Split(","c)

                            Me.HasBleKeyboard = flags.Contains("B")

                            ' A BLE keyboard implies BLE support even when "BG" is absent.
                            Me.HasBle = Me.HasBleKeyboard OrElse flags.Contains("BG")

                            Me.HasWiFi = flags.Contains("W")

                        Else
                            ' With no bracketed list, or with "]" before "[", BLE and Wi-Fi are
                            ' assumed present and the keyboard absent.
                            Me.HasBleKeyboard = False
                            Me.HasBle = True
                            Me.HasWiFi = True
                        End If

                    End If

                Else
                    _um800l.PortOpen = False
                    bestResult = False
                End If

            Else
                ' Only the device info is reset. ProductName and the capability flags keep their
                ' values from any earlier connection.
                _deviceInfo = Nothing
            End If

            If bestResult Then
                RaiseEvent OnConnectionStateChanged(Me, New ConnectionStateChangedEventArgs(Parameters.ConnectionStates.Connected))
            Else
                RaiseEvent OnConnectionStateChanged(Me, New ConnectionStateChangedEventArgs(Parameters.ConnectionStates.Disconnected))
            End If

            Return bestResult

        End Function

        ''' <summary>
        ''' The disconnect handler runs even when the transport reports failure, so the caches are
        ''' cleared and Disconnected is raised either way. The result only decides whether the 250
        ''' ms pause happens.
        ''' </summary>
        Public Function Disconnect() As Boolean
            Dim result As Boolean = False

            result = _um800l.Disconnect()
            If result Then
                Thread.Sleep(250)
            End If
            DisconnectHandler()
            Return result
        End Function

        ''' <summary>
        ''' Drops everything up to and including the first space and upper-cases the rest, so "fw
        ''' v1.2a" becomes "V1.2A". A string with no space comes back unchanged and not upper-cased.
        ''' A Nothing reply raises the error event and returns Nothing.
        ''' </summary>
        Public Function GetFirmwareVersion() As String
            Dim firmwareVersion As String = _um800l.GetFirmwareVersion()
            If firmwareVersion Is Nothing Then
                RaiseUM800LError()
            End If
            Dim Index As Integer
            Dim version = _um800l.GetDeviceInfo()
            Index = InStr(firmwareVersion, " ")
            If Index > 0 Then
                firmwareVersion = Mid(firmwareVersion, Index + 1).ToUpper()
            End If
            Return firmwareVersion
        End Function

        ''' <summary>
        ''' A defined TagPresentedType goes to EnterAutoMode as the tag event type, with retries. An
        ''' integer cast that is not a defined member starts Auto mode once, with no event type.
        ''' Tags then arrive through OnTagPresented or OnTagPresentedEx until StopInventory.
        ''' </summary>
        Public Function StartInventory(Optional tagPresentedType As Parameters.TagPresentedType = Parameters.TagPresentedType.GenericTagDetected) As Boolean
            Dim result As Boolean = False

            result = [Enum].IsDefined(GetType(Parameters.TagPresentedType), tagPresentedType)
            If result Then
                result = EnterAutoMode(tagPresentedType)
            Else
                result = _um800l.SetActiveMode(UM800L.ActiveMode.Auto)
            End If
            If Not result Then
                RaiseUM800LError()
            End If

            Return result
        End Function

        ''' <summary>
        ''' Returns the reader to command mode. EnterCommandMode handles the retries and raises the
        ''' error event on failure.
        ''' </summary>
        Public Function StopInventory() As Boolean
            Return EnterCommandMode()
        End Function

        ''' <summary>
        ''' Polls the reader once. A Nothing result from the transport gives an empty list, never
        ''' Nothing.
        ''' </summary>
        Public Function InventoryTags() As List(Of Parameters.TagInformationFormat)
            Dim tagList = _um800l.InventoryTags(True)
            Dim tagInfoList As New List(Of Parameters.TagInformationFormat)()
            If tagList IsNot Nothing Then
                For tagIndex = 0 To tagList.Count - 1
                    Dim tagInfo As New Parameters.TagInformationFormat(tagList(tagIndex))
                    tagInfoList.Add(tagInfo)
                Next
            End If

            Return tagInfoList
        End Function

        ''' <summary>
        ''' Checks run in this order: null check, common check, subclass check, then the connection.
        ''' Each failure returns False before anything is written. The write starts from the cached
        ''' image so unchanged regions keep their device values; afterwards the cache is updated on
        ''' success, or both caches are dropped on failure.
        ''' </summary>
        Protected Function SetAllSettings(ByVal temporary As Boolean, newSettings As Parameters.SettingsBase) As Boolean
            Dim bestResult = False

            Try
                If newSettings Is Nothing Then
                    bestResult = False
                    RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, "newSettings can not be null."))
                    Return bestResult
                End If

                bestResult = CheckSettingsValidCommon(newSettings)
                If Not bestResult Then
                    Return bestResult
                End If

                bestResult = CheckSettingsValid(newSettings)
                If Not bestResult Then
                    Return bestResult
                End If

                If Not IsConnected Then
                    bestResult = False
                    RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_GNETPLUS_PORTCLOSE, ""))
                    Return bestResult
                End If

                Dim newSettingsEEPROMBytes As Byte() = Nothing
                If SettingsMemory(temporary) IsNot Nothing Then
                    ' Cloning leaves the cached image untouched while the new properties are
                    ' written into the copy, so the cache can still be compared against it below.
                    newSettingsEEPROMBytes = CType(SettingsMemory(temporary).EEPROMBytes.Clone(), Byte())
                Else
                    newSettingsEEPROMBytes = CType(newSettings.EEPROMBytes.Clone(), Byte())
                End If
                ' Overlays every property of newSettings onto the byte image, giving the full
                ' image the device should hold.
                newSettings.WriteEEPROMBytesHereWithAllProperty(newSettingsEEPROMBytes)

                ' Write the EEPROMBytes to set a whole page of setting.
                Dim originalSettings As Parameters.SettingsBase = Nothing
                If newSettingsEEPROMBytes IsNot Nothing Then
                    If SettingsMemory(temporary) Is Nothing Then
                        ' not set before, so write all eeprom value into device(written all eeprom data).
                        If temporary AndAlso Me.EEPROMLength > 256 Then
                            Dim newBytes1 As Byte() = newSettingsEEPROMBytes.SubArray(0, 256)
                            Dim newBytes2 As Byte() = newSettingsEEPROMBytes.SubArray(256, newSettingsEEPROMBytes.Length - 256)
                            bestResult = SetEEPROM(temporary, Me.EEPROMStartAddress, newBytes1)
                            If bestResult Then
                                bestResult = SetEEPROM(False, 256, newBytes2)
                            End If
                        Else
                            bestResult = SetEEPROM(temporary, Me.EEPROMStartAddress, newSettingsEEPROMBytes)
                        End If
                    Else
                        Dim curSettingEEPROMBytes As Byte() = SettingsMemory(temporary).EEPROMBytes
                        ' Not first time
                        If temporary AndAlso Me.EEPROMLength > 256 Then
                            ' Only write different eeprom data.
                            Dim new1() As Byte = newSettingsEEPROMBytes.SubArray(0, 256)
                            Dim cur1() As Byte = curSettingEEPROMBytes.SubArray(0, 256)
                            ' GetDifference yields only the changed runs, so unchanged settings
                            ' cause no writes. Each run's start is offset by the start address, and
                            ' the loop stops at the first failed write. With no differences,
                            ' bestResult keeps the True it got from validation.
                            Dim ranges1 As List(Of BytesExtension.Range) = BytesExtension.GetDifference(new1, cur1)
                            For Each range1 In ranges1
                                Dim buf() As Byte = newSettingsEEPROMBytes.SubArray(range1.Start, range1.Length)
                                bestResult = Me.SetEEPROM(temporary, Me.EEPROMStartAddress + range1.Start, buf)
                                If Not bestResult Then
                                    Exit For
                                End If
                            Next
                            If bestResult Then
                                Dim newBuf() As Byte = newSettingsEEPROMBytes.SubArray(256, newSettingsEEPROMBytes.Length - 256)
                                ' The bytes past 256 are compared the same way. They are written
                                ' to permanent memory, with 256 added to each run's start.
                                Dim curBuf() As Byte = curSettingEEPROMBytes.SubArray(256, newSettingsEEPROMBytes.Length - 256)
                                ranges1 = BytesExtension.GetDifference(newBuf, curBuf)
                                For Each range1 In ranges1
                                    Dim buf() As Byte = newBuf.SubArray(range1.Start, range1.Length)
                                    bestResult = Me.SetEEPROM(False, 256 + range1.Start, buf)
                                    If Not bestResult Then
                                        Exit For
                                    End If
                                Next
                            End If
                        Else
                            ' Only write different eeprom data.
                            Dim curBuf() As Byte = curSettingEEPROMBytes
                            Dim ranges As List(Of BytesExtension.Range) = BytesExtension.GetDifference(newSettingsEEPROMBytes, curBuf)
                            For Each range In ranges
                                Dim buf() As Byte = newSettingsEEPROMBytes.SubArray(range.Start, range.Length)
                                bestResult = Me.SetEEPROM(temporary, Me.EEPROMStartAddress + range.Start, buf)
                                If Not bestResult Then
                                    Exit For
                                End If
                            Next
                        End If

                    End If

                    If bestResult Then
                        ' The subclass writes the settings that live outside the byte image, and
                        ' only after the image write succeeded. The 100 ms pause follows that
                        ' call.
                        bestResult = Me.OnWriteOtherSettings(newSettings)
                        Thread.Sleep(100)
                    End If

                    ' The register cache is snapshotted before it is replaced, so
                    ' ReverseInventoryMode can compare the old and new register settings.
                    originalSettings = Me.CreateSettingsClone(SettingsMemory(True))
                    If bestResult Then
                        Me.SettingsMemory(temporary) = Me.CreateSettingsClone(newSettings)
                        If Not temporary Then
                            ' A permanent write is copied into the registers with an immediate
                            ' reboot. Only when that succeeds does the register cache mirror the
                            ' new settings as well.
                            bestResult = Me._um800l.UpdateEEPRomToRegister(UM800L.UpdateEEPRomOptions.ImmediateReboot)
                            If bestResult Then
                                Me.SettingsMemory(True) = Me.CreateSettingsClone(newSettings)
                            End If
                        End If

                        ReverseInventoryMode(Me.SettingsMemory(True), originalSettings)
                    Else
                        ' After any failed step both caches are dropped, so the next
                        ' GetAllSettings reads the device instead of trusting a partly written
                        ' state.
                        Me.SettingsMemory(False) = Nothing
                        Me.SettingsMemory(True) = Nothing
                    End If
                End If



            Catch ex As Exception
                ' Exceptions are logged, both caches are dropped and the method returns False.
                ErrorLog.WriteLine(ex.ToString())
                bestResult = False
                Me.SettingsMemory(False) = Nothing
                Me.SettingsMemory(True) = Nothing
            End Try
            Return bestResult
        End Function

        ''' <summary>
        ''' Serves from the cache unless forceRead is set or the chosen cache is empty. The caller
        ''' always gets a new object filled from the cache, never the cached instance. On any
        ''' failure the cache for that memory is cleared and Nothing is returned.
        ''' </summary>
        Protected Function GetAllSettings(ByVal temporary As Boolean, Optional forceRead As Boolean = False) As Parameters.SettingsBase

            Dim bestResult As Parameters.SettingsBase = Nothing

            Try
                Dim result As Boolean = False

                If Not IsConnected Then
                    result = False
                    RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_GNETPLUS_PORTCLOSE, ""))
                Else
                    If forceRead OrElse Me.SettingsMemory(temporary) Is Nothing Then
                        ' Get value from device
                        Dim block2 As Boolean = If(EEPROMLength <= 256, False, temporary)
                        Dim len2 As Integer = EEPROMLength
                        If block2 Then len2 = 256
                        Dim eeprombytes As Byte() = Me.GetEEPROM(temporary, Me.EEPROMStartAddress, len2)
                        If eeprombytes Is Nothing Then
                            result = False
                        Else
                            If block2 Then
                                Dim tempBytes2() As Byte = Me.GetEEPROM(False, 256, EEPROMLength - 256)
                                Dim tempBytes1() As Byte = eeprombytes
                                ReDim eeprombytes(EEPROMLength - 1)
                                Array.Copy(tempBytes1, eeprombytes, 256)
                                Array.Copy(tempBytes2, 0, eeprombytes, 256, EEPROMLength - 256)
                            End If
                            Me.SettingsMemory(temporary) = CreateSettingsWithBytes(eeprombytes)
                            ' The subclass reads any settings kept outside the byte image. A False
                            ' result clears the freshly built cache below.
                            result = Me.OnReadOtherSettings(Me.SettingsMemory(temporary))
                        End If
                    Else
                        result = True
                    End If
                End If

                If result Then
                    bestResult = CreateEmptySettings()
                    bestResult.SetValueWithAnother(Me.SettingsMemory(temporary))
                Else
                    bestResult = Nothing
                    SettingsMemory(temporary) = Nothing
                End If

            Catch ex As Exception
                ErrorLog.WriteLine(ex.ToString())
            End Try

            Return bestResult
        End Function

        ''' <summary>
        ''' Always returns True, so the subclass's CheckSettingsValid is the only check that can
        ''' reject settings.
        ''' </summary>
        Private Function CheckSettingsValidCommon(newSettings As Parameters.SettingsBase) As Boolean
            Dim bestResult = True

            Return bestResult
        End Function

        ''' <summary>
        ''' A permanent write is followed by the same write to the temporary registers, so both
        ''' memories hold the value; a temporary write touches only the registers. Exceptions count
        ''' as failure and raise the error event.
        ''' </summary>
        Protected Function SetUM800LRegister(isTemporary As Boolean, address As Integer, value As Byte()) As Boolean
            Dim result As Boolean = False
            Try
                result = _um800l.SetEEPROM(isTemporary, address, value)
                If result AndAlso Not isTemporary Then
                    result = _um800l.SetEEPROM(Not isTemporary, address, value)
                End If
            Catch
            End Try
            If Not result Then
                RaiseUM800LError()
            End If
            Return result
        End Function

        Protected Function SetUM800LRegister(isTemporary As Boolean, address As Integer, value As Byte) As Boolean
            Dim result As Boolean = False
            Try
                ' Wraps the single byte in a one-element array and reuses the array overload,
                ' including its error reporting.
                Dim buffer As Byte() = New Byte(0 To 0) {}
                buffer(0) = value
                result = SetUM800LRegister(isTemporary, address, buffer)
            Catch
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Returns 0 when the read fails or throws. Since 0 is also a valid register value, a
        ''' caller can detect failure only through the raised error event.
        ''' </summary>
        Protected Function GetUM800LRegister(isTemporary As Boolean, registerAddress As Integer) As Byte
            Dim returnValue As Byte = 0
            Dim result As Boolean = False

            Try
                Dim returnRegValue As Byte() = New Byte(0 To 0) {}
                If isTemporary Then
                    returnRegValue = _um800l.GetEEPROM(True, registerAddress, 1)
                Else
                    returnRegValue = _um800l.GetEEPROM(False, registerAddress, 1)
                End If

                returnValue = returnRegValue(0)
                result = True
            Catch
            End Try

            If Not result Then
                RaiseUM800LError()
            End If

            Return returnValue

        End Function

        ''' <summary>
        ''' Returns Nothing when the read fails or throws, and raises the error event.
        ''' </summary>
        Protected Function GetUM800LRegisters(isTemporary As Boolean, registerAddress As Integer, length As Integer) As Byte()
            Dim returnValue As Byte() = Nothing
            Dim result As Boolean = False

            Try
                returnValue = New Byte(0 To 0) {}
                If isTemporary Then
                    returnValue = _um800l.GetEEPROM(True, registerAddress, length)
                Else
                    returnValue = _um800l.GetEEPROM(False, registerAddress, length)
                End If

                If returnValue IsNot Nothing Then
                    result = True
                End If
            Catch
            End Try

            If Not result Then
                RaiseUM800LError()
            End If

            Return returnValue

        End Function


        ''' <summary>
        ''' Transport exceptions are swallowed and treated as a failed write. The error event then
        ''' reports the transport's last error code.
        ''' </summary>
        Protected Function SetEEPROM(ByVal temporary As Boolean, ByVal address As Integer, ByVal buffer() As Byte) As Boolean
            Dim result As Boolean = False
            Try
                result = _um800l.SetEEPROM(temporary, address, buffer)
            Catch ex As Exception
            End Try
            If Not result Then
                RaiseUM800LError()
            End If
            Return result
        End Function

        ''' <summary>
        ''' Returns Nothing when the read fails or throws. GetAllSettings treats that as a failed
        ''' read.
        ''' </summary>
        Protected Function GetEEPROM(ByVal temporary As Boolean, ByVal address As Integer, ByVal length As Integer) As Byte()
            Dim returnEEPROMValue As Byte() = Nothing
            Dim result As Boolean = False
            Try
                returnEEPROMValue = _um800l.GetEEPROM(temporary, address, length)
                If returnEEPROMValue IsNot Nothing Then
                    result = True
                End If
            Catch ex As Exception
            End Try
            If Not result Then
                RaiseUM800LError()
            End If
            Return returnEEPROMValue
        End Function


        ''' <summary>
        ''' Sends a command byte with its data and returns the reply bytes. A zero-size reply gives
        ''' an empty array and counts as success. When no single reply value was obtained, all
        ''' buffered reply frames are joined, so replies of 3 and 2 bytes give 5 bytes. The error
        ''' event is raised unless a reply was fetched.
        ''' </summary>
        Public Function DirectIo(command As [Byte], bytes As Byte()) As Byte()
            Dim returnValue As Byte() = Nothing
            Dim result As Boolean = False
            Try
                If _um800l.Query(command, bytes, -1, 0, 0, 0, -1) Then
                    Dim size As Integer = _um800l.GetReplyValueSize()
                    _um800l.GetReplyValue(returnValue, -1, 0)
                    If size > 0 Then
                        result = _um800l.GetReplyValue(returnValue, -1, 0)
                    Else : result = True : returnValue = New Byte(-1) {}
                    End If
                Else
                    Dim lastError As Integer = CInt(_um800l.LastErrorCode)
                End If
                If returnValue Is Nothing OrElse returnValue.Length <= 0 Then
                    Dim buffers As New List(Of Byte)()
                    Dim replyValues As List(Of GNetBuffer) = _um800l.GetReplyValues()
                    For index = 0 To replyValues.Count - 1
                        Dim replyValue As GNetBuffer = replyValues(index)
                        For valueIndex = 0 To replyValue.Size - 1
                            buffers.Add(replyValue.Buffer(valueIndex))
                        Next
                    Next
                    returnValue = buffers.ToArray()
                End If
            Catch ex As Exception
            End Try
            If Not result Then
                RaiseUM800LError()
            End If
            Return returnValue
        End Function

        ''' <summary>
        ''' Handles the reply like the command overload, but sends the bytes as a complete frame
        ''' through QueryEx, with no separate command byte.
        ''' </summary>
        Public Function DirectIo(bytes As Byte()) As Byte()
            Dim returnValue As Byte() = Nothing
            Dim result As Boolean = False
            Try
                If _um800l.GNetPlus.QueryEx(bytes, 0, 0, -1) Then
                    Dim size As Integer = _um800l.GetReplyValueSize()
                    _um800l.GetReplyValue(returnValue, -1, 0)
                    If size > 0 Then
                        result = _um800l.GetReplyValue(returnValue, -1, 0)
                    Else : result = True : returnValue = New Byte(-1) {}
                    End If
                Else
                    Dim lastError As Integer = CInt(_um800l.LastErrorCode)
                End If
                If returnValue Is Nothing OrElse returnValue.Length <= 0 Then
                    Dim buffers As New List(Of Byte)()
                    Dim replyValues As List(Of GNetBuffer) = _um800l.GetReplyValues()
                    For index = 0 To replyValues.Count - 1
                        Dim replyValue As GNetBuffer = replyValues(index)
                        For valueIndex = 0 To replyValue.Size - 1
                            buffers.Add(replyValue.Buffer(valueIndex))
                        Next
                    Next
                    returnValue = buffers.ToArray()
                End If
            Catch ex As Exception
            End Try
            If Not result Then
                RaiseUM800LError()
            End If
            Return returnValue
        End Function

        ''' <summary>
        ''' Collects every reply to one command, one array per reply in arrival order, and stops at
        ''' the first reply that cannot be fetched. The multi-reply wait is set to 500 and restored
        ''' afterwards, even when the query throws. If no reply is collected, the error event is
        ''' raised and an empty list is returned.
        ''' </summary>
        Public Function DirectIoMultiAck(command As [Byte], bytes As Byte()) As List(Of Byte())
            Dim returnValue As New List(Of Byte())()
            Dim result As Boolean = False
            Dim originalTimeout = _um800l.WaitMultipleReplyTimeout
            _um800l.WaitMultipleReplyTimeout = 500
            Try
                If _um800l.Query(command, bytes, -1, 0, 0, 0, -1) Then
                    Dim count As Integer = _um800l.GetReplyValuesCount()
                    For replyIndex = 0 To count - 1
                        Dim firmwareValue As Byte() = Nothing
                        result = _um800l.GetReplyValues(replyIndex, firmwareValue, -1, 0)
                        If result Then
                            returnValue.Add(firmwareValue)
                        Else
                            Exit For
                        End If
                    Next
                End If
            Catch ex As Exception
            End Try
            _um800l.WaitMultipleReplyTimeout = originalTimeout
            If Not result Then
                RaiseUM800LError()
            End If
            Return returnValue
        End Function

#Region "Error Code Handling"


        ''' <summary>
        ''' Holds the code of the last error passed to RaiseOnError. Nothing in this class resets it
        ''' after a later successful call.
        ''' </summary>
        Public ReadOnly Property ErrorCode As Parameters.ErrorCode
            Get
                Return _errorCode
            End Get
        End Property

        Public ReadOnly Property ErrorMessage As String
            Get
                Return GetErrorMessage(_errorCode)
            End Get
        End Property

        ''' <summary>
        ''' Codes without a case here, including any value not listed, yield Nothing.
        ''' </summary>
        Protected Function GetErrorMessage(errorCode As Parameters.ErrorCode) As String
            Dim errMessage As String = Nothing
            Select Case errorCode
                Case Parameters.ErrorCode.ERR_NONE
                    errMessage = "No error occurred."
                Case Parameters.ErrorCode.ERR_UNKNOWN
                    errMessage = "Unknown."
                Case Parameters.ErrorCode.ERR_NOMEM
                    errMessage = "Not enough memory to perform the requested operation."
                Case Parameters.ErrorCode.ERR_BUSY
                    errMessage = "Device or resource busy."
                Case Parameters.ErrorCode.ERR_IO
                    errMessage = "Generic IO error."
                Case Parameters.ErrorCode.ERR_TIMEOUT
                    errMessage = "Error due to timeout."
                Case Parameters.ErrorCode.ERR_REQUEST
                    errMessage = "Invalid request or requested function can't be executed at the moment."
                Case Parameters.ErrorCode.ERR_NOMSG
                    errMessage = "No message of desired type."
                Case Parameters.ErrorCode.ERR_PARAM
                    errMessage = "Parameter error."
                Case Parameters.ErrorCode.ERR_PROTO
                    errMessage = "Protocol error."
                Case Parameters.ErrorCode.ERR_PROTO_CRC
                    errMessage = "Protocol CRC error."
                Case Parameters.ErrorCode.ERR_CHIP_NORESP
                    errMessage = "Timeout."
                Case Parameters.ErrorCode.ERR_CHIP_HEADER
                    errMessage = "Header Bit=1."
                Case Parameters.ErrorCode.ERR_CHIP_PREAMBLE
                    errMessage = "Signals to MCU that there was an error during preamble detection or FIFO overflow happened during reception or transmission."
                Case Parameters.ErrorCode.ERR_CHIP_RXCOUNT
                    errMessage = "Signals the MCU that the reception was shorter than expected or an error caused by a disabled command or protocol violation was observed during reception."
                Case Parameters.ErrorCode.ERR_CHIP_CRC
                    errMessage = "Tag reply CRC error."
                Case Parameters.ErrorCode.ERR_CHIP_FIFO
                    errMessage = "A fifo underflow IRQ is not produced."
                Case Parameters.ErrorCode.ERR_CHIP_REFLECTED_POWER
                    errMessage = "Chip reflected power error."
                Case Parameters.ErrorCode.ERR_CHIP_BUS_PINS
                    errMessage = "data bus interface pins not working."
                Case Parameters.ErrorCode.ERR_CHIP_ENABLE_PIN
                    errMessage = "enable pin not working."
                Case Parameters.ErrorCode.ERR_CHIP_CRYSTAL
                    errMessage = "Crystal not stable."
                Case Parameters.ErrorCode.ERR_CHIP_LOCK_PLL
                    errMessage = "PLL not locked."
                Case Parameters.ErrorCode.ERR_CHIP_RF_POWER_OFF
                    errMessage = "RF Power Off."
                Case Parameters.ErrorCode.ERR_GEN2_SELECT
                    errMessage = "Error when selecting tag."
                Case Parameters.ErrorCode.ERR_GEN2_ACCESS
                    errMessage = "Error sending Access password."
                Case Parameters.ErrorCode.ERR_GEN2_REQRN
                    errMessage = "Error sending ReqRN."
                Case Parameters.ErrorCode.ERR_GEN2_CHANNEL_TIMEOUT
                    errMessage = "Error RF channel timed out."
                Case Parameters.ErrorCode.ERR_GEN2_PC_LENGTH_ERROR
                    errMessage = "Error EPC Length."
                Case Parameters.ErrorCode.ERR_GEN2_WRITE_CHECK_ERROR
                    errMessage = "Error Write."
                Case Parameters.ErrorCode.ERR_GEN2_HANDLE_ERROR
                    errMessage = "Error Tag Handle."
                Case Parameters.ErrorCode.ERR_GEN2_ACK_NO_EPC
                    errMessage = "After ACK command the tag no reply EPC."
                Case Parameters.ErrorCode.ERR_GEN2_NOT_COVERED
                    errMessage = "Catch-all for errors not covered by other codes."
                Case Parameters.ErrorCode.ERR_GEN2_NO_SUPPORTED
                    errMessage = "The Tag does not support the specified parameters or feature."
                Case Parameters.ErrorCode.ERR_GEN2_PRIVILEGES
                    errMessage = "The Interrogator did not authenticate itself with sufficient privileg-es for the Tag to perform the operation."
                Case Parameters.ErrorCode.ERR_GEN2_MEMORY_OVERRUN
                    errMessage = "The Tag memory location does not exist, is too small, or the Tag does not support the specified EPC length."
                Case Parameters.ErrorCode.ERR_GEN2_MEMORY_LOCK
                    errMessage = "The Tag memory location is locked or permalocked and is either not writeable or not readable."
                Case Parameters.ErrorCode.ERR_GEN2_CRYPTO
                    errMessage = "Catch-all for errors specified by the cryptographic suite."
                Case Parameters.ErrorCode.ERR_GEN2_NOT_ENCAPSULATED
                    errMessage = "Command not encapsulated The Interrogator did not encapsulate the command in an AuthComm or SecureComm as required."
                Case Parameters.ErrorCode.ERR_GEN2_BUFFER_OVERFLOW
                    errMessage = "The operation failed because the ResponseBuffer overflowed."
                Case Parameters.ErrorCode.ERR_GEN2_SECUREITY_TIMEOUT
                    errMessage = "The command failed because the Tag is in a security timeout."
                Case Parameters.ErrorCode.ERR_GEN2_ERROR_NO_POWER
                    errMessage = "The Tag has insufficient power to perform the operation."
                Case Parameters.ErrorCode.ERR_GEN2_ERROR_UNKNOWN
                    errMessage = "The Tag does not support error-specific codes."
                Case Parameters.ErrorCode.ERR_TAG_INVALID_PASSWORD
                    errMessage = "The password is incorrect – tag is not open. The IDS custom password protection is active."
                Case Parameters.ErrorCode.ERR_TAG_BATTERY
                    errMessage = "The battery measurement can not be started. The tag is fully passive and there is no battery attached."
                Case Parameters.ErrorCode.ERR_TAG_INVALID_COMMAND
                    errMessage = "Command is not allowed in active state. Custom commands that can modify logging and calibration parameters are not allowed when the tag is in active state (RTC running)."
                Case Parameters.ErrorCode.ERR_TAG_EEPROM_BUSY
                    errMessage = "The memory can not be accessed as the measurement unit or SPI is accessing the EEPROM. This error is reported when the EEPROM is used by the SPI or measurement unit."
            End Select
            Return errMessage
        End Function
        Protected Sub RaiseOnError(ErrorEventArgs As ErrorEventArgs)
            ' The code is stored before the events are raised, so ErrorCode and ErrorMessage
            ' already describe this error inside handlers. Exceptions thrown by handlers are
            ' swallowed.
            _errorCode = ErrorEventArgs.ErrorCode
            Try
                RaiseEvent OnError(Me, ErrorEventArgs)
                RaiseEvent OnErrorOccurred(ErrorCode, GetErrorMessage(ErrorCode))
            Catch
            End Try
        End Sub
        ''' <summary>
        ''' A zero argument means the transport's LastErrorCode is used, and if that is also zero no
        ''' event is raised. Codes above 127 are cast directly. Smaller ones, including negatives,
        ''' go through an unsigned-byte conversion and become ERR_UNKNOWN when the result is not a
        ''' defined code. A last error of -2 becomes 254 before the lookup.
        ''' </summary>
        Protected Sub RaiseUM800LError(Optional um800lErrorCode As Integer = 0)
            If _disableErrorEvent Then
                Return
            End If
            If um800lErrorCode = 0 Then
                um800lErrorCode = CInt(_um800l.LastErrorCode)
            End If
            If um800lErrorCode = 0 Then
                Return
            End If
            Dim newErrorCode As Parameters.ErrorCode = Parameters.ErrorCode.ERR_NONE
            If um800lErrorCode > 127 Then
                newErrorCode = CType(um800lErrorCode, Parameters.ErrorCode)
            Else
                Dim byteCode As Integer = SbyteToByte(CSByte(um800lErrorCode))
                If [Enum].IsDefined(GetType(Parameters.ErrorCode), byteCode) Then
                    newErrorCode = CType(byteCode, Parameters.ErrorCode)
                Else
                    newErrorCode = Parameters.ErrorCode.ERR_UNKNOWN
                End If
            End If
            RaiseOnError(New ErrorEventArgs(newErrorCode, ""))
        End Sub


#End Region


#Region "Delegate Events"
        <DebuggerNonUserCode()> _
        Private Sub _um800l_OnMonitor(ByVal sender As Object, ByVal iType As GNetPlus.CommMonitorTypeConstants, _
        ByVal iEvent As GNetPlus.CommMonitorEventConstants, _
        ByVal bBuffer() As Byte) Handles _um800l.OnMonitor

            ' Timestamp with milliseconds, such as "14:03:07.125: ", which starts each monitored
            ' line.
            Dim dataString As String = DateTime.Now.ToString("HH:mm:ss.fff: ")
            Dim typeString As String = Nothing
            Dim valueString As String = Nothing

            ' Only raw traffic gets a direction label. GNetPlus-level monitor events leave
            ' typeString Nothing, so no text is built for them.
            If iType = GNetPlus.CommMonitorTypeConstants.comMonitorRAW Then

                If iEvent = GNetPlus.CommMonitorEventConstants.comEvInput Then
                    typeString = "Raw In"
                Else
                    typeString = "Raw Out"
                End If

            ElseIf iType = GNetPlus.CommMonitorTypeConstants.comMonitorGNetPlus Then

            End If

            If typeString IsNot Nothing Then
                ' Bytes are shown as upper-case hex pairs separated by spaces: 0x01, 0xAB gives
                ' "01 AB".
                valueString = BitConverter.ToString(bBuffer).ToUpper().Replace("-"c, " "c)

                Dim output As String = String.Format("{0}: {1}: {2}", dataString, typeString, valueString)
            End If

        End Sub

        ''' <summary>
        ''' A TagDecodeInfo report becomes DecodedTagData on OnTagPresentedEx; every other report
        ''' becomes TagInformationFormat on OnTagPresented. The transport's sender is passed on, not
        ''' this instance.
        ''' </summary>
        Private Sub _um800l_OnNewTag(ByVal sender As Object, tagInfo As TagInfo) Handles _um800l.OnNewTag

            If TypeOf tagInfo Is TagDecodeInfo Then
                Dim tagDecodeInfo = CType(tagInfo, TagDecodeInfo)
                Dim tagDecodeInformation As New Parameters.DecodedTagData(tagDecodeInfo)
                RaiseEvent OnTagPresentedEx(sender, tagDecodeInformation)
            Else
                Dim tagInformation As New Parameters.TagInformationFormat(tagInfo)
                RaiseEvent OnTagPresented(sender, tagInformation)
            End If

        End Sub

        ''' <summary>
        ''' Mirrors the presented handler for tags that leave the field, raising OnTagRemovedEx or
        ''' OnTagRemoved.
        ''' </summary>
        Private Sub _um800l_OnRemoveTag(ByVal sender As Object, tagInfo As TagInfo) Handles _um800l.OnRemoveTag

            If TypeOf tagInfo Is TagDecodeInfo Then
                Dim tagDecodeInfo = CType(tagInfo, TagDecodeInfo)
                Dim tagDecodeInformation As New Parameters.DecodedTagData(tagDecodeInfo)
                RaiseEvent OnTagRemovedEx(sender, tagDecodeInformation)
            Else
                Dim tagInformation As New Parameters.TagInformationFormat(tagInfo)
                RaiseEvent OnTagRemoved(sender, tagInformation)
            End If

        End Sub
        Private _errorCode As Parameters.ErrorCode = Parameters.ErrorCode.ERR_NONE

#End Region


#Region "Internal Helpers"

        Friend Const REGISTER_ERROR_VALUE As Integer = -1

        ''' <summary>
        ''' Makes up to four attempts: the loop ends on success or once the attempt counter passes
        ''' 3. An exception ends the attempts as a failure, and any failure raises the error event.
        ''' </summary>
        Private Function EnterCommandMode() As Boolean
            Dim bestResult As Boolean = False
            Dim trialTime As Integer = 0
            Try
                While Not bestResult
                    If _um800l IsNot Nothing Then
                        bestResult = _um800l.SetActiveMode(UM800L.ActiveMode.Command)
                        trialTime += 1
                        If trialTime > 3 Then
                            Exit While
                        End If
                    End If
                End While
            Catch ex As Exception
                bestResult = False
            End Try
            If Not bestResult Then
                RaiseUM800LError()
            End If

            Return bestResult
        End Function

        ''' <summary>
        ''' The integer is cast to the transport's tag event type. Success means a non-Nothing
        ''' settings object came back. Like EnterCommandMode, it tries at most four times and treats
        ''' an exception as failure.
        ''' </summary>
        Protected Friend Function EnterAutoMode(param As Integer) As Boolean
            Dim bestResult As Boolean = False
            Dim activeModeSettings As UM800L.ActiveModeSettings = Nothing
            Dim trialTime As Integer = 0
            Try
                While activeModeSettings Is Nothing
                    If _um800l IsNot Nothing Then
                        activeModeSettings = _um800l.SetActiveMode(UM800L.ActiveMode.Auto, CType(param, UM800L.TagEventTypeConstants))
                        trialTime += 1
                        If trialTime > 3 Then
                            Exit While
                        End If
                    End If
                End While
            Catch ex As Exception
                activeModeSettings = Nothing
            End Try
            If activeModeSettings IsNot Nothing Then
                bestResult = True
            End If
            If Not bestResult Then
                RaiseUM800LError()
            End If
            Return bestResult
        End Function

        ''' <summary>
        ''' Two Nothing endpoints count as equal, and exactly one Nothing does not. Otherwise the
        ''' address text and the port must both match.
        ''' </summary>
        Protected Function RemoteHostEqual(remoteHost As IPEndPoint, remoteHost2 As IPEndPoint) As Boolean
            Dim equality As Boolean = False

            If remoteHost Is Nothing AndAlso remoteHost2 Is Nothing Then
                equality = True
            ElseIf remoteHost Is Nothing AndAlso remoteHost2 IsNot Nothing Then
                equality = False
            ElseIf remoteHost IsNot Nothing AndAlso remoteHost2 Is Nothing Then
                equality = False
            Else
                equality = (remoteHost.Address.ToString() = remoteHost2.Address.ToString()) AndAlso remoteHost.Port = remoteHost2.Port
            End If

            Return equality
        End Function

        ''' <summary>
        ''' Reads a byte as two's complement: 200 gives -56, and 127 stays 127.
        ''' </summary>
        Private Shared Function SByteToInteger(ByVal bValue As Byte) As Integer
            Dim Rc As Integer = bValue
            If Rc > 127 Then Rc = Rc - 256
            Return Rc
        End Function

        ''' <summary>
        ''' Reverses SByteToInteger, so -56 gives 200. The final mask keeps only the low eight bits.
        ''' </summary>
        Private Shared Function IntegerToSByte(ByVal iValue As Integer) As Byte
            Dim Rc As Byte
            If iValue < 0 Then iValue = iValue + 256
            Try
                Rc = CType(iValue And 255, Byte)
            Catch ex As Exception
            End Try
            Return Rc
        End Function

        ''' <summary>
        ''' Maps -1 to 255 and -128 to 128. Non-negative values are unchanged.
        ''' </summary>
        Private Function SbyteToByte(value As SByte) As Byte
            Dim ivalue As Integer = value
            If ivalue < 0 Then
                ivalue = ivalue + 256
            End If
            Return CType(ivalue, Byte)
        End Function

#End Region


#Region "Properties"

        ''' <summary>
        ''' Reflects only the transport's open state. SetAllSettings and GetAllSettings check it
        ''' before touching the device.
        ''' </summary>
        Public ReadOnly Property IsConnected As Boolean
            Get
                Return _um800l.PortOpen
            End Get
        End Property

        ''' <summary>
        ''' Device address where a full settings image is written and from which it is read.
        ''' </summary>
        Protected MustOverride ReadOnly Property EEPROMStartAddress As Integer
        ''' <summary>
        ''' Size of the settings image in bytes. Above 256, register reads and writes are split at
        ''' 256 as described in SetAllSettings and GetAllSettings.
        ''' </summary>
        Protected MustOverride ReadOnly Property EEPROMLength As Integer

#End Region

#Region "Must Override"
        ''' <summary>
        ''' Subclass validation, run after the common check. Returning False stops SetAllSettings
        ''' before the connection check and before any write.
        ''' </summary>
        Protected MustOverride Function CheckSettingsValid(newSettings As Parameters.SettingsBase) As Boolean
        ''' <summary>
        ''' Called only after the byte image was written successfully. Returning False makes
        ''' SetAllSettings drop both caches.
        ''' </summary>
        Protected MustOverride Function OnWriteOtherSettings(newSettings As Parameters.SettingsBase) As Boolean
        ''' <summary>
        ''' Used for every object placed in the caches and for the original register snapshot. It
        ''' receives Nothing when the register cache is empty.
        ''' </summary>
        Protected MustOverride Function CreateSettingsClone(ByVal newSettings As Parameters.SettingsBase) As Parameters.SettingsBase
        ''' <summary>
        ''' Receives the register cache after the write and the snapshot taken before it. It is
        ''' called after every successful image and extra-settings write, even when the later
        ''' register update for a permanent write fails.
        ''' </summary>
        Protected MustOverride Sub ReverseInventoryMode(ByVal registerSettingsNow As Parameters.SettingsBase, ByVal registerSettingsOriginal As Parameters.SettingsBase)
        ''' <summary>
        ''' Supplies the new object that GetAllSettings fills from the cache before returning it.
        ''' </summary>
        Protected MustOverride Function CreateEmptySettings() As Parameters.SettingsBase
        ''' <summary>
        ''' Builds a cache entry from the raw image that GetAllSettings read.
        ''' </summary>
        Protected MustOverride Function CreateSettingsWithBytes(bytes As Byte()) As Parameters.SettingsBase

        ''' <summary>
        ''' Reads settings kept outside the byte image into the newly built cache entry. Returning
        ''' False makes GetAllSettings clear that cache and return Nothing.
        ''' </summary>
        Protected MustOverride Function OnReadOtherSettings(settings As Parameters.SettingsBase) As Boolean

#End Region

    End Class

End Namespace
