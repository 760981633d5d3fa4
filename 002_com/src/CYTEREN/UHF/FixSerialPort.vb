' Extends SerialPort so that closing or disposing first reaches the port's private stream by
' reflection, tells its background event loop to end, waits for that, and only then disposes the
' stream and the base port. Opening runs on a worker thread: the shadowed Open hands the port to
' PortActionInfo, which records the instance in a shared list, makes up to five open attempts
' under a lock on the port, and lets the caller wait a bounded time. A failed or timed-out wait
' tears the port down through Close and aborts the worker. Failures are logged with Debug.Print,
' not rethrown.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports System.Reflection

Namespace CYTEREN.UHF
' Class correct the .NET bug of the SerialPort resource lost.
<DebuggerNonUserCode()>
Friend Class FixSerialPort
    Inherits SerialPort
    ''' <summary>
    ''' The base parameterless constructor still runs implicitly, so the port starts with
    ''' SerialPort's default settings.
    ''' </summary>
    Sub New()
        ' do nothing
    End Sub

    Sub New(portName As String)
        MyBase.New(portName)
    End Sub

    Sub New(portName As String, baudRate As Integer)
        MyBase.New(portName, baudRate)
    End Sub

    Sub New(portName As String, baudRate As Integer, parity As Parity)
        MyBase.New(portName, baudRate, parity)
    End Sub

    Sub New(portName As String, baudRate As Integer, parity As Parity, dataBits As Integer)
        MyBase.New(portName, baudRate, parity, dataBits)
    End Sub

    Sub New(portName As String, baudRate As Integer, parity As Parity, dataBits As Integer, stopBits As StopBits)
        MyBase.New(portName, baudRate, parity, dataBits, stopBits)
    End Sub

    Sub New(container As System.ComponentModel.IContainer)
        MyBase.New(container)
    End Sub

    ' For close serial port, first must let the event loop end.
    ' Then call SerialPort.Dispose can release the resource.
    Private Sub ShutdownEventLoopHandler(oInternalSerialStream As Stream)
        Dim streamType As Type = Nothing
        Dim oneStaticFieldInfo As FieldInfo
        If Nothing IsNot oInternalSerialStream Then
            streamType = oInternalSerialStream.GetType()
        End If
        Try
            ' If eventRunner or any of the three loop fields below is missing, nothing is changed
            ' and the caller goes straight on to disposing the stream.
            oneStaticFieldInfo = streamType.GetField("eventRunner", BindingFlags.Instance Or BindingFlags.NonPublic)
            If Nothing IsNot oneStaticFieldInfo Then
                Dim oEventLoop As Object = Nothing
                oEventLoop = oneStaticFieldInfo.GetValue(oInternalSerialStream)
                If Nothing IsNot oEventLoop Then
                    Dim oneEventLoopType As Type = oEventLoop.GetType()
                    Dim eventLoopEndedSignalFieldInfo As FieldInfo, endEventLoopFieldInfo As FieldInfo
                    Dim waitCommEventWaitHandleFieldInfo As FieldInfo
                    ' All three fields are looked up by name on the loop's runtime type, and the
                    ' shutdown proceeds only when every one is found.
                    endEventLoopFieldInfo = oneEventLoopType.GetField("endEventLoop", BindingFlags.Instance Or BindingFlags.NonPublic)
                    eventLoopEndedSignalFieldInfo = oneEventLoopType.GetField("eventLoopEndedSignal", BindingFlags.Instance Or BindingFlags.NonPublic)
                    waitCommEventWaitHandleFieldInfo = oneEventLoopType.GetField("waitCommEventWaitHandle", BindingFlags.Instance Or BindingFlags.NonPublic)
                    If Nothing IsNot endEventLoopFieldInfo AndAlso Nothing IsNot eventLoopEndedSignalFieldInfo AndAlso
                       Nothing IsNot waitCommEventWaitHandleFieldInfo Then
                        Dim eventLoopEndedSignal As WaitHandle
                        Dim waitCommEventWaitHandle As ManualResetEvent
                        eventLoopEndedSignal = CType(eventLoopEndedSignalFieldInfo.GetValue(oEventLoop), WaitHandle)
                        waitCommEventWaitHandle = CType(waitCommEventWaitHandleFieldInfo.GetValue(oEventLoop), ManualResetEvent)
                        'notify event loop to finished.
                        endEventLoopFieldInfo.SetValue(oEventLoop, True)

                        ' After endEventLoop is set, the loop polls in 200 ms steps while the comm
                        ' wait handle stays open and valid, closing the stream again after each
                        ' step in which the ended signal was not raised. If that handle is already
                        ' closed or invalid, no wait happens.
                        If Nothing IsNot waitCommEventWaitHandle AndAlso Nothing IsNot waitCommEventWaitHandle.SafeWaitHandle Then
                            Dim wch As SafeWaitHandle = waitCommEventWaitHandle.SafeWaitHandle
                            While True = (Not wch.IsClosed AndAlso Not wch.IsInvalid)
                                If eventLoopEndedSignal.WaitOne(200, False) Then
                                    Exit While
                                Else
                                    'close port and notify the event loop to eixt.
                                    oInternalSerialStream.Close()
                                End If
                            End While
                            wch = Nothing
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Reflection or wait failures are only logged, so Close and Dispose carry on with
            ' their own steps.
            Debug.Print("FixSerialPort.ShutdownEventLoopHandler: " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Returns the internal stream's private _handle, or Nothing when there is no stream, a field
    ''' is not found, or reflection throws.
    ''' </summary>
    Private Shared Function GetCommPortHandle(oSerialPort As SerialPort) As SafeHandle
        Dim hPort As SafeHandle = Nothing
        Try
            Dim portType As Type
            Dim internalSerialStreamFieldInfo As FieldInfo
            portType = GetType(SerialPort)
            internalSerialStreamFieldInfo = portType.GetField("internalSerialStream", BindingFlags.Instance Or BindingFlags.NonPublic)
            If Not internalSerialStreamFieldInfo Is Nothing Then
                Dim oInternalSerialStream As Stream
                oInternalSerialStream = TryCast(internalSerialStreamFieldInfo.GetValue(oSerialPort), Stream)
                If oInternalSerialStream IsNot Nothing Then
                    Dim oStreamType As Type = oInternalSerialStream.GetType()
                    Try
                        internalSerialStreamFieldInfo = oStreamType.GetField("_handle", BindingFlags.Instance Or BindingFlags.NonPublic)
                        If internalSerialStreamFieldInfo IsNot Nothing Then
                            hPort = TryCast(internalSerialStreamFieldInfo.GetValue(oInternalSerialStream), SafeHandle)
                        End If
                    Catch ex As Exception
                        Debug.Print("FixSerialPort.ShutdownEventLoopHandler: " & ex.ToString())
                    End Try
                End If
            End If
        Catch ex As Exception
            Debug.Print("FixSerialPort.GetCommPortHandle: " & ex.ToString())
        End Try
        Return hPort
    End Function
    Private Sub TerminalSerialPort()
        Try
            Dim portType As Type
            Dim internalSerialStreamFieldInfo As FieldInfo
            ' The private field is declared on SerialPort itself, so it is looked up on
            ' GetType(SerialPort); a lookup on the runtime FixSerialPort type would not return a
            ' base class's private field.
            portType = GetType(SerialPort)

            internalSerialStreamFieldInfo = portType.GetField("internalSerialStream", BindingFlags.Instance Or BindingFlags.NonPublic)

            If internalSerialStreamFieldInfo IsNot Nothing Then
                Dim oInternalSerialStream As Stream
                oInternalSerialStream = TryCast(internalSerialStreamFieldInfo.GetValue(Me), Stream)
                If oInternalSerialStream IsNot Nothing Then
                    ' The loop is stopped first so the stream is disposed only after the loop has
                    ' signalled its end or its wait handle is closed.
                    ShutdownEventLoopHandler(oInternalSerialStream)
                    Try
                        oInternalSerialStream.Dispose()
                    Catch ex As Exception
                        Debug.Print("FixSerialPort.TerminalSerialPort: " & ex.ToString())
                    End Try
                End If
            End If
        Catch ex As Exception
            Debug.Print("TerminalSerialPort: " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Shadows, not Overrides: this teardown runs only when the call goes through a
    ''' FixSerialPort-typed reference, while a SerialPort-typed reference reaches the base Close
    ''' directly.
    ''' </summary>
    Public Shadows Sub Close()
        TerminalSerialPort()
        Try
            ' Exceptions from the base Close are logged and not passed on to the caller.
            MyBase.Close()
        Catch ex As Exception
            Debug.Print("FixSerialPort.Close: " & ex.ToString())
        End Try
    End Sub

    Public Shadows ReadOnly Property IsOpen As Boolean
        Get
            Dim bOp As Boolean
            Try
                ' Any exception from the base property is reported as a closed port.
                bOp = MyBase.IsOpen
            Catch ex As Exception
                bOp = False
            End Try
            Return bOp
        End Get
    End Property

    Public Shadows Sub Open(iTimeout As Integer)
        ' This Sub returns nothing, so callers see the outcome only through IsOpen afterward.
        PortActionInfo.Open(Me, iTimeout)
    End Sub

    Public Shadows Sub Open()
        ' 3000 ms lies inside the 1 to 9999 ms range that WaitForOpen will wait on.
        Me.Open(3000)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The base Close also disposes the component, which enters this override, so one Close can
        ' run the reflective teardown twice.
        TerminalSerialPort()
        Try
            MyBase.Dispose(disposing)
        Catch ex As Exception
            Debug.Print("FixSerialPort.Dispose: " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Tracks one open attempt: the worker thread, a wait handle set when the attempt ends, the
    ''' resulting status, and the last exception seen.
    ''' </summary>
    <DebuggerNonUserCode()>
    Private Class PortActionInfo
        Public ReadOnly Port As FixSerialPort
        Public ReadOnly ActionThread As Thread
        Public ReadOnly ActionWaitHandle As ManualResetEvent
        Private m_iStatus As PortActionStatus
        Private m_oException As Exception
        ''' <summary>
        ''' Shared by all ports; holds the instances whose open is in progress, so a second
        ''' concurrent Open of the same instance returns False at once.
        ''' </summary>
        Private Shared m_oOpenPortList As New List(Of FixSerialPort)

        Protected Sub New(oPort As FixSerialPort)
            Port = oPort
            m_oException = Nothing
            m_iStatus = PortActionStatus.Idle
            ActionWaitHandle = New ManualResetEvent(False)
            ' The thread is created here but is not started until Start.
            ActionThread = New Thread(New ThreadStart(AddressOf OpenThreadProc))
        End Sub

        Public Sub Start()
            ' Start thread.
            ActionThread.Start()
            ' and watting for the status was changed.
            Dim iTick As Integer
            iTick = Environment.TickCount
            ' Polls every 1 ms for about 50 ms until the worker moves the status off Idle; after
            ' 50 ms it returns even if the status is still Idle.
            While Math.Abs(Environment.TickCount - iTick) < 50
                Thread.Sleep(1)
                If 0 <> m_iStatus Then
                    Exit Sub
                End If
            End While
        End Sub

        Private Sub OpenThreadProc()
            ' Reset first so that a waiter only sees the Set at the end of this attempt.
            ActionWaitHandle.Reset()
            m_iStatus = PortActionStatus.WattingForOpen

            ' Locks on the port instance, so other code locking the same port waits until the
            ' attempts and the status update finish.
            SyncLock Port
                Try

                    ' Viewing the port as SerialPort binds .Open and .IsOpen to the base members,
                    ' not the shadowed ones, so this does not re-enter PortActionInfo.Open.
                    Dim oSerialPort As SerialPort = Port
                    If Nothing IsNot oSerialPort Then

                        ' Open COM port up to five times.
                        For i As Integer = 1 To 5
                            ' The Try encloses the whole loop, so an exception from Open ends all
                            ' attempts at once; only an Open that returns with the port still
                            ' closed leads to another try, each after a 50 ms pause.
                            Thread.Sleep(50)
                            With oSerialPort
                                .Open()
                                If .IsOpen Then
                                    Exit For
                                End If
                            End With
                        Next

                    End If

                Catch ex As Exception
                    m_oException = ex
                    Debug.Print("PortActionInfo.OpenThreadProc: " & ex.ToString)
                End Try

                Try
                    ' The shadowed IsOpen yields False instead of throwing, so a port that did not
                    ' open ends in OpenFailed.
                    If Port.IsOpen Then
                        m_iStatus = PortActionStatus.Opened
                    Else
                        m_iStatus = PortActionStatus.OpenFailed
                    End If
                Catch ex As Exception
                    m_oException = ex
                    Debug.Print("PortActionInfo.OpenThreadProc: " & ex.ToString)
                End Try

            End SyncLock

            ' Set after the lock is released, so a waiter woken by it reads the final status.
            ActionWaitHandle.Set()
        End Sub

        Public ReadOnly Property Status As PortActionStatus
            Get
                Return m_iStatus
            End Get
        End Property

        Public ReadOnly Property LastException As Exception
            Get
                Return m_oException
            End Get
        End Property

        Public ReadOnly Property IsUnauthorizedAccessException As Boolean
            Get
                Dim bRet As Boolean
                bRet = 0
                ' TypeOf on Nothing is False, so with no recorded exception this property is
                ' False.
                If TypeOf (m_oException) Is UnauthorizedAccessException Then
                    bRet = True
                End If
                Return bRet
            End Get
        End Property

        ''' <summary>
        ''' Each step has its own Try, so the port is still closed and the thread still aborted if
        ''' an earlier step throws; setting the handle first releases any waiter.
        ''' </summary>
        Private Sub Abort()
            Try
                Me.ActionWaitHandle.Set()
            Catch ex As Exception
                Debug.Print("PortActionInfo.Abort: " & ex.ToString)
            End Try
            Try
                Me.Port.Close()
            Catch ex As Exception
                Debug.Print("PortActionInfo.Abort: " & ex.ToString)
            End Try

            Try
                Me.ActionThread.Abort()
            Catch ex As Exception
                Debug.Print("PortActionInfo.Abort: " & ex.ToString)
            End Try
        End Sub

        Public Shared Function BeginOpen(oPort As FixSerialPort) As PortActionInfo
            ' Returns Nothing when the port is Nothing.
            Dim oOpenPortInfo As PortActionInfo = Nothing

            If Nothing IsNot oPort Then
                oOpenPortInfo = New PortActionInfo(oPort)
                ' The caller then waits on the returned object for the outcome.
                oOpenPortInfo.Start()
            End If

            Return oOpenPortInfo
        End Function

        Public Function WaitForOpen(iTimeout As Integer) As Boolean
            Dim bRet As Boolean
            bRet = False
            ' Only a timeout from 1 to 9999 ms is waited on; for 0 or 10000 the wait is skipped
            ' and the attempt is aborted, the same as a wait that times out or ends with a status
            ' other than Opened.
            If 0 < iTimeout AndAlso 10000 > iTimeout Then
                If ActionWaitHandle.WaitOne(iTimeout, False) Then
                    If m_iStatus = PortActionStatus.Opened Then
                        bRet = True
                    End If
                End If
            End If
            ' Terminal SerialPort.
            If False = bRet Then
                ' Abort closes the port through FixSerialPort.Close and aborts the worker thread.
                Abort()
            End If
            Return bRet
        End Function

        Public Shared Function Open(oPort As FixSerialPort, iTimeout As Integer) As Boolean
            ' returns False when the port is Nothing or open failed.
            Dim bRet As Boolean
            bRet = 0
            If Nothing IsNot oPort Then
                ' The check and the add happen under one lock, so of two simultaneous calls for
                ' the same instance only one proceeds.
                SyncLock (m_oOpenPortList)
                    If Not m_oOpenPortList.Contains(oPort) Then
                        bRet = True
                        m_oOpenPortList.Add(oPort)
                    End If
                End SyncLock
                If bRet Then

                    ' BeginOpen cannot return Nothing here because oPort was checked above.
                    bRet = BeginOpen(oPort).WaitForOpen(iTimeout)

                    SyncLock (m_oOpenPortList)
                        ' Removing the port after the wait lets a later call open the same
                        ' instance again, whether this attempt succeeded or not.
                        m_oOpenPortList.Remove(oPort)
                    End SyncLock
                End If

            End If
            Return bRet
        End Function
    End Class

    ''' <summary>
    ''' Start relies on Idle being 0, since it waits for any nonzero status.
    ''' </summary>
    Private Enum PortActionStatus
        Idle = 0
        WattingForOpen = 1
        Opened = 2
        OpenFailed = 3
    End Enum
End Class
End Namespace
