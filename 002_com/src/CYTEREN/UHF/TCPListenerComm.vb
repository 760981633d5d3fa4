' Runs a TCP server behind the same IMSComm interface used for serial ports, so callers can treat
' a listening socket like a comm port. Setting CommPort to a TCP listen-mode address and then
' PortOpen to True starts a TcpListener. Each accepted socket is wrapped in a TCPClientComm, kept
' in a list and has its events relayed through this component. Writes go to every client. Reads
' come from whichever client has buffered input. The field m_oTCPClient tracks the client most
' recently involved in an event or read. The accept callback and the public members share the
' client list under one lock object.
Imports System.Net.Sockets
Imports System.ComponentModel

Namespace CYTEREN.UHF

    ''' <summary>
    ''' Serial-line members with no TCP meaning return fixed values and ignore assignments; buffer,
    ''' input and output members act on the accepted clients.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Friend Class TCPListenerComm
        Inherits Component
        Implements IMSComm

        ''' <summary>
        ''' Idle holds before listening, after Close and after a failed start; Listening covers the
        ''' step from creating the listener to issuing the first accept; Listened means accepts are
        ''' pending, and only this value makes PortOpen return True.
        ''' </summary>
        Public Enum ListenStatusConstants As Integer
            Idle = 0
            Listening = 1
            Listened = 2
        End Enum

        Public Delegate Sub OnListenStatusChangedHandler(ByVal sender As Object, ByVal iStatus As ListenStatusConstants)

        Public Event OnComm As IMSComm.OnCommEventHandler Implements IMSComm.OnComm
        Public Event OnPort As IMSComm.OnPortEventHandler Implements IMSComm.OnPort
        Public Event OnError As TCPClientComm.OnErrorHandler
        Public Event OnReceive As TCPClientComm.OnReceiveHandler
        Public Event OnConnectStatusChanged As TCPClientComm.OnConnectStatusChangedHandler
        Public Event OnListenStatusChanged As OnListenStatusChangedHandler

        ''' <summary>
        ''' Changed only through fireOnListenStatusChanged, which raises the event only when the
        ''' value really differs.
        ''' </summary>
        Private m_iListenStatus As ListenStatusConstants = ListenStatusConstants.Idle
        Private m_oComm As TcpListener = Nothing
        ''' <summary>
        ''' New String builds a distinct instance rather than the interned literal, so this lock
        ''' object is private to each component and guards the client list and the listener check in
        ''' the accept callback.
        ''' </summary>
        Private m_szCommLock As String = New String("Comm".ToCharArray())
        Private m_szListenWith As String = Nothing

        ''' <summary>
        ''' The current client: the last one that raised a relayed event or error, or was read from.
        ''' CommEvent and the fast path of GetHadInputDataCommPort use it, and Close resets it to
        ''' Nothing.
        ''' </summary>
        Protected m_oTCPClient As TCPClientComm = Nothing
        ''' <summary>
        ''' Every accepted client stays here until Close detaches and clears them all; within this
        ''' class nothing else removes an entry.
        ''' </summary>
        Protected m_oTCPClientList As New List(Of TCPClientComm)

        ''' <summary>
        ''' One delegate instance is reused for every BeginAcceptTcpClient, so each completed accept
        ''' re-arms the same callback.
        ''' </summary>
        Private m_oEndAcceptTcpClient As AsyncCallback = AddressOf EndAcceptTcpClient
        ''' <summary>
        ''' Passed to TcpListener.Start as the pending-connection backlog when non-zero; it is not a
        ''' cap on accepted clients, and zero uses the parameterless Start.
        ''' </summary>
        Private m_iMaxConnectionCount As Integer = 0

        ''' <summary>
        ''' The same delegate instances are attached to each client in EndAcceptTcpClient and
        ''' detached from it in Close.
        ''' </summary>
        Private m_oOnErrorHandler As TCPClientComm.OnErrorHandler = AddressOf OnErrorEventProc
        Private m_oOnCommEventHandler As IMSComm.OnCommEventHandler = AddressOf OnCommEventProc
        Private m_oOnPortEventHandler As IMSComm.OnPortEventHandler = AddressOf OnPortEventProc
        Private m_oOnReceiveHandler As TCPClientComm.OnReceiveHandler = AddressOf OnReceiveEventProc
        Private m_oOnConnectStatusChangedHandler As TCPClientComm.OnConnectStatusChangedHandler = AddressOf OnConnectStatusChangedProc

        ''' <summary>
        ''' Registers the component with a designer container so it is disposed along with it.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()>
        Public Sub New(ByVal container As System.ComponentModel.IContainer)
            MyClass.New()

            If (container IsNot Nothing) Then
                container.Add(Me)
            End If
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' May be Nothing before any client has connected or been used, and again after Close.
        ''' </summary>
        Public ReadOnly Property ClientCommPort() As TCPClientComm
            Get
                Return m_oTCPClient
            End Get
        End Property

        ''' <summary>
        ''' Overridable factory so a derived listener can wrap accepted sockets in its own
        ''' TCPClientComm type; it runs on the thread where the async accept completes, before the
        ''' lock is taken.
        ''' </summary>
        Protected Overridable Function NewTCPClient(ByVal oTcpClient As TcpClient) As TCPClientComm
            Return New TCPClientComm(oTcpClient)
        End Function

        Protected Overridable Sub OnErrorEventProc(ByVal sender As Object, ByVal source As String, ByVal e As System.Exception)
            fireOnError(sender, source, e)
        End Sub

        ''' <summary>
        ''' A client sender becomes the current client. Exceptions thrown by OnError subscribers are
        ''' printed and swallowed, so a failing handler cannot break the accept callback or the
        ''' client that raised the error.
        ''' </summary>
        Protected Overridable Sub fireOnError(ByVal sender As Object, ByVal source As String, ByVal e As System.Exception)
            Try
                If (TypeOf sender Is TCPClientComm) Then
                    m_oTCPClient = DirectCast(sender, TCPClientComm)
                End If

                RaiseEvent OnError(sender, source, e)
            Catch ex As Exception
                Debug.Print("TCPListenerComm.fireOnError: " & ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Used for errors of the listener itself; the sender is Me, so the current client is left
        ''' unchanged.
        ''' </summary>
        Protected Overridable Sub fireOnError(ByVal source As String, ByVal e As System.Exception)
            fireOnError(Me, source, e)
        End Sub

        ''' <summary>
        ''' The cast comes before RaiseEvent, so a sender that is not a TCPClientComm throws, and
        ''' the event is skipped and only printed.
        ''' </summary>
        Protected Overridable Sub OnCommEventProc(ByVal sender As Object)
            Try
                m_oTCPClient = DirectCast(sender, TCPClientComm)
                RaiseEvent OnComm(sender)
            Catch ex As Exception
                Debug.Print("TCPListenerComm.OnCommEventProc: " & ex.ToString)
            End Try
        End Sub

        Protected Overridable Sub OnPortEventProc(ByVal sender As Object, ByVal iAction As IMSComm.CommPortEventConstants, ByVal CommPort As String)
            fireOnPort(sender, iAction, CommPort)
        End Sub

        ''' <summary>
        ''' Also called directly by EndAcceptTcpClient to announce a new connection as comEvPlugin.
        ''' </summary>
        Protected Overridable Sub fireOnPort(ByVal sender As Object, ByVal iAction As IMSComm.CommPortEventConstants, ByVal CommPort As String)
            Try
                m_oTCPClient = DirectCast(sender, TCPClientComm)
                RaiseEvent OnPort(sender, iAction, CommPort)
            Catch ex As Exception
                Debug.Print("TCPListenerComm.fireOnPort: " & ex.ToString)
            End Try
        End Sub

        Protected Overridable Sub OnReceiveEventProc(ByVal sender As Object, ByVal iBytesToReceive As Integer, ByVal bBuffer() As Byte)
            fireOnReceive(sender, iBytesToReceive, bBuffer)
        End Sub

        Protected Overridable Sub fireOnReceive(ByVal sender As Object, ByVal iBytesToReceive As Integer, ByVal bBuffer() As Byte)
            Try
                m_oTCPClient = DirectCast(sender, TCPClientComm)
                RaiseEvent OnReceive(sender, iBytesToReceive, bBuffer)
            Catch ex As Exception
                Debug.Print("TCPListenerComm.fireOnReceive: " & ex.ToString)
            End Try
        End Sub

        Protected Overridable Sub OnConnectStatusChangedProc(ByVal sender As Object, ByVal iStatus As TCPClientComm.ConnectStatusConstants, ByVal szConnectTo As String)
            fireOnConnectStatusChanged(sender, iStatus, szConnectTo)
        End Sub

        Protected Overridable Sub fireOnConnectStatusChanged(ByVal sender As Object, ByVal iStatus As TCPClientComm.ConnectStatusConstants, ByVal szConnectTo As String)
            Try
                m_oTCPClient = DirectCast(sender, TCPClientComm)
                RaiseEvent OnConnectStatusChanged(sender, iStatus, szConnectTo)
            Catch ex As Exception
                Debug.Print("TCPListenerComm.fireOnConnectStatusChanged: " & ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Completes one accept and wraps the socket. Under the lock it then discards the client if
        ''' the listener that started this accept is no longer the current one or its socket is
        ''' unbound. Otherwise it registers and wires the client and starts the next accept. Any
        ''' exception, including a failed EndAcceptTcpClient, becomes an OnError from the listener.
        ''' </summary>
        Private Sub EndAcceptTcpClient(ByVal ar As IAsyncResult)
            Try
                ' AsyncState carries the listener that issued this accept, which lets the callback
                ' tell whether PortOpen has since replaced or closed it.
                Dim oComm As TcpListener = DirectCast(ar.AsyncState, TcpListener)

                Dim oTcpClient As TCPClientComm = NewTCPClient(oComm.EndAcceptTcpClient(ar))
                SyncLock m_szCommLock
                    If (oComm IsNot m_oComm) OrElse (Not oComm.Server.IsBound) Then
                        ' The listener was closed while this client was being accepted.
                        oTcpClient.Close()
                        Return
                    End If

                    ' Adding the client and attaching its handlers happen under the same lock
                    ' Close uses, so Close either sees no client or a fully wired one and can
                    ' detach everything.
                    m_oTCPClientList.Add(oTcpClient)
                    With oTcpClient
                        AddHandler .OnError, m_oOnErrorHandler
                        AddHandler .OnComm, m_oOnCommEventHandler
                        AddHandler .OnPort, m_oOnPortEventHandler
                        AddHandler .OnReceive, m_oOnReceiveHandler
                        AddHandler .OnConnectStatusChanged, m_oOnConnectStatusChangedHandler

                        ' New clients take the component's current buffer sizes; later changes
                        ' reach them through the InBufferSize and OutBufferSize setters.
                        .InBufferSize = m_iInBufferSize
                        .OutBufferSize = m_iOutBufferSize
                    End With
                End SyncLock

                ' The next accept is armed only after registration. If this call throws, the catch
                ' reports it, no plugin event is raised for this client and no further accepts are
                ' pending.
                m_oComm.BeginAcceptTcpClient(m_oEndAcceptTcpClient, m_oComm)
                fireOnPort(oTcpClient, IMSComm.CommPortEventConstants.comEvPlugin, oTcpClient.CommPort)
            Catch ex As Exception
                fireOnError("TCPListenerComm.EndAcceptTcpClient()", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Does nothing if listening was never started. Otherwise it stops the listener, closes its
        ''' socket and closes every client. It detaches this component's handlers from each client,
        ''' empties the list and clears the current client. m_oComm keeps its reference, so a later
        ''' Close repeats these steps on the same listener.
        ''' </summary>
        Public Sub Close()
            Dim iListenStatus As ListenStatusConstants

            If (m_oComm IsNot Nothing) Then
                SyncLock m_szCommLock
                    m_oComm.Stop()
                    m_oComm.Server.Close()

                    Dim i As Integer
                    With m_oTCPClientList
                        For i = 0 To .Count - 1
                            With .Item(i)
                                .Close()
                                RemoveHandler .OnError, m_oOnErrorHandler
                                RemoveHandler .OnComm, m_oOnCommEventHandler
                                RemoveHandler .OnPort, m_oOnPortEventHandler
                                RemoveHandler .OnReceive, m_oOnReceiveHandler
                                RemoveHandler .OnConnectStatusChanged, m_oOnConnectStatusChangedHandler
                            End With
                        Next
                        .Clear()
                    End With
                    m_oTCPClient = Nothing

                    iListenStatus = ListenStatusConstants.Idle
                End SyncLock

                ' Raised after the lock is released, so subscriber code does not run while the
                ' lock is held.
                fireOnListenStatusChanged(iListenStatus)
            End If
        End Sub

        ''' <summary>
        ''' Raising only on a change means, for example, that Close on an already Idle component
        ''' fires no event; exceptions from subscribers are routed to OnError.
        ''' </summary>
        Protected Overridable Sub fireOnListenStatusChanged(ByVal iStatus As ListenStatusConstants)
            If (m_iListenStatus <> iStatus) Then
                m_iListenStatus = iStatus

                Try
                    RaiseEvent OnListenStatusChanged(Me, iStatus)
                Catch ex As Exception
                    fireOnError("TCPListenerComm.fireOnListenStatusChanged()", ex)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Backs the Input property. An iLength of 0 means all buffered bytes. For example, with 10
        ''' bytes buffered, 0 gives a 10-byte array and 4 gives 4 bytes; with nothing buffered or no
        ''' clients it returns Nothing. The client read from becomes current.
        ''' </summary>
        Private Function Read(ByVal iLength As Integer) As Byte()
            Dim bBuffer() As Byte = Nothing
            Dim oTCPClient As TCPClientComm = GetHadInputDataCommPort()
            If (oTCPClient IsNot Nothing) Then
                Dim iBytesToRead As Integer
                With oTCPClient
                    iBytesToRead = .InBufferCount

                    If (iBytesToRead > 0) Then
                        If (iLength = 0) OrElse (iLength > iBytesToRead) Then
                            iLength = iBytesToRead
                        End If
                    Else
                        iLength = 0
                    End If
                End With

                If (iLength > 0) Then
                    ReDim bBuffer(iLength - 1)
                    m_oTCPClient = oTCPClient

                    oTCPClient.Read(bBuffer, 0, iLength)
                End If
            End If

            Return bBuffer
        End Function

        ''' <summary>
        ''' Clamps the request first to the room left in bBuffer and then to the bytes buffered. For
        ''' example, with a buffer of length 8, offset 5, length 10 and 20 bytes available, 3 bytes
        ''' are read. Returns 0 (Read = Nothing) when no client has data.
        ''' </summary>
        Public Function Read(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer Implements IMSComm.Read
            Read = Nothing

            Dim oTCPClient As TCPClientComm = GetHadInputDataCommPort()

            If (oTCPClient IsNot Nothing) Then
                Dim iBytesToRead As Integer
                With oTCPClient
                    iBytesToRead = .InBufferCount

                    If (iBytesToRead > 0) Then
                        If (iOffset + iLength) > bBuffer.Length Then
                            iLength = bBuffer.Length - iOffset
                        End If

                        If (iLength > iBytesToRead) Then
                            iLength = iBytesToRead
                        End If

                        m_oTCPClient = oTCPClient
                        oTCPClient.Read(bBuffer, iOffset, iLength)
                        Read = iLength
                    End If
                End With
            End If
        End Function

        ''' <summary>
        ''' Fixed serial-line property: always reads False and discards assignments.
        ''' </summary>
        Public Property Break() As Boolean Implements IMSComm.Break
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

        ''' <summary>
        ''' Mirrors the current client's CommEvent, or the enum's zero value when there is no
        ''' current client.
        ''' </summary>
        Public ReadOnly Property CommEvent() As IMSComm.CommEventConstants Implements IMSComm.CommEvent
            Get
                CommEvent = Nothing
                If (m_oTCPClient IsNot Nothing) Then
                    CommEvent = m_oTCPClient.CommEvent
                End If
            End Get
        End Property

        ''' <summary>
        ''' The listen address used by doListen; only the CommPort setter replaces it.
        ''' </summary>
        Private m_oCommPort As New NetCommPort(System.Net.Sockets.ProtocolType.Tcp)
        Public Property CommPort() As String Implements IMSComm.CommPort
            Get
                CommPort = Nothing
                If (m_oCommPort IsNot Nothing) Then
                    CommPort = m_oCommPort.CommPort
                End If
            End Get
            Set(ByVal szValue As String)
                ' Only strings that NetCommPort.Parse reads as TCP in listen mode are kept;
                ' anything else, and Nothing, is silently ignored. A change takes effect on the
                ' next PortOpen = True, not on a running listener.
                If (szValue IsNot Nothing) Then
                    Dim ocp As NetCommPort = NetCommPort.Parse(szValue)
                    With ocp
                        If (.Protocol = System.Net.Sockets.ProtocolType.Tcp) AndAlso .IsListeneMode Then
                            m_oCommPort = ocp
                        End If
                    End With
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

        Public Property DTREnable() As Boolean Implements IMSComm.DTREnable
            Get
                Return False
            End Get
            Set(ByVal Value As Boolean)
            End Set
        End Property

        ''' <summary>
        ''' Looks up the cached port list by position; an index out of range gives Nothing.
        ''' </summary>
        Public Function EnumCommPort(ByVal Index As Integer) As String Implements IMSComm.EnumCommPort
            EnumCommPort = Nothing
            Dim oNetCommPort As NetCommPort = GetNetCommPort(Index)
            If (oNetCommPort IsNot Nothing) Then
                EnumCommPort = oNetCommPort.CommPort
            End If
        End Function

        ''' <summary>
        ''' Returns the fixed label "LocalIP" for any entry found, instead of the port text.
        ''' </summary>
        Public Function EnumCommPortEx(ByVal Index As Integer) As String Implements IMSComm.EnumCommPortEx
            EnumCommPortEx = Nothing
            Dim oNetCommPort As NetCommPort = GetNetCommPort(Index)
            If (oNetCommPort IsNot Nothing) Then
                EnumCommPortEx = "LocalIP"
            End If
        End Function

        ''' <summary>
        ''' Same as the integer overload, but matches the entry by parsing the port string.
        ''' </summary>
        Public Function EnumCommPortEx(ByVal Index As String) As String Implements IMSComm.EnumCommPortEx
            EnumCommPortEx = Nothing
            Dim oNetCommPort As NetCommPort = GetNetCommPort(Index)
            If (oNetCommPort IsNot Nothing) Then
                EnumCommPortEx = "LocalIP"
            End If
        End Function

        Public Property EOFEnable() As Boolean Implements IMSComm.EOFEnable
            Get
                Return False
            End Get
            Set(ByVal Value As Boolean)
            End Set
        End Property

        Public Property HandShaking() As IMSComm.HandshakeConstants Implements IMSComm.HandShaking
            Get
                Return IMSComm.HandshakeConstants.comNone
            End Get
            Set(ByVal Value As IMSComm.HandshakeConstants)
            End Set
        End Property

        ''' <summary>
        ''' Chooses the client to read from. The current client is used if it has buffered input;
        ''' otherwise the first listed client with input is used. If none has input, the current
        ''' client is kept; if there is no current client, the first listed client is used. For
        ''' example, with the current client empty and clients [A with 0, B with 5], it returns B;
        ''' with an empty list and no current client, it returns Nothing.
        ''' </summary>
        Protected Function GetHadInputDataCommPort() As TCPClientComm
            Dim oTCPClient As TCPClientComm = m_oTCPClient

            If (oTCPClient Is Nothing) OrElse (oTCPClient.InBufferCount = 0) Then
                Dim i As Integer
                SyncLock m_szCommLock
                    With m_oTCPClientList
                        For i = 0 To .Count - 1
                            If (.Item(i).InBufferCount > 0) Then
                                oTCPClient = .Item(i)
                                Exit For
                            End If
                        Next

                        If (oTCPClient Is Nothing) AndAlso (.Count > 0) Then
                            oTCPClient = .Item(0)
                        End If
                    End With
                End SyncLock
            End If

            Return oTCPClient
        End Function

        ''' <summary>
        ''' Reports the count of the one client chosen by GetHadInputDataCommPort, not a total
        ''' across clients.
        ''' </summary>
        Public Property InBufferCount() As Integer Implements IMSComm.InBufferCount
            Get
                InBufferCount = Nothing
                Dim oTCPClient As TCPClientComm = GetHadInputDataCommPort()
                If (oTCPClient IsNot Nothing) Then
                    InBufferCount = oTCPClient.InBufferCount
                End If
            End Get
            Set(ByVal Value As Integer)
                ' Only 0 is honoured: it clears the input buffer of every client. Any other value
                ' is ignored.
                If (Value = 0) Then
                    Dim i As Integer
                    SyncLock m_szCommLock
                        With m_oTCPClientList
                            For i = 0 To .Count - 1
                                .Item(i).InBufferCount = Value
                            Next
                        End With
                    End SyncLock
                End If
            End Set
        End Property

        Private m_iInBufferSize As Integer = 4096
        Public Property InBufferSize() As Integer Implements IMSComm.InBufferSize
            Get
                Return m_iInBufferSize
            End Get
            Set(ByVal Value As Integer)
                ' Sizes below 4096 are raised to 4096; setting 1000, for example, stores 4096.
                If (Value < 4096) Then
                    Value = 4096
                End If
                ' Stored for clients accepted later and applied to the existing ones below.
                m_iInBufferSize = Value

                Dim i As Integer
                SyncLock m_szCommLock
                    With m_oTCPClientList
                        For i = 0 To .Count - 1
                            .Item(i).InBufferSize = Value
                        Next
                    End With
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' Reads InputLen bytes (0 meaning all) from the chosen client. Text mode decodes them with
        ''' Encoding.Default; binary mode returns the byte array. Returns Nothing when nothing is
        ''' buffered.
        ''' </summary>
        Public ReadOnly Property Input() As Object Implements IMSComm.Input
            Get
                Input = Nothing
                Dim Buf() As Byte = Read(m_iInputLen)
                If (Buf IsNot Nothing) Then
                    If (m_iInputMode = IMSComm.InputModeConstants.comInputModeText) Then
                        Input = System.Text.Encoding.Default.GetString(Buf)
                    Else
                        Input = Buf
                    End If
                End If
            End Get
        End Property

        Private m_iInputLen As Integer = 0
        Public Property InputLen() As Integer Implements IMSComm.InputLen
            Get
                Return m_iInputLen
            End Get
            Set(ByVal Value As Integer)
                ' Negative lengths become 0, which Read treats as reading everything buffered.
                If Value < 0 Then
                    Value = 0
                End If
                m_iInputLen = Value
            End Set
        End Property

        Private m_iInputMode As IMSComm.InputModeConstants = IMSComm.InputModeConstants.comInputModeBinary
        Public Property InputMode() As IMSComm.InputModeConstants Implements IMSComm.InputMode
            Get
                Return m_iInputMode
            End Get
            Set(ByVal Value As IMSComm.InputModeConstants)
                ' Any value other than text mode is stored as binary.
                If (Value <> IMSComm.InputModeConstants.comInputModeText) Then
                    Value = IMSComm.InputModeConstants.comInputModeBinary
                End If
                m_iInputMode = Value
            End Set
        End Property

        ''' <summary>
        ''' A case-sensitive prefix test on the port name; Nothing returns False.
        ''' </summary>
        Public Function IsMyCommPort(ByVal szPortName As String) As Boolean Implements IMSComm.IsMyCommPort
            IsMyCommPort = False
            If (szPortName IsNot Nothing) Then
                IsMyCommPort = szPortName.StartsWith("TCP:LIP")
            End If
        End Function

        Public Property NullDiscard() As Boolean Implements IMSComm.NullDiscard
            Get
                Return False
            End Get
            Set(ByVal Value As Boolean)
            End Set
        End Property

        Private m_oNetCommPortList As New List(Of NetCommPort)
        ''' <summary>
        ''' Refreshes the cached list before counting; GetNetCommPortList builds a new empty list,
        ''' so this returns 0.
        ''' </summary>
        Public Function NumberOfCommPorts() As Integer Implements IMSComm.NumberOfCommPorts
            m_oNetCommPortList = GetNetCommPortList()
            NumberOfCommPorts = m_oNetCommPortList.Count()
        End Function

        ''' <summary>
        ''' The largest pending output count across clients, not their sum; 0 with no clients. The
        ''' setter ignores assignments.
        ''' </summary>
        Public Property OutBufferCount() As Integer Implements IMSComm.OutBufferCount
            Get
                OutBufferCount = 0
                Dim i, iOutBufferCount As Integer

                With m_oTCPClientList
                    For i = 0 To .Count - 1
                        iOutBufferCount = .Item(i).OutBufferCount
                        If (iOutBufferCount > OutBufferCount) Then
                            OutBufferCount = iOutBufferCount
                        End If
                    Next
                End With
            End Get
            Set(ByVal Value As Integer)
            End Set
        End Property

        Private m_iOutBufferSize As Integer = 4096
        Public Property OutBufferSize() As Integer Implements IMSComm.OutBufferSize
            Get
                Return m_iOutBufferSize
            End Get
            Set(ByVal Value As Integer)
                ' Same 4096 floor as InBufferSize, stored for future clients and pushed to current
                ' ones.
                If (Value < 4096) Then
                    Value = 4096
                End If
                m_iOutBufferSize = Value

                Dim i As Integer
                SyncLock m_szCommLock
                    With m_oTCPClientList
                        For i = 0 To .Count - 1
                            .Item(i).OutBufferSize = Value
                        Next
                    End With
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' Broadcasts the same bytes to every client and returns the largest count any client
        ''' reported. For example, clients reporting 10 and 6 give 10, and no clients give 0.
        ''' </summary>
        Public Function Write(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer Implements IMSComm.Write
            Dim iNumberOfBytesWrite As Integer, totalNumberOfBytesWrite As Integer = 0
            SyncLock m_szCommLock
                With m_oTCPClientList
                    For i As Integer = 0 To .Count - 1
                        iNumberOfBytesWrite = .Item(i).Write(bBuffer, iOffset, iLength)
                        If (iNumberOfBytesWrite > totalNumberOfBytesWrite) Then
                            totalNumberOfBytesWrite = iNumberOfBytesWrite
                        End If
                    Next
                End With
            End SyncLock

            Return totalNumberOfBytesWrite
        End Function

        ''' <summary>
        ''' A String is encoded with Encoding.Default and a Byte() is sent as is. Any other non-null
        ''' value goes through late-bound BitConverter.GetBytes, so an Integer 1 becomes 4 bytes.
        ''' Nothing sends nothing, and any failure is reported through OnError.
        ''' </summary>
        Public WriteOnly Property Output() As Object Implements IMSComm.Output
            Set(ByVal Value As Object)
                Try
                    Dim buf() As Byte = Nothing
                    If (TypeOf Value Is String) Then
                        buf = System.Text.Encoding.Default.GetBytes(CStr(Value))
                    ElseIf (TypeOf Value Is Byte()) Then
                        buf = Value
                    ElseIf (Value IsNot Nothing) Then
                        buf = System.BitConverter.GetBytes(Value)
                    End If

                    If (buf IsNot Nothing) Then
                        Write(buf, 0, buf.Length())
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
            Set(ByVal Value As String)
            End Set
        End Property

        ''' <summary>
        ''' Stops any previous listener and creates a new one on the configured IP and port. It
        ''' raises Listening, starts with the optional backlog, issues the first accept and raises
        ''' Listened. On failure it reports OnError, falls back to Idle and returns False.
        ''' </summary>
        Private Function doListen() As Boolean
            doListen = False
            Try
                If (m_oComm IsNot Nothing) Then
                    m_oComm.Stop()
                End If

                With m_oCommPort
                    m_oComm = New TcpListener(.IP, .Port)
                End With

                fireOnListenStatusChanged(ListenStatusConstants.Listening)

                If (m_iMaxConnectionCount = 0) Then
                    m_oComm.Start()
                Else
                    m_oComm.Start(m_iMaxConnectionCount)
                End If

                m_oComm.BeginAcceptTcpClient(m_oEndAcceptTcpClient, m_oComm)

                fireOnListenStatusChanged(ListenStatusConstants.Listened)
                doListen = True
            Catch ex As Exception
                fireOnError("MyTCPListener.doListen()", ex)
                fireOnListenStatusChanged(ListenStatusConstants.Idle)
            End Try
        End Function

        ''' <summary>
        ''' Reads True only in the Listened state.
        ''' </summary>
        Public Property PortOpen() As Boolean Implements IMSComm.PortOpen
            Get
                Return (m_iListenStatus = ListenStatusConstants.Listened)
            End Get
            Set(ByVal Value As Boolean)
                ' The setter always closes first, so assigning True while already listening tears
                ' down all clients and binds afresh; assigning False only closes.
                Close()

                If (Value) Then
                    doListen()
                End If
            End Set
        End Property

        ''' <summary>
        ''' RThreshold, RTSEnable, Settings and SThreshold are only stored and returned; nothing in
        ''' this class reads them.
        ''' </summary>
        Private m_iRThreshold As Integer = 1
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

        ''' <summary>
        ''' Returns a new, empty list on every call.
        ''' </summary>
        Protected Shared Function GetNetCommPortList() As List(Of NetCommPort)
            GetNetCommPortList = New List(Of NetCommPort)
        End Function

        ''' <summary>
        ''' Reloads the cache when it is empty. Any index outside 0 to Count - 1 gives Nothing, so
        ''' every index gives Nothing while the list is empty.
        ''' </summary>
        Protected Function GetNetCommPort(ByVal Index As Integer) As NetCommPort
            GetNetCommPort = Nothing
            If (m_oNetCommPortList.Count = 0) Then
                m_oNetCommPortList = GetNetCommPortList()
            End If

            Select Case (Index)
                Case Is < 0, Is > m_oNetCommPortList.Count - 1
                Case Else
                    GetNetCommPort = m_oNetCommPortList.Item(Index)
            End Select
        End Function

        ''' <summary>
        ''' Returns the first cached entry that NetCommPort.Compare reports equal to the parsed
        ''' string, or Nothing when none matches.
        ''' </summary>
        Protected Function GetNetCommPort(ByVal Index As String) As NetCommPort
            GetNetCommPort = Nothing
            If (m_oNetCommPortList.Count = 0) Then
                m_oNetCommPortList = GetNetCommPortList()
            End If

            Dim Ocp As NetCommPort = NetCommPort.Parse(Index)

            Dim i As Integer
            With m_oNetCommPortList
                For i = 0 To .Count() - 1
                    If (NetCommPort.Compare(.Item(i), Ocp) = 0) Then
                        Return .Item(i)
                    End If
                Next
            End With
        End Function
    End Class
End Namespace
