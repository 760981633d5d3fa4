Imports System.IO
Imports System.Reflection
Imports System.Timers

Namespace com.cyteren
''' <summary>
''' The BLE listener is reached only through reflection, so when the plug-in DLL is absent Start and
''' Stop do nothing and no device is ever reported.
''' </summary>
Friend Class BleScanner

    ''' <summary>
    ''' One entry per device key, holding the one-shot timer that ends the device's presence.
    ''' </summary>
    Private Class DeviceData
        Public Property TimeOutTimer As Timer = Nothing
        Public Property MacAddressInUlong As ULong = Nothing
        Public Property Name As String = String.Empty
    End Class

    ''' <summary>
    ''' Raised once per new key, while the dictionary lock is held, so handlers delay further
    ''' discovery callbacks until they return.
    ''' </summary>
    Public Event OnAdded As Action(Of ULong, String)
    Public Event OnRemoved As Action(Of ULong, String)
    Private _allDevicesLock As Object = New Object()
    ''' <summary>
    ''' Keyed by the decimal address text followed by the name, so one address seen under two names
    ''' makes two entries; for example, 123 with "R1" gives "123R1".
    ''' </summary>
    Private _allDevices As New Dictionary(Of String, DeviceData)
    ''' <summary>
    ''' These stay Nothing when the plug-in file is missing.
    ''' </summary>
    Private _bleDeviceAdListener As Object = Nothing
    Private _bleDeviceAdListenerType As Type = Nothing
    Private _startMethod As MethodInfo = Nothing
    Private _stopMethod As MethodInfo = Nothing

    Public Sub New()
        ' The plug-in is looked for next to the executing assembly, not in the working directory.
        Dim curDllLocation As String = System.Reflection.Assembly.GetExecutingAssembly().Location
        Dim curDllDir As String = Path.GetDirectoryName(curDllLocation)
        Dim bleDllLocation As String = curDllDir + "\CYTEREN.UHFBle.dll"
        If File.Exists(bleDllLocation) Then
            Dim bleDll As Assembly = Assembly.LoadFile(curDllDir + "\CYTEREN.UHFBle.dll")
            _bleDeviceAdListenerType = bleDll.GetType("wup.ble.BleDeviceAdListener")
            _bleDeviceAdListener = Activator.CreateInstance(_bleDeviceAdListenerType)

            Dim eventInfo As EventInfo = _bleDeviceAdListenerType.GetEvent("OnFound")
            ' Binds by name to the private OnFoundDevice, so that method's (ULong, String)
            ' signature must stay compatible with the OnFound event's delegate type.
            Dim handler As [Delegate] = [Delegate].CreateDelegate(eventInfo.EventHandlerType, Me, "OnFoundDevice")
            eventInfo.AddEventHandler(_bleDeviceAdListener, handler)

            _startMethod = _bleDeviceAdListenerType.GetMethod("Start")
            _stopMethod = _bleDeviceAdListenerType.GetMethod("Stop")

            ' Narrows advertisements to the given service UUID through the listener's Filter
            ' field, but only if that field's type offers AddServiceUuid.
            Dim fi As FieldInfo = _bleDeviceAdListenerType.GetField("Filter")
            Dim fValue As Object = fi.GetValue(_bleDeviceAdListener)
            Dim mi As MethodInfo = fi.FieldType.GetMethod("AddServiceUuid")
            If Not mi Is Nothing Then
                mi.Invoke(fValue, New Object() {New Guid("0000fff0-0000-1000-8000-00805f9b34fb")})
            End If
        End If
    End Sub

    Public Sub Start()
        ' Any exception from the listener is swallowed, so a failed start leaves the scanner idle
        ' without notice.
        Try
            If Not _startMethod Is Nothing Then
                _startMethod.Invoke(_bleDeviceAdListener, Nothing)
            End If
        Catch
        End Try
    End Sub

    Public Sub [Stop]()
        Try
            If Not _stopMethod Is Nothing Then
                _stopMethod.Invoke(_bleDeviceAdListener, Nothing)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Called by the plug-in for each advertisement: a new key raises OnAdded and starts a 3000 ms
    ''' timer, while a known key restarts it, so a device is removed only after 3 s with no
    ''' advertisement.
    ''' </summary>
    Private Sub OnFoundDevice(ByVal macAddressInUlong As ULong, ByVal name As String)
        Dim key As String = macAddressInUlong.ToString() + name
        SyncLock _allDevicesLock
            If Not _allDevices.ContainsKey(key) Then
                RaiseEvent OnAdded(macAddressInUlong, name)
                Dim tmp As New Timer()
                Dim di As New DeviceData()
                di.TimeOutTimer = tmp
                di.MacAddressInUlong = macAddressInUlong
                di.Name = name
                _allDevices(key) = di
                tmp.Interval = 3000
                ' With AutoReset False, the timer fires once per Start.
                tmp.AutoReset = False
                AddHandler tmp.Elapsed, Sub(ByVal s As Object, ByVal e As ElapsedEventArgs)
                                            ' Reports OnRemoved with the stored address and name
                                            ' after taking the entry out of the dictionary.
                                            Dim tmp2 As DeviceData = Nothing
                                            SyncLock _allDevicesLock
                                                If Not _allDevices.TryGetValue(key, tmp2) OrElse tmp2.TimeOutTimer IsNot s OrElse tmp2.TimeOutTimer.Enabled Then
                                                    Return
                                                End If
                                                CType(s, Timer).Stop()
                                                _allDevices.Remove(key)
                                            End SyncLock
                                            RaiseEvent OnRemoved(tmp2.MacAddressInUlong, tmp2.Name)
                                        End Sub
                tmp.Start()
            Else
                ' Stop followed by Start restarts the countdown from the full 3000 ms.
                _allDevices(key).TimeOutTimer.Stop()
                _allDevices(key).TimeOutTimer.Start()
            End If
        End SyncLock
    End Sub
End Class

End Namespace
