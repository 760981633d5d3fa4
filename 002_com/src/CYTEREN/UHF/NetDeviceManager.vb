' Discovers network devices on the local IPv4 networks by broadcasting a two-byte search command
' from every non-loopback IPv4 address and parsing the replies into a shared device list. A single
' NetDeviceManager, reached through Searcher, drives a Threading.Timer whose callback refreshes
' one NetDeviceFinder per local address, makes each finder broadcast, and ages out devices that
' have not replied within the time-to-live. Each finder owns a UDP socket with an asynchronous
' receive that re-arms itself; parsed replies come back through OnNewDevice, and the manager turns
' first sightings and expirations into OnDeviceEvent. Searching does nothing while Breaked is
' True, which is the state right after construction, so callers must set Breaked to False before
' devices are found. m_oDeviceList and m_oNetDeviceFinders double as lock objects shared by the
' timer thread, socket callbacks and callers.
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text
Imports System.Globalization

Namespace CYTEREN.UHF
''' <summary>
''' 網路裝置管理員
''' </summary>
<System.Diagnostics.DebuggerNonUserCode()> _
Public Class NetDeviceManager

    ''' <summary>
    ''' 單一實體
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared m_oCurrentManager As NetDeviceManager

    ''' <summary>
    ''' 廣播 Port 設定
    ''' </summary>
    ''' <remarks></remarks>
    Public Const BROADCAST_PORT As Integer = 65535

    ''' <summary>
    ''' 重新偵測時間間隔
    ''' </summary>
    ''' <remarks></remarks>
    Private Const SEARCH_DEVICE_INTERVAL As Integer = 1000

    ''' <summary>
    ''' 最小偵測時間間隔
    ''' </summary>
    ''' <remarks></remarks>
    Private Const SEARCH_DEVICE_MIN_INTERVAL As Integer = 100

    ''' <summary>
    ''' 設備資料存活時間
    ''' </summary>
    ''' <remarks></remarks>
    Private Const SEARCH_DEVICE_TIME_TO_LIVE As Integer = 5000

    ''' <summary>
    ''' 發現新設備的事件處理者
    ''' </summary>
    ''' <remarks></remarks>
    Private m_oOnNewDeviceHandler As New System.EventHandler(Of DeviceEventArg)(AddressOf Finder_OnNewDevice)

    ''' <summary>
    ''' 設備偵測逾時時間，若小於0則不逾時
    ''' </summary>
    ''' <remarks>以毫秒為單位</remarks>
    Private m_iSearchTimeout As Integer = NET_DEVICE_DETECT_COUNT_INFINITE

    ''' <summary>
    ''' 偵測時間間隔
    ''' </summary>
    ''' <remarks>以毫秒為單位</remarks>
    Private m_iSearchInterval As Integer = SEARCH_DEVICE_INTERVAL

    ''' <summary>
    ''' 設備存活時間
    ''' </summary>
    ''' <remarks>以毫秒為單位</remarks>
    Private m_iTimeToLive As Integer = SEARCH_DEVICE_TIME_TO_LIVE

    ''' <summary>
    ''' 每次查詢界面的時間間隔
    ''' </summary>
    ''' <remarks></remarks>
    Private m_oCheckNetDeviceInterval As New Timeout(SEARCH_DEVICE_INTERVAL)

    ''' <summary>
    ''' 重新偵測設備的時間控制
    ''' </summary>
    ''' <remarks></remarks>
    Private m_oReCheckDeviceTimeout As New Timeout(SEARCH_DEVICE_INTERVAL)

    ''' <summary>
    ''' 是否重新偵測設備的旗號
    ''' </summary>
    ''' <remarks></remarks>
    Private m_bIsReCheckDeviceList As Boolean

    ''' <summary>
    ''' 是否暫停偵測的旗號
    ''' </summary>
    ''' <remarks></remarks>
    Private m_bIsBreaked As Boolean = True

    ''' <summary>
    ''' 設備列表
    ''' </summary>
    ''' <remarks></remarks>
    Private m_oDeviceList As New NetDeviceInfoList

    ''' <summary>
    ''' 偵測裝置
    ''' </summary>
    ''' <remarks></remarks>
    Private m_oSearchTimer As Threading.Timer

    ''' <summary>
    ''' 偵測裝置的Call Back
    ''' </summary>
    ''' <remarks></remarks>
    Private m_oSearchTimerHandler As New System.Threading.TimerCallback(AddressOf TimerSearchDevices)

    ''' <summary>
    ''' 不逾時的偵測設備旗號
    ''' </summary>
    ''' <remarks></remarks>
    Private Const NET_DEVICE_DETECT_COUNT_INFINITE As Integer = -1

    ''' <summary>
    ''' 設備偵測的針對各介面的搜尋者
    ''' </summary>
    ''' <remarks></remarks>
    Private m_oNetDeviceFinders As New List(Of NetDeviceFinder)

    ''' <summary>
    ''' 預設繫結IPEndPoint
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly DefaultBindIPEndpoint As New System.Net.IPEndPoint(IPAddress.Any, 0)

    ''' <summary>
    ''' ReceiveEndPoint
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly ReceiveEndpoint As EndPoint = New IPEndPoint(IPAddress.Any, 0)

    ''' <summary>
    ''' 廣播IPEndPoint
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly BroadcastIPEndpoint As New System.Net.IPEndPoint(IPAddress.Broadcast, BROADCAST_PORT)

    ''' <summary>
    ''' 搜尋XCmdIPEndpoint
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared m_bSearchXCommands() As Byte = New Byte() {Asc("G"), Asc("X")}

    ''' <summary>
    ''' 保護模式的構造函式
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub New()
        ' The manager starts paused, so the timer created by Start() below ticks but every tick
        ' returns at once until a caller sets Breaked to False; CheckNetDeviceFinderList also
        ' exits early here, so no finders exist yet.
        m_bIsBreaked = True
        ' Start() resolves to Start(1000, -1): one search per second, no overall timeout, first
        ' tick after 1000 ms.
        Start()
    End Sub

    ''' <summary>
    ''' 是否暫停偵測
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Breaked() As Boolean
        Get
            ' True means the timer callback, the interface scan and the broadcast all return
            ' without doing anything.
            Return m_bIsBreaked
        End Get
        Set(ByVal value As Boolean)
            ' Any change of Breaked, in either direction, restarts the recheck timeout and raises
            ' the recheck flag, so CheckDeviceChanged will not expire devices until that timeout
            ' has passed; this gives devices a chance to answer again before stale entries are
            ' dropped.
            m_oReCheckDeviceTimeout.Reset()
            m_bIsReCheckDeviceList = True
            m_bIsBreaked = value
        End Set
    End Property

    ''' <summary>
    ''' 唯一實體
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property Searcher() As NetDeviceManager
        Get
            ' Created lazily on first access; the constructor immediately creates the search
            ' timer, so touching Searcher is enough to start the (paused) detection loop.
            If m_oCurrentManager Is Nothing Then
                m_oCurrentManager = New NetDeviceManager
            End If
            Return m_oCurrentManager
        End Get
    End Property

    ''' <summary>
    ''' 設備偵測時間間隔
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Interval() As Integer
        Get
            Return m_iSearchInterval
        End Get
    End Property

    ''' <summary>
    ''' 獲取偵測設備的逾時時間
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Timeout() As Integer
        Get
            ' -1 means the timer runs until Stop; any other value is the number of milliseconds
            ' after the last Start at which the timer stops itself.
            Return (m_iSearchTimeout)
        End Get
    End Property

    ''' <summary>
    ''' 設備存活時間
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TimeToLive() As Integer
        Get
            Return (m_iTimeToLive)
        End Get
        Set(ByVal value As Integer)
            ' The time-to-live is clamped to at least the 1000 ms search interval, e.g. setting
            ' 300 stores 1000 while setting 8000 stores 8000, so a device is never expired before
            ' it has had one search cycle to reply.
            If SEARCH_DEVICE_INTERVAL > value Then
                value = SEARCH_DEVICE_INTERVAL
            End If
            m_iTimeToLive = value
        End Set
    End Property

    ''' <summary>
    ''' 發現註銷設備事件
    ''' </summary>
    ''' <remarks></remarks>
    Public Event OnDeviceEvent As System.EventHandler(Of DeviceEventArg)

    ''' <summary>
    ''' 設備數量
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DeviceCount() As Integer
        Get
            Return (m_oDeviceList.Count)
        End Get
    End Property

    ''' <summary>
    ''' 獲取所有設備
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Devices() As NetDeviceInfo()
        Get
            ' Returns a new array copied under the list's own lock, so callers can enumerate it
            ' while the timer thread adds and removes devices.
            Return (m_oDeviceList.Devices)
        End Get
    End Property

    ''' <summary>
    ''' 以索引值獲取設備資訊
    ''' </summary>
    ''' <param name="Index">索引值</param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Devices(ByVal Index As Integer) As NetDeviceInfo
        Get
            ' An index outside 0 to Count - 1 yields Nothing instead of an exception.
            Return (m_oDeviceList.Devices(Index))
        End Get
    End Property

    ''' <summary>
    ''' 搜尋者發現設備的處理
    ''' </summary>
    ''' <param name="sender">事件發起者</param>
    ''' <param name="e">事件參數</param>
    ''' <remarks></remarks>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub Finder_OnNewDevice(ByVal sender As Object, ByVal e As DeviceEventArg)
        ' Runs on a finder's socket callback thread for every parsed reply; it refreshes or adds
        ' the entry in m_oDeviceList and reports only first sightings to OnDeviceEvent listeners.
        Dim oDevice As NetDeviceInfo
        Dim bIsExists As Boolean = False

        SyncLock m_oDeviceList
        If m_oDeviceList IsNot Nothing Then
            For Each oDevice In m_oDeviceList
                ' Devices are matched by Compare, i.e. by the ID built from the MAC address; every
                ' device whose MAC could not be parsed has ID 0 and so matches any other such
                ' device.
                If NetDeviceInfo.Compare(oDevice, e.DeviceInfo) = 0 Then
                    '已存在的設備，更新設備資訊
                    SyncLock m_oDeviceList
                        ' The old entry is replaced by the freshly parsed one rather than edited,
                        ' because NetDeviceInfo is read-only; the new object carries a new
                        ' TimeTicks, which is what keeps the device from expiring in
                        ' CheckDeviceChanged. The inner SyncLock takes the same lock already held,
                        ' which Monitor allows on the same thread.
                        With m_oDeviceList
                            If .Contains(oDevice) Then
                                .Remove(oDevice)
                            End If
                            .Add(e.DeviceInfo)
                        End With
                    End SyncLock
                    bIsExists = True
                    ' Leaving the loop right after Remove and Add keeps the enumeration from
                    ' continuing over the modified list.
                    Exit For
                End If
            Next
        End If

        ' Adding the new device inside the same lock as the search means two replies arriving
        ' together cannot both miss each other and add duplicates.
        If Not bIsExists Then
            '新的設備
            m_oDeviceList.Add(e.DeviceInfo)
        End If
        End SyncLock

        ' The event is raised after the lock is released so handlers can read Devices or
        ' DeviceCount without waiting on it; sender is the finder that received the reply and
        ' e.IsRemoved is False.
        If Not bIsExists Then
            Try
                RaiseEvent OnDeviceEvent(sender, e)
            Catch oEx As Exception
                ' A handler exception is logged and swallowed so it cannot break the socket's
                ' receive loop.
                Debug.Print("Finder_OnNewDevice - " & oEx.ToString)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' 設備偵測
    ''' </summary>
    ''' <param name="stateInfo">TimerSearchArgs結構物件</param>
    ''' <remarks></remarks>
    Private Sub TimerSearchDevices(ByVal stateInfo As Object)
        ' While paused the tick is skipped but the timer keeps running, so clearing Breaked
        ' resumes searching on the next tick without calling Start.
        If m_bIsBreaked = True Then
            Exit Sub
        End If
        ' The state object is the TimerSearchArgs created together with the timer; it holds the
        ' manager and the tick count at which that timer was created.
        Dim oArgs As TimerSearchArgs = TryCast(stateInfo, TimerSearchArgs)
        If oArgs IsNot Nothing Then
            With oArgs
                Dim iTimeout As Integer
                Dim bIsTimeout As Boolean = False

                ' Example: Start(5000, 10) sets the timeout to 5000; if the timer was created at
                ' tick 20000 and this tick runs at 25200, the difference 5200 exceeds 5000 and the
                ' timer stops. With the timeout at -1 the check is skipped entirely.
                iTimeout = CInt(.Timeout)
                If NET_DEVICE_DETECT_COUNT_INFINITE <> iTimeout Then
                    '不是無限Timer時
                    If Math.Abs(Environment.TickCount - CInt(.Ticks)) > iTimeout Then
                        bIsTimeout = True
                    End If
                End If
                '是無限Timer 或者是未逾時
                Try
                    With .NetDeviceMgr
                        If bIsTimeout = True Then
                            '逾時的處理
                            m_oSearchTimer.Change(NET_DEVICE_DETECT_COUNT_INFINITE, NET_DEVICE_DETECT_COUNT_INFINITE)
                            Debug.Print("TimerSearchDevices is Stop")
                            ' One last expiry pass runs after the final tick so devices that
                            ' stopped replying during the search are still reported as removed.
                            .CheckDeviceChanged()
                        Else
                            ' Not timed out: refresh the interface list, broadcast, and expire
                            ' stale devices.
                            .SendSearchCommand()
                        End If
                    End With
                Catch oEx As Exception
                    ' Exceptions are logged here because an unhandled exception on a
                    ' Threading.Timer callback would end the process.
                    Debug.Print("TimerSearchDevices Error: " & oEx.ToString)
                End Try
            End With
        End If
    End Sub

    ''' <summary>
    ''' 檢查本機網路介面列表並依據變化更新搜尋者列表
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CheckNetDeviceFinderList(ByVal bIsForce As Boolean)
        ' Rebuilds the per-address finder list so it follows the machine's current IPv4 addresses;
        ' skipped entirely while paused.
        If m_bIsBreaked = True Then
            Exit Sub
        End If

        ' Without force, the interfaces are re-enumerated only when m_oCheckNetDeviceInterval
        ' reports its 1000 ms interval has passed, even though SendSearchCommand calls this on
        ' every tick; Start passes True to scan immediately.
        If bIsForce = True OrElse m_oCheckNetDeviceInterval.IsTimeout = True Then
            Dim oNewNetDeviceFinders As New System.Collections.Generic.List(Of NetDeviceFinder)
            Dim oOldNetDeviceFindersToRemove As New System.Collections.Generic.List(Of NetDeviceFinder)
            Dim oFinder As NetDeviceFinder
            SyncLock m_oNetDeviceFinders
                ' The current finders are copied as removal candidates; every candidate whose IP
                ' is still present is taken out of the copy, so whatever remains afterwards
                ' belongs to addresses that disappeared.
                oOldNetDeviceFindersToRemove = New List(Of NetDeviceFinder)(m_oNetDeviceFinders)
            End SyncLock
            '取得網路介面卡實體
            Dim oInterfaces() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces
            If oInterfaces IsNot Nothing Then
                For Each oInterface In oInterfaces
                    Dim oProperty As IPInterfaceProperties
                    Dim oAddress As UnicastIPAddressInformation
                    Dim oIPAddress As IPAddress
                    Dim bIsExists As Boolean

                    '一個介面卡的多個IP
                    oProperty = oInterface.GetIPProperties
                    For Each oAddress In oProperty.UnicastAddresses
                        oIPAddress = oAddress.Address
                        ' Only non-loopback IPv4 unicast addresses get a finder; IPv6 addresses
                        ' are skipped because the search is an IPv4 broadcast.
                        If IPAddress.IsLoopback(oIPAddress) = False Then
                            If AddressFamily.InterNetwork = oIPAddress.AddressFamily Then
                                '一個有用的IP (IPV4)

                                '檢查舊有的搜尋者清單，移除相同者
                                bIsExists = False
                                ' Comparing with Object.Equals uses IPAddress value equality, so
                                ' the same address on a later scan matches the existing finder,
                                ' which is kept as is along with its socket and the status it was
                                ' created with.
                                For Each oFinder In oOldNetDeviceFindersToRemove
                                    If True = Object.Equals(oFinder.IP, oIPAddress) Then
                                        ' Removing from the list being enumerated is followed
                                        ' immediately by Exit For, so the enumerator is not
                                        ' advanced afterwards.
                                        oOldNetDeviceFindersToRemove.Remove(oFinder)
                                        bIsExists = True
                                        Exit For
                                    End If
                                Next
                                If False = bIsExists Then
                                    '是新的IP
                                    Debug.Print("New Interface: " & oIPAddress.ToString)
                                    ' The finder binds its own address on port 65535, the same
                                    ' port the broadcast is sent to, and receives the two command
                                    ' bytes "GX" together with the interface's status at this
                                    ' moment.
                                    Dim oBindIPEndpoint As New System.Net.IPEndPoint(oIPAddress, BROADCAST_PORT)
                                    oFinder = New NetDeviceFinder(oBindIPEndpoint, m_bSearchXCommands, oInterface.OperationalStatus)

                                    '將新的IP搜尋者增加到新的搜尋者清單
                                    AddHandler oFinder.OnNewDevice, m_oOnNewDeviceHandler
                                    oNewNetDeviceFinders.Add(oFinder)
                                End If
                            End If
                        End If
                    Next
                Next

                ' Removals and additions are applied under the finder lock so SendSearchCommand
                ' and Stop never see a half-updated list.
                SyncLock m_oNetDeviceFinders
                    '已是舊有了的IP，不需要再在新的搜尋者清單中
                    '將移除不存在的搜尋者
                    While (0 < oOldNetDeviceFindersToRemove.Count)
                        oFinder = oOldNetDeviceFindersToRemove(0)
                        oOldNetDeviceFindersToRemove.Remove(oFinder)
                        ' The socket is closed before the handler is detached; its pending receive
                        ' then ends with no bytes and is not re-armed.
                        oFinder.StopSearching()
                        RemoveHandler oFinder.OnNewDevice, m_oOnNewDeviceHandler

                        With m_oNetDeviceFinders
                            If .Contains(oFinder) Then
                                .Remove(oFinder)
                            End If
                        End With

                        Debug.Print("Remove Interface: " & oFinder.IP.ToString)
                    End While

                    ' New finders are added to the live list even when their interface is not Up;
                    ' they stay idle until a later rescan replaces them, since the status of a
                    ' kept finder is not refreshed.
                    While (0 < oNewNetDeviceFinders.Count)
                        '增加所有新IP
                        oFinder = oNewNetDeviceFinders(0)
                        oNewNetDeviceFinders.Remove(oFinder)
                        m_oNetDeviceFinders.Add(oFinder)

                        ' StartSearching opens the socket, starts receiving and sends the first
                        ' broadcast at once instead of waiting for the next tick.
                        If OperationalStatus.Up = oFinder.Status Then
                            '介面可用時才開始搜尋
                            oFinder.StartSearching()
                        End If
                    End While
                End SyncLock
            End If
            ' The interval restarts only after a scan that actually ran, forced or not.
            With m_oCheckNetDeviceInterval
                .Reset()
            End With
        End If
    End Sub

    ''' <summary>
    ''' 開始搜尋設備
    ''' </summary>
    ''' <param name="iTimeout">搜尋逾時時間</param>
    ''' <param name="iDetectCount">設備偵測次數，小於等於1代表不逾時</param>
    ''' <remarks></remarks>
    Public Sub Start(ByVal iTimeout As Integer, ByVal iDetectCount As Integer)
        '檢查本機介面
        Call CheckNetDeviceFinderList(True)

        ' Splits the timeout into a per-search interval. With more than one detection, e.g.
        ' Start(5000, 10), the interval is 5000 / 10 = 500 ms and the timer stops after 5000 ms;
        ' Start(0, 10) keeps the default 1000 ms with no stop. With a count of 1 or less, e.g.
        ' Start(3000, 1), the whole timeout becomes the interval (3000 ms) and the timer never
        ' stops.
        Dim iSearchInterval As Integer

        '計算搜尋時間間隔與逾時時間
        If 1 < iDetectCount Then
            '需要搜尋的次數大於一，
            '所以設定搜尋時間為一秒
            iSearchInterval = SEARCH_DEVICE_INTERVAL
            If iTimeout > 0 Then
                '平均每次搜尋的時間間隔
                iSearchInterval = CInt(CDbl(iTimeout) / CDbl(iDetectCount))
            End If
        Else
            '只要搜尋一次，
            '所以設定搜尋時間為所有時間
            iSearchInterval = iTimeout
            '逾時被忽略，對於搜尋一次無意義
            iTimeout = NET_DEVICE_DETECT_COUNT_INFINITE
        End If

        ' Example: Start(5000, 100) gives 50 ms and Start(0) gives 0 ms; both are raised to 100 ms
        ' so broadcasts do not flood the network.
        If SEARCH_DEVICE_MIN_INTERVAL > iSearchInterval Then
            '防止太快的搜尋
            iSearchInterval = SEARCH_DEVICE_MIN_INTERVAL
        End If

        ' The timeout is stored on the manager because TimerSearchArgs reads it back on every
        ' tick.
        m_iSearchTimeout = iTimeout
        m_iSearchInterval = iSearchInterval

        ' The first tick always comes after 1000 ms regardless of the interval; later ticks follow
        ' m_iSearchInterval.
        If m_oSearchTimer Is Nothing Then
            '開始偵測設備
            m_oSearchTimer = New Threading.Timer(m_oSearchTimerHandler, New TimerSearchArgs(Me), SEARCH_DEVICE_INTERVAL, m_iSearchInterval)
        Else
            '已在偵測設備，重新設定偵測時間
            SyncLock m_oNetDeviceFinders
                ' An existing timer is disposed and replaced rather than changed, so the new
                ' TimerSearchArgs restarts the timeout measurement from this call.
                If m_oSearchTimer IsNot Nothing Then
                    m_oSearchTimer.Dispose()
                    m_oSearchTimer = New Threading.Timer(m_oSearchTimerHandler, New TimerSearchArgs(Me), SEARCH_DEVICE_INTERVAL, m_iSearchInterval)
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' 開始搜尋設備
    ''' </summary>
    ''' <param name="iInterval">搜尋時間</param>
    ''' <remarks></remarks>
    Public Sub Start(ByVal iInterval As Integer)
        ' Passing -1 as the count puts this overload on the single-search branch, so iInterval
        ' becomes the tick period and no overall timeout applies, e.g. Start(2000) ticks every
        ' 2000 ms until Stop.
        Call Start(iInterval, NET_DEVICE_DETECT_COUNT_INFINITE)
    End Sub

    ''' <summary>
    ''' 開始搜尋設備
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Start()
        ' Default search: one tick per second with no timeout.
        Call Start(SEARCH_DEVICE_INTERVAL)
    End Sub

    ''' <summary>
    ''' 裝置變更檢查
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CheckDeviceChanged()
        ' Removes devices whose last reply is older than the time-to-live and raises OnDeviceEvent
        ' with IsRemoved True for each; called from every search tick, from the timeout tick and
        ' from Stop.
        If 0 >= m_oDeviceList.Count Then
            '已偵測不到設備
            Exit Sub
        End If
        ' After Breaked was changed, expiry is held back until m_oReCheckDeviceTimeout elapses;
        ' the flag is cleared only on the first call after that.
        If m_bIsReCheckDeviceList = True Then
            '停止設備檢查時間內，不移除設備
            If m_oReCheckDeviceTimeout.IsTimeout = True Then
                m_bIsReCheckDeviceList = False
            Else
                Exit Sub
            End If
        End If

        ' Works on a copy so devices can be removed from the live list, and events raised, while
        ' the socket threads keep adding replies.
        Dim oAllDeviceList As New NetDeviceInfoList
        SyncLock m_oDeviceList
            oAllDeviceList.AddRange(m_oDeviceList)
        End SyncLock
        While 0 < oAllDeviceList.Count
            Dim oCommPort As NetDeviceInfo = oAllDeviceList(0)
            oAllDeviceList.Remove(oCommPort)


            ' Example: with the default 5000 ms time-to-live, a device last refreshed at tick
            ' 10000 is removed on a check at tick 15500 because 5500 > 5000, but kept at tick
            ' 14000.
            If Math.Abs(Environment.TickCount - oCommPort.TimeTicks) > m_iTimeToLive Then
                SyncLock m_oDeviceList
                    m_oDeviceList.Remove(oCommPort)
                End SyncLock
                Try
                    ' Disconnect only clears the device's connected flag; the event then tells
                    ' listeners the device is gone, with the manager as sender.
                    oCommPort.Disconnect()
                    RaiseEvent OnDeviceEvent(Me, New DeviceEventArg(oCommPort, True))
                Catch oEx As Exception
                    Debug.Print("CheckDeviceChanged: " & oEx.ToString)
                End Try
            End If
        End While
    End Sub

    ''' <summary>
    ''' 發送搜尋命令
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SendSearchCommand()
        ' One search cycle per timer tick: refresh the finder list at most once per interval,
        ' broadcast from every finder, then drop expired devices.
        If m_bIsBreaked = True Then
            Exit Sub
        End If
        Dim oCheckIPs As New System.Collections.Generic.List(Of NetDeviceFinder)

        CheckNetDeviceFinderList(False)
        SyncLock m_oNetDeviceFinders
            For Each oInfo As NetDeviceFinder In m_oNetDeviceFinders
                ' Each finder sends only if its socket is open and its interface was Up; replies
                ' arrive later on the finders' receive callbacks, not here.
                Call oInfo.SendBroadcastSearchCommand()
            Next
        End SyncLock

        ' Expiry runs right after broadcasting, so a device is judged on replies from earlier
        ' cycles, which is why the time-to-live is kept at least one interval long.
        CheckDeviceChanged()
    End Sub

    ''' <summary>
    ''' 停止搜尋設備
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub [Stop]()
        ' Stop takes the finder lock so it cannot interleave with the timer replacement in Start
        ' or the finder update in CheckNetDeviceFinderList.
        SyncLock m_oNetDeviceFinders
            If m_oSearchTimer IsNot Nothing Then
                '中止偵測設備
                With m_oSearchTimer
                    ' Ticks are disabled before disposal, and the field is set to Nothing so the
                    ' next Start creates a fresh timer instead of replacing one.
                    .Change(NET_DEVICE_DETECT_COUNT_INFINITE, NET_DEVICE_DETECT_COUNT_INFINITE)
                    .Dispose()
                End With
                m_oSearchTimer = Nothing
            End If
            ' Every finder's socket is closed and its handler detached, so no further replies
            ' reach m_oDeviceList; the next Start rebuilds them from the current interfaces.
            While (0 < m_oNetDeviceFinders.Count)
                Dim oFinder As NetDeviceFinder = m_oNetDeviceFinders(0)
                m_oNetDeviceFinders.Remove(oFinder)
                oFinder.StopSearching()
                RemoveHandler oFinder.OnNewDevice, m_oOnNewDeviceHandler
            End While
        End SyncLock
        ' Devices are not cleared here; CheckDeviceChanged only drops those already older than the
        ' time-to-live, and it still defers while the recheck flag is pending.
        CheckDeviceChanged()
    End Sub

    ''' <summary>
    ''' 網路設備資訊
    ''' </summary>
    ''' <remarks></remarks>
    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("{ToString()}")> _
    Public Class NetDeviceInfo
        ''' <summary>
        ''' 識別號碼
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly ID As Long

        ''' <summary>
        ''' ROM序號
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly ROMNumber As String

        ''' <summary>
        ''' 設備名稱
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly DeviceName As String

        ''' <summary>
        ''' 設備IP設定是否透過DHCP取得
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly IsIPFromDhcp As Boolean

        ''' <summary>
        ''' 設備取得到的其他資訊
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly InfoData As String

        ''' <summary>
        ''' 設備裝置完成資料接收的時刻
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly TimeTicks As Integer

        ''' <summary>
        ''' 通訊埠資訊
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly CommPort As NetCommPort

        ''' <summary>
        ''' Starts from the parsed reply and is only ever turned off, by Disconnect, when the
        ''' manager expires the device.
        ''' </summary>
        Private m_bIsConnected As Boolean

        ''' <summary>
        ''' 相等比較的常數-皆沒有數值
        ''' </summary>
        ''' <remarks></remarks>
        Private Const COMPARE_ALL_NOTHING As Integer = 0

        ''' <summary>
        ''' 相等比較的常數-A沒有數值
        ''' </summary>
        ''' <remarks></remarks>
        Private Const COMPARE_A_IS_NOTHING As Integer = -1

        ''' <summary>
        ''' 相等比較的常數-B沒有數值
        ''' </summary>
        ''' <remarks></remarks>
        Private Const COMPARE_B_IS_NOTHING As Integer = 1

        ''' <summary>
        ''' 相等比較的常數-皆有數值
        ''' </summary>
        ''' <remarks></remarks>
        Private Const COMPARE_ALL_NOT_NOTHING As Integer = 2

        ''' <summary>
        ''' 設定設備資訊
        ''' </summary>
        ''' <param name="oMACAddress">設備地址</param>
        ''' <param name="szROMNumber">設備ROM序號</param>
        ''' <param name="szDeviceName">設備名稱</param>
        ''' <param name="bIsIPFromDhcp">IP位置是否DHCP取得</param>
        ''' <param name="bIsConnected">是否通訊中</param>
        ''' <param name="iProtocolType">通訊協定(TCP/UDP)</param>
        ''' <param name="oIPAddress">IP地址</param>
        ''' <param name="iPort">連接埠</param>
        ''' <param name="szInfoData">設備資訊</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal oMACAddress As PhysicalAddress _
                       , ByVal szROMNumber As String _
                       , ByVal szDeviceName As String _
                       , ByVal bIsIPFromDhcp As Boolean _
                       , ByVal bIsConnected As Boolean _
                       , ByVal iProtocolType As ProtocolType _
                       , ByVal oIPAddress As IPAddress _
                       , ByVal iPort As Integer _
                       , ByVal szInfoData As String _
                       )

            ' All fields are read-only, so a newer reply for the same device is stored as a new
            ' NetDeviceInfo rather than by updating this one.
            Me.ROMNumber = szROMNumber
            Me.DeviceName = szDeviceName
            Me.IsIPFromDhcp = bIsIPFromDhcp
            Me.m_bIsConnected = bIsConnected

            Me.InfoData = szInfoData

            Dim AddressBytes() As Byte
            Dim lID As Long

            lID = 0
            ' Without a MAC address the ID stays 0.
            If (oMACAddress IsNot Nothing) Then
                AddressBytes = oMACAddress.GetAddressBytes
                ' The 6 MAC bytes are zero-padded to the 8 bytes ToInt64 needs; e.g.
                ' 00-11-22-33-44-55 becomes 00 11 22 33 44 55 00 00, which on a little-endian
                ' machine reads as 0x0000554433221100.
                Array.Resize(AddressBytes, 8)
                lID = BitConverter.ToInt64(AddressBytes, 0)
            End If
            Me.ID = lID

            ' Connection details (name, address, port, MAC, TCP or UDP) are handed to a
            ' NetCommPort built here for each reply.
            Me.CommPort = New NetCommPort(szDeviceName, oIPAddress, iPort, oMACAddress, iProtocolType)
            ' Environment.TickCount at parse time is the timestamp CheckDeviceChanged measures the
            ' time-to-live from.
            Me.TimeTicks = Environment.TickCount

        End Sub

        ''' <summary>
        ''' 是否通訊中
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsConnected() As Boolean
            Get
                Return m_bIsConnected
            End Get
        End Property

        ''' <summary>
        ''' 斷線
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Disconnect()
            ' Only the flag is changed; IsConnected then reports False and ToString(True) omits
            ' "Connected".
            m_bIsConnected = False
        End Sub

        ''' <summary>
        ''' 判斷數值是否有值
        ''' </summary>
        ''' <param name="oObjA">數值物件1</param>
        ''' <param name="oObjB">數值物件2</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function CompareNothing(ByVal oObjA As Object, ByVal oObjB As Object) As Integer
            ' Classifies a pair by which sides are Nothing: both Nothing gives 0, only A gives -1,
            ' only B gives 1, neither gives 2 so the caller knows to compare values.
            Dim iResult As Integer = COMPARE_ALL_NOTHING
            If (oObjA Is Nothing) Then
                If (oObjB IsNot Nothing) Then
                    iResult = COMPARE_A_IS_NOTHING
                End If
            ElseIf (oObjB Is Nothing) Then
                iResult = COMPARE_B_IS_NOTHING
            Else
                iResult = COMPARE_ALL_NOT_NOTHING
            End If
            Return (iResult)
        End Function

        ''' <summary>
        ''' 比較是否兩個網路設備資訊相等
        ''' </summary>
        ''' <param name="oNetDeviceInfoA">NetDeviceInfo Object 1</param>
        ''' <param name="oNetDeviceInfoB">NetDeviceInfo Object 2</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function Compare(ByVal oNetDeviceInfoA As NetDeviceInfo, ByVal oNetDeviceInfoB As NetDeviceInfo) As Integer
            ' Orders by ID like a comparer: 0 when equal or both Nothing, -1 when A sorts first, 1
            ' when B does; a Nothing side sorts before any instance.
            Dim iRet As Integer = NetDeviceInfo.CompareNothing(oNetDeviceInfoA, oNetDeviceInfoB)
            Dim lDistance As Long

            If (COMPARE_ALL_NOT_NOTHING = iRet) Then
                '判斷數值
                lDistance = oNetDeviceInfoA.ID - oNetDeviceInfoB.ID
                iRet = COMPARE_ALL_NOTHING
                If (lDistance > 0) Then
                    iRet = COMPARE_B_IS_NOTHING
                ElseIf (lDistance < 0) Then
                    iRet = COMPARE_A_IS_NOTHING
                End If
            End If
            Return (iRet)
        End Function

        ''' <summary>
        ''' 解析X指令的返回資料
        ''' </summary>
        ''' <param name="oIPAddress">設備地址</param>
        ''' <param name="szInfo">設備資料字串</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ParseCommandXInfo(ByVal oIPAddress As IPAddress, ByVal szInfo As String) As NetDeviceInfo
            Dim oNetDeviceInfo As NetDeviceInfo = Nothing
            Const CHAR_COMMAND_KEY_1 As String = "G"
            Const CHAR_COMMAND_KEY_2 As String = "A"
            Const BYTE_LENGTH_ADDR As Integer = 6
            Const LENGTH_SECTION As Integer = 6
            Const CHAR_SPLIT_SECTION As String = "/"
            Const CHAR_SPLIT_ADDR As String = "."
            If (Nothing Is szInfo) Then
                'do nothing
            ElseIf (szInfo.StartsWith(CHAR_COMMAND_KEY_1 & CHAR_COMMAND_KEY_2)) Then
                '符合裝置格式

                Dim bIsReady As Boolean = False
                Dim szSections() As String

                ' The two prefix characters are dropped before splitting, so section 0 is the
                ' address.
                szSections = Split(szInfo.Substring(2), CHAR_SPLIT_SECTION)
                ' Sections beyond the sixth are allowed and ignored.
                If (szSections.Length >= LENGTH_SECTION) Then
                    '符合設備資料要求的字串長度
                    Dim szRawAddress() As String = Split(szSections(0), CHAR_SPLIT_ADDR)
                    ' Exactly six address parts are required, one per MAC byte.
                    If (szRawAddress.Length = BYTE_LENGTH_ADDR) Then
                        '符合IP地址要求的字串長度
                        Dim oSB As New System.Text.StringBuilder
                        Dim iPort As Integer = 0
                        Dim szROMNumber As String
                        Dim szDeviceName As String
                        Dim bIsConnected As Boolean = False
                        Dim bIsIPFromDhcp As Boolean = False
                        Dim iProtocolType As ProtocolType = ProtocolType.Tcp
                        Dim szSectionSConfiguration As String

                        For iFor As Integer = 0 To BYTE_LENGTH_ADDR - 1
                            ' Each part is parsed as hexadecimal into iPort, which is reused here
                            ' as a scratch value before it holds the real port; the first part
                            ' that fails leaves bIsReady False and skips all later steps.
                            bIsReady = Integer.TryParse(szRawAddress(iFor), NumberStyles.HexNumber, Nothing, iPort)
                            If False = bIsReady Then
                                Exit For
                            ElseIf 0 > iPort OrElse 255 < iPort Then
                                '超過Byte範圍
                                bIsReady = False
                                Exit For
                            Else
                                With oSB
                                    If iFor > 0 Then
                                        .Append("-")
                                    End If
                                    ' Each byte is written as two upper-case hex digits joined by
                                    ' "-", e.g. the part "a" becomes "0A", which is the form
                                    ' PhysicalAddress.Parse is given below.
                                    .Append(iPort.ToString("X").PadLeft(2, "0"c))
                                End With
                            End If
                        Next

                        If bIsReady = True Then
                            '取TCP/UDP Port資訊
                            bIsReady = Integer.TryParse(szSections(1), iPort)
                        End If

                        If bIsReady = True Then
                            '取其他資訊
                            szSectionSConfiguration = szSections(2)
                            ' The code is read at positions 3 and 4, so anything shorter than 5
                            ' characters is rejected.
                            If szSectionSConfiguration.Length < 5 Then
                                bIsReady = False
                            Else
                                ' "U" at position 3 selects UDP; any other character leaves the
                                ' default TCP.
                                If "U"c = szSectionSConfiguration(3) Then
                                    iProtocolType = ProtocolType.Udp
                                End If
                                ' Position 3 also sets DHCP: any character other than "*" there
                                ' marks the address as DHCP-assigned.
                                If Not ("*"c = szSectionSConfiguration(3)) Then
                                    bIsIPFromDhcp = True
                                End If
                                ' Position 4 other than "*" marks the device as connected.
                                If Not ("*"c = szSectionSConfiguration(4)) Then
                                    bIsConnected = True
                                End If
                            End If
                        End If

                        If bIsReady = True Then
                            '取裝置名稱與ROM序號
                            szROMNumber = szSections(4)
                            szDeviceName = szSections(5)

                            Dim oMACAddress As PhysicalAddress = Nothing
                            Try
                                ' A MAC that PhysicalAddress.Parse rejects does not reject the
                                ' reply; the device is built with no MAC and therefore ID 0.
                                oMACAddress = PhysicalAddress.Parse(oSB.ToString)
                            Catch ex As Exception
                                oMACAddress = Nothing
                            End Try

                            ' The complete reply text is kept as InfoData.
                            oNetDeviceInfo = New NetDeviceInfo(oMACAddress _
                                                           , szROMNumber _
                                                           , szDeviceName _
                                                           , bIsIPFromDhcp _
                                                           , bIsConnected _
                                                           , iProtocolType _
                                                           , oIPAddress _
                                                           , iPort _
                                                           , szInfo _
                                                           )
                        End If
                    End If
                End If
            End If
            Return (oNetDeviceInfo)
        End Function

        ''' <summary>
        ''' 解析X指令的返回資料
        ''' </summary>
        ''' <param name="oEndPoint">設備終端地址</param>
        ''' <param name="szInfo">設備資料字串</param>
        ''' <returns></returns>
        ''' <remarks>以IPV4為基礎的解析器</remarks>
        Public Shared Function ParseCommandXInfo(ByVal oEndPoint As EndPoint, ByVal szInfo As String) As NetDeviceInfo
            ' Endpoints that are not IPEndPoint give a Nothing address, and parsing still goes
            ' ahead.
            Dim oIPEndPoint As IPEndPoint = TryCast(oEndPoint, IPEndPoint)
            Dim oIPAddress As IPAddress = Nothing
            If oIPEndPoint IsNot Nothing Then
                oIPAddress = oIPEndPoint.Address
            End If
            Return (ParseCommandXInfo(oIPAddress, szInfo))
        End Function

        ''' <summary>
        ''' 回傳目前設備資訊的字串
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function ToString() As String
            ' The short form: just the comm port text, without the DHCP and connected flags.
            Return (Me.ToString(False))
        End Function

        ''' <summary>
        ''' 回傳目前設備資訊的字串
        ''' </summary>
        ''' <param name="bIsAllInfo">是否回傳所有資訊</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Function ToString(ByVal bIsAllInfo As Boolean) As String
            ' Builds the comm port text and, when bIsAllInfo is True, appends the flags inside
            ' square brackets.
            Dim oSB As New System.Text.StringBuilder
            Dim oSBBody As New System.Text.StringBuilder
            Dim oCommPort As NetCommPort = Me.CommPort
            Dim shPosition As Integer

            If True = bIsAllInfo Then
                With oSB
                    If Me.IsIPFromDhcp = True Then
                        .Append("DHCP")
                    End If
                    If Me.IsConnected = True Then
                        ' Flags are joined with ", ", giving "DHCP", "Connected" or "DHCP,
                        ' Connected".
                        If 0 < .Length Then
                            .Append(", ")
                        End If
                        .Append("Connected")
                    End If
                End With
            End If

            With oSBBody
                .Append(oCommPort.CommPort)

                If 0 < oSB.Length Then
                    ' If the comm port text already ends in "]", the flags go inside that bracket:
                    ' "X[Y]" becomes "X[Y, DHCP]"; otherwise "X" becomes "X[DHCP]". With no flags
                    ' the text is returned as is.
                    shPosition = .Length - 1
                    If "]"c = .Chars(shPosition) Then
                        .Remove(shPosition, 1)
                        .Append(", ")
                    Else
                        .Append("["c)
                    End If

                    .Append(oSB)

                    .Append("]"c)
                End If
            End With

            Return (oSBBody.ToString())
        End Function
    End Class

    ''' <summary>
    ''' 設備資訊清單類別
    ''' </summary>
    ''' <remarks></remarks>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Class NetDeviceInfoList
        Inherits System.Collections.Generic.List(Of NetDeviceManager.NetDeviceInfo)

        ''' <summary>
        ''' 獲取所有設備
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Devices() As NetDeviceInfo()
            Get
                ' Locks on the list itself, the same object the manager locks when it changes
                ' m_oDeviceList, so the copy is consistent; any exception during the copy yields
                ' Nothing instead of an array.
                Dim oDevices() As NetDeviceInfo
                SyncLock Me
                    Try
                        oDevices = MyBase.ToArray
                    Catch ex As Exception
                        oDevices = Nothing
                    End Try
                End SyncLock
                Return (oDevices)
            End Get
        End Property

        ''' <summary>
        ''' 以索引值獲取設備資訊
        ''' </summary>
        ''' <param name="Index">索引值</param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Devices(ByVal Index As Integer) As NetDeviceInfo
            Get
                Dim oDeviceInfo As NetDeviceInfo = Nothing

                SyncLock Me
                    Try
                        ' Out-of-range indexes, e.g. -1 or Count, return Nothing rather than
                        ' throwing.
                        If (0 <= Index AndAlso Me.Count > Index) Then
                            oDeviceInfo = MyBase.Item(Index)
                        End If
                    Catch ex As Exception
                        oDeviceInfo = Nothing
                    End Try
                End SyncLock
                Return (oDeviceInfo)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' 傳遞網路設備事件的參數
    ''' </summary>
    ''' <remarks></remarks>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Class DeviceEventArg
        Inherits System.EventArgs


        ''' <summary>
        ''' 是否設備已註銷
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly IsRemoved As Boolean

        ''' <summary>
        ''' 設備資訊
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly DeviceInfo As NetDeviceInfo

        ''' <summary>
        ''' 新設備事件的參數
        ''' </summary>
        ''' <param name="oDeviceInfo">新完成註冊的設備資訊</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal oDeviceInfo As NetDeviceInfo, ByVal bIsRemoved As Boolean)
            ' IsRemoved is False for a newly found device and True when the manager expired it.
            IsRemoved = bIsRemoved
            Me.DeviceInfo = oDeviceInfo
        End Sub
    End Class

    ''' <summary>
    ''' 設備搜尋者
    ''' </summary>
    ''' <remarks></remarks>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Class NetDeviceFinder

        ''' <summary>
        ''' 搜尋裝置所透過的本地端(支援廣播者)
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly BindIPEndpoint As IPEndPoint


        ''' <summary>
        ''' 設備連接狀態現況
        ''' </summary>
        ''' <remarks></remarks>
        Public Status As OperationalStatus

        ''' <summary>
        ''' Sockets搜尋裝置命令
        ''' </summary>
        ''' <remarks></remarks>
        Private m_bCommands() As Byte

        ''' <summary>
        ''' 設備偵測用Socket通道
        ''' </summary>
        ''' <remarks></remarks>
        Private m_oUdpSocket As System.Net.Sockets.Socket

        ''' <summary>
        ''' 接收事件的回呼處理者
        ''' </summary>
        ''' <remarks></remarks>
        Private m_oUdpReceiveHandler As New System.AsyncCallback(AddressOf UdpAsyncReceiver)

        ''' <summary>
        ''' Buffer讀取設備資料
        ''' </summary>
        ''' <remarks></remarks>
        Private m_oReceiveBuffer As UdpReceiveBuffer = Nothing

        ''' <summary>
        ''' 發現新設備的事件
        ''' </summary>
        ''' <remarks></remarks>
        Public Event OnNewDevice As System.EventHandler(Of DeviceEventArg)

        ''' <summary>
        ''' 建構子
        ''' </summary>
        ''' <param name="oBindIPEndPoint">繫結端點</param>
        ''' <param name="bSearchCommands">搜尋指令集</param>
        ''' <param name="iStatus">連線狀態</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal oBindIPEndPoint As IPEndPoint, ByVal bSearchCommands() As Byte, ByVal iStatus As OperationalStatus)
            ' The command array is kept by reference; it is the shared "GX" bytes of the manager.
            ' The socket is not created until StartSearching.
            m_bCommands = bSearchCommands
            Me.BindIPEndpoint = oBindIPEndPoint
            Me.Status = iStatus

        End Sub

        ''' <summary>
        ''' IP位置
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IP() As IPAddress
            Get
                ' The local address this finder is bound to, used by the manager to match finders
                ' to the current interface addresses.
                Return (Me.BindIPEndpoint.Address)
            End Get
        End Property

        ''' <summary>
        ''' 開始搜尋
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function StartSearching() As Boolean
            ' Returns True only when this call created the socket; if the socket already existed
            ' it still starts a receive and broadcasts but returns False. Nothing happens while
            ' the machine reports no network available.
            Dim bIsReady As Boolean = False
            '檢查目前的網路上線狀態
            If True = NetworkInterface.GetIsNetworkAvailable Then
                '有網路上線的狀態，可以開始搜尋

                'Socket通道
                If m_oUdpSocket Is Nothing Then
                    '如果Socket通道尚未開啟，就先開啟Socket通道
                    If Me.BindIPEndpoint IsNot Nothing Then
                        Dim oSocket As Socket = Nothing
                        Try
                            ' A UDP datagram socket in the bound address's family, which is IPv4
                            ' since the manager creates finders only for IPv4 addresses.
                            oSocket = New Socket(Me.BindIPEndpoint.AddressFamily, SocketType.Dgram, ProtocolType.Udp)

                            With oSocket
                                ' ReuseAddress is set before Bind so finders on different local
                                ' addresses, and other programs, can share port 65535;
                                ' EnableBroadcast is needed before SendTo can target
                                ' 255.255.255.255.
                                .SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
                                .Bind(Me.BindIPEndpoint)
                                .EnableBroadcast = True
                            End With

                            ' Replies are read into a 512-byte buffer; a datagram longer than that
                            ' fails the receive.
                            m_oReceiveBuffer = New UdpReceiveBuffer(oSocket, 512)
                            m_oUdpSocket = oSocket
                            bIsReady = True
                        Catch ex As Exception
                            Debug.Print("StartSearching - " + ex.ToString)
                            If (oSocket IsNot Nothing) Then
                                ' On a failed bind the half-made socket is closed, the field stays
                                ' Nothing, and the method returns False.
                                oSocket.Close()
                            End If
                        End Try
                    End If
                End If
                '開始讀取資料命令
                If m_oUdpSocket IsNot Nothing Then
                    ' The receive is started before the first broadcast so replies to it are not
                    ' missed.
                    BeginRead()
                    SendBroadcastSearchCommand()
                End If
            End If

            Return bIsReady
        End Function

        ''' <summary>
        ''' 停止搜尋
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub StopSearching()
            ' Setting the field to Nothing is what ends the receive loop: the pending callback
            ' sees Nothing and does not call BeginRead again.
            If m_oUdpSocket IsNot Nothing Then
                '關閉通道
                m_oUdpSocket.Close()
                m_oUdpSocket = Nothing
            End If
        End Sub

        ''' <summary>
        ''' 送出廣播命令
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub SendBroadcastSearchCommand()
            Try
                If m_oUdpSocket IsNot Nothing Then
                    If m_bCommands IsNot Nothing Then
                        ' Nothing is sent unless the socket is open, a command is set and the
                        ' interface was Up when the finder was created; send errors are logged,
                        ' not thrown.
                        If OperationalStatus.Up = Me.Status Then
                            m_oUdpSocket.SendTo(m_bCommands, BroadcastIPEndpoint)
                        End If
                    End If
                End If
            Catch ex As Exception
                Debug.Print("SendBroadcastXCmd - " + ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' 開始讀取資料
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub BeginRead()
            ' Starts one asynchronous receive into the cleared buffer; the buffer object is passed
            ' as state so the callback can read its data and sender.
            If Me.m_oUdpSocket Is Nothing Then
                'do nothing
            ElseIf Me.m_oReceiveBuffer Is Nothing Then
                'do nothing
            Else
                Try
                    With Me.m_oReceiveBuffer
                        .Clear()
                        ' A local variable is passed because BeginReceiveFrom takes the endpoint
                        ' by reference, so the shared ReceiveEndpoint field is not reassigned.
                        Dim oEP As EndPoint = ReceiveEndpoint
                        m_oUdpSocket.BeginReceiveFrom(.Buffer, 0, .Length, SocketFlags.None, oEP, m_oUdpReceiveHandler, Me.m_oReceiveBuffer)
                    End With
                Catch ex As Exception
                    Debug.Print("BeginRead - " + ex.ToString)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' 非同步接收的回呼
        ''' </summary>
        ''' <param name="ar">非同步結果</param>
        ''' <remarks></remarks>
        <System.Diagnostics.DebuggerNonUserCode()> _
        Private Sub UdpAsyncReceiver(ByVal ar As IAsyncResult)

            ' Completes one receive, turns a parseable reply into an OnNewDevice event, then
            ' starts the next receive, giving one pending receive at a time for as long as the
            ' socket field is set.
            If m_oUdpSocket IsNot Nothing Then
                Dim bytesReceived As Integer
                Dim udpbuffer As UdpReceiveBuffer

                Try
                    '存取物件
                    udpbuffer = CType(ar.AsyncState, UdpReceiveBuffer)

                    ' Receive failures, including the one caused by closing the socket, come back
                    ' as 0 bytes, which skips parsing but still reaches BeginRead.
                    bytesReceived = udpbuffer.EndReceiveFrom(m_oUdpSocket, ar)

                    If bytesReceived > 0 Then
                        Dim szResult As String
                        Dim oNewDevice As NetDeviceInfo

                        ' The reply is decoded with the system default code page before parsing.
                        szResult = System.Text.Encoding.Default.GetString(udpbuffer.Buffer, 0, bytesReceived)
                        ' The device address comes from the datagram's sender, not from the reply
                        ' text.
                        oNewDevice = NetDeviceInfo.ParseCommandXInfo(udpbuffer.IP, szResult)
                        If oNewDevice IsNot Nothing Then
                            ' The event is raised on this socket callback thread; the manager's
                            ' handler adds or refreshes the device there.
                            RaiseEvent OnNewDevice(Me, New DeviceEventArg(oNewDevice, False))

                            Debug.Print("Udp: [" & Me.BindIPEndpoint.Address.ToString & "]: " & oNewDevice.ToString & vbNewLine & oNewDevice.InfoData)
                        End If

                    End If
                Catch ex As Exception
                    Debug.Print("UdpAsyncReceiver - " + ex.ToString)
                End Try
                '重新開始接收資料
                BeginRead()

            End If
        End Sub

        ''' <summary>
        ''' UDP接收資料的Buffer
        ''' </summary>
        ''' <remarks></remarks>
        <System.Diagnostics.DebuggerNonUserCode()> _
        Private Class UdpReceiveBuffer

            ''' <summary>
            ''' 擁有者
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly Owner As Object

            ''' <summary>
            ''' Buffer的內容
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly Buffer() As Byte

            ''' <summary>
            ''' 來源端IPEndPoint
            ''' </summary>
            ''' <remarks></remarks>
            Private m_oRemoteIPEndPoint As IPEndPoint

            ''' <summary>
            ''' 接收端的緩衝區
            ''' </summary>
            ''' <param name="oOwner">物件擁有者</param>
            ''' <param name="iLength">可容納的資料長度</param>
            ''' <remarks></remarks>
            Public Sub New(ByVal oOwner As Object, ByVal iLength As Integer)
                ' Owner holds the socket the buffer was created for.
                Owner = oOwner
                ' ReDim takes the upper bound, so a length of 512 gives indexes 0 to 511.
                ReDim Buffer(iLength - 1)
            End Sub

            ''' <summary>
            ''' Ends the receive started by BeginRead, records the sender's endpoint for IP, and
            ''' returns the byte count; a Nothing socket or any exception gives 0 and leaves the
            ''' previous sender in place.
            ''' </summary>
            Public Function EndReceiveFrom(ByVal oUdpSocket As Socket, ByVal ar As IAsyncResult) As Integer
                Dim iBytesReceived As Integer = 0
                Dim oRemoteEp As EndPoint

                ' EndReceiveFrom fills in the endpoint by reference, so a fresh IPv4 placeholder
                ' is passed each time.
                oRemoteEp = New IPEndPoint(IPAddress.Any, 0)
                Try
                    If (Nothing Is oUdpSocket) Then
                        'do nothing
                    Else
                        iBytesReceived = oUdpSocket.EndReceiveFrom(ar, oRemoteEp)
                        m_oRemoteIPEndPoint = CType(oRemoteEp, IPEndPoint)
                    End If
                Catch ex As Exception
                    'Return length 0
                    iBytesReceived = 0
                End Try
                Return (iBytesReceived)
            End Function

            ''' <summary>
            ''' Buffer的內容數量
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public ReadOnly Property Length() As Integer
                Get
                    ' Returns 0 if the buffer array is Nothing, so Clear and BeginRead work
                    ' without a null check.
                    Dim iLength As Integer = 0
                    If (Me.Buffer IsNot Nothing) Then
                        iLength = Me.Buffer.Length
                    End If
                    Return (iLength)
                End Get
            End Property

            ''' <summary>
            ''' 來源端EndePoint
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public ReadOnly Property RemoteIPEndPoint() As IPEndPoint
                Get
                    Return (m_oRemoteIPEndPoint)
                End Get
            End Property

            ''' <summary>
            ''' 來源端IPAddress
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public ReadOnly Property IP() As IPAddress
                Get
                    ' Nothing until a receive has completed.
                    Dim ipAddress As IPAddress = Nothing
                    If (RemoteIPEndPoint IsNot Nothing) Then
                        ipAddress = RemoteIPEndPoint.Address
                    End If
                    Return (ipAddress)
                End Get
            End Property

            ''' <summary>
            ''' 清除數值
            ''' </summary>
            ''' <remarks></remarks>
            Public Sub Clear()
                ' Zeroes the whole buffer before each receive so bytes from a longer earlier reply
                ' do not remain past the new data.
                Dim iLength As Integer

                iLength = Me.Length
                If iLength > 0 Then
                    Array.Clear(Me.Buffer, 0, iLength)
                End If
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' 偵測設備的Callback Arguments
    ''' </summary>
    ''' <remarks></remarks>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Class TimerSearchArgs
        ''' <summary>
        ''' 設備管理員實體
        ''' </summary>
        ''' <remarks></remarks>
        Public NetDeviceMgr As NetDeviceManager

        ''' <summary>
        ''' 開始時間
        ''' </summary>
        ''' <remarks></remarks>
        Public Ticks As Integer

        ''' <summary>
        ''' 逾時時間
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Timeout() As Integer
            Get
                ' Reads the manager's current timeout on every tick instead of copying it, while
                ' Ticks stays fixed at the moment this object was created.
                Return (NetDeviceMgr.Timeout)
            End Get
        End Property

        Public Sub New(ByVal oNetDeviceMgr As NetDeviceManager)
            Me.NetDeviceMgr = oNetDeviceMgr
            ' The tick count at timer creation is the start point TimerSearchDevices measures the
            ' timeout from; Start creates a new instance with each timer, restarting the
            ' measurement.
            Me.Ticks = Environment.TickCount

        End Sub
    End Class

End Class
End Namespace
