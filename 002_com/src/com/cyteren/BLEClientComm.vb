''VER 2.16.3.0
Namespace com.cyteren
''' <summary>
''' Keeps two device lists, one per instance for devices the scanner currently sees and one shared
''' by all instances that only ever grows. A port name is numbered by its position in the shared
''' list, so the number stays the same after the device drops out of view. The device link is
''' created at run time, and the link's data and status callbacks feed the receive buffer and the
''' port events.
''' </summary>
Friend Class BLEClientComm
    Implements IMSComm

    ''' <summary>
    ''' Both IsMyCommPort and the port names built in BleDeviceInfoToConnectionString use this
    ''' prefix, so a change here changes which names the class accepts.
    ''' </summary>
    Private Const BleCommportPrefixConst As String = "BLE"

    Private Const TIMEOUT_SECONDS As Int32 = 0
    Private Const RETRY_TIMES As Int32 = 1

    Public Enum ConnectStatusConstants
        [Disconnect] = 0
        [Connecting] = 1
        [Connected] = 2
    End Enum

#Region " Events "

    Public Delegate Sub OnErrorHandler(ByVal sender As Object, ByVal source As String, ByVal e As Exception)

    Public Event OnComm(ByVal sender As Object) Implements IMSComm.OnComm
    Public Event OnPort(ByVal p_oSender As Object, ByVal vPortEvent As IMSComm.CommPortEventConstants, ByVal commPortName As String) Implements IMSComm.OnPort
    Public Event OnError As OnErrorHandler
#End Region

#Region " Member Variables "

    ''' <summary>
    ''' Shared across all instances, and nothing in the class removes entries. An index in this list
    ''' therefore always names the same device, which keeps port numbers stable and lets a device
    ''' that has dropped out of view still be resolved by name.
    ''' </summary>
    Private Shared _historyDevicesLock As New Object()
    Private Shared _historyDevices As New List(Of BluetoothLeDeviceInfo)()

    Private _currentDevicesLock As New Object()
    ''' <summary>
    ''' Holds only the devices the scanner reports as present. Entries are removed on OnRemoved, so
    ''' NumberOfCommPorts and EnumCommPort shrink when devices leave.
    ''' </summary>
    Private _currentDevices As New List(Of BluetoothLeDeviceInfo)()

    ''' <summary>
    ''' Last status reported by the device link. fireOnConnectStatusChanged compares against it so
    ''' that a repeated status raises no second event.
    ''' </summary>
    Private _connectionState As ConnectStatusConstants = ConnectStatusConstants.Disconnect

    Private WithEvents _bleBroadcastListener As BleScanner = Nothing
    ''' <summary>
    ''' Typed as Object because the constructor creates it by reflection, so every call on it is
    ''' bound late at run time. When the companion assembly is missing it stays Nothing, and the
    ''' null-conditional calls then give Nothing, which converts to False.
    ''' </summary>
    Private WithEvents _bleDevice As Object = Nothing

    ''' <summary>
    ''' _assignedPortName is the name last accepted by CommPort. _currentdPortName is a copy taken
    ''' when the port is opened, and the disconnect event reports that copy. PortOpen takes the
    ''' assigned lock before the current lock, and any new code that takes both should use the same
    ''' order.
    ''' </summary>
    Private _assignedPortName As String
    Private _assignedPortNameLock As New Object()
    Private _currentdPortName As String
    Private _currentdPortNameLock As New Object()

    Private _receiveBufferLock As New Object()
    ''' <summary>
    ''' The upper bound 4096 gives 4097 bytes. Valid data always lies at the front, in indexes 0 to
    ''' _receiveBufferCurrentLength - 1.
    ''' </summary>
    Private _receiveBuffer As Byte() = New Byte(4096) {}
    Private _receiveBufferCurrentLength As Int32 = 0

    ''' <summary>
    ''' A value of 0 means that Input returns everything in the buffer.
    ''' </summary>
    Private _inputLength As Integer = 0

    Public Property InBufferCount() As Integer
        Get
            SyncLock _receiveBufferLock
                Return _receiveBufferCurrentLength
            End SyncLock
        End Get
        Set(ByVal value As Integer)
            ' Only 0 has an effect, and it discards all buffered bytes. Any other value is
            ' ignored, because the count is only ever changed by receiving or reading data.
            If (value = 0) Then
                SyncLock _receiveBufferLock
                    _receiveBufferCurrentLength = 0
                End SyncLock
            End If
        End Set
    End Property

    Public Property InBufferSize() As Integer Implements IMSComm.InBufferSize
        Get
            SyncLock _receiveBufferLock
                Return _receiveBuffer.Length
            End SyncLock
        End Get
        Set(ByVal value As Integer)
            ' Values below 4096 are raised to 4096. The array is resized to exactly value elements
            ' and keeps its existing contents up to the new size.
            If (value < 4096) Then
                value = 4096
            End If

            SyncLock _receiveBufferLock
                If (value <> _receiveBuffer.Length) Then
                    ReDim Preserve _receiveBuffer(value - 1)
                    If (_receiveBufferCurrentLength > value) Then
                        _receiveBufferCurrentLength = value
                    End If
                End If
            End SyncLock
        End Set
    End Property

    Public ReadOnly Property Input() As Object Implements IMSComm.Input
        Get
            Dim result As Object = Nothing

            ' For example, with 10 bytes buffered and InputLen 4 this takes the first 4 bytes and
            ' leaves 6 at the front. With InputLen 0 it takes all 10.
            Dim inputData As Byte() = Me.Read(_inputLength)
            If Not (inputData Is Nothing) Then
                If m_iInputMode = IMSComm.InputModeConstants.comInputModeText Then
                    ' Encoding.Default is the system ANSI code page, which is the same encoding
                    ' Output uses for strings.
                    result = System.Text.Encoding.Default.GetString(inputData)
                Else
                    result = inputData
                End If
            End If

            Return result
        End Get
    End Property

    Public Property InputLen() As Integer Implements IMSComm.InputLen
        Get
            Return _inputLength
        End Get
        Set(ByVal value As Integer)
            If (value < 0) Then
                value = 0
            End If

            _inputLength = value
        End Set
    End Property

    Public ReadOnly Property IsConnected() As Boolean
        Get
            ' When there is no device object this gives Nothing, which converts to False.
            Return _bleDevice?.IsConnected()
        End Get
    End Property

    Public Property CommPort() As String Implements IMSComm.CommPort
        Get
            SyncLock _assignedPortNameLock
                Return _assignedPortName
            End SyncLock
        End Get
        Set(ByVal value As String)
            ' Any open link is closed first, even when the new name is rejected. A name without
            ' the "BLE" prefix leaves the previous assignment in place.
            Close()

            If Me.IsMyCommPort(value) Then
                SyncLock _assignedPortNameLock
                    _assignedPortName = value
                End SyncLock
            End If
        End Set
    End Property
    Public WriteOnly Property Output() As Object
        Set(ByVal value As Object)
            Try
                Dim writeBuffer As Byte() = Nothing
                ' Strings are encoded with Encoding.Default, byte arrays are sent unchanged, and
                ' other non-null values go to the BitConverter.GetBytes overload that matches
                ' their type at run time. Nothing sends no data. Exceptions raised here go to
                ' OnError and are not rethrown.
                If TypeOf value Is String Then
                    writeBuffer = System.Text.Encoding.Default.GetBytes(CType(value, String))
                ElseIf TypeOf value Is Byte() Then
                    writeBuffer = CType(value, Byte())
                ElseIf value IsNot Nothing Then
                    writeBuffer = BitConverter.GetBytes(value)
                End If

                If (writeBuffer IsNot Nothing) Then
                    Me.Write(writeBuffer, 0, writeBuffer.Length)
                End If
            Catch ex As Exception
                fireOnError("TCPClientComm.Output", ex)
            End Try
        End Set
    End Property

    Public Property PortOpen() As Boolean Implements IMSComm.PortOpen
        Get
            ' Reports whether the link is actually connected, not whether an open was requested.
            ' It can read False just after PortOpen = True until the device reports that it is
            ' connected.
            Return IsConnected()
        End Get
        Set(ByVal value As Boolean)
            ' Setting either True or False first disconnects any existing link.
            Close()

            If value Then
                Dim hasCommPort As Boolean = False
                Dim commPortString As String = Nothing
                SyncLock _assignedPortNameLock
                    If Not (_assignedPortName Is Nothing) Then
                        SyncLock _currentdPortNameLock
                            ' The name is copied at open time, so a later change to CommPort does
                            ' not alter which name the disconnect event reports for this link.
                            _currentdPortName = _assignedPortName
                        End SyncLock
                        commPortString = _currentdPortName
                    End If
                End SyncLock

                If Not (commPortString Is Nothing) Then
                    Me.Connect(commPortString)
                Else
                    fireOnError("BLEClientComm.PortOpen()", New Exception("Does Not Set BLE Comm Port."))
                End If
            End If
        End Set
    End Property

    Private m_iCommEvent As IMSComm.CommEventConstants
    Public ReadOnly Property CommEvent() As IMSComm.CommEventConstants Implements IMSComm.CommEvent
        Get
            Return m_iCommEvent
        End Get
    End Property

    Private m_iInputMode As IMSComm.InputModeConstants = IMSComm.InputModeConstants.comInputModeBinary
    Public Property InputMode() As IMSComm.InputModeConstants Implements IMSComm.InputMode
        Get
            Return m_iInputMode
        End Get
        Set(ByVal Value As IMSComm.InputModeConstants)
            ' Any value other than text mode is stored as binary mode.
            If Value <> IMSComm.InputModeConstants.comInputModeText Then
                Value = IMSComm.InputModeConstants.comInputModeBinary
            End If
            m_iInputMode = Value
        End Set
    End Property

    Private m_iBytesToAsyncSend As Integer = 0
    Public Property OutBufferCount() As Integer Implements IMSComm.OutBufferCount
        Get
            ' The setter ignores its value and nothing in the class assigns this field, so the
            ' count stays 0.
            Return m_iBytesToAsyncSend
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' This property and the ones after it keep the serial-port interface complete. Setters with
    ''' empty bodies ignore their values and the getters return fixed values.
    ''' </summary>
    Public Property [Break]() As Boolean Implements IMSComm.Break
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    Public ReadOnly Property CDHolding() As Boolean Implements IMSComm.CDHolding
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property CTSHolding() As Boolean Implements IMSComm.CTSHolding
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property DSRHolding() As Boolean Implements IMSComm.DSRHolding
        Get
            Return False
        End Get
    End Property

    Private m_bIsDTREnable As Boolean = True
    Public Property DTREnable() As Boolean Implements IMSComm.DTREnable
        Get
            Return m_bIsDTREnable

        End Get
        Set(ByVal Value As Boolean)
            m_bIsDTREnable = Value
        End Set
    End Property

    Public Property HandShaking() As IMSComm.HandshakeConstants Implements IMSComm.HandShaking
        Get
            Return IMSComm.HandshakeConstants.comNone
        End Get
        Set(ByVal Value As IMSComm.HandshakeConstants)
        End Set
    End Property

    Public Property EOFEnable() As Boolean Implements IMSComm.EOFEnable
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    Public Property NullDiscard() As Boolean Implements IMSComm.NullDiscard
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    Private m_iRThreshold As Integer = 1
    ''' <summary>
    ''' appendReceiveDataToBuffer raises the receive event once the buffered count reaches this
    ''' value. Zero or a negative value stops receive events, though data is still buffered.
    ''' </summary>
    Public Property RThreshold() As Integer Implements IMSComm.RThreshold
        Get
            Return m_iRThreshold
        End Get
        Set(ByVal Value As Integer)
            m_iRThreshold = Value
        End Set
    End Property

    Private m_bIsRTSEnable As Boolean = True
    Public Property RTSEnable() As Boolean Implements IMSComm.RTSEnable
        Get
            Return m_bIsRTSEnable
        End Get
        Set(ByVal Value As Boolean)
            m_bIsRTSEnable = Value
        End Set
    End Property

    Private m_szSettings As String = "19200,N,8,1"
    ''' <summary>
    ''' Stored and returned only. Nothing in this class reads it when connecting.
    ''' </summary>
    Public Property Settings() As String Implements IMSComm.Settings
        Get
            Return m_szSettings
        End Get
        Set(ByVal Value As String)
            m_szSettings = Value
        End Set
    End Property

    Private m_iSThreshold As Integer = 1
    Public Property SThreshold() As Integer Implements IMSComm.SThreshold
        Get
            Return m_iSThreshold
        End Get
        Set(ByVal Value As Integer)
            m_iSThreshold = Value
        End Set
    End Property


    Public Property ParityReplace() As String Implements IMSComm.ParityReplace
        Get
            Return Nothing
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    Public Property OutBufferSize() As Integer Implements IMSComm.OutBufferSize
        Get
            Return -1
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property

#End Region

#Region " Constructor "

    Public Sub New()
        ' The scanner is created here, but scanning starts or stops only through the StartScan
        ' setter.
        _bleBroadcastListener = New BleScanner()
        Dim assemblyLocation = System.Reflection.Assembly.GetExecutingAssembly.Location
        Dim folderOfExe = System.IO.Path.GetDirectoryName(assemblyLocation)
        ' The device library is looked up next to the executing assembly. If the file is missing,
        ' _bleDevice stays Nothing and connect, write and status calls do nothing.
        Dim bleDllFilePath As String = folderOfExe + "\CYTEREN.UHFBle.dll"
        If System.IO.File.Exists(bleDllFilePath) Then
            Dim dllAssembly As System.Reflection.Assembly = System.Reflection.Assembly.LoadFile(bleDllFilePath)
            Dim bleClass As Type = dllAssembly.GetType("CYTEREN.UHFBle.BleDeviceLib")
            ' The arguments 0 and 1 are passed unchanged to the library's constructor.
            _bleDevice = Activator.CreateInstance(bleClass, 0, 1)
            Dim rawDataReceivedEventInfo As System.Reflection.EventInfo = bleClass.GetEvent("OnRawDataReceived")
            ' The handlers are bound by method name. Renaming m_oUHFBle_OnRawDataReceived or
            ' m_oUHFBle_OnConnectionStatusChanged, or changing their parameter lists, makes
            ' CreateDelegate fail at run time.
            Dim rawDataReceivedHandler As [Delegate] = [Delegate].CreateDelegate(rawDataReceivedEventInfo.EventHandlerType, Me, "m_oUHFBle_OnRawDataReceived")
            rawDataReceivedEventInfo.AddEventHandler(_bleDevice, rawDataReceivedHandler)

            Dim connectionStatusChangedEventInfo As System.Reflection.EventInfo = bleClass.GetEvent("OnConnectionStatusChanged")
            Dim connectionStatusChangedHandler As [Delegate] = [Delegate].CreateDelegate(connectionStatusChangedEventInfo.EventHandlerType, Me, "m_oUHFBle_OnConnectionStatusChanged")
            connectionStatusChangedEventInfo.AddEventHandler(_bleDevice, connectionStatusChangedHandler)


            ' Scanning is left stopped, so callers must set StartScan = True before any ports
            ' appear.
            Me.StartScan = False
        End If
    End Sub

    Private _startScan As Boolean = True
    Public Property StartScan() As Boolean
        Get
            Return _startScan
        End Get
        Set(ByVal value As Boolean)
            ' This setter is the only place that calls the scanner's Start or Stop. Reading the
            ' property only returns the last value set.
            _startScan = value
            If _startScan Then
                _bleBroadcastListener.Start()
            Else
                _bleBroadcastListener.Stop()
            End If
        End Set
    End Property

#End Region

    Protected Overridable Sub fireOnError(ByVal source As String, ByVal e As Exception)
        RaiseEvent OnError(Me, source, e)
    End Sub

    Public Sub Close()
        If Not (_bleDevice Is Nothing) Then
            Try
                ' Disconnect is requested only when the device reports that it is connected. A
                ' library exception goes to OnError rather than to the caller.
                If _bleDevice?.IsConnected() Then
                    _bleDevice?.Disconnect()
                End If
            Catch ex As Exception
                fireOnError("BLEClientComm.Close()", ex)
            End Try
        End If
    End Sub

    Private Sub Connect(ByVal connectionString As String)
        Try
            ' A new connect always drops the current link first, so only one device is linked at a
            ' time.
            If _bleDevice?.IsConnected() Then
                _bleDevice?.Disconnect()
            End If

            ' The device is resolved from the history list, so a port listed earlier can still be
            ' connected after it has left the current list.
            Dim targetDevice As BluetoothLeDeviceInfo = Me.FindBleInfoByEnumComportName(connectionString)

            If Not (targetDevice Is Nothing) Then
                Dim id = targetDevice.MacAddressInUlong
                ' The device is addressed by its 64-bit MAC value. The connected state arrives
                ' later through m_oUHFBle_OnConnectionStatusChanged, not through this return
                ' value.
                Dim ret As Boolean = _bleDevice?.Connect(id)
            Else
                fireOnError("BLEClientComm.Connect()", New Exception("Wrong Commport Name"))
            End If
        Catch ex As Exception
            fireOnError("BLEClientComm.Connect()", ex)
        End Try
    End Sub

    Private Function FindBleInfoByEnumComportName(ByVal portName As String) As BluetoothLeDeviceInfo
        Dim result As BluetoothLeDeviceInfo = Nothing

        ' Group 1 captures the colon-separated MAC. The pattern is not anchored, so extra text
        ' around a valid name still matches.
        Dim pattern As String = "BLE[0-9]+-\[.*\]\s\((([a-fA-F0-9]{2}:){5}[a-fA-F0-9]{2})\)"
        Dim r As New System.Text.RegularExpressions.Regex(pattern)
        Dim m As System.Text.RegularExpressions.MatchCollection = r.Matches(portName)
        Dim match As System.Text.RegularExpressions.Match = r.Match(portName)

        ''EX: BLE4-[Reader] (00:11:22:33:44:55)
        Dim macString As String = String.Empty
        If match.Success Then
            macString = match.Groups(1).Value

            SyncLock _historyDevicesLock
                For Each device In _historyDevices
                    ' This is an exact, case-sensitive string comparison, so the MAC in the name
                    ' must be written just as BleDeviceInfoToConnectionString wrote it.
                    If device.MacAddress = macString Then
                        result = device
                        Exit For
                    End If
                Next
            End SyncLock
        End If

        Return result
    End Function

    Public Function NumberOfCommPorts() As Integer Implements IMSComm.NumberOfCommPorts
        SyncLock _currentDevicesLock
            ' Counts only the devices currently in view, while the number in each name comes from
            ' the history list. With history [A, B, C] and only C in view, this returns 1 and
            ' EnumCommPort(0) returns "BLE3-[C] (...)".
            Return _currentDevices.Count
        End SyncLock
    End Function

    Public Function EnumCommPort(ByVal index As Integer) As String Implements IMSComm.EnumCommPort
        Dim result As String = Nothing

        SyncLock _currentDevicesLock
            ' An index outside the current list returns Nothing instead of throwing.
            If index >= 0 AndAlso index < _currentDevices.Count Then
                Dim targetDevice As BluetoothLeDeviceInfo = _currentDevices(index)
                result = BleDeviceInfoToConnectionString(targetDevice)
            End If
        End SyncLock

        Return result
    End Function

    Public Function EnumCommPortEx(ByVal Index As Integer) As String Implements IMSComm.EnumCommPortEx
        Return EnumCommPort(Index)
    End Function

    Public Function EnumCommPortEx(ByVal indexString As String) As String Implements IMSComm.EnumCommPortEx
        Dim index As Integer
        ' Text that is not a number becomes -1, which EnumCommPort answers with Nothing.
        If Not Integer.TryParse(indexString, index) Then index = -1
        Return EnumCommPortEx(index)
    End Function

    Public Function IsMyCommPort(ByVal portName As String) As Boolean Implements IMSComm.IsMyCommPort
        Dim result As Boolean = False

        If (portName IsNot Nothing) Then
            ' A case-sensitive prefix test. Nothing returns False.
            result = portName.StartsWith(BleCommportPrefixConst)
        End If

        Return result
    End Function

    Private Sub m_oUHFBle_OnDeviceFound(ByVal deviceId As ULong, ByVal deviceName As String) Handles _bleBroadcastListener.OnAdded
        Dim scannedDeviceInfo As New BluetoothLeDeviceInfo(deviceId, deviceName)
        Dim firePortEvent As Boolean = False
        SyncLock _currentDevicesLock
            ' List.Contains uses BluetoothLeDeviceInfo's Equals, so a device reported twice is
            ' listed and announced only once.
            If Not (_currentDevices.Contains(scannedDeviceInfo)) Then
                _currentDevices.Add(scannedDeviceInfo)
                firePortEvent = True
            End If
        End SyncLock
        ' The history list is updated before the event is raised, so
        ' BleDeviceInfoToConnectionString can always find the device and build a non-empty name.
        SyncLock _historyDevicesLock
            If Not (_historyDevices.Contains(scannedDeviceInfo)) Then
                _historyDevices.Add(scannedDeviceInfo)
            End If
        End SyncLock

        ' The event is raised after both locks are released, so handlers run without holding the
        ' list locks.
        If firePortEvent Then
            RaiseEvent OnPort(Me, IMSComm.CommPortEventConstants.comEvPlugin, Me.BleDeviceInfoToConnectionString(scannedDeviceInfo))
        End If
    End Sub

    Private Function IdToMac(ByVal id As ULong) As String
        Dim sb As New System.Text.StringBuilder
        ' Formats the value as at least 12 uppercase hex digits and then writes the first 12 as
        ' six colon-separated pairs. For example 0x001122334455 gives "00:11:22:33:44:55". A value
        ' wider than 48 bits produces more digits, and only the first 12 are used.
        Dim strId As String = id.ToString("X012")

        Dim i As Integer = 0
        Do
            sb.Append(strId, i, 2)

            ' A colon follows each pair except the one that starts at index 10, which ends the
            ' loop.
            If i < 10 Then
                sb.Append(":")
            Else
                Exit Do
            End If

            i += 2
        Loop

        Dim ret As String = sb.ToString

        Return ret
    End Function

    Private Sub m_oUHFBle_OnDeviceRemoved(ByVal deviceId As ULong, ByVal deviceName As String) Handles _bleBroadcastListener.OnRemoved
        Dim removedDeviceInfo As New BluetoothLeDeviceInfo(deviceId, deviceName)
        Dim firePortEvent As Boolean = False
        SyncLock _currentDevicesLock
            If _currentDevices.Contains(removedDeviceInfo) Then
                ' Only the current list loses the device. It stays in the history list, so its
                ' port name and number still resolve for the event below and for later connects.
                _currentDevices.Remove(removedDeviceInfo)
                firePortEvent = True
            End If
        End SyncLock

        If firePortEvent Then
            RaiseEvent OnPort(Me, IMSComm.CommPortEventConstants.comEvRemove, Me.BleDeviceInfoToConnectionString(removedDeviceInfo))
        End If
    End Sub


    Public Function Write(ByVal buffer As Byte(), ByVal offset As Int32, ByVal length As Int32) As Int32 Implements IMSComm.Write
        Dim bytesUsed As Integer = 0
        ' A null buffer, a non-positive length or a range that goes past the end of the buffer
        ' sends nothing and returns 0.
        If buffer IsNot Nothing _
                AndAlso length > 0 _
                AndAlso offset >= 0 _
                AndAlso (offset + length) <= buffer.Length Then

            ' The requested slice is copied into its own array because the device's Write takes a
            ' whole array.
            Dim sendBuffer As Byte() = New Byte(length - 1) {}
            Array.Copy(buffer, offset, sendBuffer, 0, length)
            Dim responseBuffer As Byte() = Nothing
            Dim ret As Boolean = _bleDevice?.Write(sendBuffer, responseBuffer)
            ' Returns the full length on success. If the device reports failure or there is no
            ' device object, the result is 0.
            If ret Then
                bytesUsed = length
            End If
        End If

        Return bytesUsed
    End Function


    Private Function Read(ByVal length As Integer) As Byte()
        Dim resultBuffer As Byte() = Nothing

        SyncLock _receiveBufferLock
            If (_receiveBufferCurrentLength > 0) Then
                ' When data is buffered, a request of 0 or more than the buffered count is reduced
                ' to the buffered count. For example, 0 with 10 bytes buffered becomes 10.
                If (length = 0) OrElse (length > _receiveBufferCurrentLength) Then
                    length = _receiveBufferCurrentLength
                End If
            End If
        End SyncLock

        If (length > 0) Then
            resultBuffer = New Byte(length - 1) {}
            If Me.Read(resultBuffer, 0, length) = 0 Then
                resultBuffer = Nothing
            End If
        End If

        Return resultBuffer
    End Function

    ''' <summary>
    ''' Bytes are taken from the front of the buffer in arrival order. The length is capped first by
    ''' the room left in the caller's buffer and then by the count buffered. For example, with 10
    ''' bytes buffered, a buffer of length 8, offset 2 and length 8, the length becomes 6 and the
    ''' remaining 4 bytes move to index 0.
    ''' </summary>
    Public Function Read(ByVal buffer() As Byte, ByVal offset As System.Int32, ByVal length As System.Int32) As System.Int32 Implements IMSComm.Read
        Dim bytesUsed As Integer = 0

        SyncLock _receiveBufferLock
            If (_receiveBufferCurrentLength > 0) Then
                If (offset + length) > buffer.Length Then
                    length = buffer.Length - offset
                End If

                If length > _receiveBufferCurrentLength Then
                    length = _receiveBufferCurrentLength
                End If

                Array.Copy(_receiveBuffer, 0, buffer, offset, length)
                _receiveBufferCurrentLength -= length

                ' Moves the unread bytes to the front so that the next read starts at index 0.
                Array.Copy(_receiveBuffer, length, _receiveBuffer, 0, _receiveBufferCurrentLength)
                bytesUsed = length
            End If
        End SyncLock

        Return bytesUsed
    End Function

    Private Sub m_oUHFBle_OnRawDataReceived(ByVal sender As Object, ByVal rawData As Byte())
        appendReceiveDataToBuffer(rawData.Length, rawData)
    End Sub

    Private Sub appendReceiveDataToBuffer(ByVal bytesToReceive As Int32, ByVal buffer As Byte())
        Dim fireOverrunEvent As Boolean = False
        Dim fireRecieveEvent As Boolean = False

        SyncLock _receiveBufferLock
            Try
                Dim bytesToAppend As Integer = bytesToReceive

                ' The buffer grows when the new data would fill it or go past its end. The new
                ' size is the old length plus the incoming count plus 1001. For example, with 4097
                ' bytes, 4000 used and 200 incoming, 4200 >= 4097 gives a new size of 5298.
                If ((_receiveBufferCurrentLength + (bytesToAppend)) >= _receiveBuffer.Length) Then
                    ReDim Preserve _receiveBuffer(_receiveBuffer.Length + bytesToAppend + 1000)
                End If

                If (bytesToAppend > 0) Then
                    Array.Copy(buffer, 0, _receiveBuffer, _receiveBufferCurrentLength, bytesToAppend)
                    _receiveBufferCurrentLength += bytesToAppend
                End If
            Catch ex As Exception
                ' Any exception while growing or copying is reported as an overrun through OnComm,
                ' not through OnError.
                fireOverrunEvent = True
            End Try

            ' The test runs after every append, so each packet that leaves the buffer at or above
            ' the threshold raises another receive event.
            If m_iRThreshold > 0 Then
                If (_receiveBufferCurrentLength >= m_iRThreshold) Then
                    fireRecieveEvent = True
                End If
            End If

        End SyncLock

        ' Both events are raised after the lock is released. CommEvent is set just before each
        ' event so the handler can read which one fired. When an overrun and a receive happen
        ' together, the overrun event comes first.
        If fireOverrunEvent Then
            Try
                m_iCommEvent = IMSComm.CommEventConstants.comEventOverrun
                RaiseEvent OnComm(Me)
            Catch ex As Exception
                fireOnError("BLEClientComm.appendReceiveDataToBuffer()", ex)
            End Try
        End If
        If fireRecieveEvent Then
            Try
                m_iCommEvent = IMSComm.CommEventConstants.comEvReceive
                RaiseEvent OnComm(Me)
            Catch ex As Exception
                fireOnError("BLEClientComm.appendReceiveDataToBuffer()", ex)
            End Try
        End If
    End Sub

    Private Sub m_oUHFBle_OnConnectionStatusChanged(ByVal isConnected As Boolean)
        If isConnected Then
            fireOnConnectStatusChanged(ConnectStatusConstants.Connected)
        Else
            fireOnConnectStatusChanged(ConnectStatusConstants.Disconnect)
        End If
    End Sub

    Protected Overridable Sub fireOnConnectStatusChanged(ByVal iStatus As ConnectStatusConstants)
        ' A status equal to the stored one raises nothing, and the initial state is Disconnect. So
        ' a disconnect report before any connection, or a repeated report, produces no event.
        If _connectionState = iStatus Then
            Return
        End If

        _connectionState = iStatus
        Try
            ' Only a change to Disconnect raises an event, and it reports the name that was copied
            ' when PortOpen was set to True. A change to Connected only updates the stored state.
            Select Case _connectionState
                Case ConnectStatusConstants.Disconnect
                    Dim commportString As String = Nothing
                    SyncLock _currentdPortNameLock
                        commportString = _currentdPortName
                    End SyncLock
                    RaiseEvent OnPort(Me, IMSComm.CommPortEventConstants.comEvRemoveClosed, commportString)
            End Select
        Catch ex As Exception
            fireOnError("BLEClientComm.fireOnConnectStatusChanged()", ex)
        End Try
    End Sub

    Friend Function GetBlePortInfo(ByVal connectiongString As String) As ScannedBleDeviceInfo
        ' The name must resolve through the history list. The device found is read at once without
        ' a check for Nothing.
        Dim targetBleDevice As BluetoothLeDeviceInfo = Me.FindBleInfoByEnumComportName(connectiongString)
        Dim resultBleDevice As New ScannedBleDeviceInfo(targetBleDevice.MacAddress, targetBleDevice.Name)
        Return resultBleDevice
    End Function

    Private Function BleDeviceInfoToConnectionString(ByVal bleDevice As BluetoothLeDeviceInfo) As String
        Dim result As String = String.Empty
        SyncLock _historyDevicesLock
            ' The number is the device's position in the history list plus one. For example, a
            ' third entry named Reader gives "BLE3-[Reader] (00:11:22:33:44:55)". A device not in
            ' the history list gives an empty string.
            If _historyDevices.Contains(bleDevice) Then
                Dim index As Integer = _historyDevices.IndexOf(bleDevice)
                index = index + 1
                result = String.Format("{0}{1}-[{2}] ({3})", BleCommportPrefixConst, index, bleDevice.Name, bleDevice.MacAddress)
            End If
        End SyncLock
        Return result
    End Function
End Class
End Namespace
