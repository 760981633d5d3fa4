Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace com.cyteren
''' <summary>
''' Holds at most one TcpClient at a time in m_oComm. Every async callback, the keep-alive timer and
''' the public calls read that field as a snapshot, and only the writes to it are guarded by
''' COMM_LOCK. DebuggerNonUserCode makes the debugger step over the whole class.
''' </summary>
<DebuggerNonUserCode()> _
Friend Class NetTCPClient
    Inherits Component

    ''' <summary>
    ''' TCP Connect Status
    ''' </summary>
    ''' <remarks></remarks>
    Enum ConnectStatusConstants
        ''' <summary>
        ''' Disconnected
        ''' </summary>
        ''' <remarks></remarks>
        Disconnected
        ''' <summary>
        ''' Connecting
        ''' </summary>
        ''' <remarks></remarks>
        Connecting
        ''' <summary>
        ''' Connected
        ''' </summary>
        ''' <remarks></remarks>
        Connected
    End Enum 'ConnectStatusConstants

    ''' <summary>
    ''' Monitor Direction
    ''' </summary>
    ''' <remarks></remarks>
    Enum MonitorConstants
        ''' <summary>
        ''' Tags OnMonitor traffic that AsyncSend has just queued for sending.
        ''' </summary>
        Output
        ''' <summary>
        ''' Tags OnMonitor traffic delivered by EndAsyncReceive after a completed read.
        ''' </summary>
        Input
    End Enum 'MonitorConstants

    ''' <summary>
    ''' Required by the Component Designer
    ''' </summary>
    ''' <remarks></remarks>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Communication Error Event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="source"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event OnError(ByVal sender As Object, ByVal source As String, ByVal e As Exception) 'Event whenever occuring Error

    ''' <summary>
    ''' Communication Monitor Event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="iMonitorDataType"></param>
    ''' <param name="bDatas"></param>
    ''' <remarks></remarks>
    Public Event OnMonitor(ByVal sender As Object, ByVal iMonitorDataType As MonitorConstants, ByVal bDatas() As Byte) 'Event whenever occuring Monitor

    ''' <summary>
    ''' Communication Receive Event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="iBytesToReceive"></param>
    ''' <param name="bDatas"></param>
    ''' <remarks></remarks>
    Public Event OnDataReceive(ByVal sender As Object, ByVal iBytesToReceive As Integer, ByVal bDatas() As Byte) 'Event whenever occuring Received

    ''' <summary>
    ''' Connect Status Changed Event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="iStatus"></param>
    ''' <param name="szConnectTo"></param>
    ''' <remarks></remarks>
    Public Event OnConnectStatusChanged(ByVal sender As Object, ByVal iStatus As ConnectStatusConstants, ByVal szConnectTo As String) 'Event whenever occuring ConnectStatusChanged

    ''' <summary>
    ''' Connect Status
    ''' </summary>
    ''' <remarks></remarks>
    Private m_iConnectStatus As ConnectStatusConstants = ConnectStatusConstants.Disconnected

    ''' <summary>
    ''' Communication
    ''' </summary>
    ''' <remarks></remarks>
    Private m_oComm As TcpClient = Nothing

    ''' <summary>
    ''' Communication LOCK
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly COMM_LOCK As String = New String("Comm".ToCharArray())

    ''' <summary>
    ''' Connect client
    ''' </summary>
    ''' <remarks></remarks>
    Private m_oConnectTo As IPEndPoint = Nothing

    ''' <summary>
    ''' End Send
    ''' </summary>
    ''' <remarks></remarks>
    Private m_oEndSend As AsyncCallback = Nothing

    ''' <summary>
    ''' End Receive
    ''' </summary>
    ''' <remarks></remarks>
    Private m_oEndReceive As AsyncCallback = Nothing

    ''' <summary>
    ''' End Connect
    ''' </summary>
    ''' <remarks></remarks>
    Private m_oEndConnect As AsyncCallback = Nothing

    ''' <summary>
    ''' End Disconnected
    ''' </summary>
    ''' <remarks></remarks>
    Private m_oEndDisconnected As AsyncCallback = Nothing

#Region "Component Designer generated code"

    ''' <summary> 
    ''' Required method for Designer support - do not modify 
    ''' the contents of this method with the code editor.
    ''' </summary> 
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub 'InitializeComponent

#End Region

    ''' <summary> 
    ''' Clean up any resources being used.
    ''' </summary> 
    <DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The designer container is disposed here, and an open connection and keep-alive timer are
        ' closed by this override.
        Try
            If disposing Then
                Me.Close()
            End If

            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Runs in Finally so the base Component is disposed even if disposing the container
            ' throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub 'Dispose

    ''' <summary>
    ''' CheckIsConnected Delegate
    ''' </summary>
    ''' <remarks></remarks>
    Private m_oCheckIsConnectedDelegate As TimerCallback = AddressOf CheckIsConnected

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerNonUserCode()> _
    Public Sub New()
        ' The four completion callbacks below are created once and reused by every BeginSend,
        ' BeginReceive, BeginConnect and BeginDisconnect call, instead of building a new delegate
        ' per operation.
        MyBase.new()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        m_oEndSend = AddressOf Me.EndAsyncSend
        m_oEndReceive = AddressOf Me.EndAsyncReceive
        m_oEndConnect = AddressOf Me.EndAsyncConnect
        m_oEndDisconnected = AddressOf Me.EndAsyncDisconnected

    End Sub 'New

    ''' <summary>
    ''' Constructor with Container
    ''' </summary>
    ''' <param name="container"></param>
    ''' <remarks></remarks>
    <DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        Me.New()

        ' Registering with the container means the container's own Dispose will dispose this
        ' component as well.
        If container IsNot Nothing Then
            container.Add(Me)
        End If

    End Sub 'New

    ''' <summary>
    ''' Fire On Error
    ''' </summary>
    ''' <param name="source"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overridable Shadows Sub fireOnError(ByVal source As String, ByVal e As Exception)
        ' Handler exceptions are swallowed so that reporting an error can never throw back into
        ' the socket callback or timer thread that called it.
        Try
            RaiseEvent OnError(Me, source, e)
        Catch ex As Exception
            'ignore
        End Try
    End Sub 'fireOnError

    ''' <summary>
    ''' Close Keep Alive Timer
    ''' </summary>
    ''' <remarks></remarks>
    Private m_oKeepAliveTimer As System.Threading.Timer = Nothing

    ''' <summary>
    ''' Close Keep Alive Timer
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CloseKeepAliveTimer()
        ' Takes a snapshot and clears the field before disposing, so a second caller, or a later
        ' Attach, sees Nothing and never disposes the same timer twice.
        Dim oTimer As System.Threading.Timer = m_oKeepAliveTimer

        m_oKeepAliveTimer = Nothing

        Try
            If oTimer IsNot Nothing Then
                oTimer.Dispose()
            End If
        Catch ex As Exception
            fireOnError("CloseKeepAliveTimer()", ex)
        End Try
    End Sub 'CloseKeepAliveTimer

    ''' <summary>
    ''' Close TCP/IP Connect
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Close()
        Dim oComm As TcpClient
        ' Swapping the client out under the lock means only one of several concurrent Close calls
        ' (user, keep-alive timer, failed send or receive) gets a non-null client and runs the
        ' teardown; the rest fall through doing nothing.
        SyncLock COMM_LOCK
            oComm = m_oComm
            m_oComm = Nothing
        End SyncLock

        ' The timer is stopped even when no client was held, so a timer started by Attach never
        ' outlives the connection.
        CloseKeepAliveTimer()

        If oComm IsNot Nothing Then
            Try
                ' The socket is shut down in both directions before the TcpClient itself is
                ' closed. Each step has its own Try so a failure in the first still lets the
                ' second run.
                If oComm.Client IsNot Nothing Then
                    With oComm.Client
                        .Shutdown(SocketShutdown.Both)
                        .Close()
                    End With
                End If
            Catch ex As Exception
                fireOnError("MyTCPClient.Close()", ex)
            End Try

            Try
                oComm.Close()
            Catch ex As Exception
                fireOnError("MyTCPClient.Close()", ex)
            End Try

            ' Fires only when the stored status differs, so a Close while already Disconnected
            ' raises no event.
            fireOnConnectStatusChanged(ConnectStatusConstants.Disconnected)

            Try
                ' Blocks the calling thread for 200 ms and then forces a garbage collection. When
                ' Close is reached from the timer or an I/O callback, that thread is held for this
                ' time.
                Thread.Sleep(200)
                GC.Collect()
            Catch ex As Exception
                fireOnError("MyTCPClient.Close()", ex)
            End Try
        End If
    End Sub 'Close

    ''' <summary>
    ''' Fire On Connect Changed
    ''' </summary>
    ''' <param name="iStatus"></param>
    ''' <remarks></remarks>
    Protected Overridable Shadows Sub fireOnConnectStatusChanged(ByVal iStatus As ConnectStatusConstants)
        ' Repeated reports of the same status are dropped. For example, Connecting followed by
        ' Connecting raises one event.
        If m_iConnectStatus = iStatus Then
            Exit Sub 'don't fire event
        End If

        ' The field is updated before the event is raised, so handlers reading state see the new
        ' value. The update is not locked.
        m_iConnectStatus = iStatus

        Try
            RaiseEvent OnConnectStatusChanged(Me, iStatus, ConnectTo)
        Catch ex As Exception
            fireOnError("MyTCPClient.fireOnConnectStatusChanged()", ex)
        End Try
    End Sub 'fireOnConnectStatusChanged

    ''' <summary>
    ''' AsyncConnect
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AsyncConnect() As Boolean
        Me.Close() '先把未用之連線關掉,以便再聯機.

        Dim bRetVal As Boolean = False
        ' Reconnects to whichever endpoint was stored last by an overload or by Attach; with none
        ' stored, the method returns False without raising any event.
        Dim oIPEndPoint As IPEndPoint = m_oConnectTo

        If oIPEndPoint IsNot Nothing Then
            Dim oComm As TcpClient = Nothing
            ' Only IPv4 and IPv6 endpoints get a client; any other address family returns False
            ' silently.
            Select Case oIPEndPoint.AddressFamily
                Case AddressFamily.InterNetwork, AddressFamily.InterNetworkV6
                    ' Close just cleared m_oComm, so in practice a fresh TcpClient is created for
                    ' each connect attempt.
                    oComm = m_oComm
                    If oComm Is Nothing Then
                        oComm = New TcpClient
                        SyncLock COMM_LOCK
                            m_oComm = oComm
                        End SyncLock
                    End If
            End Select

            If oComm IsNot Nothing Then
                ' Discards any bytes still buffered from the previous connection before the new
                ' one starts filling m_bRxBuffer. This reset is done without RECEIVE_BUFFER_LOCK.
                m_iRxBufferCount = 0
                fireOnConnectStatusChanged(ConnectStatusConstants.Connecting)
                Try
                    ' Completion goes to EndAsyncConnect on a thread-pool thread. True therefore
                    ' means only that the attempt has started, not that it succeeded.
                    oComm.BeginConnect(oIPEndPoint.Address, oIPEndPoint.Port, m_oEndConnect, Nothing)
                    bRetVal = True
                Catch ex As Exception
                    fireOnError("MyTCPClient.AsyncConnect()", ex)
                End Try
            End If
        End If

        Return bRetVal
    End Function 'AsyncConnect

    ''' <summary>
    ''' AsyncConnect with IPEndPoint
    ''' </summary>
    ''' <param name="oIPEndPoint"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AsyncConnect(ByVal oIPEndPoint As IPEndPoint) As Boolean
        ' The endpoint is stored before connecting, so the parameterless overload and ConnectTo
        ' use it afterwards.
        m_oConnectTo = oIPEndPoint

        Return AsyncConnect()
    End Function 'AsyncConnect

    ''' <summary>
    ''' AsyncConnect with IPAddress,Port
    ''' </summary>
    ''' <param name="oIPAddress"></param>
    ''' <param name="iPort"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AsyncConnect(ByVal oIPAddress As IPAddress, ByVal iPort As Integer) As Boolean
        Dim bRetVal As Boolean = False

        If oIPAddress IsNot Nothing Then
            Try
                ' IPEndPoint rejects a port outside 0 to 65535; the exception is reported through
                ' OnError and False is returned.
                Dim oIPEndPoint As New IPEndPoint(oIPAddress, iPort)

                bRetVal = AsyncConnect(oIPEndPoint)
            Catch ex As Exception
                fireOnError("MyTCPClient.AsyncConnect()", ex)
            End Try
        End If

        Return bRetVal
    End Function 'AsyncConnect

    ''' <summary>
    ''' AsyncConnect With String Address Format
    ''' IP0:Port
    ''' [IP0]:Port
    ''' </summary>
    ''' <param name="szAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AsyncConnect(ByVal szAddress As String) As Boolean
        Dim bRetVal As Boolean = False

        Try
            Dim iPort As Integer = 1001 'default port
            Dim i As Integer = szAddress.IndexOf("]:")

            If i > 0 Then
                i += 1 'for ']'
            Else
                i = szAddress.IndexOf(":"c)
            End If

            ' i must be above 0, so a leading ':' is not treated as a port separator. For "::1", i
            ' is 0, the whole string stays the address and the default port is used.
            If i > 0 Then
                ' When the text after the colon is not a number, the address is left whole. For
                ' "fe80::1", the ":1" fails to parse, so "fe80::1" is parsed as an IPv6 address
                ' with the default port.
                If Integer.TryParse(szAddress.Substring(i + 1), iPort) Then
                    szAddress = szAddress.Substring(0, i)
                Else
                    'ignore
                    iPort = 1001 'set default port
                End If
            End If

            Dim oIPAddress As IPAddress = Nothing

            ' An unparsable address returns False without raising OnError. A Nothing argument
            ' throws at IndexOf, and that is reported through OnError.
            If IPAddress.TryParse(szAddress, oIPAddress) Then
                Dim oIPEndPoint As New IPEndPoint(oIPAddress, iPort)

                bRetVal = AsyncConnect(oIPEndPoint)
            End If
        Catch ex As Exception
            fireOnError("MyTCPClient.AsyncConnect()", ex)
        End Try

        Return bRetVal
    End Function 'AsyncConnect

    ''' <summary>
    ''' Attached by other TCPListener
    ''' </summary>
    ''' <param name="oTcpClient"></param>
    ''' <remarks></remarks>
    <DebuggerNonUserCode()> _
    Public Overridable Sub Attach(ByVal oTcpClient As TcpClient)

        If oTcpClient IsNot Nothing Then
            If oTcpClient.Client IsNot Nothing Then
                SyncLock COMM_LOCK
                    m_oComm = oTcpClient
                    ' ConnectTo is derived from this remote endpoint; TryCast yields Nothing when
                    ' the endpoint is not an IPEndPoint.
                    m_oConnectTo = TryCast(oTcpClient.Client.RemoteEndPoint, IPEndPoint)
                End SyncLock

                If oTcpClient IsNot Nothing Then
                    Try
                        ' Starts CheckIsConnected immediately and then every 200 ms on a
                        ' thread-pool thread, and keeps doing so until Close disposes the timer.
                        m_oKeepAliveTimer = New System.Threading.Timer(m_oCheckIsConnectedDelegate, Nothing, 0, 200) 'check delay
                        ' Reading is started before the status event, so data arriving while
                        ' handlers run is already being received.
                        beginRead()

                        Dim iStatus As ConnectStatusConstants = ConnectStatusConstants.Disconnected
                        ' Reports Connected or Disconnected from the client's own state. After a
                        ' failed EndConnect, this moves the status from Connecting to
                        ' Disconnected.
                        If oTcpClient.Connected Then
                            iStatus = ConnectStatusConstants.Connected
                        End If

                        fireOnConnectStatusChanged(iStatus)
                    Catch ex As Exception
                        fireOnError("MyTCPClient.Attach()", ex)
                    End Try
                End If
            End If
        End If
    End Sub 'Attach

    ''' <summary>
    ''' End Connect
    ''' </summary>
    ''' <param name="ar"></param>
    ''' <remarks></remarks>
    Private Sub EndAsyncConnect(ByVal ar As IAsyncResult)
        'When connected
        Dim oComm As TcpClient = m_oComm

        If oComm IsNot Nothing Then
            Try
                ' A failed connect is reported here and the client is closed, which then
                ' fires the Disconnected status.
                oComm.EndConnect(ar)  'complete connect
            Catch ex As Exception
                fireOnError("MyTCPClient.EndAsyncConnect()", ex)
                Me.Close()
                Exit Sub
            End Try

            ' Disposes any previous timer before Attach overwrites m_oKeepAliveTimer with a new
            ' one.
            CloseKeepAliveTimer()

            'going on connected
            Attach(oComm)
        End If
    End Sub 'EndAsyncConnect

    ''' <summary>
    ''' Async Disconnect
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AsyncDisconnect()
        Try
            Dim oComm As TcpClient = m_oComm

            If oComm IsNot Nothing Then
                ' m_oComm is not cleared here, so the same TcpClient stays held after the
                ' disconnect completes.
                Dim oSocket As Socket = oComm.Client

                If oSocket IsNot Nothing Then
                    'must be Async reuse
                    oSocket.BeginDisconnect(True, m_oEndDisconnected, Nothing)
                End If
            End If
        Catch ex As Exception
            fireOnError("MyTCPClient.AsyncDisconnect:BeginDisconnect()", ex)
        End Try
    End Sub 'AsyncDisconnect

    ''' <summary>
    ''' Check Comm Object is Connected
    ''' </summary>
    ''' <param name="oComm"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function CheckCommIsConnected(ByVal oComm As TcpClient) As Boolean
        Dim bRetVal As Boolean

        Dim oSocket As Socket = Nothing

        bRetVal = False

        If oComm IsNot Nothing Then
            ' Connected reflects only the last socket operation, so a true value is then checked
            ' against the live socket below.
            If oComm.Connected Then
                oSocket = oComm.Client
                bRetVal = True
            End If
        End If

        If oSocket IsNot Nothing Then
            Dim bBuffer() As Byte = New Byte() {0}

            Try
                With oSocket
                    ' A zero-timeout Poll returns true when data is waiting or the peer has closed
                    ' or reset. A Peek of one byte tells these apart: 0 bytes means an orderly
                    ' close, and the peeked data stays queued for the pending BeginReceive.
                    If .Poll(0, SelectMode.SelectRead) Then
                        If .Receive(bBuffer, SocketFlags.Peek) = 0 Then
                            bRetVal = False
                        End If
                    End If
                End With
            Catch ex As Exception
                ' Any failure while probing counts as not connected.
                bRetVal = False
                fireOnError("MyTCPClient.CheckIsConnected()", ex)
            End Try
        End If

        Return bRetVal
    End Function 'CheckCommIsConnected

    ''' <summary>
    ''' Check Current Thread is connected.
    ''' </summary>
    ''' <param name="oState"></param>
    ''' <remarks></remarks>
    Protected Sub CheckIsConnected(ByVal oState As Object)
        Dim oComm As TcpClient = m_oComm

        If oComm IsNot Nothing Then
            ' A client that never reached Connected is left alone; only a link that was up and has
            ' now dropped is closed by the timer.
            If oComm.Connected Then
                If Not CheckCommIsConnected(oComm) Then
                    ' Close disposes this same timer from inside its own callback and fires
                    ' Disconnected.
                    Me.Close()
                End If
            End If
        End If
    End Sub 'CheckIsConnected

    ''' <summary>
    ''' Get IsConnected
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            Dim oComm As TcpClient = m_oComm
            Dim bRetVal As Boolean = False

            Try
                If oComm IsNot Nothing Then
                    ' Performs the same live probe as the keep-alive timer, so reading this
                    ' property can also raise OnError.
                    If oComm.Connected Then
                        bRetVal = CheckCommIsConnected(oComm)
                    End If
                End If
            Catch ex As SocketException
                fireOnError("MyTCPClient.IsConnected", ex)
                Me.Close()
            Catch ex As Exception
                fireOnError("MyTCPClient.IsConnected", ex)
            End Try

            Return bRetVal
        End Get
    End Property 'IsConnected


    ''' <summary>
    ''' End Async Disconnected
    ''' </summary>
    ''' <param name="ar"></param>
    ''' <remarks></remarks>
    Private Sub EndAsyncDisconnected(ByVal ar As IAsyncResult)
        Dim iState As ConnectStatusConstants
        Try
            Dim oComm As TcpClient = m_oComm

            ' Starts from Disconnected, so a failed EndDisconnect still reports Disconnected.
            iState = ConnectStatusConstants.Disconnected

            If oComm IsNot Nothing Then
                Dim oSocket As Socket = oComm.Client
                If oSocket IsNot Nothing Then
                    oSocket.EndDisconnect(ar)

                    ' Because BeginDisconnect asked for socket reuse, the status is read back from
                    ' the client instead of being assumed.
                    If oComm.Connected Then
                        iState = ConnectStatusConstants.Connected
                    End If
                End If
            End If
        Catch ex As Exception
            fireOnError("MyTCPClient.EndAsyncConnect:EndDisConnect()", ex)
        End Try

        Try
            fireOnConnectStatusChanged(iState)
        Catch ex As Exception
            fireOnError("MyTCPClient.EndAsyncConnect:EndDisConnect()", ex)
        End Try
    End Sub 'EndAsyncDisconnected

    ''' <summary>
    ''' Get ConnectTo
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ConnectTo() As String
        Get
            Dim szRetVal As String = Nothing
            Dim oIPEndPoint As IPEndPoint = m_oConnectTo

            If oIPEndPoint IsNot Nothing Then
                szRetVal = oIPEndPoint.ToString()
            End If

            Return szRetVal
        End Get
    End Property 'ConnectTo

    ''' <summary>
    ''' End Send
    ''' </summary>
    ''' <param name="ar"></param>
    ''' <remarks></remarks>
    Private Sub EndAsyncSend(ByVal ar As IAsyncResult)
        Try
            Dim oComm As TcpClient = m_oComm

            If oComm IsNot Nothing Then
                Dim oSocket As Socket = oComm.Client

                If oSocket IsNot Nothing Then
                    ' EndSend returns the byte count actually sent. The buffer comes back through
                    ' AsyncState, set by AsyncSend to the exact array it queued.
                    Dim iBytesToSend As Integer = oSocket.EndSend(ar)

                    If iBytesToSend > 0 Then
                        'call event function
                        Dim bBuffer() As Byte = TryCast(ar.AsyncState, Byte())

                        If bBuffer IsNot Nothing Then
                            fireOnSend(iBytesToSend, bBuffer)
                        End If
                    End If
                End If
            End If
        Catch ex As SocketException
            fireOnError("MyTCPClient.EndAsyncSend()", ex)
            ' A socket error during a send tears the connection down; other exceptions are only
            ' reported.
            Me.Close()
        Catch ex As Exception
            fireOnError("MyTCPClient.EndAsyncSend()", ex)
        End Try
    End Sub 'EndAsyncSend

    ''' <summary>
    ''' Fire On Send
    ''' </summary>
    ''' <param name="iBytesToSend"></param>
    ''' <param name="bBuffer"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub fireOnSend(ByVal iBytesToSend As Integer, ByVal bBuffer() As Byte)

    End Sub 'fireOnSend

    ''' <summary>
    ''' Begin Read
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub beginRead()
        Try
            Dim oComm As TcpClient = m_oComm

            If oComm IsNot Nothing Then
                Dim oSocket As Socket = oComm.Client

                If oSocket IsNot Nothing Then
                    If oSocket.Connected Then
                        ' A fresh 2048-byte array is made for each read and passed as AsyncState,
                        ' so each completion owns its buffer and is never overwritten by the next
                        ' read.
                        Dim bBuffer() As Byte = New Byte(2047) {}  'all bytes

                        ' Completion goes to EndAsyncReceive, which calls beginRead again. This
                        ' keeps exactly one receive outstanding while the socket stays connected.
                        oSocket.BeginReceive(bBuffer, 0, bBuffer.Length, SocketFlags.None, m_oEndReceive, bBuffer)
                    End If
                End If
            End If
        Catch ex As SocketException
            fireOnError("MyTCPClient.beginRead()", ex)
            Me.Close()
        Catch ex As Exception
            fireOnError("MyTCPClient.beginRead()", ex)
        End Try
    End Sub 'beginRead

    ''' <summary>
    ''' End Read
    ''' </summary>
    ''' <param name="ar"></param>
    ''' <remarks></remarks>
    Private Sub EndAsyncReceive(ByVal ar As IAsyncResult)
        Dim bBuffer() As Byte = Nothing
        Dim iBytesToReceive As Integer = 0
        Dim oComm As TcpClient = m_oComm

        Try
            If oComm IsNot Nothing Then
                ' When the client is no longer connected, the pending read is not ended and the
                ' count stays 0, so no data is delivered.
                If oComm.Connected Then
                    Dim oSocket As Socket = oComm.Client

                    If oSocket IsNot Nothing Then
                        iBytesToReceive = oSocket.EndReceive(ar)    'get bytes length
                    End If
                End If
            End If

            ' A count of 0 means the peer closed. bBuffer then stays Nothing and no events are
            ' raised; the keep-alive timer is what closes the link.
            If iBytesToReceive > 0 Then
                'call event function
                bBuffer = TryCast(ar.AsyncState, Byte())
            End If
        Catch ex As SocketException
            fireOnError("MyTCPClient.EndAsyncConnect:EndReceive()", ex)
            Me.Close()
        Catch ex As Exception
            fireOnError("MyTCPClient.EndAsyncConnect:EndReceive()", ex)
        End Try

        ' The next receive is queued before this chunk is handed to handlers, so reading continues
        ' while handlers run. If the socket is no longer connected, beginRead queues nothing.
        beginRead()

        If bBuffer IsNot Nothing Then
            If iBytesToReceive <> bBuffer.Length Then
                ' Trims the array to the bytes actually read. For example, 5 bytes received in the
                ' 2048-byte array leave an array of length 5, indexes 0 to 4.
                ReDim Preserve bBuffer(0 To iBytesToReceive - 1)
            End If

            Try
                ' Buffers the chunk for Read and raises OnDataReceive; this runs before OnMonitor.
                fireOnReceive(iBytesToReceive, bBuffer)
            Catch ex As Exception
                fireOnError("MyTCPClient.EndAsyncConnect:EndReceive()", ex)
            End Try

            Try
                RaiseEvent OnMonitor(Me, MonitorConstants.Input, bBuffer)
            Catch ex As Exception
                fireOnError("MyTCPClient.EndAsyncConnect:EndReceive()", ex)
            End Try
        End If
    End Sub 'EndAsyncReceive

    ''' <summary>
    ''' Async Send
    ''' </summary>
    ''' <param name="bBuffer"></param>
    ''' <param name="iOffset"></param>
    ''' <param name="iLength"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AsyncSend(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Boolean
        Dim bRetVal As Boolean = False

        Try
            Dim oComm As TcpClient = m_oComm

            If oComm IsNot Nothing AndAlso bBuffer IsNot Nothing Then
                Dim oSocket As Socket = oComm.Client

                If oSocket IsNot Nothing Then
                    If oSocket.Connected Then
                        ' The caller's array is sent as is only when the offset is 0 and the
                        ' length covers the whole array; otherwise the range is copied into a new
                        ' array.
                        Dim bBufferResult() As Byte = bBuffer

                        If iOffset <> 0 OrElse iLength <> bBuffer.Length Then
                            ' Clamps the range to the array. Example: a 10-byte array with offset
                            ' 4 and length 8 gives 12 > 10, so the length becomes 6 and bytes 4 to
                            ' 9 are copied.
                            If iOffset + iLength > bBuffer.Length Then
                                iLength = bBuffer.Length - iOffset
                            End If

                            ReDim bBufferResult(0 To iLength - 1)
                            Array.Copy(bBuffer, iOffset, bBufferResult, 0, iLength)
                        End If

                        ' The sent array also travels as AsyncState, so EndAsyncSend can report
                        ' exactly what was queued.
                        oSocket.BeginSend(bBufferResult, 0, iLength, SocketFlags.None, m_oEndSend, bBufferResult)
                        bRetVal = True

                        ' Raised once the send is queued, not when it completes; the completed
                        ' count arrives later through fireOnSend.
                        RaiseEvent OnMonitor(Me, MonitorConstants.Output, bBufferResult)
                    End If
                End If
            End If
        Catch ex As SocketException
            fireOnError("MyTCPClient.AsyncSend()", ex)
            Me.Close()
        Catch ex As Exception
            fireOnError("MyTCPClient.AsyncSend()", ex)
        End Try

        Return bRetVal
    End Function 'AsyncSend

    ''' <summary>
    ''' Receive Buffer
    ''' </summary>
    ''' <remarks></remarks>
    Private m_bRxBuffer(0 To 2048) As Byte 'ReceiveBuffer

    ''' <summary>
    ''' Receive Buffer Count
    ''' </summary>
    ''' <remarks></remarks>
    Private m_iRxBufferCount As Integer = 0

    ''' <summary>
    ''' Receive Buffer Lock
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly RECEIVE_BUFFER_LOCK As String = "RECEIVE_BUFFER_LOCK"

    ''' <summary>
    ''' Sync Read
    ''' </summary>
    ''' <param name="iLength"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Read(ByVal iLength As Integer) As Byte()
        ' Returns Nothing when nothing is buffered. Otherwise the array is sized to the smaller of
        ' the request and the buffered count, for example 10 requested with 4 buffered gives 4
        ' bytes.
        Dim bRetVal() As Byte = Nothing

        ' The count is read here without the lock; the overload takes the lock for the copy
        ' itself.
        If m_iRxBufferCount > 0 Then
            If iLength > m_iRxBufferCount Then
                iLength = m_iRxBufferCount
            End If

            ReDim bRetVal(0 To iLength - 1)

            Read(bRetVal, 0, iLength)
        End If

        Return bRetVal
    End Function 'Read

    ''' <summary>
    ''' Sync Read
    ''' </summary>
    ''' <param name="bBuffer"></param>
    ''' <param name="iOffset"></param>
    ''' <param name="iLength"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Read(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
        SyncLock RECEIVE_BUFFER_LOCK
            If m_iRxBufferCount > 0 Then
                ' Clamps first to the room in the caller's array and then to the bytes buffered.
                ' Example: array length 8, offset 6, length 4 with 10 buffered gives 2 bytes
                ' copied.
                If iOffset + iLength > bBuffer.Length Then
                    iLength = bBuffer.Length - iOffset
                End If

                If iLength > m_iRxBufferCount Then
                    iLength = m_iRxBufferCount
                End If

                If 0 < iLength Then
                    Array.Copy(m_bRxBuffer, 0, bBuffer, iOffset, iLength)

                    ' The bytes left over are moved down to index 0, so the buffer always starts
                    ' at the oldest unread byte. In the example, 8 bytes remain and are moved to
                    ' the front.
                    m_iRxBufferCount -= iLength
                    Array.Copy(m_bRxBuffer, iLength, m_bRxBuffer, 0, m_iRxBufferCount)
                Else
                    iLength = 0
                End If
            Else
                iLength = 0
            End If
        End SyncLock

        Return iLength
    End Function 'Read

    ''' <summary>
    ''' Fire On Receive
    ''' </summary>
    ''' <param name="iBytesToReceive"></param>
    ''' <param name="bBuffer"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub fireOnReceive(ByVal iBytesToReceive As Integer, ByVal bBuffer() As Byte)
        SyncLock RECEIVE_BUFFER_LOCK
            ' Only what fits is kept. Example: 2000 buffered plus a 100-byte chunk gives 2100 >=
            ' 2049, so only 49 bytes are stored. When the buffer is full, nothing is stored.
            If m_iRxBufferCount + iBytesToReceive >= m_bRxBuffer.Length Then
                iBytesToReceive = m_bRxBuffer.Length - m_iRxBufferCount
            End If

            If iBytesToReceive > 0 Then
                Array.Copy(bBuffer, 0, m_bRxBuffer, m_iRxBufferCount, iBytesToReceive)
                m_iRxBufferCount += iBytesToReceive
            End If
        End SyncLock

        Try
            ' Raised outside the lock with the count that was stored and the full received chunk,
            ' so a handler may call Read without blocking on the same lock.
            RaiseEvent OnDataReceive(Me, iBytesToReceive, bBuffer)
        Catch ex As Exception
            fireOnError("MyTCPClient.OnDataReceive()", ex)
        End Try
    End Sub 'fireOnReceive

End Class
End Namespace
