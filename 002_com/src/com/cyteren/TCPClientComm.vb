Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Threading

Namespace com.cyteren
    ''' <summary>
    ''' Wraps one TCP socket behind the IMSComm serial-port members. Connecting goes through
    ''' AsyncConnectTo and EndAsyncConnect, and both end in UpdateConnection. UpdateConnection
    ''' installs the socket, starts a 500 ms TimerCheckConnection loop and arms the receive chain.
    ''' Received bytes flow through EndAsyncReceive into the m_bRxBuffer FIFO, which Read and Input
    ''' drain. m_szCommLock guards the socket swap, and m_szTimerCheckConnectionSyncObject guards
    ''' the status and the reconnect logic.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    <System.Diagnostics.DebuggerDisplay("PortOpen: {PortOpen}, CommPort: {CommPort}")>
    Friend Class TCPClientComm
        Inherits System.ComponentModel.Component
        Implements IMSComm


        ''' <summary>
        ''' OnComm is raised from appendReceiveDataToBuffer for overrun and receive-threshold
        ''' events. OnPort is raised for device plugin, device removal and comEvRemoveClosed when
        ''' the active link is given up.
        ''' </summary>
        Public Event OnComm As IMSComm.OnCommEventHandler Implements IMSComm.OnComm
        Public Event OnPort As IMSComm.OnPortEventHandler Implements IMSComm.OnPort

        ''' <summary>
        ''' Every caught exception in this class is reported here, with a source string naming the
        ''' method, instead of being thrown to the caller.
        ''' </summary>
        Public Event OnError As OnErrorHandler
        Public Event OnReceive As OnReceiveHandler

        ''' <summary>
        ''' Raised only when the status really changes, because fireOnConnectStatusChanged compares
        ''' against m_iConnectStatus first.
        ''' </summary>
        Public Event OnConnectStatusChanged As OnConnectStatusChangedHandler
        Enum ConnectStatusConstants
            Disconnect = 0
            Connecting = 1
            Connected = 2
        End Enum
        Delegate Sub OnReceiveHandler(sender As Object, iBytesToReceive As Integer, bBuffer() As Byte)
        Delegate Sub OnConnectStatusChangedHandler(ByVal sender As Object, ByVal iStatus As ConnectStatusConstants, ByVal szConnectTo As String)
        Delegate Sub OnErrorHandler(ByVal sender As Object, ByVal source As String, ByVal e As Exception)
        ''' <summary>
        ''' Last status reported through fireOnConnectStatusChanged. CloseAndReOpen only attempts a
        ''' reconnect when this is Connected, and SetReOpenPort only arms a reopen in that state.
        ''' </summary>
        Private m_iConnectStatus As ConnectStatusConstants = ConnectStatusConstants.Disconnect
        ''' <summary>
        ''' Set by the AsyncConnectTo call that starts a connect and cleared in EndAsyncConnect, or
        ''' at once when no connect was started. While it is True, the PortOpen setter refuses to
        ''' connect.
        ''' </summary>
        Private m_bIsConnecting As Boolean
        ''' <summary>
        ''' The live socket. Close and CloseAndReOpen take it out under m_szCommLock before closing
        ''' it, so other threads read Nothing rather than a socket being torn down.
        ''' </summary>
        Private m_oComm As Socket = Nothing
        Private ReadOnly m_szCommLock As String = New String("Comm".ToCharArray())
        ''' <summary>
        ''' Set when a socket error reports NotConnected or ConnectionReset. The next
        ''' TimerCheckConnection tick then closes the port and raises comEvRemoveClosed rather than
        ''' retrying.
        ''' </summary>
        Private m_bIsDisconnectedException As Boolean
        Private Enum CheckDisconnectedSource
            CheckIsConnected
            BeginRead
            EndAsyncReceive
        End Enum
        ''' <summary>
        ''' When False, CloseAndReOpen still tears the socket down but never tries to connect again.
        ''' </summary>
        Private m_bIsAutoReconnectOnce As Boolean = True
        ''' <summary>
        ''' The four callbacks are created once in the parameterless constructor and reused for
        ''' every Begin call. m_oEndReceive also serves as the lock object for m_bRxBuffer and
        ''' m_iRxBufferCount.
        ''' </summary>
        Private ReadOnly m_oEndConnect As AsyncCallback = Nothing
        Private ReadOnly m_oEndDisconnect As AsyncCallback = Nothing
        Private ReadOnly m_oEndSend As AsyncCallback = Nothing
        Private ReadOnly m_oEndReceive As AsyncCallback = Nothing

        <System.Diagnostics.DebuggerNonUserCode()>
        Sub New(ByVal container As System.ComponentModel.IContainer)
            Me.New()
            If container Is Nothing Then
            Else
                container.Add(Me)
            End If
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()>
        Public Sub New(ByVal oTcpClient As TcpClient)
            Me.New()
            If oTcpClient Is Nothing Then
            Else
                m_oComm = oTcpClient.Client
                Dim oCommPort As NetCommPort
                With m_oComm.RemoteEndPoint
                    oCommPort = NetCommPort.Parse("TCP:" & .ToString())
                End With
                m_oCommPort = oCommPort
                m_oDelayUpdateConnectionTimer = New Threading.Timer(m_oDelayUpdateConnectionHandler, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
                m_oDelayUpdateConnectionTimer.Change(0, System.Threading.Timeout.Infinite)
            End If
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()>
        Sub New()
            m_oEndConnect = New AsyncCallback(AddressOf EndAsyncConnect)
            m_oEndDisconnect = New AsyncCallback(AddressOf EndAsyncDisconnect)
            m_oEndSend = New AsyncCallback(AddressOf EndAsyncSend)
            m_oEndReceive = New AsyncCallback(AddressOf EndAsyncReceive)
            m_oNetDeviceMgr = com.cyteren.NetDeviceManager.Searcher
            m_oKeepAlive = New TCPKeepAlive()
            m_bIsAutoReconnectOnce = True
        End Sub


        ''' <summary>
        ''' Exceptions thrown by OnError handlers are swallowed, so reporting an error can never
        ''' raise a second error into the caller's path.
        ''' </summary>
        Protected Overridable Sub fireOnError(ByVal source As String, ByVal e As Exception)
            Try
                RaiseEvent OnError(Me, source, e)
            Catch err As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Sorts socket errors. NotConnected and ConnectionReset mark the link as lost. TimedOut
        ''' arms a reopen, except when it comes from CheckIsConnected, whose zero-wait poll is only
        ''' a probe. All other codes change nothing.
        ''' </summary>
        Private Sub CheckIsDisconnectedException(ByVal iSource As CheckDisconnectedSource, ByVal oSocketException As SocketException)
            If oSocketException Is Nothing Then Return
            Select Case oSocketException.SocketErrorCode
                Case SocketError.NotConnected, SocketError.ConnectionReset
                    m_bIsDisconnectedException = True
                Case SocketError.TimedOut
                    If CheckDisconnectedSource.CheckIsConnected <> iSource Then
                        SetReOpenPort()
                    End If
            End Select
        End Sub
        ''' <summary>
        ''' Callers hold m_szCommLock, so the timer is never replaced while another thread is
        ''' disposing it.
        ''' </summary>
        Private Sub DisposeKeepAliveTimer()
            Try
                If (Not m_oKeepAliveTimer Is Nothing) Then
                    m_oKeepAliveTimer.Dispose()
                End If
                m_oKeepAliveTimer = Nothing
            Catch ex As Exception
                fireOnError("TCPClientComm.DisposeKeepAliveTimer()", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Clears the reopen flag first, so a TimerCheckConnection tick cannot reconnect a port the
        ''' caller is closing. When no socket exists it returns without raising a Disconnect status.
        ''' Otherwise it shuts the socket down, reports Disconnect, and then waits 200 ms and forces
        ''' a garbage collection.
        ''' </summary>
        Public Sub Close()
            m_bIsPortReOpen = False
            Dim oComm As Socket
            SyncLock m_szCommLock
                DisposeKeepAliveTimer()
                oComm = m_oComm
                m_oComm = Nothing
            End SyncLock
            If oComm Is Nothing Then Return
            Try
                If (Not oComm Is Nothing) Then
                    With oComm
                        If .Connected Then
                            .Shutdown(SocketShutdown.Both)
                        End If
                        .Close()
                    End With
                End If
            Catch ex As Exception
                fireOnError("TCPClientComm.Close()", ex)
            End Try
            fireOnConnectStatusChanged(ConnectStatusConstants.Disconnect)
            Try
                System.Threading.Thread.Sleep(200)
                GC.Collect()
            Catch ex As Exception
                fireOnError("TCPClientComm.Close()", ex)
            End Try
        End Sub


        ''' <summary>
        ''' Matches the socket's address family to the port's IP, so an IPv6 address gets an IPv6
        ''' socket. With no port given, it defaults to IPv4.
        ''' </summary>
        Private Function NewSocket(ByVal oCommPort As NetCommPort) As Socket
            Dim iAddressFamily As AddressFamily = AddressFamily.InterNetwork
            If oCommPort IsNot Nothing Then
                iAddressFamily = oCommPort.IP.AddressFamily
            End If
            Dim oSocket = New Socket(iAddressFamily, SocketType.Stream, ProtocolType.Tcp)
            Return oSocket
        End Function
        Public Property IsAutoReconnectOnce As Boolean
            Get
                Return m_bIsAutoReconnectOnce
            End Get
            Set(ByVal value As Boolean)
                m_bIsAutoReconnectOnce = value
            End Set
        End Property
        ''' <summary>
        ''' Runs on the timer thread and also on I/O threads after socket errors. It only acts while
        ''' a socket exists. It drops the socket and clears the lost-link flag, then blocks in a
        ''' synchronous Connect to the same port, but only when auto-reconnect is on and the last
        ''' status was Connected. On success the new socket goes through UpdateConnection. On
        ''' failure after a Connected state it raises comEvRemoveClosed.
        ''' </summary>
        Private Sub CloseAndReOpen()
            If (Not m_oComm Is Nothing) Then
                Dim oComm As Socket
                SyncLock m_szCommLock
                    oComm = m_oComm
                    m_oComm = Nothing
                    m_bIsDisconnectedException = False
                End SyncLock
                If oComm Is Nothing Then Return

                If (Not oComm Is Nothing) Then
                    Try
                        With oComm
                            If .Connected Then
                                .Shutdown(SocketShutdown.Both)
                            End If
                            .Close()
                        End With
                    Catch ex As Exception
                        fireOnError("TCPClientComm.Close()", ex)
                    End Try
                End If
                Try
                    System.Threading.Thread.Sleep(200)
                    GC.Collect()
                Catch ex As Exception
                    fireOnError("TCPClientComm.Sleep()", ex)
                End Try

                Dim iConnectStatus As ConnectStatusConstants
                Dim bIsConnected As Boolean
                ' TimerCheckConnection already holds this lock when it calls here. SyncLock is
                ' reentrant on the same thread, so that path does not block, while I/O-thread
                ' callers wait for any running check.
                SyncLock m_szTimerCheckConnectionSyncObject
                    iConnectStatus = m_iConnectStatus
                    ' Auto-reconnect turned off: nothing is reconnected, and the shared line below
                    ' still clears the reopen flag.
                    If m_bIsAutoReconnectOnce = False Then
                    ElseIf ConnectStatusConstants.Connected = iConnectStatus Then
                        oComm = NewSocket(m_oCommPort)
                        With m_oCommPort
                            Try
                                oComm.Connect(.AddressName, .Port)
                                bIsConnected = oComm.Connected
                                If bIsConnected Then
                                    m_bIsPortReOpen = False
                                Else
                                    oComm.Close()
                                End If
                            Catch ex As Exception
                                bIsConnected = False
                                oComm.Close()
                                fireOnError("TCPClientComm.Connect()", ex)
                            End Try
                        End With
                    Else
                        m_bIsPortReOpen = False
                    End If
                    ' The reopen request is consumed on every path, so each armed reopen leads to
                    ' at most one connect attempt here. TimerCheckConnection rearms it or gives
                    ' up.
                    m_bIsPortReOpen = False
                End SyncLock
                If bIsConnected Then
                    UpdateConnection(oComm, m_oCommPort)
                Else
                    If ConnectStatusConstants.Connected = iConnectStatus Then
                        fireCommPortRemoveClosedEvent()
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' The compare and the store happen under the lock, and the event is raised outside it so
        ''' handlers cannot hold up the check timer. For example, Connected reported twice raises
        ''' one event, while Connecting followed by Connected raises two.
        ''' </summary>
        Protected Overridable Sub fireOnConnectStatusChanged(ByVal iStatus As ConnectStatusConstants)
            Dim bIsChanged As Boolean = False
            SyncLock m_szTimerCheckConnectionSyncObject
                If iStatus <> m_iConnectStatus Then
                    m_iConnectStatus = iStatus
                    bIsChanged = True
                End If
            End SyncLock
            If bIsChanged Then
                Try
                    RaiseEvent OnConnectStatusChanged(Me, iStatus, m_oCommPort.ToString)
                Catch ex As Exception
                    fireOnError("TCPClientComm.fireOnConnectStatusChanged()", ex)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Records when the reopen was armed. TimerCheckConnection gives up once more than
        ''' RE_OPEN_PORT_TRY_TIME ms have passed since this tick without reconnecting.
        ''' </summary>
        Private Sub SetReOpenPort()
            If m_iConnectStatus = ConnectStatusConstants.Connected Then
                m_bIsPortReOpen = True
                m_iReOpenTryTicks = TickCountSpan.TickCount31
            End If
        End Sub
        Public Sub AsyncConnect(ByVal oNetCommPort As NetCommPort)
            AsyncConnectTo(oNetCommPort, ConnectToPortInfo.ConnectHostTypeConstants.Auto)
        End Sub
        ''' <summary>
        ''' Chooses how to reach the port and starts a non-blocking connect. It returns the
        ''' ConnectToPortInfo passed to BeginConnect, or Nothing when there was nothing to connect
        ''' to or starting failed. PortOpen depends on that Nothing to stop retrying.
        ''' </summary>
        Private Function AsyncConnectTo(ByVal oNetCommPort As NetCommPort, _
                                        ByVal iHostType As ConnectToPortInfo.ConnectHostTypeConstants) As ConnectToPortInfo
            Dim oConnectToPortInfo As ConnectToPortInfo = Nothing
            Dim bToConnect As Boolean
            SyncLock m_szCommLock
                If Not m_bIsConnecting Then
                    m_bIsConnecting = True
                    bToConnect = True
                End If
            End SyncLock
            Dim oComm As Socket = Nothing
            Try
                ' Any existing socket is closed and the receive FIFO emptied, so bytes from an old
                ' link never mix with the new one.
                Close()
                m_bIsPortReOpen = False
                m_bIsDisconnectedException = False
                oComm = NewSocket(oNetCommPort)
                m_iRxBufferCount = 0

                Dim szHost As String
                With oNetCommPort
                    szHost = .Name
                    ' With no IP set (IPAddress.Any), a name is required. Auto becomes Name, and
                    ' an explicit IP request becomes Empry. With a real IP, Auto becomes IP, and
                    ' Name without a name becomes Empry. For example, Any plus a name with Auto
                    ' resolves to Name and connects by host name.
                    If Object.Equals(.IP, IPAddress.Any) Then
                        If szHost Is Nothing Then
                            iHostType = ConnectToPortInfo.ConnectHostTypeConstants.Empry
                        Else
                            Select Case iHostType
                                Case ConnectToPortInfo.ConnectHostTypeConstants.IP
                                    iHostType = ConnectToPortInfo.ConnectHostTypeConstants.Empry
                                Case ConnectToPortInfo.ConnectHostTypeConstants.Auto
                                    iHostType = ConnectToPortInfo.ConnectHostTypeConstants.Name
                            End Select

                        End If
                    Else
                        If (iHostType = ConnectToPortInfo.ConnectHostTypeConstants.Auto) Then
                            iHostType = ConnectToPortInfo.ConnectHostTypeConstants.IP
                        ElseIf (iHostType = ConnectToPortInfo.ConnectHostTypeConstants.Name) Then
                            If szHost Is Nothing Then
                                iHostType = ConnectToPortInfo.ConnectHostTypeConstants.Empry
                            End If
                        End If
                    End If
                    ' Empry starts no connect: no Connecting status is raised and Nothing is
                    ' returned.
                    If ConnectToPortInfo.ConnectHostTypeConstants.Empry <> iHostType Then
                        fireOnConnectStatusChanged(ConnectStatusConstants.Connecting)
                        If iHostType = ConnectToPortInfo.ConnectHostTypeConstants.Name Then
                            oConnectToPortInfo = New ConnectToPortInfo(oComm, oNetCommPort, iHostType)
                            oComm.BeginConnect(szHost, .Port, m_oEndConnect, oConnectToPortInfo)
                        Else
                            ' Only IP or a leftover Auto reaches this branch, and both connect to
                            ' the port's IP and port endpoint.
                            iHostType = ConnectToPortInfo.ConnectHostTypeConstants.IP
                            oConnectToPortInfo = New ConnectToPortInfo(oComm, oNetCommPort, iHostType)
                            oComm.BeginConnect(.IPAndPort, m_oEndConnect, oConnectToPortInfo)
                        End If
                    End If
                End With
            Catch ex As Exception
                fireOnError("TCPClientComm.AsyncOpen:Connect()", ex)
                oConnectToPortInfo = Nothing
            End Try
            If oConnectToPortInfo Is Nothing AndAlso oComm IsNot Nothing Then oComm.Close()
            ' Only the call that set m_bIsConnecting clears it here, and only when no BeginConnect
            ' is pending. Otherwise EndAsyncConnect clears it.
            If bToConnect Then
                If oConnectToPortInfo Is Nothing Then
                    SyncLock m_szCommLock
                        m_bIsConnecting = False
                    End SyncLock
                End If
            End If

            Return oConnectToPortInfo
        End Function

#Region "DelayUpdateConnectionTimer"
        Private m_oDelayUpdateConnectionTimer As Threading.Timer = Nothing
        Private ReadOnly m_oDelayUpdateConnectionHandler As New System.Threading.TimerCallback(AddressOf TimerDelayUpdateConnection)

        ''' <summary>
        ''' Runs the deferred UpdateConnection for the TcpClient constructor, using a snapshot taken
        ''' under the lock. It then disposes its own timer so the update happens on the first tick
        ''' only.
        ''' </summary>
        Protected Sub TimerDelayUpdateConnection(ByVal oState As Object)
            Dim oCommPort As NetCommPort
            Dim oComm As Socket
            SyncLock m_szCommLock
                oComm = m_oComm
                oCommPort = m_oCommPort
            End SyncLock
            UpdateConnection(oComm, oCommPort)
            Try
                m_oDelayUpdateConnectionTimer.Dispose()
            Catch ex As Exception
                fireOnError("TCPClientComm.AsyncOpen:Connect()", ex)
            End Try
        End Sub
#End Region
#Region "Set Keep Alive"
        ''' <summary>
        ''' Keep-alive values are pushed only while the socket is connected, and Nothing is replaced
        ''' by TCPKeepAlive(False). It returns True whenever a socket exists, even if nothing was
        ''' applied, and False when there is no socket or a call threw.
        ''' </summary>
        Private Function SetKeepAlive(ByVal oKeepAlive As TCPKeepAlive) As Boolean
            Dim bRet As Boolean = False
            Try
                If (Not m_oComm Is Nothing) Then
                    If oKeepAlive Is Nothing Then oKeepAlive = New TCPKeepAlive(False)
                    With m_oComm
                        If .Connected Then
                            .IOControl(IOControlCode.KeepAliveValues, oKeepAlive.GetBytes, Nothing)
                            .SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, oKeepAlive.OnOff)
                        End If
                    End With
                    bRet = True
                End If
            Catch ex As Exception
                fireOnError("TCPClientComm.SetKeepAlive()", ex)
                bRet = False
            End Try
            Return bRet
        End Function
        Private m_oKeepAlive As TCPKeepAlive
        ''' <summary>
        ''' The setter applies the value at once. UpdateConnection applies it again on every new
        ''' socket, so the setting survives reconnects.
        ''' </summary>
        Public Property KeepAlive() As TCPKeepAlive
            Get
                Return m_oKeepAlive
            End Get
            Set(ByVal value As TCPKeepAlive)
                m_oKeepAlive = value
                SetKeepAlive(value)
            End Set
        End Property

#End Region

#Region "KeepAlive Timer"

        Private m_oKeepAliveTimer As Threading.Timer = Nothing
        Private ReadOnly m_oCheckIsConnectedHandler As New System.Threading.TimerCallback(AddressOf TimerCheckConnection)
        ''' <summary>
        ''' Installs the socket and port, and restarts the 500 ms connection check under
        ''' m_szCommLock so the timer and the socket always change together. The second overload
        ''' then starts reading and reports the status.
        ''' </summary>
        Private Sub UpdateConnection(ByVal oComm As Socket, ByVal oCommPort As NetCommPort)
            Try
                SyncLock m_szCommLock
                    DisposeKeepAliveTimer()
                    m_oComm = oComm
                    m_oCommPort = oCommPort
                    m_oKeepAliveTimer = New Threading.Timer(m_oCheckIsConnectedHandler, Nothing, 0, 500)
                End SyncLock
            Catch ex As Exception
                fireOnError("TCPClientComm.UpdateConnection()", ex)
            End Try
            UpdateConnection(oComm)
        End Sub
        ''' <summary>
        ''' The order matters: keep-alive and the first BeginReceive are in place before Connected
        ''' is reported, so handlers reacting to the status can already receive data. A missing or
        ''' unconnected socket reports Disconnect instead.
        ''' </summary>
        Private Sub UpdateConnection(ByVal oComm As Socket)
            Try
                If (Not oComm Is Nothing) AndAlso oComm.Connected Then
                    SetKeepAlive(m_oKeepAlive)
                    beginRead()
                    m_bIsDisconnectedException = False
                    fireOnConnectStatusChanged(ConnectStatusConstants.Connected)
                    fireOnConnected()
                Else
                    fireOnConnectStatusChanged(ConnectStatusConstants.Disconnect)
                End If
            Catch ex As Exception
                fireOnError("TCPClientComm.UpdateConnection()", ex)
            End Try
        End Sub

#End Region
        ''' <summary>
        ''' The connecting flag is cleared before EndConnect, so a failed connect still lets
        ''' PortOpen start another. Only a connected socket is installed. A failure raises OnError,
        ''' closes the half-opened socket and reports Disconnect.
        ''' </summary>
        Private Sub EndAsyncConnect(ar As System.IAsyncResult)
            SyncLock m_szCommLock
                m_bIsConnecting = False
            End SyncLock

            Dim oAsyncState = ar.AsyncState
            If Not oAsyncState Is Nothing Then
                Dim oConnectToPortInfo As ConnectToPortInfo = TryCast(oAsyncState, ConnectToPortInfo)
                If Not oConnectToPortInfo Is Nothing Then
                    Dim oComm = oConnectToPortInfo.Comm
                    If Not oComm Is Nothing Then
                        Dim bIsConnected As Boolean
                        Try
                            oComm.EndConnect(ar)
                            bIsConnected = oComm.Connected
                        Catch ex As Exception
                            bIsConnected = False
                            fireOnError("TCPClientComm.EndAsyncConnect:EndConnect()", ex)
                        End Try
                        If (bIsConnected) OrElse (oAsyncState Is Nothing) Then
                            UpdateConnection(oComm, oConnectToPortInfo.CommPort)
                        Else
                            oComm.Close()
                            fireOnConnectStatusChanged(ConnectStatusConstants.Disconnect)
                        End If
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' State object for BeginConnect. It carries the new socket, the target port and the host
        ''' type finally chosen, and PortOpen reads ConnectType to decide whether a second attempt
        ''' by name is worth making.
        ''' </summary>
        Private Class ConnectToPortInfo
            Public Enum ConnectHostTypeConstants
                Empry
                IP
                Name
                Auto
            End Enum

            Public ReadOnly Comm As Socket
            Public ReadOnly CommPort As NetCommPort
            Public ReadOnly ConnectType As ConnectHostTypeConstants
            Public Sub New(ByVal oComm As Socket,
                             ByVal oNetCommPort As NetCommPort,
                            ByVal iConnectType As ConnectHostTypeConstants)
                Me.Comm = oComm
                Me.CommPort = oNetCommPort
                Me.ConnectType = iConnectType
            End Sub
        End Class
        ''' <summary>
        ''' Hook for subclasses, called after the Connected status has been raised.
        ''' </summary>
        Protected Overridable Sub fireOnConnected()
        End Sub
        Private m_bIsPortReOpen As Boolean
        Private m_iReOpenTryTicks As Int32
        ''' <summary>
        ''' Gives up on the current link: clears the reopen and lost-link flags, reports Disconnect,
        ''' then raises OnPort comEvRemoveClosed with the port's CommPort text.
        ''' </summary>
        Private Sub fireCommPortRemoveClosedEvent()
            m_bIsPortReOpen = False
            m_bIsDisconnectedException = False
            fireOnConnectStatusChanged(ConnectStatusConstants.Disconnect)
            Try
                RaiseEvent OnPort(Me, IMSComm.CommPortEventConstants.comEvRemoveClosed, m_oCommPort.CommPort)
            Catch ex As Exception
                fireOnError("TCPClientComm.OnPort(comEvRemoveClosed)", ex)
            End Try

        End Sub

        ''' <summary>
        ''' Close-port test: when the device search reports the current port removed, the flag and
        ''' tick are set. Any successful send or receive clears the flag. If it is still set after
        ''' CLOSE_PORT_TEST_TIME ms, TimerCheckConnection arms a reopen.
        ''' </summary>
        Private m_bIsClosePortTest As Boolean
        Private m_iClosePortTicks As Int32
        Private Const CLOSE_PORT_TEST_TIME As Int32 = 250
        Private Const RE_OPEN_PORT_TRY_TIME As Int32 = 1000
        ''' <summary>
        ''' Starts a graceful disconnect with reuseSocket True. The socket stays in m_oComm, and
        ''' EndAsyncDisconnect reports the resulting status.
        ''' </summary>
        Public Sub AsyncDisconnect()
            Try
                Dim oComm As Socket = m_oComm
                If oComm IsNot Nothing Then oComm.BeginDisconnect(True, m_oEndDisconnect, Nothing)
            Catch ex As Exception
                fireOnError("TCPClientComm.AsyncDisconnect:BeginDisconnect()", ex)
            End Try
        End Sub

        Private ReadOnly m_szTimerCheckConnectionSyncObject As String = New String("TimerCheckConnection".ToCharArray())
        Private m_bIsConnectionChecking As Boolean
        ''' <summary>
        ''' Runs every 500 ms while a connection exists. The flag stops re-entry from the same
        ''' thread, which SyncLock alone would let through. It first checks the close-port test, the
        ''' lost-link flag and a live probe, then handles any armed reopen. For example, a reopen
        ''' armed at tick T that keeps failing is retried each tick until T+1000, then ends in
        ''' comEvRemoveClosed.
        ''' </summary>
        Protected Sub TimerCheckConnection(ByVal oState As Object)
            SyncLock m_szTimerCheckConnectionSyncObject
                If m_bIsConnectionChecking Then Return
                m_bIsConnectionChecking = True
                Dim oComm As Socket = m_oComm
                If oComm IsNot Nothing Then
                    Try
                        With oComm
                            If m_bIsClosePortTest Then
                                If TickCountSpan.GetElapsedTickCount31(m_iClosePortTicks) > CLOSE_PORT_TEST_TIME Then
                                    m_bIsClosePortTest = False
                                    SetReOpenPort()
                                End If
                            End If
                            If .Connected Then
                                If m_bIsDisconnectedException Then
                                    ' Close empties m_oComm and clears the reopen flag, so the
                                    ' reopen block below is skipped on this tick.
                                    Close()
                                    fireCommPortRemoveClosedEvent()
                                ElseIf Not (CheckIsConnected()) Then
                                    SetReOpenPort()
                                End If
                            End If
                        End With
                    Catch ex As Exception
                        fireOnError("TCPClientComm.TimerCheckConnection()", ex)
                    End Try
                End If
                If m_bIsPortReOpen Then
                    ' After the reopen attempt the socket is read again, because CloseAndReOpen
                    ' may have installed a new one or left Nothing.
                    CloseAndReOpen()
                    oComm = m_oComm
                    Dim bIsConnected As Boolean = False
                    If oComm IsNot Nothing Then
                        Try
                            bIsConnected = oComm.Connected
                        Catch ex As Exception
                            fireOnError("TCPClientComm.TimerCheckConnection()", ex)
                        End Try
                    End If
                    If Not (bIsConnected) Then
                        ' Gives up at once if the link was reset, otherwise only after the retry
                        ' window. Until then the reopen stays armed only if something set it
                        ' again, since CloseAndReOpen clears it.
                        If m_bIsDisconnectedException OrElse (RE_OPEN_PORT_TRY_TIME < TickCountSpan.GetElapsedTickCount31(m_iReOpenTryTicks)) Then
                            fireCommPortRemoveClosedEvent()
                            m_bIsPortReOpen = False
                        End If
                    End If
                End If
                m_bIsConnectionChecking = False
            End SyncLock
        End Sub
        ''' <summary>
        ''' Shared by all instances: a peek only needs space for one byte, and its content is never
        ''' read.
        ''' </summary>
        Private Shared m_bCheckConnectionBuffer(0) As Byte
        ''' <summary>
        ''' Live probe, not just the Connected property. When a zero-wait poll says the socket is
        ''' readable but a one-byte peek returns 0, the peer has closed the connection gracefully.
        ''' Peeking leaves real data in place for the pending BeginReceive.
        ''' </summary>
        Private Function CheckIsConnected() As Boolean
            Dim bIsConnected As Boolean = False
            Dim oComm As Socket = m_oComm
            If oComm IsNot Nothing Then
                Try
                    With oComm
                        bIsConnected = .Connected
                        If bIsConnected Then
                            If .Poll(0, System.Net.Sockets.SelectMode.SelectRead) Then
                                If 0 = .Receive(m_bCheckConnectionBuffer, SocketFlags.Peek) Then
                                    bIsConnected = False
                                End If
                            End If
                        End If
                    End With
                Catch ex As System.Net.Sockets.SocketException
                    bIsConnected = False
                    CheckIsDisconnectedException(CheckDisconnectedSource.CheckIsConnected, ex)
                    fireOnError("TCPClientComm.CheckIsConnected()", ex)
                Catch ex As Exception
                    fireOnError("TCPClientComm.CheckIsConnected()", ex)
                End Try
            End If
            Return bIsConnected
        End Function
        ''' <summary>
        ''' Each read performs the live socket probe, which can raise OnError and mark the link as
        ''' lost.
        ''' </summary>
        Public ReadOnly Property IsConnected() As Boolean
            Get
                Return CheckIsConnected()
            End Get
        End Property
        ''' <summary>
        ''' Reports the status from the socket's Connected state after EndDisconnect, so a
        ''' disconnect that did not take effect still reports Connected.
        ''' </summary>
        Private Sub EndAsyncDisconnect(ar As System.IAsyncResult)
            Try
                Dim oComm = m_oComm
                If (Not oComm Is Nothing) Then
                    oComm.EndDisconnect(ar)
                    If oComm.Connected Then
                        fireOnConnectStatusChanged(ConnectStatusConstants.Connected)
                    Else
                        fireOnConnectStatusChanged(ConnectStatusConstants.Disconnect)
                    End If
                End If
            Catch ex As Exception
                fireOnError("TCPClientComm.EndAsyncConnect:EndDisConnect()", ex)
            End Try
        End Sub
        Public ReadOnly Property ConnectTo() As String
            Get
                Return m_oCommPort.ToString
            End Get

        End Property
        ''' <summary>
        ''' A positive byte count proves the link works, so it clears the close-port test. A socket
        ''' error during completion reports the error and immediately tries a reconnect through
        ''' CloseAndReOpen.
        ''' </summary>
        Private Sub EndAsyncSend(ar As System.IAsyncResult)
            Dim iByteSended As Int32
            Dim oComm = m_oComm
            If (Not oComm Is Nothing) Then
                Try
                    iByteSended = oComm.EndSend(ar)
                    If iByteSended > 0 Then
                        fireOnSend(iByteSended)
                        m_bIsClosePortTest = False
                    End If
                Catch ex As SocketException
                    fireOnError("TCPClientComm.EndAsyncSend()", ex)
                    CloseAndReOpen()
                Catch ex As Exception
                    fireOnError("TCPClientComm.EndAsyncSend()", ex)
                End Try
            End If
        End Sub

        Protected Overridable Sub fireOnSend(ByVal iBytesToSend As Integer)
        End Sub
        ''' <summary>
        ''' Only one receive is outstanding at a time: it is armed here from UpdateConnection and
        ''' then re-armed from EndAsyncReceive after each completion carrying data. All receives share
        ''' m_bCommReceiveBuffer, whose declared upper bound 5120 gives 5121 bytes.
        ''' </summary>
        Private Sub beginRead()
            Dim oComm As Socket = m_oComm
            If (oComm IsNot Nothing) Then
                Try
                    If oComm.Connected Then
                        oComm.BeginReceive(m_bCommReceiveBuffer, 0, m_bCommReceiveBuffer.Length, SocketFlags.None, m_oEndReceive, Nothing)
                    End If
                Catch ex As SocketException
                    CheckIsDisconnectedException(CheckDisconnectedSource.BeginRead, ex)
                    fireOnError("TCPClientComm.beginRead()", ex)
                Catch ex As Exception
                    fireOnError("TCPClientComm.beginRead()", ex)
                End Try
            End If
        End Sub
        ''' <summary>
        ''' Copies the received bytes into a new array so handlers get their own data while the
        ''' shared receive buffer is reused by the next BeginReceive. The bytes are appended to the
        ''' FIFO first, which may raise OnComm, and then passed to OnReceive. A zero-byte completion
        ''' raises nothing and leaves the receive unarmed, so the connection check handles the link.
        ''' </summary>
        Private Sub EndAsyncReceive(ar As System.IAsyncResult)
            Dim oComm = m_oComm
            If (Not oComm Is Nothing) Then
                Try
                    With oComm
                        If .Connected Then
                            Dim iAsyncReceiveByte As Int32 = .EndReceive(ar)
                            If iAsyncReceiveByte > 0 Then
                                Dim bBuffer(iAsyncReceiveByte - 1) As Byte
                                Array.Copy(m_bCommReceiveBuffer, 0, bBuffer, 0, iAsyncReceiveByte)
                                appendReceiveDataToBuffer(iAsyncReceiveByte, bBuffer)
                                fireOnReceive(iAsyncReceiveByte, bBuffer)
                                m_bIsClosePortTest = False
                            Else
                                Return
                            End If
                        End If
                    End With
                    beginRead()
                Catch ex As SocketException
                    CheckIsDisconnectedException(CheckDisconnectedSource.EndAsyncReceive, ex)
                    fireOnError("TCPClientComm.EndAsyncConnect:EndAsyncReceive()", ex)
                    CloseAndReOpen()
                Catch ex As Exception
                    fireOnError("TCPClientComm.EndAsyncConnect:EndAsyncReceive()", ex)
                End Try
            End If
        End Sub
        ''' <summary>
        ''' Queues the bytes with BeginSend, and EndAsyncSend reports completion. It returns
        ''' iLength, which is 0 for an empty write, and returns -1 for a null buffer, a negative
        ''' length, a missing socket or any exception. Only a SocketException also triggers an immediate reconnect
        ''' attempt.
        ''' </summary>
        Public Function Write(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer Implements IMSComm.Write
            Dim iRes As Integer = -1
            Try
                If Not bBuffer Is Nothing Then
                    If 0 <= iLength Then
                        If iLength > 0 Then
                            Dim oComm As Socket = m_oComm
                            If oComm IsNot Nothing Then
                                oComm.BeginSend(bBuffer, iOffset, iLength, SocketFlags.None, m_oEndSend, Nothing)
                            Else
                                Return iRes
                            End If
                            ' Remembers the last requested length, which OutBufferCount reports.
                            m_iBytesToAsyncSend = iLength
                        End If
                        iRes = iLength
                    End If
                End If
            Catch ex As SocketException
                iRes = -1
                fireOnError("TCPClientComm.AsyncSend()", ex)
                CloseAndReOpen()
            Catch ex As Exception
                iRes = -1
                fireOnError("TCPClientComm.AsyncSend()", ex)
            End Try
            Return iRes
        End Function
        Public Function AsyncSend(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
            Return Write(bBuffer, iOffset, iLength)
        End Function

        ''' <summary>
        ''' Serves Input: a length of 0, or one larger than the buffered count, means everything
        ''' buffered. For example, with 10 bytes buffered, 0 reads 10 and 4 reads 4. With nothing
        ''' buffered and length 0, it returns Nothing.
        ''' </summary>
        Private Function Read(ByVal iLength As Integer) As Byte()
            Dim bBuffer() As Byte = Nothing
            SyncLock m_oEndReceive
                If m_iRxBufferCount > 0 Then
                    If iLength = 0 OrElse iLength > m_iRxBufferCount Then iLength = m_iRxBufferCount
                Else
                    iLength = 0
                End If
            End SyncLock
            If (iLength > 0) Then
                ReDim bBuffer(iLength - 1)
                Read(bBuffer, 0, iLength)
            End If
            Return bBuffer
        End Function
        ''' <summary>
        ''' Drains the FIFO from its front. The length is clamped to the destination's free space
        ''' and to the buffered count, and the remainder is shifted down to index 0. For example,
        ''' with 10 buffered, a 8-byte destination, offset 2 and length 8, 6 bytes are copied and 4
        ''' remain. It returns 0 when the buffer is empty.
        ''' </summary>
        Public Function Read(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer Implements IMSComm.Read
            Dim iRes As Integer
            SyncLock m_oEndReceive
                If m_iRxBufferCount > 0 Then
                    If iOffset + iLength > bBuffer.Length Then iLength = bBuffer.Length - iOffset
                    If iLength > m_iRxBufferCount Then iLength = m_iRxBufferCount
                    Array.Copy(m_bRxBuffer, 0, bBuffer, iOffset, iLength)
                    m_iRxBufferCount -= iLength
                    Array.Copy(m_bRxBuffer, iLength, m_bRxBuffer, 0, m_iRxBufferCount)
                    iRes = iLength
                End If
            End SyncLock
            Return iRes
        End Function

        ''' <summary>
        ''' Appends to the FIFO under the receive lock. When the incoming bytes would reach the
        ''' buffer's length, only the free space is filled and an overrun is flagged. For example,
        ''' with length 4097, 4000 buffered and 200 arriving, 97 are kept and 103 dropped.
        ''' </summary>
        Private Sub appendReceiveDataToBuffer(ByVal iBytesToReceive As Integer, ByVal bBuffer() As Byte)
            Dim iLength As Integer
            Dim bIsOverrun As Boolean = False
            SyncLock m_oEndReceive
                iLength = iBytesToReceive
                If (m_iRxBufferCount + iLength) >= m_bRxBuffer.Length Then
                    iLength = m_bRxBuffer.Length - m_iRxBufferCount
                    bIsOverrun = True
                End If
                If iLength > 0 Then
                    Array.Copy(bBuffer, 0, m_bRxBuffer, m_iRxBufferCount, iLength)
                    m_iRxBufferCount += iLength
                End If
            End SyncLock
            If bIsOverrun Then
                Try
                    ' CommEvent is set before raising OnComm, because handlers read the event kind
                    ' back through that property.
                    m_iCommEvent = IMSComm.CommEventConstants.comEventOverrun
                    RaiseEvent OnComm(Me)
                Catch ex As Exception
                    fireOnError("TCPClientComm.appendReceiveDataToBuffer()", ex)
                End Try
            End If
            ' RThreshold of 0 or less disables receive events. With RThreshold 1, every append
            ' that leaves at least one byte buffered raises comEvReceive.
            If (m_iRThreshold > 0) AndAlso (m_iRxBufferCount >= m_iRThreshold) Then
                Try
                    m_iCommEvent = IMSComm.CommEventConstants.comEvReceive
                    RaiseEvent OnComm(Me)
                Catch ex As Exception
                    fireOnError("TCPClientComm.appendReceiveDataToBuffer()", ex)
                End Try
            End If
        End Sub
        Protected Overridable Sub fireOnReceive(ByVal iBytesToReceive As Integer, ByVal bBuffer() As Byte)
            Try
                RaiseEvent OnReceive(Me, iBytesToReceive, bBuffer)
            Catch ex As Exception
                fireOnError("TCPClientComm.fireOnReceive()", ex)
            End Try
        End Sub
        ''' <summary>
        ''' Serial-line members with no TCP meaning return fixed values, and their setters discard
        ''' the value.
        ''' </summary>
        Public Property Break() As Boolean Implements IMSComm.Break
            Get
                Return False
            End Get
            Set(ByVal value As Boolean)
            End Set
        End Property
        Public ReadOnly Property CDHolding() As Boolean Implements IMSComm.CDHolding
            Get
                Return False
            End Get
        End Property
        Private m_iCommEvent As IMSComm.CommEventConstants
        Public ReadOnly Property CommEvent() As IMSComm.CommEventConstants Implements IMSComm.CommEvent
            Get
                Return m_iCommEvent
            End Get
        End Property
        ''' <summary>
        ''' Starts with no address (IPAddress.Any), so AsyncConnectTo can only connect by name until
        ''' CommPort is set.
        ''' </summary>
        Private m_oCommPort As New NetCommPort(IPAddress.Any, Sockets.ProtocolType.Tcp)
        ''' <summary>
        ''' Parses the text with the current port as the base and accepts it only if the result is
        ''' TCP. Null or non-TCP text leaves the port unchanged. Setting it does not reconnect:
        ''' PortOpen or AsyncConnect must be called afterwards.
        ''' </summary>
        Public Property CommPort() As String Implements IMSComm.CommPort
            Get
                Return m_oCommPort.ToString()
            End Get
            Set(ByVal value As String)
                If Not value Is Nothing Then
                    Dim oCommPort As NetCommPort = NetCommPort.Parse(value, m_oCommPort)
                    If Sockets.ProtocolType.Tcp = oCommPort.Protocol Then
                        m_oCommPort = oCommPort
                    End If
                End If
            End Set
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
            Set(ByVal value As Boolean)
                m_bIsDTREnable = value
            End Set
        End Property

        ''' <summary>
        ''' Devices reported by m_oNetDeviceMgr and accepted by IsMyCommPort. NumberOfCommPorts and
        ''' the EnumCommPort functions read from this list.
        ''' </summary>
        Private m_oNetDeviceList As New NetDeviceManager.NetDeviceInfoList()
        Private WithEvents m_oNetDeviceMgr As NetDeviceManager = Nothing
        Public Property NetDeviceManager() As NetDeviceManager
            Get
                Return m_oNetDeviceMgr
            End Get
            Set(ByVal value As NetDeviceManager)
                m_oNetDeviceMgr = value
            End Set
        End Property
        ''' <summary>
        ''' Keeps the device list in step with the search. Removing the currently used port starts
        ''' the close-port test instead of raising comEvRemove, so a false report is ignored if
        ''' traffic continues. Every other removal raises comEvRemove, and each addition raises
        ''' comEvPlugin.
        ''' </summary>
        Private Sub m_oNetDeviceMgr_OnDeviceEvent(ByVal sender As Object, ByVal e As NetDeviceManager.DeviceEventArg) Handles m_oNetDeviceMgr.OnDeviceEvent
            Dim oDeviceInfo As NetDeviceManager.NetDeviceInfo = e.DeviceInfo
            Dim szDeviceInfo As String = oDeviceInfo.ToString
            ' Only the first line of the device text, up to the carriage return, is used for
            ' matching and for events. A carriage return at position 0 leaves the text unchanged.
            Dim iEndPos As Integer = szDeviceInfo.IndexOf(vbCr)
            If 0 < iEndPos Then szDeviceInfo = szDeviceInfo.Substring(0, iEndPos)
            If IsMyCommPort(szDeviceInfo) Then
                If e.IsRemoved Then
                    With m_oNetDeviceList
                        If .Contains(oDeviceInfo) Then
                            .Remove(oDeviceInfo)
                            If 0 = NetCommPort.Compare(oDeviceInfo.CommPort, m_oCommPort) Then
                                m_bIsClosePortTest = True
                                m_iClosePortTicks = TickCountSpan.TickCount31
                            Else
                                Try
                                    RaiseEvent OnPort(Me, IMSComm.CommPortEventConstants.comEvRemove, szDeviceInfo)
                                Catch ex As Exception
                                    fireOnError("TCPClientComm.OnPort(comEvRemove)", ex)
                                End Try
                            End If
                        End If
                    End With
                Else
                    m_oNetDeviceList.Add(oDeviceInfo)
                    Try
                        RaiseEvent OnPort(Me, IMSComm.CommPortEventConstants.comEvPlugin, szDeviceInfo)
                    Catch ex As Exception
                        fireOnError("TCPClientComm.OnPort(comEvPlugin)", ex)
                    End Try
                End If
            End If
        End Sub
        Private Sub StartSearchingDevice()
            If Not m_oNetDeviceMgr Is Nothing Then
                m_oNetDeviceMgr.Start()
            End If
        End Sub
        ''' <summary>
        ''' Starts the search and returns the devices found so far. Devices that answer later are
        ''' counted only on later calls.
        ''' </summary>
        Public Function NumberOfCommPorts() As Integer Implements IMSComm.NumberOfCommPorts
            StartSearchingDevice()
            Return m_oNetDeviceList.Count
        End Function
        ''' <summary>
        ''' Index 0 restarts the search, so enumeration loops starting at 0 refresh the list.
        ''' Negative indexes and empty entries give Nothing.
        ''' </summary>
        Private Function EnumCommPortInfo(ByVal Index As Integer, ByVal bIsAllInfo As Boolean) As String
            Dim szDeviceInfo As String = Nothing
            If (0 <= Index) Then
                If 0 = Index Then
                    StartSearchingDevice()
                End If
                Dim oDeviceInfo As NetDeviceManager.NetDeviceInfo
                oDeviceInfo = m_oNetDeviceList(Index)
                If Not oDeviceInfo Is Nothing Then
                    szDeviceInfo = oDeviceInfo.ToString(bIsAllInfo)
                End If
            End If
            Return szDeviceInfo
        End Function
        Public Function EnumCommPort(ByVal Index As Integer) As String Implements IMSComm.EnumCommPort
            Return EnumCommPortInfo(Index, False)
        End Function
        Public Function EnumCommPortEx(ByVal Index As Integer) As String Implements IMSComm.EnumCommPortEx
            Return EnumCommPortInfo(Index, True)
        End Function
        ''' <summary>
        ''' Numeric text is used as an index, so "2" behaves like EnumCommPortEx(2). Other text is
        ''' matched exactly against each device's text, searching from the end. No match leaves -1,
        ''' which yields Nothing.
        ''' </summary>
        Public Function EnumCommPortEx(ByVal Index As String) As String Implements IMSComm.EnumCommPortEx
            Dim iIndex As Integer = -1
            If Not Integer.TryParse(Index, iIndex) Then
                Dim oDeviceInfo As NetDeviceManager.NetDeviceInfo
                iIndex = m_oNetDeviceList.Count - 1
                While 0 <= iIndex
                    oDeviceInfo = m_oNetDeviceList(iIndex)
                    If Not oDeviceInfo Is Nothing AndAlso (0 = String.Compare(Index, oDeviceInfo.ToString)) Then
                        Exit While
                    End If
                    iIndex -= 1
                End While
            End If
            Return EnumCommPortInfo(iIndex, True)
        End Function
        Public Property EOFEnable() As Boolean Implements IMSComm.EOFEnable
            Get
                Return False
            End Get
            Set(ByVal value As Boolean)
            End Set
        End Property

        Public Property HandShaking() As IMSComm.HandshakeConstants Implements IMSComm.HandShaking
            Get
                Return IMSComm.HandshakeConstants.comNone
            End Get
            Set(ByVal value As IMSComm.HandshakeConstants)
            End Set
        End Property
        Private m_iRxBufferCount As Integer = 0
        Private m_bCommReceiveBuffer(5120) As Byte
        Private m_iBytesToAsyncSend As Integer = 0
        ''' <summary>
        ''' Only 0 is accepted, and it discards all buffered received bytes. Other values are
        ''' ignored.
        ''' </summary>
        Public Property InBufferCount() As Integer
            Get
                Return m_iRxBufferCount
            End Get
            Set(ByVal value As Integer)
                If 0 = value Then
                    m_iRxBufferCount = 0
                End If
            End Set
        End Property
        ''' <summary>
        ''' The declared upper bound 4096 gives 4097 bytes at first. InBufferSize resizes it to at
        ''' least 4096 bytes, and ReDim Preserve keeps the existing contents.
        ''' </summary>
        Private m_bRxBuffer(4096) As Byte
        Public Property InBufferSize() As Integer Implements IMSComm.InBufferSize
            Get
                Return m_bRxBuffer.Length
            End Get
            Set(ByVal value As Integer)
                If value < 4096 Then value = 4096
                If value <> m_bRxBuffer.Length Then
                    ReDim Preserve m_bRxBuffer(value - 1)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Each read drains InputLen bytes, or all buffered bytes when InputLen is 0. Text mode
        ''' decodes them with Encoding.Default. The result is Nothing when no bytes were returned.
        ''' </summary>
        Public ReadOnly Property Input() As Object Implements IMSComm.Input
            Get
                Dim oInput As Object = Nothing
                Dim bBuffer() As Byte = Read(m_iInputLen)
                If (Not bBuffer Is Nothing) Then
                    If IMSComm.InputModeConstants.comInputModeText = m_iInputMode Then
                        oInput = System.Text.Encoding.Default.GetString(bBuffer)
                    Else
                        oInput = bBuffer
                    End If
                End If
                Return oInput
            End Get
        End Property
        Private m_iInputLen As Integer = 0
        ''' <summary>
        ''' Negative lengths are stored as 0, which means read everything.
        ''' </summary>
        Public Property InputLen() As Integer Implements IMSComm.InputLen
            Get
                Return m_iInputLen
            End Get
            Set(ByVal value As Integer)
                If value < 0 Then
                    value = 0
                End If
                m_iInputLen = value
            End Set
        End Property
        Private m_iInputMode As IMSComm.InputModeConstants = IMSComm.InputModeConstants.comInputModeBinary
        ''' <summary>
        ''' Any value other than text mode is stored as binary.
        ''' </summary>
        Public Property InputMode() As IMSComm.InputModeConstants Implements IMSComm.InputMode
            Get
                Return m_iInputMode
            End Get
            Set(ByVal value As IMSComm.InputModeConstants)
                If IMSComm.InputModeConstants.comInputModeText <> value Then value = IMSComm.InputModeConstants.comInputModeBinary
                m_iInputMode = value
            End Set
        End Property
        ''' <summary>
        ''' A name belongs to this class only when parsing it gives the TCP protocol.
        ''' </summary>
        Public Function IsMyCommPort(ByVal szPortName As String) As Boolean Implements IMSComm.IsMyCommPort
            Dim bIsMyPort As Boolean = False
            If Sockets.ProtocolType.Tcp = NetCommPort.ParseToProtocolType(szPortName) Then
                bIsMyPort = True
            End If
            Return bIsMyPort
        End Function
        Public Property NullDiscard() As Boolean Implements IMSComm.NullDiscard
            Get
                Return False
            End Get
            Set(ByVal value As Boolean)
            End Set
        End Property
        Public Property OutBufferCount() As Integer Implements IMSComm.OutBufferCount
            Get
                Return m_iBytesToAsyncSend
            End Get
            Set(ByVal value As Integer)
                'nop
            End Set
        End Property
        Public Property OutBufferSize() As Integer Implements IMSComm.OutBufferSize
            Get
                Return -1
            End Get
            Set(ByVal value As Integer)
            End Set
        End Property
        ''' <summary>
        ''' Strings are encoded with Encoding.Default, byte arrays are sent as they are, and other
        ''' non-null values go through BitConverter.GetBytes. Nothing sends nothing. Conversion
        ''' failures are reported through OnError rather than thrown.
        ''' </summary>
        Public WriteOnly Property Output() As Object
            Set(ByVal value As Object)
                Try
                    Dim bBuffer() As Byte = Nothing
                    If TypeOf value Is String Then
                        bBuffer = System.Text.Encoding.Default.GetBytes(CStr(value))
                    ElseIf TypeOf value Is Byte() Then
                        bBuffer = CType(value, Byte())
                    ElseIf Not value Is Nothing Then
                        bBuffer = BitConverter.GetBytes(value)
                    End If
                    If Not bBuffer Is Nothing Then
                        Write(bBuffer, 0, bBuffer.Length)
                    End If
                Catch ex As Exception
                    fireOnError("TCPClientComm.Output", ex)
                End Try
            End Set
        End Property
        Public Property ParityReplace() As String Implements IMSComm.ParityReplace
            Get
                Return Nothing
            End Get
            Set(ByVal value As String)
            End Set
        End Property
        ''' <summary>
        ''' Reading performs the live probe. Setting always closes the current link first, so False
        ''' simply disconnects. True is refused with an OnError while a connect is pending.
        ''' </summary>
        Public Property PortOpen() As Boolean Implements IMSComm.PortOpen
            Get
                Return CheckIsConnected()
            End Get
            Set(ByVal value As Boolean)
                Close()
                SyncLock m_szCommLock
                    If m_bIsConnecting Then
                        value = False
                        fireOnError("TCPClientComm.PortOpen", New InvalidOperationException("Can't connect anymore while connecting"))
                    End If
                End SyncLock
                If value Then
                    ' Each attempt waits until oTimeout, with milliSecond set to 3500, reports a
                    ' timeout. The wait sleeps 1 ms and pumps Windows messages, so the calling UI
                    ' thread stays responsive while EndAsyncConnect runs on another thread.
                    Dim oTimeout As New Timeout
                    oTimeout.milliSecond = 3500
                    SyncLock m_szCommLock
                        m_oComm = Nothing
                    End SyncLock
                    With m_oCommPort
                        Dim iConnectHostType As ConnectToPortInfo.ConnectHostTypeConstants = ConnectToPortInfo.ConnectHostTypeConstants.Auto
                        Dim oConnectToPortInfo As ConnectToPortInfo
                        ' At most two attempts: the first uses Auto, and the second uses Name. For
                        ' example, a port with both an IP and a name tries the IP first and then
                        ' the name. A port with IPAddress.Any resolves to Name on the first
                        ' attempt and so stops after it.
                        For iLoopCount As Integer = 1 To 2
                            oConnectToPortInfo = AsyncConnectTo(m_oCommPort, iConnectHostType)
                            If (oConnectToPortInfo Is Nothing) Then Exit For
                            With oConnectToPortInfo.Comm
                                oTimeout.Reset()
                                While (Not oTimeout.IsTimeout)
                                    Try
                                        System.Threading.Thread.Sleep(1)
                                        System.Windows.Forms.Application.DoEvents()
                                        ' Success leaves the loop with the socket kept, since
                                        ' EndAsyncConnect has already installed it through
                                        ' UpdateConnection.
                                        If (.Connected) Then
                                            Exit For
                                        End If
                                    Catch ex As Exception
                                        Exit While
                                    End Try
                                End While
                                ' Reached only on timeout or an error while waiting. The attempt's
                                ' socket is closed before a retry by name.
                                .Close()
                            End With
                            If (ConnectToPortInfo.ConnectHostTypeConstants.Name = oConnectToPortInfo.ConnectType) Then
                                Exit For
                            Else
                                iConnectHostType = ConnectToPortInfo.ConnectHostTypeConstants.Name
                            End If
                        Next
                    End With
                End If
            End Set
        End Property
        ''' <summary>
        ''' Compared against the buffered byte count after each append. A value of 0 or less turns
        ''' comEvReceive off.
        ''' </summary>
        Private m_iRThreshold As Integer = 1
        Public Property RThreshold() As Integer Implements IMSComm.RThreshold
            Get
                Return m_iRThreshold
            End Get
            Set(ByVal value As Integer)
                m_iRThreshold = value
            End Set
        End Property
        Private m_bIsRTSEnable As Boolean = True
        Public Property RTSEnable() As Boolean Implements IMSComm.RTSEnable
            Get
                Return m_bIsRTSEnable
            End Get
            Set(ByVal value As Boolean)
                m_bIsRTSEnable = value
            End Set
        End Property
        ''' <summary>
        ''' Stored and returned exactly as given, with no validation.
        ''' </summary>
        Private m_szSettings As String = "19200,N,8,1"
        Public Property Settings() As String Implements IMSComm.Settings
            Get
                Return m_szSettings
            End Get
            Set(ByVal value As String)
                m_szSettings = value
            End Set
        End Property
        Private m_iSThreshold As Integer = 1
        Public Property SThreshold() As Integer Implements IMSComm.SThreshold
            Get
                Return m_iSThreshold
            End Get
            Set(ByVal value As Integer)
                m_iSThreshold = value
            End Set
        End Property
    End Class
End Namespace
