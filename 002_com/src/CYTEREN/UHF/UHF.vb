' Wraps a UM800L reader object behind a simpler API for a UHF RFID reader: connecting, running
' inventory, reading and writing tag memory, driving GPIO and the buzzer, setting up Wi-Fi through
' AT-style commands, and reading or writing single-byte configuration registers. Reader operations
' are forwarded to the private _um800l instance. Its OnNewTag, OnPortOpen, OnPort and
' OnDeviceEvent events are translated into this class's OnTagPresented, OnPortStateChanged and
' OnIOStateChanged. The expected order is Connect, which caches device info, then
' InitializeSettings, then StartInventory and StopInventory as needed, and Disconnect last, which
' stops inventory before closing the port. Register accessors share SetUM800LRegister and
' GetUM800LRegister, where -1 marks a failed read.
Imports System.Threading
Imports System.Net

Namespace CYTEREN.UHF
Public Class UHF

#Region "Type Definitions"

    Private Enum CommMonitorTypeConstants
        'Summary: Do not monitor.
        comMonitorNone = 0
        'Summary: Monitor Transmit or Receive via RAW data (via Rx or EvOut).
        comMonitorRAW = 1
        'Summary: Monitor Transmit or Receive via [IMSComm] Command/Reply, along with comment.
        comMonitorGNetPlus = 2
        'Summary: Monitor Transmit or Receive via GNetRaw standard binary protocol.
        comMonitorGNet = 4
        'Summary: Monitor with all protocol types above (use strong caution).
        comMonitorAll = 7
    End Enum

    Private Enum GNetEventConstants
        'Summary: Do not fire GNet or GNetPlus events.
        GNetEvent_None = 0
        GNetEvent_GNetPlus = 1
        GNetEvent_GNet = 2
        'Summary: Fire all GNet Events (NOT recommended)
        GNetEvent_Both = 3
    End Enum

    ''' <summary>
    ''' Connected and Disconnected report the reader's port being opened and closed, closed by its
    ''' removal too.
    ''' </summary>
    Public Enum PortState
        PlugIn
        Removed
        RemovedAndClosed
        Connected
        Disconnected
    End Enum

    ''' <summary>API: the host drives the reader by command, as every member here does.</summary>
    Public Enum OperationMode
        API
    End Enum

    Public Enum ConnectionMedia
        Serial
    End Enum

    ''' <summary>
    ''' Values are cast straight to the reader's pin constants, so 3 is skipped and Input_Pin_0 is
    ''' 4, which matches bit 4 of the GPIO event status and index 4 of the cached GPIO status list.
    ''' </summary>
    Public Enum IONumber
        Output_Pin_0 = 0
        Output_Pin_1 = 1
        Output_Pin_2 = 2
        Input_Pin_0 = 4
    End Enum

    Public Enum IOState
        Low = 0
        High = 1
    End Enum

    ''' <summary>
    ''' Cast directly to UM800L.DefaultBeepActionConstants in ControlBuzzer, so these byte values
    ''' must match that enum.
    ''' </summary>
    Public Enum BuzzerAction As Byte
        Success = 0
        Failure = 1
        Disable = &HFE
        Auto = &HFF
    End Enum

    Public Enum MemoryBank As Byte
        Reserved = 0
        EPC = 1
        TID = 2
        User = 3
    End Enum

    ''' <summary>
    ''' Cast to UM800L.TagEventTypeConstants in EnterAutoMode; PCEPCUSER is defined as one of those
    ''' constants, so the cast gives it back unchanged.
    ''' </summary>
    Public Enum TagPresentedType
        PC_EPC = &HFF
        PC_EPC_TID = &HFE
        PCEPCUSER = UM800L.TagEventTypeConstants.GNetPlusWithTagData
    End Enum

    ''' <summary>
    ''' Stored as one byte in register 10 by SetBuzzerOperationMode.
    ''' </summary>
    Public Enum BuzzerOperationMode
        OFF = 0
        ONCE = &H7F
        REPEAT = &HFF
    End Enum

    ''' <summary>
    ''' Kept in the low nibble of register 24, and values combine as bits, for example EPC_TID (6)
    ''' is EPC (2) Or TID (4).
    ''' </summary>
    Public Enum TagDataFormat As Byte
        EPC = &H2
        TID = &H4
        PC_EPC = &H3
        EPC_TID = &H6
        PC_EPC_TID = &H7
    End Enum

    ''' <summary>
    ''' Kept in the high nibble of register 24, so it can be ORed with a TagDataFormat without
    ''' overlap; Carriage_Line (&amp;H30) is Carriage Or Line.
    ''' </summary>
    Public Enum PostDataDelimiter As Byte
        None = &H0
        Carriage = &H10
        Line = &H20
        Carriage_Line = &H30
    End Enum

    'Summary: Trigger Source to trigger start of scan. 
    Public Enum RFScanTriggerSource
        'Summary: Disable trigger, always perform RFID scan.
        AlwaysScan = &H0
        'Summary: TriggerB - trigger by Digital Input A.
        DigitalInputTrigger = &H1
        'Summary: TriggerC - trigger by onboard sensor.
        SensorTrigger = &H2
        'Summary: TriggerB - trigger by Digital Input A OR Sensor
        DigitalInputOrSensorTrigger = &H3
        'Summary: the scan is started by the UHF reader's own command, as AlwaysScan.
        UHF = AlwaysScan
    End Enum

    'Summary: Decoded Type.
    Public Enum DecodedType
        ''' <summary>
        ''' Written as one byte to register 23; GetDecodedType maps any other stored value to
        ''' UNDEFINED.
        ''' </summary>
        UNDEFINED = &H0
        UDC = &H1
        EAN_UPC_EAS = &H2
        EAN_UPC = &H4
        TAG_DATA = &H8
        'Summary: the tag's own data, EPC and user memory, as TAG_DATA.
        EPCEPCUSER = TAG_DATA
    End Enum
#End Region

#Region "Gloabl Variables - Consts, Enums, Public/Private Variables and Objects"

    ''' <summary>
    ''' Value that EnterLevelControlMode writes to register 25.
    ''' </summary>
    Private Const SCAN_MODE_LEVEL_CONTROL As Integer = &H0
    Private Const TAG_COUNT_INFO_EVENT_DISABLE_FLAG As Integer = &H40
    Private Const TAG_REMOVED_EVENT_DISABLE_FLAG As Integer = &H20
    Private Const TAG_EVENT_DISABLE_FLAG_MASK As Integer = &H60

    ''' <summary>
    ''' All reader I/O goes through this object, and WithEvents lets the Handles clauses below
    ''' receive its events.
    ''' </summary>
    Private WithEvents _um800l As UM800L
    ''' <summary>
    ''' Baud rates tried in this order, fastest first, when Connect is given a non-numeric rate.
    ''' </summary>
    Private _baudrateList As List(Of String)
    ''' <summary>
    ''' Trigger sources chosen by StartInventory; UpdateTriggerSoruceSettings turns them into
    ''' trigger flags, and StopInventory checks _commandTrigger to know whether a Start trigger must
    ''' be cleared.
    ''' </summary>
    Private _commandTrigger As Boolean = False
    Private _digitalInputTrigger As Boolean = False
    Private _sensorTrigger As Boolean = False

    ''' <summary>
    ''' Set by Connect on success and cleared on failure; InitializeSettings reads DeviceName from
    ''' it.
    ''' </summary>
    Private _deviceInfo As DeviceInfo = Nothing
    ''' <summary>
    ''' Snapshot filled by GetIOState; the pin-state properties read it and report Low while it is
    ''' Nothing.
    ''' </summary>
    Private _ioStateList As UM800L.GPIOStatusList = Nothing

    ''' <summary>
    ''' Raised from _um800l_OnNewTag for each tag the reader reports.
    ''' </summary>
    Public Event OnTagPresented(ByVal sender As Object, ByVal tagInformation As Parameters.TagInformationFormat)
    Public Event OnPortStateChanged(ByVal sender As Object, ByVal portName As String, ByVal portState As PortState)
    ''' <summary>
    ''' Raised only for the input pin, from GPIO device events.
    ''' </summary>
    Public Event OnIOStateChanged(ByVal ioNumber As IONumber, ByVal ioState As IOState)

    Public Const DEFAULT_PASSWORD As String = "00000000"
    ''' <summary>
    ''' Returned by GetUM800LRegister on a failed read; a real register byte is 0 to 255, so -1
    ''' cannot be mistaken for data.
    ''' </summary>
    Private Const REGISTER_ERROR_VALUE As Integer = -1

#End Region

#Region "Constrctors and Destructors"

    ''' <summary>
    ''' Builds the reader object from the argument "USB", with timeout given in seconds and
    ''' retryTimes as the GNet retry count.
    ''' </summary>
    Public Sub New(ByVal timeout As Integer, ByVal retryTimes As Integer)
        Me.New(New UM800L("USB"), timeout, retryTimes)
    End Sub

    ''' <summary>
    ''' A reader on a serial port alone, with a 1 s timeout and 3 tries (Connect sets the timeout
    ''' again from the baud rate).
    ''' </summary>
    Public Sub New(ByVal operationMode As OperationMode, ByVal connectionMedia As ConnectionMedia)
        Me.New(New UM800L(New IMSComm() {New MSComm()}), 1, 3)
    End Sub

    ''' <summary>
    ''' Shared setup: stores the reader, converts the timeout from seconds to milliseconds, sets
    ''' retries, keeps the reader's GNetPlus object, fills the fallback baud list, and switches
    ''' GNetPlus to raw monitoring with both GNet event kinds on.
    ''' </summary>
    Private Sub New(ByVal um800l As UM800L, ByVal timeout As Integer, ByVal retryTimes As Integer)
        _um800l = um800l
        _um800l.Timeout = timeout * 1000 ' Convert It Into mil-seconds
        _um800l.GNetRetry = retryTimes
        Me.GNetPlus = _um800l.GNetPlus
        _baudrateList = New List(Of String)
        With _baudrateList
            .Add("115200")
            .Add("57600")
            .Add("38400")
            .Add("19200")
            .Add("9600")
            .Add("4800")
            .Add("2400")
        End With
        _um800l.GNetPlus.CommMonitorType = Global.CYTEREN.UHF.GNetPlus.CommMonitorTypeConstants.comMonitorRAW
        _um800l.GNetPlus.GNetEvent = Global.CYTEREN.UHF.GNetPlus.GNetEventConstants.GNetEvent_Both
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return _um800l.PortOpen
        End Get
    End Property

    Public Property DeviceID() As Byte
        Get
            Return _um800l.CurrentAddress
        End Get
        Set(ByVal value As Byte)
            _um800l.CurrentAddress = value
        End Set
    End Property

    Public Property Timeout() As Integer
        Get
            ' CInt rounds halves to even, so 1500 ms reads as 2 and 2500 ms also reads as 2.
            Return CInt(_um800l.Timeout / 1000)
        End Get
        Set(ByVal value As Integer)
            ' The value is in seconds and is stored in milliseconds.
            _um800l.Timeout = value * 1000
        End Set
    End Property

    Public Property RetryTimes() As Integer
        Get
            Return _um800l.GNetRetry
        End Get
        Set(ByVal value As Integer)
            _um800l.GNetRetry = value
        End Set
    End Property

    Public ReadOnly Property IsOpenPortError() As Boolean
        Get
            Return _um800l.IsOpenPortError
        End Get
    End Property

    Public ReadOnly Property OutputPin0State() As IOState
        Get
            ' Until GetIOState succeeds, or after it fails, each pin reports Low.
            If _ioStateList Is Nothing Then
                Return IOState.Low
            End If

            ' Output pins 0 to 2 are list items 0 to 2.
            Return CType(_ioStateList.Item(0).Status, IOState)
        End Get
    End Property

    Public ReadOnly Property OutputPin1State() As IOState
        Get
            If _ioStateList Is Nothing Then
                Return IOState.Low
            End If

            Return CType(_ioStateList.Item(1).Status, IOState)
        End Get
    End Property

    Public ReadOnly Property OutputPin2State() As IOState
        Get
            If _ioStateList Is Nothing Then
                Return IOState.Low
            End If

            Return CType(_ioStateList.Item(2).Status, IOState)
        End Get
    End Property

    Public ReadOnly Property InputPin0State() As IOState
        Get
            If _ioStateList Is Nothing Then
                Return IOState.Low
            End If

            ' Item 4 matches IONumber.Input_Pin_0, whose value is 4.
            Return CType(_ioStateList.Item(4).Status, IOState)
        End Get
    End Property

#End Region

#Region "Connection"

    ''' <summary>
    ''' A numeric baudrate is tried once. Any other string makes it try each rate in _baudrateList
    ''' from 115200 down to 2400, stopping at the first that connects.
    ''' </summary>
    Public Function Connect(ByVal portName As String, ByVal baudrate As String) As Boolean
        Dim bResult As Boolean = False

        If IsNumeric(baudrate) Then
            If _um800l.Connect(portName, baudrate) Then
                bResult = True
            End If
        Else
            For i As Integer = 0 To _baudrateList.Count - 1
                If _um800l.Connect(portName, _baudrateList(i)) Then
                    bResult = True
                    Exit For
                End If
            Next
        End If

        ' Device info is fetched right after connecting so InitializeSettings can branch on the
        ' device name; a failed connect clears any earlier cache.
        If bResult Then
            _deviceInfo = _um800l.GetDeviceInfo()
        Else
            _deviceInfo = Nothing
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Inventory must stop first. If StopInventory fails, the port is left open and False is
    ''' returned; after a close it waits 250 ms before returning.
    ''' </summary>
    Public Function Disconnect() As Boolean
        Dim bResult As Boolean = StopInventory()

        If bResult Then
            bResult = _um800l.Disconnect()
            Thread.Sleep(250)
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' index selects among the ports the reader object enumerates; GetPortCount gives how many
    ''' there are.
    ''' </summary>
    Public Function GetPortName(ByVal index As Integer) As String
        Return _um800l.EnumCommPort(index)
    End Function

    ''' <summary>
    ''' Queries the reader on each call rather than using the cached _deviceInfo, and copies out
    ''' only the ROM version.
    ''' </summary>
    Public Function GetDeviceInformation() As Parameters.DeviceInformationFormat
        Dim info As DeviceInfo
        Dim deviceInformation As New Parameters.DeviceInformationFormat

        info = _um800l.GetDeviceInfo()
        deviceInformation.Version = info.ROMFullVersion

        Return deviceInformation
    End Function

    Public Function GetPortCount() As Integer
        Return _um800l.NumberOfCommPorts()
    End Function

#End Region

#Region "WiFi"

    ''' <summary>
    ''' Same as the full overload with no static addresses, so the station uses DHCP.
    ''' </summary>
    Public Function SetWiFiSettings(ByVal ssid As String, ByVal password As String) As Boolean
        Return SetWiFiSettings(ssid, password, Nothing, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Sends AT-style commands through the reader's WiFi channel in order: leave the current access
    ''' point, store static addressing when given, set DHCP on or off, then join. Each step runs
    ''' only if the previous one succeeded. If any of ip, gateway or subnetMask is given, all three
    ''' must be, since each is formatted with ToString.
    ''' </summary>
    Public Function SetWiFiSettings(ByVal ssid As String, ByVal password As String, ByVal ip As IPAddress, ByVal gateway As IPAddress, ByVal subnetMask As IPAddress) As Boolean
        Dim bResult As Boolean = False
        Dim quitCommand As String = "+CWQAP"
        ' Credentials are escaped so a quote or comma inside them cannot end the quoted parameter
        ' early.
        Dim joinCommand As String = "+CWJAP_DEF=""" & EscapeATParameter(ssid) & """,""" & EscapeATParameter(password) & """"
        Dim dhcpCommand As String
        Dim staticIpCommand As String

        If ip Is Nothing AndAlso gateway Is Nothing AndAlso subnetMask Is Nothing Then
            ' With no addresses DHCP is switched on; with static addresses it is switched off
            ' after the static settings are stored.
            dhcpCommand = "+CWDHCP=1,1"
            staticIpCommand = Nothing
        Else
            dhcpCommand = "+CWDHCP=1,0"
            staticIpCommand = "+CIPSTA_DEF=""" & ip.ToString() & """,""" & gateway.ToString() & """,""" & subnetMask.ToString() & """"
        End If

        With _um800l
            bResult = .ExtraCommand(UM800L.ExtraIdConstants.WiFi, quitCommand)

            If bResult Then
                If staticIpCommand IsNot Nothing Then
                    bResult = .ExtraCommand(UM800L.ExtraIdConstants.WiFi, staticIpCommand)
                End If
            End If

            If bResult Then
                bResult = .ExtraCommand(UM800L.ExtraIdConstants.WiFi, dhcpCommand)
            End If

            If bResult Then
                ' Joining gets 10 s instead of the normal timeout, and the previous timeout is put
                ' back afterwards.
                Dim previousTimeout As Integer = .Timeout
                .Timeout = 10000
                bResult = .ExtraCommand(UM800L.ExtraIdConstants.WiFi, joinCommand)
                .Timeout = previousTimeout
            End If
        End With

        Return bResult
    End Function

    'Escape the characters that delimit a quoted AT command parameter
    Private Function EscapeATParameter(ByVal value As String) As String
        If value Is Nothing Then
            Return value
        End If

        Return value.Replace("\", "\\").Replace("""", "\""").Replace(",", "\,")
    End Function

    ''' <summary>
    ''' Returns the first reply value that starts with a double quote, cut at the next quote and
    ''' upper-cased. It gives Nothing if the command fails, no value matches, or the quoted text is
    ''' empty.
    ''' </summary>
    Public Function GetWiFiMacAddress() As String
        Dim macAddress As String
        Dim bResult As Boolean
        Dim command As String = "+CIPSTAMAC_CUR?"

        macAddress = Nothing

        If _um800l IsNot Nothing Then
            bResult = _um800l.ExtraCommand(UM800L.ExtraIdConstants.WiFi, command)

            If bResult Then
                Dim replyValue As String
                Dim replyCount As Integer
                Dim index As Integer

                With _um800l.GNetPlus
                    replyCount = .GetReplyValuesCount()

                    For index = 0 To replyCount - 1
                        replyValue = Nothing

                        If .GetReplyValues(index, replyValue) Then
                            If replyValue IsNot Nothing Then
                                If replyValue.StartsWith("""") Then
                                    Dim endPosition As Integer
                                    ' InStr and Mid are 1-based, so position 2 is the first
                                    ' character after the opening quote.
                                    Dim startPosition As Integer = 2

                                    endPosition = InStr(startPosition, replyValue, """")

                                    ' Equal positions would mean an empty quoted string, which is
                                    ' skipped.
                                    If endPosition > startPosition Then
                                        macAddress = UCase(Mid(replyValue, startPosition, endPosition - startPosition))
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    Next
                End With
            End If
        End If

        Return macAddress
    End Function

    ''' <summary>
    ''' Lists access point names, taken as the first quoted field of each reply value, without
    ''' duplicates. It returns Nothing when the scan command fails and an empty list when it
    ''' succeeds with no quoted values.
    ''' </summary>
    Public Function GetWiFiApList() As List(Of String)
        Dim apList As New List(Of String)
        Dim previousTimeout As Integer
        Dim previousWaitTimeout As Integer
        Dim bResult As Boolean = False

        With _um800l
            previousTimeout = .Timeout
            previousWaitTimeout = .WaitMultipleReplyTimeout
            ' Both timeouts are raised for the scan, which may return several replies, and are
            ' restored afterwards whether or not the command succeeds.
            .Timeout = 5000
            .WaitMultipleReplyTimeout = 250

            bResult = .ExtraCommand(UM800L.ExtraIdConstants.WiFi, "+CWLAP")

            If bResult Then
                Dim replyValue As String
                Dim replyCount As Integer = .GetReplyValuesCount()
                Dim index As Integer

                For index = 0 To replyCount - 1
                    replyValue = Nothing

                    ' Stops at the first value that cannot be fetched, keeping the names found so
                    ' far.
                    If Not .GetReplyValues(index, replyValue) Then
                        Exit For
                    End If

                    If replyValue IsNot Nothing Then
                        Dim startPosition As Integer = replyValue.IndexOf("""")

                        If Not (startPosition < 0) Then
                            ' Steps past the opening quote; IndexOf is 0-based here, unlike the
                            ' InStr used for the MAC address. For a value such as (3,"Net",-60)
                            ' the name kept is Net.
                            startPosition += 1
                            Dim endPosition As Integer = replyValue.IndexOf("""", startPosition)

                            If endPosition > startPosition Then
                                replyValue = replyValue.Substring(startPosition, endPosition - startPosition)

                                If Not apList.Contains(replyValue) Then
                                    apList.Add(replyValue)
                                End If
                            End If
                        End If
                    End If
                Next
            Else
                apList = Nothing
            End If

            .Timeout = previousTimeout
            .WaitMultipleReplyTimeout = previousWaitTimeout
        End With

        Return apList
    End Function

#End Region

#Region "Events"

    ''' <summary>
    ''' Only GPIO events are forwarded, and only as the input pin. Bit 4 of the status becomes its
    ''' state, so a status of &amp;H10 gives High and &amp;H0F gives Low.
    ''' </summary>
    Private Sub _um800l_OnDeviceEvent(ByVal sender As Object, ByVal deviceEvent As DeviceEventArgsBase) Handles _um800l.OnDeviceEvent
        If deviceEvent.SourceID <> DeviceEventArgsBase.DeviceSourceIDConstants.GPIO Then
            Exit Sub
        End If

        Dim event1 As GPIOStatusChangedArgs = CType(deviceEvent, GPIOStatusChangedArgs)

        RaiseEvent OnIOStateChanged(IONumber.Input_Pin_0, CType((event1.Status >> 4) And 1, IOState))
    End Sub

    ''' <summary>
    ''' Wraps each new tag in a TagInformationFormat and raises OnTagPresented with the reader
    ''' object as sender.
    ''' </summary>
    Private Sub _um800l_OnNewTag(ByVal sender As Object, ByVal tagInfo As TagInfo) Handles _um800l.OnNewTag
        Dim tagInfoFormat As New Parameters.TagInformationFormat(tagInfo)
        RaiseEvent OnTagPresented(sender, tagInfoFormat)
    End Sub

    ''' <summary>
    ''' Maps the reader's port open or close to Connected or Disconnected, using the reader's
    ''' current port name.
    ''' </summary>
    Private Sub _um800l_OnPortOpen(ByVal sender As Object, ByVal isOpened As Boolean) Handles _um800l.OnPortOpen
        RaiseEvent OnPortStateChanged(sender, _um800l.CommPort, If(isOpened, PortState.Connected, PortState.Disconnected))
    End Sub

    ''' <summary>
    ''' Plug-in and removal notices carry the port name from the event; other actions raise nothing.
    ''' </summary>
    Private Sub _um800l_OnPort(ByVal sender As Object, ByVal action As IMSComm.CommPortEventConstants, ByVal commPort As String) Handles _um800l.OnPort
        Select Case action
            Case IMSComm.CommPortEventConstants.comEvPlugin
                RaiseEvent OnPortStateChanged(sender, commPort, PortState.PlugIn)

            Case IMSComm.CommPortEventConstants.comEvRemove
                RaiseEvent OnPortStateChanged(sender, commPort, PortState.Removed)

            Case IMSComm.CommPortEventConstants.comEvRemoveClosed
                RaiseEvent OnPortStateChanged(sender, commPort, PortState.RemovedAndClosed)
                ' The port was closed by its removal, which OnPortOpen does not report.
                RaiseEvent OnPortStateChanged(sender, commPort, PortState.Disconnected)

        End Select
    End Sub

#End Region

#Region "Methods - Private"

    ''' <summary>
    ''' Asks the reader to switch to command mode up to four times, stopping at the first success;
    ''' an exception gives False.
    ''' </summary>
    Private Function EnterCommandMode() As Boolean
        Dim bResult As Boolean = False
        Dim iLoopCounter As Integer = 0

        Try
            Do While bResult = False
                If _um800l IsNot Nothing Then
                    bResult = _um800l.SetActiveMode(UM800L.ActiveMode.Command)

                    iLoopCounter += 1

                    If iLoopCounter > 3 Then
                        Exit Do
                    End If
                End If
            Loop

        Catch ex As Exception
            bResult = False
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Switches to auto mode with the chosen tag report format, retrying up to four times until the
    ''' reader returns settings; success means settings came back non-null.
    ''' </summary>
    Private Function EnterAutoMode(ByVal tagPresentedType As TagPresentedType) As Boolean
        Dim bResult As Boolean = False
        Dim activeModeSettings As UM800L.ActiveModeSettings = Nothing

        Dim iLoopCounter As Integer = 0

        Try
            Do While activeModeSettings Is Nothing

                If _um800l IsNot Nothing Then
                    activeModeSettings = _um800l.SetActiveMode(UM800L.ActiveMode.Auto, CType(tagPresentedType, UM800L.TagEventTypeConstants))

                    iLoopCounter += 1

                    If iLoopCounter > 3 Then
                        Exit Do
                    End If
                End If
            Loop

        Catch ex As Exception
            activeModeSettings = Nothing
        End Try

        If activeModeSettings IsNot Nothing Then
            bResult = True
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' The write is temporary, so SetUM800LRegister does not follow it with an EEPROM-to-register
    ''' update.
    ''' </summary>
    Private Function EnterLevelControlMode() As Boolean
        Return SetUM800LRegister(True, 25, SCAN_MODE_LEVEL_CONTROL)
    End Function

#End Region

#Region "Methods - Public"

    ''' <summary>
    ''' Must follow a successful Connect, because it reads the device name cached there. A device
    ''' whose name equals CStr(&amp;H100007), the string 1048583, gets register 25 set first; each
    ''' device then ends in command mode.
    ''' </summary>
    Public Function InitializeSettings() As Boolean
        Dim bResult As Boolean = False

        Select Case _deviceInfo.DeviceName
            Case CStr(&H100007)
                bResult = EnterLevelControlMode()
            Case Else
                bResult = True
        End Select

        If bResult = True Then
            bResult = EnterCommandMode()
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Builds a TriggerA mask where a set bit enables a source: bit 0 command, bit 1 digital input,
    ''' bit 2 sensor. Disabled sources are ORed in and the value inverted, so for AlwaysScan flags
    ''' is 6 and Not 6 is -7, with bit 0 set and bits 1 and 2 clear. Returns True only if the reader
    ''' returns a config array; errors show a message box and give False.
    ''' </summary>
    Private Function UpdateTriggerSoruceSettings() As Boolean
        Dim bResult As Boolean = False

        Try
            Dim flags As Integer = 0

            If _commandTrigger = False Then
                flags = flags Or 1
            End If

            If _digitalInputTrigger = False Then
                flags = flags Or 2
            End If

            If _sensorTrigger = False Then
                flags = flags Or 4
            End If

            flags = Not flags
            Dim triggerConfigInfo As New UM800L.TriggerSourceConfigInfo(UM800L.TriggerIDConstants.TriggerA, flags)
            Dim result As UM800L.TriggerSourceConfigInfo() = _um800l.TriggerSourceConfig(UM800L.TriggerConfigModeConstants.SetToRegister, triggerConfigInfo)

            If result IsNot Nothing Then
                bResult = True
            End If

        Catch ex As Exception
            MsgBox(ex.ToString())
        End Try

        Return bResult
    End Function

    'start inventory in auto mode
    Public Function StartInventory(ByVal rfScanTriggerSource As RFScanTriggerSource, ByVal tagPresentedType As TagPresentedType) As Boolean
        ' Order matters: trigger sources are written first, then auto mode is entered, and only
        ' the command trigger (AlwaysScan) gets an explicit Start. A value outside the four cases
        ' keeps the flags from the previous call.
        Dim bResult As Boolean = False

        'Reset to default
        Select Case rfScanTriggerSource
            Case RFScanTriggerSource.AlwaysScan
                _commandTrigger = True
                _digitalInputTrigger = False
                _sensorTrigger = False

            Case RFScanTriggerSource.DigitalInputTrigger
                _commandTrigger = False
                _digitalInputTrigger = True
                _sensorTrigger = False

            Case RFScanTriggerSource.SensorTrigger
                _commandTrigger = False
                _digitalInputTrigger = False
                _sensorTrigger = True


            Case RFScanTriggerSource.DigitalInputOrSensorTrigger
                _commandTrigger = False
                _digitalInputTrigger = True
                _sensorTrigger = True

        End Select

        bResult = UpdateTriggerSoruceSettings()

        If bResult = True Then
            bResult = EnterAutoMode(tagPresentedType)

            If bResult = True AndAlso _commandTrigger = True Then
                bResult = _um800l.Trigger(0, UM800L.TriggerActionConstants.Start)
            End If
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Clears trigger 0 only when StartInventory last chose the command trigger, ignoring whether
    ''' the clear succeeds. The result is that of returning to command mode, which Disconnect relies
    ''' on.
    ''' </summary>
    Public Function StopInventory() As Boolean
        If _commandTrigger = True Then
            _um800l.Trigger(0, UM800L.TriggerActionConstants.Clear)
        End If

        Return EnterCommandMode()
    End Function

    ''' <summary>
    ''' IONumber and IOState are cast directly to the reader's pin and action constants, so their
    ''' numbers must match.
    ''' </summary>
    Public Function SetIOState(ByVal ioNumber As IONumber, ByVal ioState As IOState) As Boolean
        Return _um800l.GPIOSetOutputAction(CType(ioNumber, UM800L.GPIOPinNoConstants), CType(ioState, UM800L.GPIOActionConstants))
    End Function

    ''' <summary>
    ''' Refreshes the cached list that the pin-state properties read; on failure the cache is
    ''' cleared so they report Low.
    ''' </summary>
    Public Function GetIOState() As Boolean
        Dim ioStateList As UM800L.GPIOStatusList = _um800l.GPIOGetStatus()

        If ioStateList IsNot Nothing Then
            _ioStateList = ioStateList
            Return True
        Else
            _ioStateList = Nothing
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the requested bank bytes only when at least one tag answered and the bank range
    ''' decoded from its data is valid; otherwise it returns Nothing.
    ''' </summary>
    Public Function ReadData(ByVal passwordHexString As String, ByVal readBank As MemoryBank, ByVal startWordAdress As Integer, ByVal length As Integer) As Byte()
        ' Notice: Even read command is success, it is still possible that something we desired to read is outside the bank range.
        '         So we require to check the resulting Range of specified data bank.
        Dim multiResult As UM800L.MultiResultList = _um800l.MultiReadTag(passwordHexString, CType(readBank, Gen2.MemBank), startWordAdress, length)

        If multiResult.Count > 0 Then
            Dim tag As Gen2.Gen2Tag = multiResult.ToGen2Tag()
            Dim range As Gen2.MemBankRange = tag.MemBanks.MemBanks(CType(readBank, Gen2.MemBank))

            If range.IsValid = True Then
                Return range.RangeBankData
            End If

            range = Nothing
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Gen2 memory is written in 16-bit words, so data with an odd byte count returns False without
    ''' anything being sent; readBank is the bank written.
    ''' </summary>
    Public Function WriteData(ByVal passwordHexString As String, ByVal readBank As MemoryBank, ByVal startWordAddress As Integer, ByVal data As Byte()) As Boolean
        Dim bResult As Boolean = False
        Dim multiMonitor As UM800L.MultiResultList = Nothing

        If (data.Length And 1) = 0 Then
            Dim memBank As Gen2.MemBank = CType(readBank, Gen2.MemBank)
            multiMonitor = _um800l.MultiWriteTag(False, passwordHexString, CStr(Nothing), memBank, startWordAddress, data)
            bResult = multiMonitor.IsSuccess
        End If

        Return bResult
    End Function

    Public Function ControlBuzzer(ByVal buzzerAction As BuzzerAction) As Boolean
        Return _um800l.BuzzerControl(CType(buzzerAction, UM800L.DefaultBeepActionConstants))
    End Function

    'Set UM800L Register
    Private Function SetUM800LRegister(ByVal isTemporary As Boolean, ByVal address As Integer, ByVal value() As Byte) As Boolean
        Dim bResult As Boolean = False

        bResult = _um800l.SetEEPROM(isTemporary, address, value)

        If bResult = True AndAlso isTemporary = False Then
            bResult = _um800l.UpdateEEPRomToRegister()
        End If

        Return bResult
    End Function

    'Set UM800L Register
    Private Function SetUM800LRegister(ByVal isTemporary As Boolean, ByVal address As Integer, ByVal value As Byte) As Boolean
        Dim bytes() As Byte = New Byte(0) {}
        bytes(0) = value
        Return SetUM800LRegister(isTemporary, address, bytes)
    End Function

    'Get UM800L Register
    Private Function GetUM800LRegister(ByVal registerAddress As Integer) As Integer
        Dim dataSource As New DeviceDataSource
        Dim bytes() As Byte = New Byte(0) {}
        Dim iResult As Integer = REGISTER_ERROR_VALUE

        If _um800l.GetEEPROM(registerAddress, 1, bytes, 0) = True Then
            iResult = bytes(0)
        End If

        Return iResult
    End Function

    'Return a Byte value on condition
    Protected Function AlternativeRespond(ByVal bIsBoolean As Boolean, ByVal bTrueByteValue As Byte, ByVal bFalseByteValue As Byte) As Byte
        Dim bResult As Byte = bFalseByteValue

        If bIsBoolean = True Then
            bResult = bTrueByteValue
        End If

        Return bResult
    End Function

    Public Function SetBuzzerOperationMode(ByVal isTemporary As Boolean, ByVal buzzerOperationMode As BuzzerOperationMode) As Boolean
        Return SetUM800LRegister(isTemporary, CInt(10), CByte(buzzerOperationMode))
    End Function

    Public Function GetBuzzerOperationMode() As BuzzerOperationMode
        ' A failed read gives REGISTER_ERROR_VALUE (-1), as GetDecodedType gives it.
        Dim buzzerOperationMode As BuzzerOperationMode = CType(GetUM800LRegister(10), BuzzerOperationMode)

        Return buzzerOperationMode
    End Function

    ''' <summary>
    ''' Enabled stores &amp;H3 and disabled stores &amp;HFF in register 22. KeyboardOutputEnabled
    ''' treats only &amp;H3 as enabled, so a failed read (-1) or any other value reads as disabled.
    ''' </summary>
    Public Function EnableKeyboardOutput(ByVal isTemporary As Boolean, ByVal enabled As Boolean) As Boolean
        Return SetUM800LRegister(isTemporary, CInt(22), AlternativeRespond(enabled, CByte(&H3), CByte(&HFF)))
    End Function

    Public ReadOnly Property KeyboardOutputEnabled() As Boolean
        Get
            Dim bResult As Boolean = False
            Dim iResult As Integer = GetUM800LRegister(22)

            If iResult = &H3 Then
                bResult = True
            End If

            Return bResult
        End Get
    End Property

    ''' <summary>
    ''' Holds one TagDataFormat and one PostDataDelimiter as bytes, the two nibbles of register 24.
    ''' </summary>
    Public Class KeyboardOutputFormatOption
        Private m_TagDataFormat As Byte
        Private m_PostDataDelimiter As Byte

        Public ReadOnly Property TagDataFormat() As TagDataFormat
            Get
                Return CType(Me.m_TagDataFormat, TagDataFormat)
            End Get
        End Property

        Public ReadOnly Property PostDataDelimiter() As PostDataDelimiter
            Get
                Return CType(Me.m_PostDataDelimiter, PostDataDelimiter)
            End Get
        End Property

        Public Sub New(ByVal tagDataFormat As TagDataFormat, ByVal postDataDelimiter As PostDataDelimiter)
            Me.m_TagDataFormat = CType(tagDataFormat, Byte)
            Me.m_PostDataDelimiter = CType(postDataDelimiter, Byte)
        End Sub

    End Class

    ''' <summary>
    ''' ORs the low-nibble format with the high-nibble delimiter, so PC_EPC with Line gives
    ''' &amp;H23.
    ''' </summary>
    Public Function SetOutputFormat(ByVal isTemporary As Boolean, ByVal outputFormat As KeyboardOutputFormatOption) As Boolean
        Dim cOutput As Byte = CByte(outputFormat.TagDataFormat) Or CByte(outputFormat.PostDataDelimiter)
        Return SetUM800LRegister(isTemporary, CInt(24), cOutput)
    End Function

    ''' <summary>
    ''' Splits register 24 back into its two nibbles, so &amp;H23 gives PC_EPC and Line. Nibbles
    ''' that match no enum member still yield an option holding the raw values; a failed read
    ''' returns Nothing.
    ''' </summary>
    Public Function GetOutputFormat() As KeyboardOutputFormatOption
        Dim bResult As KeyboardOutputFormatOption = Nothing
        Dim cOutput As Byte = 0
        Dim iOutput As Integer = GetUM800LRegister(24)

        If iOutput <> REGISTER_ERROR_VALUE Then
            cOutput = CByte(iOutput)

            Dim bytes() As Byte = New Byte(1) {}

            bytes(0) = CByte(cOutput And &HF)
            bytes(1) = CByte(cOutput And &HF0)

            bResult = New KeyboardOutputFormatOption(CType(bytes(0), TagDataFormat), CType(bytes(1), PostDataDelimiter))
        End If

        Return bResult
    End Function

    Public Function SetDecodedType(ByVal isTemporary As Boolean, ByVal decodedType As DecodedType) As Boolean
        Return SetUM800LRegister(isTemporary, CInt(23), CByte(decodedType))
    End Function

    ''' <summary>
    ''' Values 1, 2, 4 and 8 are returned as themselves and any other byte as UNDEFINED; a failed
    ''' read falls through and returns -1 cast to DecodedType.
    ''' </summary>
    Public Function GetDecodedType() As DecodedType
        Dim iResult As Integer = GetUM800LRegister(23)

        If iResult <> REGISTER_ERROR_VALUE Then
            Select Case (iResult)
                Case DecodedType.UDC, DecodedType.EAN_UPC_EAS, DecodedType.EAN_UPC, DecodedType.TAG_DATA
                    Return CType(iResult, DecodedType)
                Case Else
                    Return DecodedType.UNDEFINED
            End Select
        End If

        Return CType(iResult, DecodedType)
    End Function

    ''' <summary>
    ''' Writes the EPC at word address 1 of the EPC bank with a new PC word in front. The PC's first
    ''' byte is the length in words shifted left 3, so a 12-byte EPC is 6 words, 6 &lt;&lt; 3 =
    ''' &amp;H30, and &amp;H30 &amp;H00 precedes the data. And &amp;HF8 keeps five bits, so 32 words
    ''' (64 bytes) gives 0. Odd lengths return False.
    ''' </summary>
    Public Function WriteEPC(ByVal passwordHexString As String, ByVal data As Byte()) As Boolean
        Dim length As Integer = data.Length
        Dim bResult As Boolean = False

        If (length And 1) = 0 Then
            Dim wordCount As Integer = length >> 1
            Dim bytePC As Byte = CByte(((wordCount << 3) And &HF8))
            ' An upper bound of length + 1 gives length + 2 bytes: two for the PC word, then the
            ' data.
            Dim dataToWrite(length + 1) As Byte

            dataToWrite(0) = bytePC
            dataToWrite(1) = 0

            For i As Integer = 0 To length - 1
                dataToWrite(i + 2) = data(i)
            Next

            bResult = Me.WriteData(passwordHexString, MemoryBank.EPC, 1, dataToWrite)
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Values 1 to 27 are written as given and anything else is replaced by 11, so 30 writes 11.
    ''' </summary>
    Public Function SetRfPower(ByVal isTemporary As Boolean, ByVal powerValue As Integer) As Boolean
        Dim rfPower As Byte

        If powerValue > 27 OrElse powerValue < 1 Then
            rfPower = 11

        Else
            rfPower = CByte(powerValue)

        End If

        Return SetUM800LRegister(isTemporary, CInt(0), rfPower)
    End Function

    ''' <summary>
    ''' Reads register 0 and maps it into 1 to 27. A stored 0 reads as 27 and is not written back; a
    ''' value above 27 is clamped to 27 and written back persistently. The clamped value is returned
    ''' whether or not that write succeeded, and a failed read returns -1.
    ''' </summary>
    Public Function GetRfPower() As Integer
        Dim bIsValid As Boolean = False
        Dim counter As Integer = 0
        Dim shortValue As Integer = GetUM800LRegister(0)

        If shortValue = REGISTER_ERROR_VALUE Then
            Return REGISTER_ERROR_VALUE
        End If

        If shortValue <= 0 Then
            shortValue += 27
        End If

        If shortValue > 27 Then
            shortValue = 27
        ElseIf shortValue < 1 Then
            shortValue = 1
        Else
            bIsValid = True
        End If

        If bIsValid = False Then
            Do While bIsValid = False

                bIsValid = SetRfPower(False, shortValue)

                ' counter is checked before it is raised, so SetRfPower runs at most five times.
                If counter > 3 Then
                    Exit Do
                End If

                counter += 1
            Loop
        End If

        Return shortValue
    End Function

    ''' <summary>
    ''' Sorts a copy of the list ascending, keeps at most the first 70, and writes the count to
    ''' register 31. It then writes the table at &amp;H28 (40) as three big-endian bytes per entry
    ''' of the value times 1000, so 902.75 becomes 902750, bytes &amp;H0D &amp;HC6 &amp;H5E. An
    ''' empty list writes nothing and returns False, and duplicates are written as they are.
    ''' </summary>
    Public Function SetFrequency(ByVal isTemporary As Boolean, ByVal frequencyList As List(Of Double)) As Boolean
        Dim bResult As Boolean = False

        Dim doubleCollection() As Double = frequencyList.ToArray()
        doubleCollection = BubbleSort(doubleCollection)

        Dim length As Integer = doubleCollection.Length

        If length > 0 Then ' to ensure at least one frequency in the list.

            If length > 70 Then
                ' We support at most 70 items frequency hopping.
                length = 70
            End If

            ' The count goes first, and the table is written only if the count was accepted.
            bResult = SetUM800LRegister(isTemporary, 31, CByte(length And &HFF))

            If bResult = True Then
                Dim bytes() As Byte = New Byte(length * 3 - 1) {}
                Dim number As Integer

                For i As Integer = 0 To length - 1
                    ' CInt rounds to a whole number, so fractions finer than 1/1000 are lost.
                    number = CInt(doubleCollection(i) * 1000)
                    bytes((i * 3)) = CByte((number >> 16) And &HFF)
                    bytes((i * 3) + 1) = CByte((number >> 8) And &HFF)
                    bytes((i * 3) + 2) = CByte(number And &HFF)
                Next

                bResult = SetUM800LRegister(isTemporary, CInt(&H28), bytes)
            End If
        End If

        Return bResult
    End Function

    ' Get Frequency from device
    Public Function GetFrequency() As List(Of Double)
        ' re-create list
        Dim frequencyList As New List(Of Double)

        ' Memory bytes container
        Dim bytes() As Byte
        Dim itemCount As Integer
        Dim cValue As Integer = 0

        ' Reads the count from register 31, then that many three-byte entries from address 40, the
        ' layout SetFrequency writes, and drops duplicates. A failed count read (-1), a count of 0
        ' or a failed table read gives an empty list.
        itemCount = GetUM800LRegister(31)

        If itemCount > 0 Then
            bytes = New Byte(itemCount * 3 - 1) {}

            If _um800l.GetEEPROM(40, itemCount * 3, bytes, 0) Then
                Dim frequency As Integer
                Dim value As Double

                For i As Integer = 0 To itemCount - 1
                    cValue = bytes(i * 3)
                    frequency = cValue << 16

                    cValue = bytes(i * 3 + 1)
                    frequency += cValue << 8

                    cValue = bytes(i * 3 + 2)
                    frequency += cValue

                    ' The division is done in Decimal, so 902750 becomes exactly 902.75 before
                    ' conversion to Double, which keeps the Contains check consistent.
                    value = CDbl(CDec(frequency) / 1000)
                    If frequencyList.Contains(value) = False Then
                        frequencyList.Add(value)
                    End If
                Next

            End If

        End If

        Return frequencyList
    End Function

    ''' <summary>
    ''' Sorts ascending in place and returns the same array; each outer pass moves the largest
    ''' remaining value up to position length. Arrays of zero or one element come back unchanged.
    ''' </summary>
    Private Function BubbleSort(ByVal source() As Double) As Double()
        Dim container As Double
        Dim length As Integer

        For length = source.Length - 1 To 1 Step -1
            For i As Integer = 0 To length - 1
                If source(i) > source(i + 1) Then
                    container = source(i + 1)
                    source(i + 1) = source(i)
                    source(i) = container
                End If
            Next
        Next

        Return source

    End Function
#End Region

    ''' <summary>
    ''' Assigned once in the private constructor from the reader's GNetPlus property.
    ''' </summary>
    Private ReadOnly GNetPlus As GNetPlus

End Class
End Namespace
