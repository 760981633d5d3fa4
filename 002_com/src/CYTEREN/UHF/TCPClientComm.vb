' Presents a TCP client socket through the IMSComm serial-port interface, so callers can use
' PortOpen, Input, Output, Read and Write as they would with a serial port. AsyncConnectTo starts
' a connect, and EndAsyncConnect installs the new socket in m_oComm under m_szCommLock. doConnect
' then starts a 500 ms keep-alive timer and the first receive, and raises the Connected status.
' Each receive completes in EndAsyncReceive, which copies the bytes into m_bRxBuffer under the
' m_oEndReceive lock, raises OnComm and OnReceive, and posts the next receive. Read and Input
' drain that buffer. The keep-alive tick probes the link and, once SetReOpenPort has flagged it,
' reconnects synchronously through CloseAndReOpen until it gives up. Device-manager events keep a
' list of TCP ports for the EnumCommPort calls, and most serial-only properties return fixed
' values or only store what is written.
Imports System.ComponentModel
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Namespace CYTEREN.UHF
''' <summary>
''' Events are raised from socket callbacks, timer callbacks or the caller's thread, depending on
''' the path. A handler that touches UI controls must therefore marshal the call itself.
''' </summary>
<DebuggerNonUserCodeAttribute()> _
Public Class TCPClientComm
    Inherits Component
    Implements IMSComm

    ''' <summary>
    ''' fireOnConnectStatusChanged raises OnConnectStatusChanged only when the value differs from
    ''' the last one reported.
    ''' </summary>
    Public Enum ConnectStatusConstants
        Disconnect = 0
        Connecting
        Connected
    End Enum

    Public Delegate Sub OnConnectStatusChangedHandler(ByVal sender As Object, ByVal iStatus As ConnectStatusConstants, ByVal szConnectTo As String)
    Public Delegate Sub OnErrorHandler(ByVal sender As Object, ByVal source As String, ByVal e As Exception)
    ''' <summary>
    ''' fireOnReceive passes a fresh array for each completed receive, and its length always equals
    ''' iBytesToReceive.
    ''' </summary>
    Public Delegate Sub OnReceiveHandler(ByVal sender As Object, ByVal iBytesToReceive As Integer, ByVal bBuffer() As Byte)

    ''' <summary>
    ''' m_iCommEvent is set to comEventOverrun or comEvReceive just before this event is raised, so
    ''' handlers read CommEvent to learn which one occurred.
    ''' </summary>
    Public Event OnComm As IMSComm.OnCommEventHandler Implements IMSComm.OnComm
    ''' <summary>
    ''' Raised with comEvPlugin or comEvRemove from device-manager events, and with
    ''' comEvRemoveClosed when the keep-alive tick gives up reconnecting.
    ''' </summary>
    Public Event OnPort(ByVal sender As Object, ByVal EventType As IMSComm.CommPortEventConstants, ByVal Port As String) Implements IMSComm.OnPort
    ''' <summary>
    ''' Every exception caught in the class is reported here along with a source label, and none is
    ''' rethrown to the caller.
    ''' </summary>
    Public Event OnError As OnErrorHandler
    ''' <summary>接收事件</summary>
    Public Event OnReceive As OnReceiveHandler
    ''' <summary>连接状态已改变事件</summary>
    Public Event OnConnectStatusChanged As OnConnectStatusChangedHandler

    <DebuggerNonUserCode()> _
    Public Sub New(ByVal container As IContainer)
        MyClass.New()
        ' Lets the component be owned by a designer container, so the container disposes it
        ' together with its other components.
        If container IsNot Nothing Then container.Add(Me)
    End Sub

    ''' <summary>
    ''' The TCP Server Comm.
    ''' </summary>
    ''' <param name="oTcpClient">已连接的客户端</param>
    <DebuggerNonUserCode()> _
    Public Sub New(ByVal oTcpClient As TcpClient)
        MyClass.New()
        ' Wraps a client that is already connected. The constructor takes its socket and builds
        ' the port from the remote end point. It then fires the delay timer at once, so doConnect
        ' runs on a timer thread instead of inside the constructor.
        If oTcpClient IsNot Nothing Then
            m_oComm = oTcpClient.Client
            Me.m_oCommPort = NetCommPort.Parse("TCP:" + m_oComm.RemoteEndPoint.ToString)
            ' The timer is created disarmed and then started with a due time of 0.
            ' TimerDelayDoConnect disposes it after its first doConnect, so the 100 ms period only
            ' matters until then.
            m_oDelayDoConnectTimer = New Threading.Timer(m_oDelayDoConnectHandler, Nothing, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
            m_oDelayDoConnectTimer.Change(0, 100)
        End If
    End Sub

    <DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()
        ' Each callback delegate is built once, and every Begin call reuses it.
        m_oEndConnect = New AsyncCallback(AddressOf EndAsyncConnect)
        m_oEndDisconnect = New AsyncCallback(AddressOf EndAsyncDisconnect)
        m_oEndSend = New AsyncCallback(AddressOf EndAsyncSend)
        ' m_oEndReceive also serves as the lock object for m_bRxBuffer and m_iRxBufferCount, so it
        ' must exist before any Read or receive runs.
        m_oEndReceive = New AsyncCallback(AddressOf EndAsyncReceive)
        ' Assigning to the WithEvents field hooks m_oNetDeviceMgr_OnDeviceEvent to this manager's
        ' OnDeviceEvent.
        m_oNetDeviceMgr = NetDeviceManager.Searcher
    End Sub


    ''' <summary>
    ''' Holds the last status reported. It starts at Disconnect, so a first Disconnect report raises
    ''' no event.
    ''' </summary>
    Private m_iConnectStatus As ConnectStatusConstants = ConnectStatusConstants.Disconnect
    Protected Overridable Sub fireOnError(ByVal source As String, ByVal e As Exception)
        RaiseEvent OnError(Me, source, e)
    End Sub

    ''' <summary>
    ''' The live socket. Other threads may swap or clear it under m_szCommLock, so readers copy it
    ''' into a local before using it.
    ''' </summary>
    Private m_oComm As Socket = Nothing
    ''' <summary>
    ''' Built with New String so that the lock is a distinct instance and not an interned literal
    ''' that unrelated code could also lock on.
    ''' </summary>
    Private m_szCommLock As String = New String("Comm".ToCharArray())
    ''' <summary>
    ''' The connect target. CloseAndReOpen reconnects to it, and ConnectTo, CommPort and the status
    ''' events report it as a string.
    ''' </summary>
    Private m_oCommPort As New NetCommPort(IPAddress.Any, ProtocolType.Tcp)
    ''' <summary>
    ''' Shared by every instance, and used only as the Peek target in CheckIsConnected.
    ''' </summary>
    Private Shared m_bCheckConnectionBuffer(0) As Byte
    Private m_oEndConnect As AsyncCallback = Nothing
    Private m_oEndDisconnect As AsyncCallback = Nothing
    Private m_oEndSend As AsyncCallback = Nothing
    Private m_oEndReceive As AsyncCallback = Nothing
    Private m_oKeepAliveTimer As Threading.Timer = Nothing
    Private m_oCheckIsConnectedHandler As New TimerCallback(AddressOf TimerCheckConnection)
    Private m_oDelayDoConnectTimer As Threading.Timer = Nothing
    Private m_oDelayDoConnectHandler As New TimerCallback(AddressOf TimerDelayDoConnect)

    Public Sub Close()
        ' The reopen flag is cleared first, so a keep-alive tick that is already running does not
        ' reconnect what is being closed.
        m_bIsPortReOpen = False
        Try
            If m_oKeepAliveTimer IsNot Nothing Then
                m_oKeepAliveTimer.Dispose()
            End If
            m_oKeepAliveTimer = Nothing
        Catch ex As Exception
            fireOnError("TCPClientComm.Close()", ex)
        End Try
        ' The null test is repeated inside the lock because another thread may clear m_oComm
        ' between the two checks. The Disconnect status is raised only when a socket existed.
        If m_oComm IsNot Nothing Then
            SyncLock m_szCommLock
                Try
                    If m_oComm IsNot Nothing Then
                        With m_oComm
                            ' Shutdown runs only on a connected socket, because shutting down an
                            ' unconnected socket throws.
                            If .Connected Then .Shutdown(SocketShutdown.Both)
                            .Close()
                        End With
                    End If
                Catch ex As Exception
                    fireOnError("TCPClientComm.Close()", ex)
                End Try
                Try
                    m_oComm = Nothing
                    ' This sleep runs while m_szCommLock is held, so any thread waiting on the
                    ' lock stalls for at least 200 ms.
                    Thread.Sleep(200)
                    GC.Collect()
                    fireOnConnectStatusChanged(ConnectStatusConstants.Disconnect)
                Catch ex As Exception
                    fireOnError("TCPClientComm.Close()", ex)
                End Try
            End SyncLock
        End If
    End Sub

    Private Function NewSocket(ByVal oCommPort As NetCommPort) As Socket
        Dim iAddrFamily As System.Net.Sockets.AddressFamily = Net.Sockets.AddressFamily.InterNetwork
        ' The address family follows the target IP, so an IPv6 address gets an InterNetworkV6
        ' socket. InterNetwork is the default when no port is given.
        If oCommPort IsNot Nothing Then iAddrFamily = oCommPort.IP.AddressFamily
        Dim oSocket As New System.Net.Sockets.Socket(iAddrFamily, _
                        System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
        Return oSocket
    End Function

    Private Sub CloseAndReOpen()
        ' Reconnects synchronously on the calling thread, usually a keep-alive tick or a socket
        ' callback. It acts only when a socket is installed, so nothing happens after Close has
        ' cleared m_oComm.
        If m_oComm IsNot Nothing Then
            Dim bResult As Boolean
            Dim oComm As Socket
            SyncLock m_szCommLock
                ' The socket is detached under the lock but closed outside it, so other threads
                ' are not held up by Shutdown.
                oComm = m_oComm
                m_oComm = Nothing
            End SyncLock
            If oComm IsNot Nothing Then
                Try
                    With oComm
                        If .Connected Then .Shutdown(SocketShutdown.Both)
                        .Close()
                    End With
                Catch ex As Exception
                    fireOnError("TCPClientComm.Close()", ex)
                End Try
            End If
            Try
                Thread.Sleep(200)
                GC.Collect()
            Catch ex As Exception
                fireOnError("TCPClientComm.Sleep()", ex)
            End Try
            oComm = NewSocket(m_oCommPort)
            With m_oCommPort
                Try
                    ' A blocking connect to the stored host and port. The reopen flag is cleared
                    ' only on success, so after a failure the next keep-alive tick tries again.
                    oComm.Connect(.AddressName, .Port)
                    bResult = oComm.Connected
                    If bResult Then
                        Me.m_bIsPortReOpen = False
                    Else
                        oComm.Close()
                    End If
                Catch ex As Exception
                    bResult = False
                    fireOnError("TCPClientComm.Connect()", ex)
                End Try
            End With
            SyncLock m_szCommLock
                ' The socket is installed even when the connect failed and it was closed. A later
                ' tick can then find a socket, see Connected False and count toward
                ' RE_OPEN_PORT_TRY_TIME.
                m_oComm = oComm
            End SyncLock
            ' A new receive is posted only for a working socket. The keep-alive timer is left
            ' running as it was.
            If bResult Then beginRead()
        End If
    End Sub

    Protected Overridable Sub fireOnConnectStatusChanged(ByVal iStatus As ConnectStatusConstants)
        ' Suppresses repeats, so two Disconnect reports in a row raise one event.
        If Me.m_iConnectStatus = iStatus Then Return
        Me.m_iConnectStatus = iStatus
        Try
            RaiseEvent OnConnectStatusChanged(Me, iStatus, m_oCommPort.ToString())
        Catch ex As Exception
            fireOnError("TCPClientComm.fireOnConnectStatusChanged()", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Set by SetReOpenPort and read by each keep-alive tick. It stays True until a reconnect
    ''' succeeds, Close runs, or the tick gives up.
    ''' </summary>
    Private m_bIsPortReOpen As Boolean
    ''' <summary>
    ''' The TickCount at which reconnecting was scheduled. Give-up time is measured from it.
    ''' </summary>
    Private m_iReOpenTryTicks As Integer
    ''' <summary>
    ''' The TickCount at which the device manager reported removal of the port in use.
    ''' </summary>
    Private m_iClosePortTicks As Integer
    ''' <summary>
    ''' Set on that removal and cleared by any successful send or receive. If no traffic clears it
    ''' within CLOSE_PORT_TEST_TIME, a reopen is scheduled.
    ''' </summary>
    Private m_bIsClosePortTest As Boolean

    Private Sub SetReOpenPort()
        m_bIsPortReOpen = True
        m_iReOpenTryTicks = Environment.TickCount
    End Sub
    Public Sub AsyncConnect(ByVal oNetCommPort As NetCommPort)
        ' Returns at once. The outcome arrives through OnConnectStatusChanged, and EndAsyncConnect
        ' reports failures through OnError.
        AsyncConnectTo(oNetCommPort, ConnectToPortInfo.ConnectHostTypeConstants.IP)
    End Sub

    ''' <summary>
    ''' Passed as the BeginConnect state, so EndAsyncConnect knows which socket and target to
    ''' install. PortOpen also polls its Comm.
    ''' </summary>
    Private Class ConnectToPortInfo
        Public Comm As Socket
        Public ReadOnly CommPort As NetCommPort
        Public ConnectType As ConnectHostTypeConstants
        Public Sub New(ByVal oComm As Socket, ByVal oNetCommPort As NetCommPort)
            Me.Comm = oComm
            Me.CommPort = oNetCommPort
            Me.ConnectType = ConnectHostTypeConstants.IP
        End Sub
        Public Enum ConnectHostTypeConstants
            IP
            Name
        End Enum
    End Class

    Private Function AsyncConnectTo(ByVal oNetCommPort As NetCommPort, _
                            ByVal iHostType As ConnectToPortInfo.ConnectHostTypeConstants _
                            ) As ConnectToPortInfo
        Dim oResult As ConnectToPortInfo = Nothing
        Try
            ' Closing first tears down the old socket and keep-alive timer. Resetting
            ' m_iRxBufferCount then discards bytes from the previous connection.
            Close()
            Me.m_bIsPortReOpen = False
            Dim oNewComm As Socket = NewSocket(oNetCommPort)
            oResult = New ConnectToPortInfo(oNewComm, oNetCommPort)
            m_iRxBufferCount = 0
            With oNetCommPort
                ' Connecting is reported before the connect starts, so a synchronous failure moves
                ' straight on to Disconnect in the Catch.
                fireOnConnectStatusChanged(ConnectStatusConstants.Connecting)
                Dim szHostName As String = .Name
                ' The host name is used only when the port has one and the caller asked for the
                ' Name path. Otherwise the connect goes to the IP end point.
                If szHostName IsNot Nothing AndAlso iHostType = ConnectToPortInfo.ConnectHostTypeConstants.Name Then
                    oResult.ConnectType = ConnectToPortInfo.ConnectHostTypeConstants.Name
                    oNewComm.BeginConnect(szHostName, .Port, _
                                  m_oEndConnect, oResult)
                Else
                    oResult.ConnectType = ConnectToPortInfo.ConnectHostTypeConstants.IP
                    oNewComm.BeginConnect(.IPAndPort, _
                                  m_oEndConnect, oResult)
                End If
            End With
        Catch ex As Exception
            fireOnError("TCPClientComm.AsyncOpen:Connect()", ex)
            fireOnConnectStatusChanged(ConnectStatusConstants.Disconnect)
        End Try
        ' This is Nothing only if an exception occurs before oResult is built. Otherwise the
        ' caller gets the info even when BeginConnect threw.
        Return oResult
    End Function
    ''' <summary>触发连接动作到连接超时机制</summary>
    Protected Sub TimerDelayDoConnect(ByVal oState As Object)
        ' Runs on a timer thread for a client wrapped by the TcpClient constructor. The timer is
        ' disposed after one connect pass.
        doConnect()
        Try
            m_oDelayDoConnectTimer.Dispose()
        Catch ex As Exception
            fireOnError("TCPClientComm.AsyncOpen:Connect()", ex)
        End Try
    End Sub

    Private Sub doConnect()
        With Me
            Try
                ' Any old keep-alive timer is disposed before a new one starts, so at most one
                ' probe timer runs per instance.
                If .m_oKeepAliveTimer IsNot Nothing Then
                    .m_oKeepAliveTimer.Dispose()
                End If
                Dim oComm As Socket = .m_oComm
                If oComm IsNot Nothing AndAlso oComm.Connected Then
                    ' Due time 0 means the first probe runs at once, and after that every 500 ms.
                    .m_oKeepAliveTimer = New Threading.Timer(.m_oCheckIsConnectedHandler, Nothing, 0, 500)
                    ' The receive is posted before Connected is raised, so handlers run with
                    ' reading already under way.
                    .beginRead()

                    .fireOnConnectStatusChanged(ConnectStatusConstants.Connected)
                    .fireOnConnected()
                Else
                    .fireOnConnectStatusChanged(ConnectStatusConstants.Disconnect)
                End If
            Catch ex As Exception
                .fireOnError("TCPClientComm.doConnect()", ex)
            End Try
        End With
    End Sub

    Private Sub EndAsyncConnect(ByVal ar As IAsyncResult)
        With Me
            Dim oObj As Object = ar.AsyncState
            If oObj IsNot Nothing Then
                Dim oInfo As ConnectToPortInfo = TryCast(oObj, ConnectToPortInfo)
                If oInfo IsNot Nothing Then
                    Dim oNewComm As Socket = oInfo.Comm
                    If oNewComm IsNot Nothing Then
                        Dim bResult As Boolean
                        Try
                            ' EndConnect throws when the connect is refused or times out, which
                            ' counts here as a failure.
                            oNewComm.EndConnect(ar)
                            bResult = oNewComm.Connected
                        Catch ex As Exception
                            bResult = False
                            .fireOnError("TCPClientComm.EndAsyncConnect:EndConnect()", ex)
                        End Try
                        If bResult OrElse oObj Is Nothing Then
                            SyncLock .m_szCommLock
                                ' The socket and its target are swapped together under the lock,
                                ' so a reconnect never pairs a new socket with an old port.
                                ' AsyncConnectTo has already closed the previous socket.
                                .m_oComm = oNewComm
                                .m_oCommPort = oInfo.CommPort
                            End SyncLock
                            .doConnect()
                        Else
                            ' The failed socket is closed here, because it was never installed in
                            ' m_oComm.
                            oNewComm.Close()
                            .fireOnConnectStatusChanged(ConnectStatusConstants.Disconnect)
                        End If
                    End If
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' An overridable hook, called by doConnect right after the Connected status is raised.
    ''' </summary>
    Protected Overridable Sub fireOnConnected()
    End Sub

    Public Sub AsyncDisconnect()
        With Me
            Try
                Dim oComm As Socket = .m_oComm
                If oComm IsNot Nothing Then
                    ' Passing True asks for a reusable socket. EndAsyncDisconnect reports the
                    ' resulting status.
                    oComm.BeginDisconnect(True, .m_oEndDisconnect, Nothing)
                End If
            Catch ex As Exception
                fireOnError("TCPClientComm.AsyncDisconnect:BeginDisconnect()", ex)
            End Try
        End With
    End Sub

    Protected Sub TimerCheckConnection(ByVal oState As Object)
        ' An overlapping tick returns at once instead of queueing on the lock, for example while a
        ' blocking reconnect takes longer than 500 ms. The SyncLock still serializes two ticks
        ' that both pass this check.
        If Not Me.m_bIsConnectionChecking Then
            Me.m_bIsConnectionChecking = True
            SyncLock Me.TimerCheckConnectionSyncObject
                With Me
                    Dim oComm As Socket = .m_oComm
                    If oComm IsNot Nothing Then
                        Try
                            With oComm
                                ' A device removal that sees no send or receive for more than 250
                                ' ms, measured at the next tick, schedules a reconnect.
                                If m_bIsClosePortTest Then
                                    If Math.Abs(Environment.TickCount - m_iClosePortTicks) > CLOSE_PORT_TEST_TIME Then
                                        m_bIsClosePortTest = False
                                        SetReOpenPort()
                                    End If
                                End If
                                If oComm.Connected Then
                                    ' Connected can still be True after the peer has gone, so the
                                    ' Poll and Peek probe decides whether a reconnect is needed.
                                    If Not CheckIsConnected() Then
                                        SetReOpenPort()
                                    End If
                                End If
                            End With
                        Catch ex As Exception
                            .fireOnError("TCPClientComm.TimerCheckConnection()", ex)
                        End Try
                    End If

                    ' Each tick retries CloseAndReOpen while the flag is set. With ticks 500 ms
                    ' apart and quick failures, the elapsed time reads about 0, 500, 1000 and 1500
                    ' ms. The tick that finds more than 1000 ms reports Disconnect, raises
                    ' comEvRemoveClosed and stops retrying, usually the third or fourth attempt.
                    If .m_bIsPortReOpen Then
                        .CloseAndReOpen()
                        oComm = .m_oComm
                        If oComm IsNot Nothing Then
                            Try
                                If Not oComm.Connected Then
                                    If Math.Abs(Environment.TickCount - .m_iReOpenTryTicks) > RE_OPEN_PORT_TRY_TIME Then
                                        .fireOnConnectStatusChanged(ConnectStatusConstants.Disconnect)
                                        Try
                                            RaiseEvent OnPort(Me, IMSComm.CommPortEventConstants.comEvRemoveClosed, _
                                                            .m_oCommPort.CommPort)
                                        Catch ex As Exception
                                            .fireOnError("TCPClientComm.OnPort(comEvRemoveClosed)", ex)
                                        End Try
                                        .m_bIsPortReOpen = False
                                    End If
                                End If
                            Catch ex As Exception
                                .fireOnError("TCPClientComm.TimerCheckConnection()", ex)
                            End Try
                        End If
                    End If

                End With
            End SyncLock
            ' Cleared after the lock is released, which lets the next tick run its probe.
            Me.m_bIsConnectionChecking = False
        End If
    End Sub

    ''' <summary>
    ''' Both values are milliseconds, compared against Environment.TickCount differences.
    ''' </summary>
    Const CLOSE_PORT_TEST_TIME As Integer = 250
    Const RE_OPEN_PORT_TRY_TIME As Integer = 1000


    ''' <summary>判断连接是否已生效</summary>
    Private Function CheckIsConnected() As Boolean
        ' Connected only reflects the last socket operation. A readable socket whose Peek returns
        ' 0 bytes without error means the peer closed the connection. Peek leaves any real data
        ' queued for the pending BeginReceive; that receive may take the bytes between Poll and
        ' Peek, so the Peek waits 1 ms at most and a timeout or other error leaves the link as
        ' connected. The one-byte buffer is shared by all instances and its contents are never
        ' used.
        Dim bResult As Boolean = False
        With Me
            Dim oComm As Socket = .m_oComm
            If oComm IsNot Nothing Then
                Try
                    With oComm
                        bResult = .Connected
                        If bResult Then
                            If .Poll(0, SelectMode.SelectRead) Then
                                Dim iPeekError As SocketError
                                .ReceiveTimeout = 1
                                If .Receive(m_bCheckConnectionBuffer, 0, 1, SocketFlags.Peek, iPeekError) = 0 AndAlso iPeekError = SocketError.Success Then
                                    bResult = False
                                End If
                            End If
                        End If
                    End With
                Catch ex As SocketException
                    ' A SocketException counts as a lost link. Any other exception keeps the
                    ' Connected value already read.
                    bResult = False
                    .fireOnError("TCPClientComm.CheckIsConnected()", ex)
                Catch ex As Exception
                    .fireOnError("TCPClientComm.CheckIsConnected()", ex)
                End Try
            End If
        End With
        Return bResult
    End Function
    Public ReadOnly Property IsConnected As Boolean
        Get
            ' Runs a live probe on every read, so reading this property can raise OnError.
            Return CheckIsConnected()
        End Get
    End Property

    Private m_bIsConnectionChecking As Boolean
    ''' <summary>
    ''' A distinct string instance, for the same reason as m_szCommLock.
    ''' </summary>
    Private TimerCheckConnectionSyncObject As String = New String("TimerCheckConnection".ToCharArray())

    Private Sub EndAsyncDisconnect(ByVal ar As IAsyncResult)
        With Me
            Try
                ' The status comes from whatever socket is current when the disconnect completes.
                Dim oComm As Socket = .m_oComm
                If oComm IsNot Nothing Then
                    oComm.EndDisconnect(ar)
                    If oComm.Connected Then
                        .fireOnConnectStatusChanged(ConnectStatusConstants.Connected)
                    Else
                        .fireOnConnectStatusChanged(ConnectStatusConstants.Disconnect)
                    End If
                End If
            Catch ex As Exception
                .fireOnError("TCPClientComm.EndAsyncConnect:EndDisConnect()", ex)
            End Try
        End With
    End Sub

    Public ReadOnly Property ConnectTo As String
        Get
            ' The target as formatted by NetCommPort. It is also the text passed with
            ' OnConnectStatusChanged.
            Return m_oCommPort.ToString
        End Get
    End Property

    Private Sub EndAsyncSend(ByVal ar As IAsyncResult)
        Dim oComm As Socket = Me.m_oComm
        If oComm IsNot Nothing Then
            Dim iBytesToSend As Integer
            Try
                iBytesToSend = oComm.EndSend(ar)
                If iBytesToSend > 0 Then
                    fireOnSend(iBytesToSend)
                    ' Bytes that were actually sent prove the link works, so a pending removal
                    ' test is cancelled.
                    m_bIsClosePortTest = False
                End If
            Catch ex As SocketException
                fireOnError("TCPClientComm.EndAsyncSend()", ex)
                ' A socket error during send triggers an immediate synchronous reconnect on this
                ' callback thread.
                CloseAndReOpen()
            Catch ex As Exception
                fireOnError("TCPClientComm.EndAsyncSend()", ex)
            End Try
        End If
    End Sub

    Protected Overridable Sub fireOnSend(ByVal iBytesToSend As Integer)
    End Sub

    Private Sub beginRead()
        With Me
            Try
                Dim oComm As Socket = .m_oComm
                If oComm IsNot Nothing Then
                    ' The socket is passed as the state, so EndAsyncReceive can tell whether its
                    ' completion belongs to the current socket.
                    oComm.BeginReceive(.m_bCommReceiveBuffer, 0, .m_bCommReceiveBuffer.Length, _
                            SocketFlags.None, .m_oEndReceive, _
                            oComm)
                End If
            Catch ex As SocketException
                .CloseAndReOpen()
                ' After reconnecting, the error is reported only when the live probe through
                ' PortOpen still finds no link.
                If Not .PortOpen Then .fireOnError("TCPClientComm.beginRead()", ex)
            Catch ex As Exception
                .fireOnError("TCPClientComm.beginRead()", ex)
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Reissues beginRead at the end, even after an error, when the completed receive belongs to
    ''' the current socket and did not end with zero bytes. This keeps at most one receive pending.
    ''' </summary>
    Private Sub EndAsyncReceive(ByVal ar As IAsyncResult)
        With Me
            Dim oComm As Socket = TryCast(ar.AsyncState, Socket)
            Dim bIsReadAgain As Boolean = True
            Try
                If oComm IsNot Nothing Then
                    With oComm
                        If .Connected Then
                            ' EndReceive is called only on a connected socket. Otherwise
                            ' bIsReadAgain stays True, and a read is reposted if that socket is
                            ' still current.
                            Dim iBytesToReceive As Integer = .EndReceive(ar)

                            If iBytesToReceive > 0 Then
                                ' The bytes are copied out of m_bCommReceiveBuffer before the next
                                ' receive reuses that buffer. For 7 bytes, bBuffer has indexes 0
                                ' to 6.
                                Dim bBuffer(iBytesToReceive - 1) As Byte
                                Array.Copy(m_bCommReceiveBuffer, bBuffer, iBytesToReceive)
                                appendReceiveDataToBuffer(iBytesToReceive, bBuffer)
                                fireOnReceive(iBytesToReceive, bBuffer)
                                m_bIsClosePortTest = False
                            Else
                                ' Zero bytes means the peer closed gracefully. Reading stops, and
                                ' the keep-alive probe is left to notice the close.
                                bIsReadAgain = False
                            End If
                        End If
                    End With
                End If
            Catch ex As SocketException
                .fireOnError("TCPClientComm.EndAsyncConnect:EndAsyncReceive()", ex)
                .CloseAndReOpen()
            Catch ex As Exception
                .fireOnError("TCPClientComm.EndAsyncConnect:EndAsyncReceive()", ex)
            End Try
            ' The identity check stops a completion from a replaced socket from posting a second
            ' receive on the new one, which shares m_bCommReceiveBuffer.
            If bIsReadAgain AndAlso oComm Is .m_oComm Then .beginRead()
        End With
    End Sub

    ''' <summary>
    ''' Returns -1 for a null buffer, a negative length, no socket or an exception. A length of 0 returns 0
    ''' without sending. BeginSend uses bBuffer asynchronously, so the caller must not change it
    ''' until the send completes.
    ''' </summary>
    Public Function Write(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer Implements IMSComm.Write
        Dim iResult As Integer = -1

        With Me
            Try
                If bBuffer IsNot Nothing AndAlso iLength >= 0 Then
                    If iLength > 0 Then
                        Dim oComm As Socket = .m_oComm
                        If oComm IsNot Nothing Then
                            ' The return value counts bytes queued, not bytes sent. For example,
                            ' Write(buf, 2, 5) on a live socket returns 5 at once, and
                            ' EndAsyncSend handles the completion.
                            oComm.BeginSend(bBuffer, iOffset, iLength, SocketFlags.None, .m_oEndSend, Nothing)
                        Else
                            Return -1
                        End If
                        ' Remembers the length of the latest queued send, which OutBufferCount
                        ' reports.
                        .m_iBytesToAsyncSend = iLength
                    End If
                    iResult = iLength
                End If
            Catch ex As SocketException
                iResult = -1
                .fireOnError("TCPClientComm.AsyncSend()", ex)
                ' A socket error raised by BeginSend itself also triggers a synchronous reconnect.
                .CloseAndReOpen()
            Catch ex As Exception
                iResult = -1
                .fireOnError("TCPClientComm.AsyncSend()", ex)
            End Try
        End With

        Return iResult
    End Function

    Public Function AsyncSend(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
        ' Another name for Write, with the same return values.
        Return Write(bBuffer, iOffset, iLength)
    End Function

    ''' <summary>
    ''' Declared with upper bound 4096, so it holds 4097 bytes. Only the first m_iRxBufferCount
    ''' bytes are valid, and both are guarded by the m_oEndReceive lock.
    ''' </summary>
    Private m_bRxBuffer(4096) As Byte
    Private m_iRxBufferCount As Integer = 0

    Private Function Read(ByVal iLength As Integer) As Byte()
        Dim bResult() As Byte = Nothing
        SyncLock Me.m_oEndReceive
            If m_iRxBufferCount > 0 Then
                ' A length of 0 means everything buffered. With 10 bytes waiting, Read(0) takes 10
                ' and Read(4) takes 4, leaving 6. An empty buffer gives Nothing.
                If iLength = 0 OrElse iLength > m_iRxBufferCount Then iLength = m_iRxBufferCount
            Else
                iLength = 0
            End If
        End SyncLock
        If iLength > 0 Then
            ReDim bResult(0 To iLength - 1)
            ' The lock is released before this call, which locks and clamps again. Bytes that
            ' arrive in between can only add to the count.
            Read(bResult, 0, iLength)
        End If
        Return bResult
    End Function

    Public Function Read(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer Implements IMSComm.Read
        SyncLock Me.m_oEndReceive
            If m_iRxBufferCount > 0 Then
                ' Clamps to the room left in bBuffer, then to the bytes held. With 10 buffered, a
                ' buffer of length 8, offset 5 and a request of 6, 5 + 6 > 8 gives 3. Three bytes
                ' are copied, 7 remain, and bytes 3 to 9 shift down to 0 to 6.
                If iOffset + iLength > bBuffer.Length Then
                    iLength = bBuffer.Length - iOffset
                End If
                If iLength > Me.m_iRxBufferCount Then iLength = m_iRxBufferCount
                Array.Copy(m_bRxBuffer, 0, bBuffer, iOffset, iLength)

                m_iRxBufferCount -= iLength
                ' Consumed bytes always leave from the front, so data keeps its arrival order.
                Array.Copy(m_bRxBuffer, iLength, m_bRxBuffer, 0, m_iRxBufferCount)

                Return iLength
            End If
        End SyncLock
    End Function

    Private Sub appendReceiveDataToBuffer(ByVal iBytesToReceive As Integer, ByVal bBuffer() As Byte)
        Dim iAppendBytes As Integer
        Dim bIsOverrun As Boolean = False
        SyncLock Me.m_oEndReceive
            iAppendBytes = iBytesToReceive
            ' The test uses >=, so filling the buffer exactly also counts as an overrun. With 4097
            ' slots, 4000 held and 150 arriving, 97 bytes are appended, 53 are dropped and an
            ' overrun is raised.
            If m_iRxBufferCount + iAppendBytes >= m_bRxBuffer.Length Then
                iAppendBytes = m_bRxBuffer.Length - m_iRxBufferCount
                bIsOverrun = True
            End If
            If iAppendBytes > 0 Then
                Array.Copy(bBuffer, 0, m_bRxBuffer, m_iRxBufferCount, iAppendBytes)
                m_iRxBufferCount += iAppendBytes
            End If
        End SyncLock
        ' Events are raised after the lock is released. One chunk can raise an overrun followed by
        ' a receive event.
        If bIsOverrun Then
            Try
                m_iCommEvent = IMSComm.CommEventConstants.comEventOverrun
                RaiseEvent OnComm(Me)
            Catch ex As Exception
                fireOnError("TCPClientComm.appendReceiveDataToBuffer()", ex)
            End Try
        End If
        ' A threshold of 0 or less turns receive events off. At the default of 1, every non-empty
        ' receive raises one.
        If m_iRThreshold > 0 AndAlso m_iRxBufferCount >= m_iRThreshold Then
            Try
                m_iCommEvent = IMSComm.CommEventConstants.comEvReceive
                RaiseEvent OnComm(Me)
            Catch ex As Exception
                fireOnError("TCPClientComm.appendReceiveDataToBuffer()", ex)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Handler exceptions are reported through OnError instead of reaching the receive callback.
    ''' </summary>
    Protected Overridable Sub fireOnReceive(ByVal iBytesToReceive As Integer, ByVal bBuffer() As Byte)
        Try
            RaiseEvent OnReceive(Me, iBytesToReceive, bBuffer)
        Catch ex As Exception
            fireOnError("TCPClientComm.fireOnReceive()", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Serial-line settings with no TCP meaning, such as this one, return fixed values and ignore
    ''' writes.
    ''' </summary>
    Public Property Break As Boolean Implements IMSComm.Break
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public ReadOnly Property CDHolding As Boolean Implements IMSComm.CDHolding
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Set just before each OnComm event, and read back through CommEvent.
    ''' </summary>
    Private m_iCommEvent As IMSComm.CommEventConstants

    Public ReadOnly Property CommEvent As IMSComm.CommEventConstants Implements IMSComm.CommEvent
        Get
            Return m_iCommEvent
        End Get
    End Property

    Public Property CommPort As String Implements IMSComm.CommPort
        Get
            Return Me.m_oCommPort.ToString
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                ' The current port is passed along with the text to Parse. Only TCP results are
                ' kept, so other text is ignored silently. The new target is used by the next
                ' connect or reconnect, and setting it does not reconnect.
                Dim oPort As NetCommPort = NetCommPort.Parse(value, m_oCommPort)
                If oPort.Protocol = ProtocolType.Tcp Then
                    m_oCommPort = oPort
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property CTSHolding As Boolean Implements IMSComm.CTSHolding
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property DSRHolding As Boolean Implements IMSComm.DSRHolding
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Stored and returned only. Nothing in the class applies it to the socket.
    ''' </summary>
    Private m_bIsDTREnable As Boolean = True

    Public Property DTREnable As Boolean Implements IMSComm.DTREnable
        Get
            Return m_bIsDTREnable
        End Get
        Set(ByVal value As Boolean)
            m_bIsDTREnable = value
        End Set
    End Property

    ''' <summary>
    ''' The TCP devices reported by the device manager, used by NumberOfCommPorts and the
    ''' EnumCommPort calls.
    ''' </summary>
    Private m_oNetDeviceList As New NetDeviceManager.NetDeviceInfoList

    Private WithEvents m_oNetDeviceMgr As NetDeviceManager = Nothing

    Public Property NetDeviceManager As NetDeviceManager
        Get
            Return m_oNetDeviceMgr
        End Get
        Set(ByVal value As NetDeviceManager)
            ' Because the field is WithEvents, assigning a new manager moves the OnDeviceEvent
            ' handler over to it. The device list is kept as it is.
            m_oNetDeviceMgr = value
        End Set
    End Property

    Private Sub m_oNetDeviceMgr_OnDeviceEvent(ByVal sender As Object, ByVal e As NetDeviceManager.DeviceEventArg) Handles m_oNetDeviceMgr.OnDeviceEvent
        Dim oDevice As NetDeviceManager.NetDeviceInfo = e.DeviceInfo
        Dim szComPort As String = oDevice.ToString()
        Dim iIndex As Integer = szComPort.IndexOf(vbCr)
        ' Only the device text before the first carriage return serves as the port name. A
        ' carriage return at index 0 leaves the text whole.
        If 0 < iIndex Then szComPort = szComPort.Substring(0, iIndex)

        If Me.IsMyCommPort(szComPort) Then
            If e.IsRemoved Then
                With m_oNetDeviceList
                    If .Contains(oDevice) Then
                        .Remove(oDevice)
                        ' Removal of the port in use starts the close-port test instead of raising
                        ' comEvRemove. The keep-alive tick later reports comEvRemoveClosed if the
                        ' link is gone.
                        If NetCommPort.Compare(oDevice.CommPort, Me.m_oCommPort) = 0 Then
                            Me.m_bIsClosePortTest = True
                            Me.m_iClosePortTicks = Environment.TickCount
                        Else
                            Try
                                RaiseEvent OnPort(Me, IMSComm.CommPortEventConstants.comEvRemove, szComPort)
                            Catch ex As Exception
                                fireOnError("TCPClientComm.OnPort(comEvRemove)", ex)
                            End Try
                        End If
                    End If
                End With
            Else
                ' Each plug-in report adds the device and raises comEvPlugin.
                m_oNetDeviceList.Add(oDevice)
                Try
                    RaiseEvent OnPort(Me, IMSComm.CommPortEventConstants.comEvPlugin, szComPort)
                Catch ex As Exception
                    fireOnError("TCPClientComm.OnPort(comEvPlugin)", ex)
                End Try
            End If
        End If
    End Sub

    Private Sub StartSearchingDevice()
        If m_oNetDeviceMgr IsNot Nothing Then
            ' Called each time the count is requested, and whenever enumeration starts at index 0.
            m_oNetDeviceMgr.Start()
        End If
    End Sub

    Public Function NumberOfCommPorts() As Integer Implements IMSComm.NumberOfCommPorts
        StartSearchingDevice()
        ' Returns the list as it stands when Start returns. Devices reported later by events raise
        ' the count afterward.
        Return m_oNetDeviceList.Count
    End Function

    Private Function EnumCommPortInfo(ByVal Index As Integer, ByVal bIsAllInfo As Boolean) As String
        Dim szResult As String = Nothing
        If Index >= 0 Then
            ' Index 0 restarts the search, so a loop from 0 upward refreshes the list at its
            ' start. A negative index returns Nothing.
            If Index = 0 Then StartSearchingDevice()
            Dim oNetDevice As NetDeviceManager.NetDeviceInfo = m_oNetDeviceList(Index)
            If oNetDevice IsNot Nothing Then
                szResult = oNetDevice.ToString(bIsAllInfo)
            End If
        End If
        Return szResult
    End Function

    Public Function EnumCommPort(ByVal Index As Integer) As String Implements IMSComm.EnumCommPort
        Return EnumCommPortInfo(Index, False)
    End Function

    Public Function EnumCommPortEx(ByVal Index As Integer) As String Implements IMSComm.EnumCommPortEx
        Return EnumCommPortInfo(Index, True)
    End Function
    Public Function EnumCommPortEx(ByVal Index As String) As String Implements IMSComm.EnumCommPortEx
        Dim iIndex As Integer = -1
        ' A numeric string is used as an index, so "2" selects entry 2. Other text is matched
        ' case-sensitively against each device's ToString, searching from the end. If nothing
        ' matches, the index is -1 and the result is Nothing.
        If Not Integer.TryParse(Index, iIndex) Then
            iIndex = m_oNetDeviceList.Count - 1
            While iIndex >= 0
                Dim oNetDevice As NetDeviceManager.NetDeviceInfo = m_oNetDeviceList(iIndex)
                If oNetDevice IsNot Nothing Then
                    If String.Compare(Index, oNetDevice.ToString) = 0 Then Exit While
                End If
                iIndex -= 1
            End While
        End If
        Return EnumCommPortInfo(iIndex, True)
    End Function

    Public Property EOFEnable As Boolean Implements IMSComm.EOFEnable
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Property HandShaking As IMSComm.HandshakeConstants Implements IMSComm.HandShaking
        Get
            Return IMSComm.HandshakeConstants.comNone
        End Get
        Set(ByVal value As IMSComm.HandshakeConstants)
        End Set
    End Property

    Public Property InBufferCount As Integer Implements IMSComm.InBufferCount
        Get
            Return Me.m_iRxBufferCount
        End Get
        Set(ByVal value As Integer)
            ' Only 0 is honoured, and it discards all buffered bytes. Any other value is ignored.
            If value = 0 Then Me.m_iRxBufferCount = 0
        End Set
    End Property

    Public Property InBufferSize As Integer Implements IMSComm.InBufferSize
        Get
            Return m_bRxBuffer.Length
        End Get
        Set(ByVal value As Integer)
            ' The size never drops below 4096. ReDim Preserve keeps the oldest bytes, and the
            ' count is clamped to fit. Setting 100 gives 4096, and setting 8192 gives 8192.
            If value < 4096 Then value = 4096
            If value <> Me.m_bRxBuffer.Length Then ReDim Preserve m_bRxBuffer(0 To value - 1)
            If m_iRxBufferCount > value Then m_iRxBufferCount = value
        End Set
    End Property

    Public ReadOnly Property Input As Object Implements IMSComm.Input
        Get
            Dim oResult As Object = Nothing
            ' Consumes InputLen bytes, where 0 means all of them. An empty buffer yields Nothing.
            ' Text mode decodes with Encoding.Default, the system code page.
            Dim bBuffer() As Byte = Me.Read(Me.m_iInputLen)
            If bBuffer IsNot Nothing Then
                If Me.m_iInputMode = IMSComm.InputModeConstants.comInputModeText Then
                    oResult = Encoding.Default.GetString(bBuffer)
                Else
                    oResult = bBuffer
                End If
            End If
            Return oResult
        End Get
    End Property

    Private m_iInputLen As Integer = 0

    Public Property InputLen As Integer Implements IMSComm.InputLen
        Get
            Return m_iInputLen
        End Get
        Set(ByVal value As Integer)
            ' A negative length is stored as 0, which means read everything.
            If value < 0 Then value = 0
            m_iInputLen = value
        End Set
    End Property

    Private m_iInputMode As IMSComm.InputModeConstants = IMSComm.InputModeConstants.comInputModeBinary

    Public Property InputMode As IMSComm.InputModeConstants Implements IMSComm.InputMode
        Get
            Return m_iInputMode
        End Get
        Set(ByVal value As IMSComm.InputModeConstants)
            ' Any mode other than text is stored as binary.
            If value <> IMSComm.InputModeConstants.comInputModeText Then
                value = IMSComm.InputModeConstants.comInputModeBinary
            End If
            m_iInputMode = value
        End Set
    End Property

    Public Function IsMyCommPort(ByVal szPortName As String) As Boolean Implements IMSComm.IsMyCommPort
        Dim bResult As Boolean = False
        ' True only when NetCommPort parses the name as TCP.
        If ProtocolType.Tcp = NetCommPort.ParseToProtocolType(szPortName) Then
            bResult = True
        End If
        Return bResult
    End Function

    Public Property [NullDiscard] As Boolean Implements IMSComm.NullDiscard
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Property OutBufferCount As Integer Implements IMSComm.OutBufferCount
        Get
            ' Returns the length of the most recent non-empty Write. Writes to this property are
            ' ignored.
            Return m_iBytesToAsyncSend
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    Public Property OutBufferSize As Integer Implements IMSComm.OutBufferSize
        Get
            Return -1
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    Public WriteOnly Property Output As Object Implements IMSComm.Output
        Set(ByVal value As Object)
            Try
                Dim bBuffer() As Byte = Nothing
                ' Strings are encoded with Encoding.Default and byte arrays are sent as they are.
                ' Any other non-null value goes through BitConverter.GetBytes. Nothing sends
                ' nothing, and failures go to OnError.
                If TypeOf value Is String Then
                    bBuffer = Encoding.Default.GetBytes(CStr(value))
                ElseIf TypeOf value Is Byte() Then
                    bBuffer = CType(value, Byte())
                ElseIf value IsNot Nothing Then
                    Dim oInfo As Object = BitConverter.GetBytes(value)
                    bBuffer = CType(oInfo, Byte())
                End If
                If bBuffer IsNot Nothing Then
                    Write(bBuffer, 0, bBuffer.Length)
                End If
            Catch ex As Exception
                fireOnError("TCPClientComm.Output", ex)
            End Try
        End Set
    End Property

    Public Property ParityReplace As String Implements IMSComm.ParityReplace
        Get
            Return Nothing
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public Property PortOpen As Boolean Implements IMSComm.PortOpen
        Get
            ' Reading runs the live Poll and Peek probe rather than returning a stored flag.
            Return CheckIsConnected()
        End Get
        Set(ByVal value As Boolean)
            ' Setting always closes first, so False only disconnects. True blocks the caller until
            ' the socket is connected and installed, or until the Timeout set to 3000 expires.
            Close()
            If value Then
                Dim oInfo As TCPClientComm.ConnectToPortInfo
                Dim oTimeout As New Timeout()
                oTimeout.i = 3000
                SyncLock Me.m_szCommLock
                    ' Clearing m_oComm means the getter's test, oInfo.Comm Is m_oComm, passes only
                    ' after EndAsyncConnect installs this attempt's socket.
                    Me.m_oComm = Nothing
                End SyncLock
                oInfo = AsyncConnectTo(m_oCommPort, TCPClientComm.ConnectToPortInfo.ConnectHostTypeConstants.IP)
                If oInfo IsNot Nothing Then
                    For I As Integer = 1 To 2
                        With oInfo.Comm
                            oTimeout.Reset()
                            ' Polls every millisecond until the socket is connected and
                            ' EndAsyncConnect has made it the port's, which the getter checks.
                            ' Application.DoEvents keeps a UI-thread caller pumping messages
                            ' while it waits.
                            While Not oTimeout.IsTimeout
                                Try
                                    Thread.Sleep(1)
                                    Application.DoEvents()
                                    If .Connected AndAlso oInfo.Comm Is m_oComm Then Exit Property
                                Catch ex As Exception
                                    Exit While
                                End Try
                            End While
                            ' Closing the socket after a timeout makes the pending EndAsyncConnect
                            ' fail and report Disconnect.
                            .Close()
                        End With
                        ' With no host name there is no other way to try. Otherwise the next
                        ' connect is made by name.
                        If oInfo.CommPort.Name Is Nothing Then Exit For
                        oInfo = AsyncConnectTo(m_oCommPort, TCPClientComm.ConnectToPortInfo.ConnectHostTypeConstants.Name)
                    Next
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The minimum number of buffered bytes that raises a comEvReceive OnComm event.
    ''' </summary>
    Private m_iRThreshold As Integer = 1

    Public Property RThreshold As Integer Implements IMSComm.RThreshold
        Get
            Return m_iRThreshold
        End Get
        Set(ByVal value As Integer)
            m_iRThreshold = value
        End Set
    End Property

    Private m_bIsRTSEnable As Boolean = True

    Public Property RTSEnable As Boolean Implements IMSComm.RTSEnable
        Get
            Return m_bIsRTSEnable
        End Get
        Set(ByVal value As Boolean)
            ' Stored and returned only. Nothing in the class applies it to the socket.
            m_bIsRTSEnable = value
        End Set
    End Property

    Private m_szSettings As String = "19200,N,8,1"

    Public Property Settings As String Implements IMSComm.Settings
        Get
            Return m_szSettings
        End Get
        Set(ByVal value As String)
            ' Stored and returned unchanged. Nothing in the class applies it to the socket.
            m_szSettings = value
        End Set
    End Property

    ''' <summary>
    ''' Declared with upper bound 5120, so it holds 5121 bytes. Every BeginReceive reuses it, so
    ''' only one receive may be pending at a time.
    ''' </summary>
    Private m_bCommReceiveBuffer(5120) As Byte
    Private m_iBytesToAsyncSend As Integer = 0
    Private m_iSThreshold As Integer = 1

    Public Property SThreshold As Integer Implements IMSComm.SThreshold
        Get
            Return m_iSThreshold
        End Get
        Set(ByVal value As Integer)
            ' Stored and returned only. The send path never reads it.
            m_iSThreshold = value
        End Set
    End Property
End Class
End Namespace
