' Wraps a serial port in an MSComm-style component. Properties pass through to the underlying port
' or are translated for it, Read, Write, Input and Output move data under one lock, and port
' discovery walks the Windows registry. Serial-port callbacks and device-change notifications
' never raise the public events themselves: they post window messages through m_oWinMsg, and
' m_oWinMsg_WindowProc later raises OnComm or OnPort while handling those messages. A bitmap of
' known port numbers is shared by the registry poll and the device-arrival path, so whichever path
' sees a change first reports it and the other stays silent. Newly plugged or just-closed ports
' get a waiting time in a delay list, and PortOpen waits it out before opening.
Imports System.IO.Ports
Imports System.ComponentModel
Imports System.Text
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.Win32

Namespace CYTEREN.UHF
''' <summary>
''' Keeps one FixSerialPort and one WinMsgMgr for its whole life. The constructor creates both and
''' seeds the port bitmap, so OnPort only reports changes that happen after construction.
''' </summary>
<DebuggerNonUserCode()>
Public Class MSComm
    Inherits System.ComponentModel.Component
    Implements IMSComm

    ''' <summary>
    ''' Turns strings given to Output into bytes and decodes text-mode Input, so both directions use
    ''' the same encoding.
    ''' </summary>
    Private m_oEncode As Encoding = Encoding.Default
    ''' <summary>
    ''' The port name applied at construction and again each time PortOpen opens. CommPort only
    ''' replaces it with numeric values or values that start with "COM".
    ''' </summary>
    Private m_szCommPort As String = "COM1"
    ''' <summary>
    ''' New String creates a separate instance, so this lock object is never the interned literal
    ''' and no other code locking the same text shares it. It guards the multi-step port operations:
    ''' renaming, resizing buffers, opening, reading, writing and the reopen after a frame error.
    ''' </summary>
    Private ReadOnly SerialPortSyncLock As String = New String("SerialPortSyncLock".ToCharArray())

    ''' <summary>
    ''' Snapshot of one enumerated port. PortClass holds the class name worked out during
    ''' enumeration and returned by EnumCommPortEx. On Windows NT, HardwareID keeps the multi-string
    ''' registry IDs joined with null characters.
    ''' </summary>
    <DebuggerNonUserCode()>
    <DebuggerDisplay("Port: {PortName}")>
    Private Class PortInfo
        Public Sub New(ByVal iPortNumber As Int32, szPortName As String,
                       szManufacturer As String, szPortClass As String,
                       szHardwareID As String)
            PortNumber = iPortNumber
            PortName = szPortName
            Manufacturer = szManufacturer
            PortClass = szPortClass
            Me.HardwareID = szHardwareID
        End Sub
        Public ReadOnly PortNumber As Int32

        Public ReadOnly PortName As String

        Public ReadOnly Manufacturer As String

        Public ReadOnly PortClass As String

        Public ReadOnly HardwareID As String

    End Class

    ''' <summary>
    ''' Payload carried inside a posted window message. PostEvent selects which public event
    ''' WindowProc raises, EventParam holds the event code and EventParamText holds the port name.
    ''' </summary>
    <DebuggerNonUserCode()>
    Private Class PostEventArgs

        Public Sub New(ByVal iPostEvent As PostEventConstants, ByVal iEventParam As Int32, szEventParamText As String)
            PostEvent = iPostEvent
            EventParam = iEventParam
            EventParamText = szEventParamText
        End Sub

        Public Enum PostEventConstants
            OnNothing
            OnPortEvent
            OnCommEvent
        End Enum

        Public ReadOnly PostEvent As PostEventConstants = PostEventConstants.OnNothing

        Public ReadOnly EventParam As Int32

        Public ReadOnly EventParamText As String

    End Class


    ''' <summary>
    ''' Bitmap of which port numbers currently exist, with one bit per port from MinPortNumber to
    ''' MaxPortNumber. Each read and write locks the byte array, so callers cannot lose each other's
    ''' bit updates within a shared byte.
    ''' </summary>
    <DebuggerNonUserCode()>
    Private Class PortsExistStatus
        Private Const DEFAULT_MAX_PORT_NUMBER As Int32 = 256
        Private Const DEFAULT_PORT_NAME_PREFIX As String = "COM"

        Public Sub New(ByVal iMaxPortNumber As Int32, szPortNamePrefix As String)
            MinPortNumber = 1
            MaxPortNumber = iMaxPortNumber
            Me.PortNamePrefix = szPortNamePrefix

            ' One byte covers eight ports, rounded up. The default 256 ports need (256+7)>>3 = 32
            ' bytes, and 10 ports would need 2.
            ReDim Me.m_bPortExistStatusList(0 To ((MaxPortNumber + 7) >> 3) - 1)
        End Sub

        Public Sub New(ByVal iMaxPortNumber As Int32)
            Me.New(iMaxPortNumber, DEFAULT_PORT_NAME_PREFIX)
        End Sub

        Public Sub New()
            Me.New(DEFAULT_MAX_PORT_NUMBER, DEFAULT_PORT_NAME_PREFIX)
        End Sub

        Public ReadOnly PortNamePrefix As String

        ''' <summary>
        ''' Maps a port number to a zero-based bit index, or to -1 outside the range. With the
        ''' default range, COM1 maps to 0 and 257 maps to -1.
        ''' </summary>
        Private Function PortNumberToIndex(iPortNumber As Int32) As Int32
            Dim iIndex As Int32 = -1
            Select Case iPortNumber
                Case MinPortNumber To MaxPortNumber
                    iIndex = iPortNumber - MinPortNumber
            End Select
            Return iIndex
        End Function

        Public ReadOnly MinPortNumber As Integer

        Public ReadOnly MaxPortNumber As Integer

        Private m_bPortExistStatusList As Byte()

        ''' <summary>
        ''' Parses names such as "COM12" or "com12" into 12; the prefix is compared
        ''' case-insensitively. Returns -1 when the text is null, is only the prefix, lacks the
        ''' prefix or is out of range. When the digits do not parse, TryParse leaves 0 in
        ''' iPortNumber, so "COMX" yields 0. Every caller treats any value below MinPortNumber as
        ''' invalid.
        ''' </summary>
        Public Function ToPortNumber(szPortNumber As String) As Int32
            Dim iPortNumber As Int32 = -1

            If szPortNumber IsNot Nothing AndAlso PortNamePrefix IsNot Nothing Then
                Dim iPortNamePrefixLen As Int32 = PortNamePrefix.Length
                Dim iLen As Int32 = szPortNumber.Length - iPortNamePrefixLen
                If (0 < iLen) Then
                    If szPortNumber.StartsWith(PortNamePrefix, True, Nothing) Then
                        If Int32.TryParse(szPortNumber.Substring(iPortNamePrefixLen, iLen), iPortNumber) = True Then
                            ' The empty branch keeps valid numbers. Out-of-range numbers such as
                            ' those in "COM0" or "COM300" fall through to -1.
                            If MinPortNumber <= iPortNumber AndAlso iPortNumber <= MaxPortNumber Then

                            Else
                                iPortNumber = -1
                            End If
                        End If
                    End If
                End If
            End If
            Return iPortNumber
        End Function

        ''' <summary>
        ''' Checks if a port has been existing.
        ''' </summary>
        ''' <param name="iPortNumber">Port number.</param>
        ''' <returns>True if the port number is existing; otherwise, false.</returns>
        Public Function IsPortExist(iPortNumber As Int32) As Boolean
            Dim bIsPortExistFlag As Boolean = False
            Dim iIndex As Int32 = PortNumberToIndex(iPortNumber)
            If (0 <= iIndex) Then
                ' Splits the index into a byte and a bit. Index 10 (COM11) lives in byte 1, bit 2.
                Dim iShiftedIndex As Int32 = (iIndex >> 3)
                Dim iInnerByteIndex As Int32 = (iIndex And 7)
                SyncLock (Me.m_bPortExistStatusList)
                    If (Me.m_bPortExistStatusList(iShiftedIndex) And (1 << iInnerByteIndex)) <> 0 Then
                        bIsPortExistFlag = True
                    End If
                End SyncLock
            End If
            Return bIsPortExistFlag
        End Function

        ''' <summary>
        ''' Names that do not parse map to 0 or -1, which PortNumberToIndex rejects, so they report
        ''' False.
        ''' </summary>
        Public Function IsPortExist(szPortNumber As String) As Boolean
            Return IsPortExist(ToPortNumber(szPortNumber))
        End Function


        ''' <summary>
        ''' Sets a port existing or non-existing status.
        ''' </summary>
        ''' <param name="iPortNumber">Port number.</param>
        ''' <param name="bIsPortExist">True if the port has been existing; otherwise, false.</param>
        ''' <returns>True if the port existing status has changed; otherwise, false.</returns>
        Public Function SetPortExistStatus(iPortNumber As Int32, bIsPortExist As Boolean) As Boolean
            ' Stays False when the number is out of range, so invalid ports never report a change.
            Dim bIsPortExistFlagChanged As Boolean
            Dim iIndex As Int32 = PortNumberToIndex(iPortNumber)
            If (0 <= iIndex) Then
                Dim iShiftedIndex As Int32 = (iIndex >> 3)
                Dim iInnerByteIndex As Int32 = (iIndex And 7)
                SyncLock (Me.m_bPortExistStatusList)
                    ' Comparing the old and new byte tells callers whether this was a real
                    ' transition. Setting a bit that is already set returns False, and that is
                    ' what suppresses duplicate plug-in and removal events.
                    Dim bOldStatus As Byte = Me.m_bPortExistStatusList(iShiftedIndex)
                    Dim bNewStatus As Byte
                    If bIsPortExist Then
                        bNewStatus = CByte(bOldStatus Or (1 << iInnerByteIndex))
                    Else
                        bNewStatus = CByte(bOldStatus And (Not (1 << iInnerByteIndex)))
                    End If
                    Me.m_bPortExistStatusList(iShiftedIndex) = bNewStatus
                    If (bOldStatus <> bNewStatus) Then
                        bIsPortExistFlagChanged = True
                    End If
                End SyncLock
            End If
            Return bIsPortExistFlagChanged
        End Function

        ''' <summary>
        ''' Lets device-change messages update the bitmap by name, for example "COM4", through
        ''' ToPortNumber.
        ''' </summary>
        Public Function SetPortExistStatus(szPortNumber As String, bIsPortExist As Boolean) As Boolean
            Return SetPortExistStatus(ToPortNumber(szPortNumber), bIsPortExist)
        End Function

    End Class

    ''' <summary>
    ''' One pending wait before a named port may be opened. The wait is timed from construction
    ''' using Environment.TickCount.
    ''' </summary>
    <DebuggerNonUserCode()>
    <DebuggerDisplay("Port: {Name}, Delay: {Timeout}")>
    Private Class PortOpenDelay
        ''' <summary>
        ''' Waits in milliseconds. NEW_PORT_DELAY applies after a port appears, and RE_OPEN_DELAY
        ''' applies after this component closes a port.
        ''' </summary>
        Public Const NEW_PORT_DELAY As Int32 = 1500
        Public Const RE_OPEN_DELAY As Int32 = 250     'WinDDK recommend 250 milliseconds

        Public Sub New(ByVal szName As String, ByVal iTimeout As Int32)
            Name = szName
            Timeout = iTimeout
            StartTicks = System.Environment.TickCount
        End Sub

        Public ReadOnly Name As String
        Public ReadOnly Timeout As Int32
        Public ReadOnly StartTicks As Int32

        Public ReadOnly Property IsTimeout() As Boolean
            Get
                Dim bTimeout As Boolean = False
                ' Math.Abs keeps the elapsed value positive if TickCount wraps between
                ' construction and this check.
                If (Me.Timeout < System.Math.Abs(Environment.TickCount - Me.StartTicks)) Then
                    bTimeout = True
                End If
                Return bTimeout
            End Get
        End Property

        Public Sub WaitToTimeout()
            ' Sleeps only for the remainder. With Timeout 1500 and 400 ms already elapsed, it
            ' sleeps 1100 ms; once the elapsed time exceeds Timeout, nothing happens. Any single
            ' sleep is also limited to below 100000 ms.
            Dim iDiff As Int32 = System.Math.Abs(Environment.TickCount - Me.StartTicks)
            If (Timeout > iDiff) Then
                iDiff = Timeout - iDiff
                If (0 < iDiff AndAlso iDiff < 100000) Then
                    Debug.Print("PortOpenDelay: " & Name & ", Delay :" & iDiff)
                    Threading.Thread.Sleep(iDiff)
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' List of pending open delays keyed by port name. AddDelay keeps at most one entry per name,
    ''' and both methods prune expired entries as they go.
    ''' </summary>
    <DebuggerNonUserCode()>
    Private Class PortOpenDleayList
        Inherits List(Of PortOpenDelay)

        Public Sub WaitToTimeout(szPortName As String)
            'Wait on the port if the delay time has not arrived.
            'Then remove all expired PortOpenDelay items.
            Dim Delay As PortOpenDelay
            ' Walks backwards so that removing the current item does not shift the items not yet
            ' visited.
            For iIndex As Int32 = Me.Count - 1 To 0 Step -1
                Delay = Me.Item(iIndex)
                ' The matching entry is consumed after waiting, so opening the same port again
                ' without a new delay does not wait again.
                If (szPortName = Delay.Name) Then
                    Delay.WaitToTimeout()
                    Me.Remove(Delay)
                ElseIf (Delay.IsTimeout) Then
                    Me.Remove(Delay)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Replaces any existing delay for this name with a fresh one starting now. The later call
        ''' always wins, so a close shortly after plug-in restarts the clock with the shorter
        ''' re-open delay.
        ''' </summary>
        Public Sub AddDelay(szPortName As String, ByVal iTimeout As Int32)
            'Remove all expired PortOpenDelay items.
            Dim Delay As PortOpenDelay
            For iIndex As Int32 = Me.Count - 1 To 0 Step -1
                Delay = Me.Item(iIndex)
                If (szPortName = Delay.Name) Then
                    Me.Remove(Delay)
                ElseIf (Delay.IsTimeout) Then
                    Me.Remove(Delay)
                End If
            Next
            Me.Add(New PortOpenDelay(szPortName, iTimeout))
        End Sub
    End Class

    ''' <summary>
    ''' m_oSerialPort is used wherever a SerialPort is expected, so each pass-through property
    ''' follows SerialPort behaviour. m_oWinMsg supplies the window handle and message queue that
    ''' carry posted events.
    ''' </summary>
    Private WithEvents m_oSerialPort As FixSerialPort
    Private WithEvents m_oWinMsg As WinMsgMgr

    ''' <summary>
    ''' Maximum number of bytes one Input read returns; 0 means take everything available.
    ''' </summary>
    Private m_iInputLen As Int32 = 0
    Private m_iInputMode As InputModeConstants = InputModeConstants.comInputModeBinary
    ''' <summary>
    ''' Result of the last PortOpen set. PortOpen and both removal paths check it together with
    ''' IsOpen, so a port recorded as opened here is still closed and reported as comEvRemoveClosed
    ''' even when IsOpen already reads False.
    ''' </summary>
    Private m_bIsPortOpen As Boolean = False
    ''' <summary>
    ''' Receive notifications fire once at least this many bytes are waiting. The default of 1
    ''' reports every arrival, and 0 disables receive notifications entirely.
    ''' </summary>
    Private m_iRThreshold As Int32 = 1
    ''' <summary>
    ''' Byte count seen at the last accepted receive notification; fireOnCommEvent drops
    ''' notifications while this count is unchanged. Read, setting InBufferCount to 0 and PortOpen
    ''' reset it to 0.
    ''' </summary>
    Private m_iPrevBytesToRead As Int32 = 0
    Private m_iSThreshold As Int32 = 0
    ''' <summary>
    ''' The event reported by CommEvent, written just before each OnComm is raised.
    ''' </summary>
    Private m_iCommEvent As CommEventConstants
    ''' <summary>
    ''' Port snapshot shared by the enumeration methods. It is locked whenever it is read or
    ''' replaced.
    ''' </summary>
    Private m_oPortInfoList As List(Of PortInfo) = New List(Of PortInfo)
    ''' <summary>
    ''' Set by each registry enumeration so that the next EnumCommPort(0) reuses the list just built
    ''' instead of enumerating again.
    ''' </summary>
    Private m_bSkipListPorts As Boolean = False
    Private m_oPortDelayList As PortOpenDleayList = New PortOpenDleayList
    ''' <summary>
    ''' Existence bitmap that persists between checks. Each new enumeration is compared against it,
    ''' and device-change messages update it.
    ''' </summary>
    Private m_oPortsExistStatus As PortsExistStatus = New PortsExistStatus()

    Public Event OnComm As IMSComm.OnCommEventHandler Implements IMSComm.OnComm
    Public Event OnPort As IMSComm.OnPortEventHandler Implements IMSComm.OnPort


    Public Sub New()
        MyBase.New()

        Me.m_oSerialPort = New FixSerialPort(Me.m_szCommPort)
        Me.m_oWinMsg = New WinMsgMgr

        ' Passing False seeds the existence bitmap and the snapshot without posting, so ports
        ' already present at construction never raise plug-in events.
        CheckCommPortsChanged(False)
    End Sub

    ''' <summary>
    ''' Pass-through Member. Passes the serialized property to the SerialPort.BreakState Property 
    ''' </summary>
    Public Property Break() As Boolean Implements IMSComm.Break
        Get
            Return Me.m_oSerialPort.BreakState
        End Get
        Set(value As Boolean)
            Me.m_oSerialPort.BreakState = value
        End Set
    End Property

    ''' <summary>
    ''' Pass-through Member. Passes the serialized property from the SerialPort.CDHolding Property 
    ''' </summary>
    Public ReadOnly Property CDHolding() As Boolean Implements IMSComm.CDHolding
        Get
            Return Me.m_oSerialPort.CDHolding
        End Get
    End Property


    ''' <summary>
    ''' Pass-through Member. Passes the serialized property (from other code blocks) to the SerialPort.PortName Property
    ''' </summary>
    Public Property CommPort() As String Implements IMSComm.CommPort
        Get
            Return Me.m_szCommPort
        End Get
        Set(value As String)
            ' A null value is ignored entirely. Numeric text is normalised through Val, so "3"
            ' becomes "COM3". Text starting with "COM" is kept as given. Any other text leaves the
            ' stored name unchanged but still closes the port below.
            If (value IsNot Nothing) Then
                If (IsNumeric(value)) Then
                    Me.m_szCommPort = "COM" & Val(value)
                ElseIf Left(value, 3) = "COM" Then
                    Me.m_szCommPort = value
                End If
                ' The port is closed before renaming because SerialPort refuses a PortName change
                ' while open. m_bIsPortOpen is left unchanged, so a later PortOpen set still runs
                ' its close step. Errors are only printed.
                SyncLock (SerialPortSyncLock)
                    Try
                        With Me.m_oSerialPort
                            If (.IsOpen) Then
                                .Close()
                            End If
                            .PortName = Me.m_szCommPort
                        End With
                    Catch ex As Exception
                        Debug.Print("CommPort - " & ex.ToString)
                    End Try
                End SyncLock
            End If
        End Set
    End Property

    ''' <summary>
    ''' Pass-through Member. Represents the serialized property interacting with SerialPort.PortName Property 
    ''' </summary>
    Public Property PortName() As String
        Get
            ' Alias of CommPort, including its close-on-change behaviour.
            Return CommPort()
        End Get
        Set(value As String)
            CommPort() = value
        End Set
    End Property

    ''' <summary>
    ''' Pass-through Member. Passes the serialized property from the SerialPort.CtsHolding Property 
    ''' </summary>
    Public ReadOnly Property CTSHolding() As Boolean Implements IMSComm.CTSHolding
        Get
            Return Me.m_oSerialPort.CtsHolding
        End Get
    End Property

    ''' <summary>
    ''' Pass-through Member. Passes the serialized property from the SerialPort.DsrHolding Property
    ''' </summary>
    Public ReadOnly Property DSRHolding() As Boolean Implements IMSComm.DSRHolding
        Get
            Return Me.m_oSerialPort.DsrHolding
        End Get
    End Property

    ''' <summary>
    ''' Pass-through Member. Passes the serialized property from the SerialPort.DtrEnable Property
    ''' </summary>
    Public Property DTREnable() As Boolean Implements IMSComm.DTREnable
        Get
            Return Me.m_oSerialPort.DtrEnable
        End Get
        Set(value As Boolean)
            Me.m_oSerialPort.DtrEnable = value
        End Set
    End Property

    ''' <summary>
    ''' Not supported. Always returns False; a set value is ignored.
    ''' </summary>
    Public Property EOFEnable() As Boolean Implements IMSComm.EOFEnable
        Get
            Return False
        End Get
        Set(value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' Pass-through Member. Passes the serialized property from the SerialPort.Handshake Property
    ''' </summary>
    Public Property HandShaking() As IMSComm.HandshakeConstants Implements IMSComm.HandShaking
        Get
            ' Both casts rely on the two enums sharing the values 0 to 3: comNone with None,
            ' comXonXoff with XOnXOff, comRtsCts with RequestToSend, and comBoth with
            ' RequestToSendXOnXOff.
            Return CType(Me.m_oSerialPort.Handshake, IMSComm.HandshakeConstants)
        End Get
        Set(value As IMSComm.HandshakeConstants)
            Me.m_oSerialPort.Handshake = CType(value, Handshake)
        End Set
    End Property

    ''' <summary>
    ''' Pass-through Member. Passes the serialized property from the SerialPort.BytesReaad Property
    ''' </summary>
    Public Property InBufferCount() As Integer Implements IMSComm.InBufferCount
        Get
            ' Returns 0 for a closed port. If reading BytesToRead throws, the count is 0 and the
            ' port is closed, while m_bIsPortOpen keeps its value.
            Dim iInBufferCount As Int32
            Try
                With Me.m_oSerialPort
                    If (.IsOpen) Then
                        iInBufferCount = .BytesToRead
                    End If
                End With
            Catch ex As Exception
                iInBufferCount = 0
                Me.m_oSerialPort.Close()
            End Try
            Return iInBufferCount
        End Get
        Set(value As Integer)
            SyncLock SerialPortSyncLock
                With Me.m_oSerialPort
                    If (.IsOpen) Then
                        ' Only 0 has an effect, and other values are ignored. m_iPrevBytesToRead
                        ' is reset so that the next arrival is not mistaken for a duplicate
                        ' notification.
                        If (value = 0) Then
                            .DiscardInBuffer()
                            Me.m_iPrevBytesToRead = 0
                        End If
                    End If
                End With
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Pass-through Member. Passes the serialized property from the SerialPort.ReadBufferSize Property
    ''' </summary>
    Public Property InBufferSize() As Integer Implements IMSComm.InBufferSize
        Get
            Return Me.m_oSerialPort.ReadBufferSize
        End Get
        Set(value As Integer)
            SyncLock SerialPortSyncLock
                Try
                    With Me.m_oSerialPort
                        Dim bIsPortOpen As Boolean
                        bIsPortOpen = .IsOpen
                        ' SerialPort rejects ReadBufferSize changes while open, so the port is
                        ' closed, resized and reopened. Errors reach the caller and can leave the
                        ' port closed.
                        If (bIsPortOpen) Then
                            .Close()
                        End If
                        .ReadBufferSize = value
                        If (bIsPortOpen) Then
                            .Open()
                        End If
                    End With
                Catch ex As Exception
                    Throw
                End Try
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Pass-through Member. Passes the serialized property from the SerialPortBaseStream.Read(bites[] buffer....)
    ''' </summary>
    Public Function Read(bBuffer As Byte(), iOffset As Integer, iLength As Integer) As Integer Implements IMSComm.Read
        ' Returns the number of bytes read. Returns 0 when the buffer is null, the port is closed,
        ' nothing is waiting or the read throws.
        Dim iRead As Int32 = 0

        SyncLock SerialPortSyncLock
            Try
                Dim oCom As IO.Ports.SerialPort = Me.m_oSerialPort
                If (bBuffer IsNot Nothing AndAlso oCom.IsOpen) Then
                    ' Never asks for more than is waiting. Example: with 10 bytes waiting, iLength
                    ' 4, a 6-byte buffer and offset 3, the count drops to 4, then to 6 - 3 = 3,
                    ' and 3 bytes are read.
                    Dim iBytesToRead As Int32 = oCom.BytesToRead
                    If iBytesToRead > iLength Then
                        iBytesToRead = iLength
                    End If
                    If (iBytesToRead + iOffset > bBuffer.Length) Then
                        iBytesToRead = bBuffer.Length - iOffset
                    End If
                    If (0 < iBytesToRead) Then
                        iRead = oCom.Read(bBuffer, iOffset, iBytesToRead)
                        ' Any successful read clears the duplicate guard, so the next receive
                        ' notification is evaluated afresh.
                        Me.m_iPrevBytesToRead = 0
                        If Not iRead = iBytesToRead Then
                            If iRead > 0 Then
                                ReDim Preserve bBuffer(0 To iRead - 1)
                            Else
                                bBuffer = Nothing
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                iRead = 0
            End Try
        End SyncLock
        Return iRead
    End Function

    ''' <summary>
    ''' Returns and clears characters from the receive buffer.
    ''' </summary>
    Public ReadOnly Property Input() As Object Implements IMSComm.Input
        Get
            ' Returns Nothing when the port is closed, nothing is waiting or an error occurs, so
            ' callers must test for Nothing before using the value.
            Dim oInputValue As Object = Nothing
            Try
                Dim iRead As Int32 = 0
                Dim bBuffer As Byte() = Nothing
                With Me.m_oSerialPort
                    If (.IsOpen) Then
                        Dim iBytesToRead As Int32 = .BytesToRead
                        ' InputLen caps the chunk. With 20 bytes waiting and InputLen 8, this call
                        ' takes 8 bytes and 12 stay for the next call.
                        If Me.m_iInputLen > 0 AndAlso iBytesToRead > Me.m_iInputLen Then
                            iBytesToRead = Me.m_iInputLen
                        End If
                        If 0 < iBytesToRead Then
                            ReDim bBuffer(0 To iBytesToRead - 1)
                            ' Goes through Read, which takes SerialPortSyncLock and clamps the
                            ' count again.
                            iRead = Read(bBuffer, 0, iBytesToRead)
                        End If
                    End If
                End With

                If 0 < iRead Then
                    ' Binary mode returns the byte array itself; text mode decodes the bytes read
                    ' with m_oEncode.
                    If (Me.m_iInputMode = InputModeConstants.comInputModeBinary) Then
                        oInputValue = bBuffer
                    Else
                        oInputValue = Me.m_oEncode.GetString(bBuffer, 0, iRead)
                    End If
                End If
            Catch ex As Exception
                Debug.Print("MSComm.Input: " & ex.ToString)
            End Try
            Return oInputValue
        End Get
    End Property

    ''' <summary>
    ''' Represents the serialized property that the Input property will read.
    ''' </summary>
    Public Property InputLen() As Integer Implements IMSComm.InputLen
        Get
            Return Me.m_iInputLen
        End Get
        Set(value As Integer)
            Me.m_iInputLen = value
        End Set
    End Property

    ''' <summary>
    ''' Represents the serialized property that the Input property will read.
    ''' </summary>
    Public Property InputMode() As InputModeConstants Implements IMSComm.InputMode
        Get
            Return Me.m_iInputMode
        End Get
        Set(value As InputModeConstants)
            Me.m_iInputMode = value
        End Set
    End Property

    ''' <summary>
    ''' Pass-through Member. Passes the serialized property from the SerialPort.DiscardNull Property
    ''' </summary>
    Public Property NullDiscard() As Boolean Implements IMSComm.NullDiscard
        Get
            Return Me.m_oSerialPort.DiscardNull
        End Get
        Set(value As Boolean)
            Me.m_oSerialPort.DiscardNull = value
        End Set
    End Property

    ''' <summary>
    ''' Pass-through Member. Passes the serialized property from the SerialPort.BytesToWrite Property
    ''' </summary>
    Public Property OutBufferCount() As Integer Implements IMSComm.OutBufferCount
        Get
            ' A closed port reports 0 bytes pending.
            Dim iOutBufferCount As Int32
            With Me.m_oSerialPort
                If (.IsOpen) Then
                    iOutBufferCount = .BytesToWrite
                End If
            End With
            Return iOutBufferCount
        End Get
        Set(value As Integer)
            SyncLock SerialPortSyncLock
                With Me.m_oSerialPort
                    If (.IsOpen) Then
                        ' Only 0 has an effect: it discards pending output. Other values are
                        ' ignored.
                        If (value = 0) Then
                            .DiscardOutBuffer()
                        End If
                    End If
                End With
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Pass-through Member. Passes the serialized property from the SerialPort.WriteBufferSize Property
    ''' </summary>
    Public Property OutBufferSize() As Integer Implements IMSComm.OutBufferSize
        Get
            Return Me.m_oSerialPort.WriteBufferSize
        End Get
        Set(value As Integer)
            ' Uses the same close, resize and reopen sequence as InBufferSize. There is no Try, so
            ' an exception from Open reaches the caller with the port closed.
            SyncLock SerialPortSyncLock
                With Me.m_oSerialPort
                    Dim bIsPortOpen As Boolean
                    bIsPortOpen = .IsOpen
                    If (bIsPortOpen) Then
                        .Close()
                    End If
                    .WriteBufferSize = value
                    If (bIsPortOpen) Then
                        .Open()
                    End If
                End With
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Pass-through Member. Passes the serialized property from SerialPortBaseStream.Write(Bytes[] buffer...)
    ''' </summary>
    Public Function Write(bBuffer As Byte(), iOffset As Integer, iLength As Integer) As Integer Implements IMSComm.Write
        ' Returns the count handed to SerialPort.Write. Returns 0 when the buffer is null, the
        ' port is closed, nothing is left to send or the write throws.
        Dim iWrite As Int32 = 0

        SyncLock SerialPortSyncLock
            With Me.m_oSerialPort
                If bBuffer IsNot Nothing AndAlso .IsOpen Then
                    Try
                        ' The length is clipped to the end of the buffer: a 10-byte buffer with
                        ' offset 8 and length 5 sends 2 bytes.
                        If iLength + iOffset > bBuffer.Length Then
                            iLength = bBuffer.Length - iOffset
                        End If
                        If 0 < iLength Then
                            .Write(bBuffer, iOffset, iLength)
                            iWrite = iLength
                        End If
                    Catch ex As Exception
                        iWrite = 0
                    End Try
                End If
            End With
        End SyncLock
        Return iWrite
    End Function

    ''' <summary>
    ''' Write characters to the output buffer.
    ''' </summary>
    Public WriteOnly Property Output() As Object Implements IMSComm.Output
        Set(value As Object)
            '   MSComm.Output
            Dim bBuffer As Byte() = Nothing
            ' The runtime type picks the conversion. Byte arrays go as they are, strings go
            ' through m_oEncode, and a single Byte becomes one byte. Integers go through
            ' BitConverter in the machine's byte order, so Int32 5 becomes 4 bytes. Any other type
            ' leaves bBuffer as Nothing, and nothing is written.
            If TypeOf (value) Is Byte() Then
                '   Byte Array
                bBuffer = CType(value, Byte())
            ElseIf TypeOf (value) Is String Then
                '   String
                bBuffer = m_oEncode.GetBytes(CType(value, String))
            ElseIf TypeOf (value) Is Byte Then
                '   Byte
                ReDim bBuffer(0)
                bBuffer(0) = CType(value, Byte)
            ElseIf TypeOf (value) Is Int16 Then
                '   Int16 or Short
                bBuffer = BitConverter.GetBytes(CType(value, Int16))
            ElseIf TypeOf (value) Is Int32 Then
                '   Int32 or Integer
                bBuffer = BitConverter.GetBytes(CType(value, Int32))
            ElseIf TypeOf (value) Is Int64 Then
                '   Int64 or Long
                bBuffer = BitConverter.GetBytes(CType(value, Int64))
            End If
            ' Write failures are printed to debug output and not rethrown.
            SyncLock SerialPortSyncLock
                With Me.m_oSerialPort
                    If bBuffer IsNot Nothing AndAlso .IsOpen Then
                        Try
                            .Write(bBuffer, 0, bBuffer.Length)
                        Catch ex As Exception
                            Debug.Print("MSComm.Output - " & ex.ToString)
                        End Try
                    End If
                End With
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Pass-through Member. Passes the serialized property from the SerialPort.ParityReplace Property
    ''' </summary>
    Public Property ParityReplace() As String Implements IMSComm.ParityReplace
        Get
            ' SerialPort.ParityReplace is a byte, so the getter returns its decimal text and the
            ' setter expects numeric text. "63" stores byte 63, while non-numeric text makes the
            ' conversion throw.
            Return Me.m_oSerialPort.ParityReplace
        End Get
        Set(value As String)
            Me.m_oSerialPort.ParityReplace = CType(value, Byte)
        End Set
    End Property

    ''' <summary>
    ''' Represents the serialized property that operates the SerialPort Object Open and Close Methods.
    ''' </summary>
    Public Property PortOpen() As Boolean Implements IMSComm.PortOpen
        Get
            Return Me.m_oSerialPort.IsOpen
        End Get
        Set(value As Boolean)
            ' Every set first closes a port that is open or recorded as open, and registers
            ' RE_OPEN_DELAY for it. As a result, setting True on an open port reopens it after at
            ' least 250 ms.
            SyncLock (SerialPortSyncLock)
                Try
                    With Me.m_oSerialPort
                        If (.IsOpen OrElse m_bIsPortOpen) Then
                            .Close()
                            Me.m_oPortDelayList.AddDelay(Me.m_szCommPort, PortOpenDelay.RE_OPEN_DELAY)
                        End If
                        Me.m_iPrevBytesToRead = 0
                        ' Opening reapplies the stored name, sets 5-second read and write
                        ' timeouts, and waits out any pending delay for this name (1500 ms after
                        ' plug-in, 250 ms after a close) before calling FixSerialPort's Open
                        ' overload.
                        If (value = True) Then
                            .PortName = m_szCommPort
                            .ReadTimeout = 5000
                            .WriteTimeout = 5000
                            Me.m_oPortDelayList.WaitToTimeout(m_szCommPort)
                            .Open(3000)
                        End If
                        ' Records the actual result. Failures are only printed, so callers must
                        ' read PortOpen afterwards to learn whether the port opened.
                        Me.m_bIsPortOpen = .IsOpen
                        Debug.Print("MSComm.PortOpen: " & m_szCommPort & " is " & m_bIsPortOpen)
                    End With
                Catch ex As Exception
                    Debug.Print("MSComm.PortOpen - " & ex.ToString)
                End Try
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Represents the serialized property that determines how many SerialPort.BytesToRead Property bytes are in the receive buffer before CommEvent is generated.
    ''' </summary>
    Public Property RThreshold() As Integer Implements IMSComm.RThreshold
        Get
            Return Me.m_iRThreshold
        End Get
        Set(value As Integer)
            Me.m_iRThreshold = value
        End Set
    End Property

    ''' <summary>
    ''' Pass-through Member. Passes the serialized property from the SerialPort.RtsEnable Property
    ''' </summary>
    Public Property RTSEnable() As Boolean Implements IMSComm.RTSEnable
        Get
            Return Me.m_oSerialPort.RtsEnable
        End Get
        Set(value As Boolean)
            Me.m_oSerialPort.RtsEnable = value
        End Set
    End Property

    ''' <summary>
    ''' Single Constructed String to "set" six properties To `describe` the SerialPort.BaudRate, SerialPort.DataBits, SerialPort.Parity Property properties.
    ''' </summary>
    Public Property Settings() As String Implements IMSComm.Settings
        Get
            ' Builds "baud,parity,databits,stopbits": 9600 baud, no parity, 8 data bits and one
            ' stop bit give "9600,N,8,1". StopBits.None matches no case and adds nothing.
            Dim oSetting As New StringBuilder
            With (Me.m_oSerialPort)
                'BaudRate()
                oSetting.Append(.BaudRate)
                'Parity()
                Select Case .Parity
                    Case Parity.Even : oSetting.Append(",E,")
                    Case Parity.Mark : oSetting.Append(",M,")
                    Case Parity.None : oSetting.Append(",N,")
                    Case Parity.Odd : oSetting.Append(",O,")
                    Case Parity.Space : oSetting.Append(",S,")
                End Select
                'DataBit()
                oSetting.Append(.DataBits)
                'StopBit()
                Select Case .StopBits
                    Case StopBits.One : oSetting.Append(",1")
                    Case StopBits.OnePointFive : oSetting.Append(",1.5")
                    Case StopBits.Two : oSetting.Append(",2")
                End Select
            End With
            Return oSetting.ToString
        End Get
        Set(value As String)
            SyncLock (SerialPortSyncLock)
                If value Is Nothing OrElse (value.Length <= 0) Then
                    Exit Property
                End If
                ' Each comma-separated field is classified by its value, not its position. Numeric
                ' fields are doubled: 1, 1.5 and 2 become 2, 3 and 4 and set the stop bits, any
                ' other number from 4 to 8 sets the data bits, and anything else sets the baud
                ' rate. Non-numeric fields set the parity from their first letter.
                Dim sCommSettings As String() = Split(value, ",")
                Dim dTemp As Double
                Dim iTemp As Integer

                With (Me.m_oSerialPort)
                    For iTemp = 0 To (sCommSettings.Length - 1)
                        If (IsNumeric(sCommSettings(iTemp))) Then
                            dTemp = Convert.ToDouble(sCommSettings(iTemp))
                            ' Trace of "9600,N,8,1". 9600 doubles to 19200, which is outside both
                            ' ranges, so BaudRate is 9600. "N" sets Parity.None. 8 doubles to 16
                            ' and falls in 4 to 8, so DataBits is 8. 1 doubles to 2, which gives
                            ' StopBits.One.
                            Select Case Int(dTemp * 2)
                                Case 2 : .StopBits = StopBits.One
                                Case 3 : .StopBits = StopBits.OnePointFive
                                Case 4 : .StopBits = StopBits.Two
                                Case Else
                                    Select Case dTemp
                                        Case 4.0 To 8.0
                                            .DataBits = CByte(dTemp)
                                        Case Else
                                            .BaudRate = CInt(dTemp)
                                    End Select
                            End Select
                        Else
                            ' Unrecognised letters are ignored, leaving the previous parity in
                            ' place.
                            Select Case Left(sCommSettings(iTemp).ToUpper, 1)
                                Case "E" : .Parity = Parity.Even
                                Case "M" : .Parity = Parity.Mark
                                Case "N" : .Parity = Parity.None
                                Case "O" : .Parity = Parity.Odd
                                Case "S" : .Parity = Parity.Space
                            End Select
                        End If

                    Next

                End With
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Represents the serialized property that sets the number of characters in the transmit buffer before the OnComm event is called to transmit data
    ''' </summary>
    Public Property SThreshold() As Integer Implements IMSComm.SThreshold
        Get
            Return Me.m_iSThreshold
        End Get
        Set(value As Integer)
            Me.m_iSThreshold = value
        End Set
    End Property

    ''' <summary>
    ''' Represents the serialized Enumeration Property that Returns the last Communication-event or error. Error values should be handled within a OnComm Event:
    ''' </summary>
    Public ReadOnly Property CommEvent() As CommEventConstants Implements IMSComm.CommEvent
        Get
            ' Valid inside an OnComm handler, because fireOnCommEvent writes it immediately before
            ' raising the event.
            Return Me.m_iCommEvent
        End Get
    End Property

    ''' <summary>
    ''' Only checks that the name parses as a port number in range, such as "COM5" or "com5", not
    ''' whether the port exists. "COM0", "COMX" and "LPT1" return False.
    ''' </summary>
    Public Function IsMyCommPort(szPortName As String) As Boolean Implements IMSComm.IsMyCommPort
        Dim bResult As Boolean = False
        Dim iPortNumber As Int32 = Me.m_oPortsExistStatus.ToPortNumber(szPortName)
        If (0 >= iPortNumber) Then
            'It is not my port.
        Else
            bResult = True
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Linear search by port number that returns the list index or -1. Enumeration uses it to keep
    ''' only the first entry for each number.
    ''' </summary>
    Private Function FindPortInfo(oPortInfoList As List(Of PortInfo), iPortNumber As Int32) As Int32
        Dim iIndex As Int32 = -1
        Dim iPos As Int32
        With (oPortInfoList)
            For iPos = 0 To .Count - 1
                With (.Item(iPos))
                    If (.PortNumber = iPortNumber) Then
                        iIndex = iPos
                        Exit For
                    End If
                End With
            Next
        End With
        Return iIndex
    End Function

    ''' <summary>
    ''' Closes a registry key if one is held and clears the reference.
    ''' </summary>
    Private Shared Sub CloseKey(ByRef oKey As RegistryKey)
        ' ByRef lets this clear the caller's variable, so calling it again on the same variable
        ' does nothing.
        If oKey IsNot Nothing Then
            oKey.Close()
            oKey = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Enumerates serial ports from the registry into a list sorted by port number, with one entry
    ''' per number. Unix and macOS yield an empty list. Windows NT reads the service and device
    ''' enumeration keys, while the Win32S and Win32Windows branch reads the dynamic configuration
    ''' data. In every case the result is marked fresh through m_bSkipListPorts.
    ''' </summary>
    Private Function EnumCommPortInfoList() As List(Of PortInfo)
        Dim oOpenKey As RegistryKey = Nothing
        Dim iSvcOpenKeyValueCnt As Int32
        Dim szKey As String
        Dim szSvcOpenKeyValueName As String
        Dim iKeyPos As Int32
        Dim iKeyPos2 As Int32
        Dim szLeftSvcName As String
        Dim sSvcDeviceName As String
        Dim sSvcMfg As String
        Dim szIDHardware As String
        Dim szPortName As String
        Dim bDeviceFound As Boolean
        Dim iSubKeyCnt As Int32
        Dim iPortNamePos As Int32
        Dim iOptPos As Int32
        Dim iPortNumber As Int32
        Dim oPortInfo As PortInfo
        Dim sComPortValue1 As String
        Dim sComPortValues() As String

        '   Variable for keeping services name instance
        Dim sSvcNames() As String = Nothing
        Dim iSvcIndex As Int32
        Dim PortInfoList As New List(Of PortInfo)

        Select Case Environment.OSVersion.Platform
            Case PlatformID.Unix, PlatformID.MacOSX

            Case PlatformID.Win32NT

                Dim oRegLM_SvcEnum As RegistryKey = Nothing

                'Holds the services name that don't need to get checked.
                Dim omitServicesNames As New List(Of String)

                ' Every service name under Services is a candidate.
                oOpenKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services")

                If Not oOpenKey Is Nothing Then
                    Try
                        sSvcNames = oOpenKey.GetSubKeyNames()
                    Catch ex As Exception

                    End Try
                End If

                If (sSvcNames Is Nothing) Then
                    ' If the Services key or its subkey names cannot be read, a fixed list of
                    ' three service names is tried instead.
                    sSvcNames = Split("serenum Ser2pl64 BTHMODEM", " ")
                End If

                For iSvcIndex = 0 To UBound(sSvcNames)

                    'Open regedit Services Enum path to get details of all connected COMport
                    CloseKey(oOpenKey)
                    ' A service's Enum key holds a Count value and values named "0", "1" and so
                    ' on, each naming a device instance path under Enum. A missing key or Count
                    ' means zero devices.
                    oOpenKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\" & sSvcNames(iSvcIndex) & "\Enum")

                    If Not oOpenKey Is Nothing Then
                        Try
                            iSvcOpenKeyValueCnt = oOpenKey.GetValue("Count", 0)
                        Catch ex As Exception
                            iSvcOpenKeyValueCnt = 0
                        End Try
                    Else
                        iSvcOpenKeyValueCnt = 0
                    End If
                    sSvcDeviceName = Nothing
                    For iKeyPos = 0 To iSvcOpenKeyValueCnt - 1
                        szSvcOpenKeyValueName = oOpenKey.GetValue(iKeyPos)

                        ' The device key from the previous iteration is closed first. If this
                        ' instance path was seen before, oRegLM_SvcEnum stays Nothing and the
                        ' device is skipped, so a device listed by several services is processed
                        ' once.
                        CloseKey(oRegLM_SvcEnum)

                        'Just add a new SvcEnumeration key, if it doesn't in list.
                        'The flag will be check for every connected COM port.
                        If omitServicesNames.Count() > 0 AndAlso omitServicesNames.IndexOf(szSvcOpenKeyValueName) > -1 Then
                            'Already contains the service name.
                        Else
                            'Add a new SvcEnumeration key, when uoPortInfoList is empty
                            omitServicesNames.Add(szSvcOpenKeyValueName)

                            'open reg path of LM/CurrControlSet/Enum/USB or etc, to get the details of connected device
                            oRegLM_SvcEnum = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum\" & szSvcOpenKeyValueName)
                        End If
                        sSvcMfg = Nothing
                        szIDHardware = Nothing
                        szPortName = Nothing

                        'If any details of device(USB)/ FriendlyName that has Port vlaue then add it in list
                        If Not oRegLM_SvcEnum Is Nothing Then
                            Try
                                ' A device counts as a port if its ClassGUID matches the fixed
                                ' GUID, its Service contains "Serial", or its Class contains
                                ' "Ports", each compared case-insensitively. Any registry failure
                                ' in this block drops the device by clearing szPortName.
                                If (InStr(oRegLM_SvcEnum.GetValue("ClassGUID"), "{4D36E978-E325-11CE-BFC1-08002BE10318}", CompareMethod.Text) > 0) OrElse _
                                   (InStr(oRegLM_SvcEnum.GetValue("Service"), "Serial", CompareMethod.Text) > 0) OrElse _
                                   (InStr(oRegLM_SvcEnum.GetValue("Class"), "Ports", CompareMethod.Text) > 0) Then
                                    sSvcMfg = oRegLM_SvcEnum.GetValue("Mfg")

                                    ' On major version 6, a manufacturer value of the form
                                    ' "@...;Name" keeps only the text after the first ";".
                                    If Environment.OSVersion.Version.Major = 6 Then
                                        iKeyPos2 = InStr(sSvcMfg, ";")
                                        If iKeyPos2 > 0 Then
                                            If Left(sSvcMfg, 1) = "@" Then
                                                sSvcMfg = Mid(sSvcMfg, iKeyPos2 + 1)
                                            End If
                                        End If
                                    End If
                                    ' HardwareID is a multi-string value. Its entries are joined
                                    ' with null characters so the first entry can later be cut at
                                    ' its first backslash.
                                    szIDHardware = Join(CType(oRegLM_SvcEnum.GetValue("HardwareID"), String()), vbNullChar)
                                    sSvcDeviceName = Trim(oRegLM_SvcEnum.GetValue("Service"))

                                    CloseKey(oRegLM_SvcEnum)
                                    ' PortName lives under the device's "Device Parameters"
                                    ' subkey. If that key is missing, the access throws and the
                                    ' catch drops the device.
                                    oRegLM_SvcEnum = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum\" & szSvcOpenKeyValueName & "\Device Parameters")
                                    szPortName = oRegLM_SvcEnum.GetValue("PortName")
                                    CloseKey(oRegLM_SvcEnum)
                                End If
                            Catch ex As Exception
                                szPortName = Nothing
                            End Try
                        End If

                        ' Only names starting with "COM" become entries; other port names are
                        ' ignored.
                        If szPortName IsNot Nothing AndAlso szPortName.StartsWith("COM") = True Then

                            ' For the first service, or when the device has no Service value, a
                            ' class name is derived instead. It is the hardware ID up to its first
                            ' backslash ("USB\VID_1111" gives "USB"); failing that, the instance
                            ' path prefix unless the path contains "ROOT\"; failing that, the
                            ' whole hardware ID.
                            If iSvcIndex <> 0 AndAlso Not sSvcDeviceName Is Nothing AndAlso Len(sSvcDeviceName) <> 0 Then
                                'Does nothing
                            Else

                                iKeyPos2 = InStr(szIDHardware, "\")
                                If iKeyPos2 > 1 Then
                                    sSvcDeviceName = Left(szIDHardware, iKeyPos2 - 1)
                                Else
                                    iKeyPos2 = InStr(szSvcOpenKeyValueName, "\")
                                    If iKeyPos2 > 1 AndAlso InStr(szSvcOpenKeyValueName, "ROOT\", CompareMethod.Text) = 0 Then
                                        sSvcDeviceName = Left(szSvcOpenKeyValueName, iKeyPos2 - 1)
                                    Else
                                        sSvcDeviceName = szIDHardware
                                    End If
                                End If

                                ' The derived name's Services Enum list is then searched for a
                                ' parent entry. Each entry splits at its first backslash into a
                                ' prefix (szKey) and a remainder.
                                oRegLM_SvcEnum = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\" & sSvcDeviceName & "\Enum")
                                If Not oRegLM_SvcEnum Is Nothing Then
                                    Try
                                        iSubKeyCnt = oRegLM_SvcEnum.GetValue("Count", 0)
                                    Catch ex As Exception
                                        iSubKeyCnt = 0
                                    End Try
                                Else
                                    iSubKeyCnt = 0
                                End If
                                bDeviceFound = False
                                szKey = Nothing
                                For iKeyPos2 = 0 To iSubKeyCnt - 1
                                    sComPortValue1 = oRegLM_SvcEnum.GetValue(iKeyPos2)
                                    iOptPos = InStr(sComPortValue1, "\")
                                    If iOptPos > 1 Then
                                        szKey = Left(sComPortValue1, iOptPos - 1)
                                        sComPortValue1 = Mid(sComPortValue1, iOptPos + 1)
                                        ' A match is either the whole remainder occurring in this
                                        ' device's instance path, or every fragment of the
                                        ' remainder occurring there. Fragments come from replacing
                                        ' the first "\" and an earlier "&" with separators:
                                        ' "VID_1111&PID_2222\5" splits into "VID_1111", "PID_2222"
                                        ' and "5".
                                        If InStr(szSvcOpenKeyValueName, sComPortValue1, CompareMethod.Text) > 0 Then
                                            bDeviceFound = True
                                        Else                                '   Next 1
                                            iPortNamePos = InStr(sComPortValue1, "\")
                                            iOptPos = InStr(sComPortValue1, "&")
                                            If iPortNamePos > 0 Then
                                                Mid(sComPortValue1, iPortNamePos, Integer.MaxValue) = vbNullChar
                                                ' An "&" after the first "\" is left alone, so only
                                                ' the part before the backslash is split at "&".
                                                If iOptPos > 0 And iOptPos > iPortNamePos Then iOptPos = 0
                                            End If
                                            If iOptPos > 0 Then
                                                Mid(sComPortValue1, iOptPos, Integer.MaxValue) = vbNullChar
                                            End If
                                            sComPortValues = Split(sComPortValue1, vbNullChar)
                                            If sComPortValues.Length > 0 Then
                                                bDeviceFound = True
                                                For iOptPos = 0 To sComPortValues.Length - 1
                                                    If InStr(szSvcOpenKeyValueName, sComPortValues(iOptPos), CompareMethod.Text) = 0 Then
                                                        bDeviceFound = False
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                            sComPortValues = Nothing
                                        End If
                                    End If
                                    ' On a match the class becomes "prefix.name" unless the two
                                    ' are equal. For example, prefix "USB" and name "DEVX" give
                                    ' "USB.DEVX".
                                    If bDeviceFound AndAlso (szKey.Length > 0) Then
                                        If (szKey <> sSvcDeviceName) Then
                                            sSvcDeviceName = szKey & "." & sSvcDeviceName
                                        End If
                                        Exit For
                                    End If
                                Next
                            End If

                            ' Closes the parent service key opened for the search, or does nothing
                            ' if none was opened.
                            CloseKey(oRegLM_SvcEnum)
                            If szPortName IsNot Nothing AndAlso szPortName.StartsWith("COM") Then
                                ' The text after "COM" converts implicitly to the port number, so
                                ' "COM7" gives 7.
                                iPortNumber = Mid(szPortName, 4)
                            Else
                                iPortNumber = 0
                            End If

                            ' A port number already in the list is not added again, so the first
                            ' service that reports it wins.
                            If FindPortInfo(PortInfoList, iPortNumber) = -1 Then
                                oPortInfo = New PortInfo(iPortNumber, szPortName, sSvcMfg, sSvcDeviceName, szIDHardware)
                                PortInfoList.Add(oPortInfo)
                                oPortInfo = Nothing
                            End If
                        End If
                    Next
                Next
                CloseKey(oRegLM_SvcEnum)
                CloseKey(oOpenKey)

                sSvcNames = Nothing

            Case PlatformID.Win32S, PlatformID.Win32Windows
                Dim sDyData As StringBuilder = New StringBuilder
                Dim iDyDataLen As Integer
                Dim iDyDataIndex As Integer

                ' First pass: collects every hardware key containing "USB\" into one
                ' null-separated string. That string later decides whether a port sits on a USB
                ' device.
                oOpenKey = Registry.DynData.OpenSubKey("Config Manager\Enum")
                sComPortValues = oOpenKey.GetSubKeyNames()
                oOpenKey = Nothing

                iDyDataLen = sComPortValues.Length - 1
                For iDyDataIndex = 0 To iDyDataLen
                    oOpenKey = Registry.DynData.OpenSubKey("Config Manager\Enum\" & sComPortValues(iDyDataIndex))
                    Try
                        szKey = oOpenKey.GetValue("HardWareKey")
                        If InStr(szKey, "USB\", CompareMethod.Text) > 0 Then
                            sDyData.Append(vbNullChar & szKey)
                        End If
                        oOpenKey = Nothing
                    Catch ex As Exception

                    End Try
                Next
                If sDyData IsNot Nothing Then
                    szLeftSvcName = sDyData.ToString
                Else
                    szLeftSvcName = Nothing
                End If
                sDyData = Nothing

                For iDyDataIndex = 0 To iDyDataLen
                    Try
                        oOpenKey = Registry.DynData.OpenSubKey("Config Manager\Enum\" & sComPortValues(iDyDataIndex))
                        szKey = oOpenKey.GetValue("HardWareKey")
                    Catch ex As Exception
                        szKey = Nothing
                    End Try
                    oOpenKey = Nothing

                    sSvcMfg = Nothing
                    szIDHardware = Nothing
                    szPortName = Nothing
                    If szKey IsNot Nothing AndAlso szKey.Length > 0 Then
                        ' Second pass: opens each hardware key under HKLM\Enum and keeps those
                        ' whose Class contains "Ports", reading PortName, Mfg and HardwareID.
                        oOpenKey = Registry.LocalMachine.OpenSubKey("Enum\" & szKey)
                        If Not oOpenKey Is Nothing AndAlso InStr(oOpenKey.GetValue("Class"), "Ports", CompareMethod.Text) > 0 Then
                            Try
                                szPortName = oOpenKey.GetValue("PortName")
                                sSvcMfg = oOpenKey.GetValue("Mfg")
                            Catch ex As Exception

                            End Try

                            Try
                                szIDHardware = oOpenKey.GetValue("HardwareID")
                            Catch ex As Exception
                                szIDHardware = Nothing
                            End Try
                            ' Without a HardwareID, the key itself serves as the ID, minus a
                            ' leading "ROOT\".
                            If szIDHardware Is Nothing Then
                                If InStr(szKey, "ROOT\", CompareMethod.Text) = 1 Then
                                    'ROOT\VID_0000&PID_0010
                                    szIDHardware = Mid(szKey, 6)
                                Else
                                    szIDHardware = szKey
                                End If
                            End If
                        End If
                    End If
                    oOpenKey = Nothing

                    If szPortName IsNot Nothing AndAlso szPortName.StartsWith("COM") Then
                        ' The class name comes from the hardware ID prefix, then from the key
                        ' prefix, then from the whole hardware ID, as in the NT branch.
                        iKeyPos = InStr(szIDHardware, "\")
                        If iKeyPos > 1 Then
                            sSvcDeviceName = Left(szIDHardware, iKeyPos - 1)
                        Else
                            iKeyPos = InStr(szKey, "\")
                            If iKeyPos > 1 Then
                                sSvcDeviceName = Left(szKey, iKeyPos - 1)
                            Else
                                sSvcDeviceName = szIDHardware
                            End If
                        End If

                        If sSvcDeviceName IsNot Nothing OrElse StrComp(sSvcDeviceName, "USB", CompareMethod.Text) <> 0 Then
                            iKeyPos = InStr(szKey, "\")
                            sComPortValue1 = Nothing
                            If iKeyPos > 0 Then
                                ' Takes the key text after its first "\" up to eight characters
                                ' past "PID_", and turns its first "+" into "&". For
                                ' "BUS\VID_1111+PID_2222\X" this gives "VID_1111&PID_2222". If
                                ' that text appears in the collected USB keys, the class gets a
                                ' "USB." prefix.
                                iPortNamePos = InStr(szKey, "PID_", CompareMethod.Text)
                                If iPortNamePos > 0 Then
                                    iPortNamePos += 8
                                End If
                                If iPortNamePos > iKeyPos Then
                                    sComPortValue1 = Mid(szKey, iKeyPos + 1, iPortNamePos - iKeyPos - 1)
                                    iKeyPos = InStr(sComPortValue1, "+")
                                    If iKeyPos > 0 Then
                                        Mid(sComPortValue1, iKeyPos, 1) = "&"
                                    End If
                                End If
                            End If
                            If sComPortValue1 IsNot Nothing AndAlso sComPortValue1.Length > 0 Then
                                If szLeftSvcName IsNot Nothing Then
                                    If InStr(szLeftSvcName, sComPortValue1, CompareMethod.Text) > 0 Then
                                        sSvcDeviceName = "USB" & "." & sSvcDeviceName
                                    End If
                                End If
                            End If
                        End If

                        If szPortName IsNot Nothing AndAlso szPortName.StartsWith("COM") Then
                            iPortNumber = Mid(szPortName, 4)
                        Else
                            iPortNumber = 0
                        End If

                        ' As in the NT branch, only the first entry for each port number is kept.
                        If FindPortInfo(PortInfoList, iPortNumber) = -1 Then
                            oPortInfo = New PortInfo(iPortNumber, szPortName, sSvcMfg, sSvcDeviceName, szIDHardware)
                            PortInfoList.Add(oPortInfo)
                            oPortInfo = Nothing
                        End If
                    End If
                Next
                sComPortValues = Nothing
        End Select

        Dim iIndex1 As Int32 = 0
        Dim iIndex2 As Int32 = 0
        Dim iCount As Int32 = PortInfoList.Count
        If 0 < iCount Then
            ' Exchange sort by ascending port number: each position swaps with any later, smaller
            ' entry, so [5, 2, 9] becomes [2, 5, 9].
            For iIndex1 = 0 To iCount - 2

                With (PortInfoList)
                    oPortInfo = .Item(iIndex1)
                    For iIndex2 = iIndex1 + 1 To iCount - 1
                        If oPortInfo.PortNumber > .Item(iIndex2).PortNumber Then
                            '   swap the two
                            .Item(iIndex1) = .Item(iIndex2)
                            .Item(iIndex2) = oPortInfo
                            oPortInfo = .Item(iIndex1)
                        End If
                    Next
                End With
            Next
        End If

        ' Marks this list as fresh, so an EnumCommPort(0) that follows does not enumerate again.
        m_bSkipListPorts = True

        Return PortInfoList
    End Function


    ''' <summary>
    ''' Checks if COM port list has changed.
    ''' </summary>
    ''' <param name="bIsPostEvent">True if post events to the user callback function.</param>
    ''' <remarks>OnComm then OnEvent, if it exists. Post OnComm and OnEvent messages, because OnComm and OnEvent
    ''' events  have to be delayed to avoid crashes</remarks>
    <DebuggerNonUserCode()>
    Protected Sub CheckCommPortsChanged(bIsPostEvent As Boolean)
        ' oDeviceExistList marks only the ports present now, and m_oPortsExistStatus remembers the
        ' previous state. The differences between the two become plug-in and removal events, which
        ' are posted only when bIsPostEvent is True.
        Dim oDeviceExistList As PortsExistStatus = New PortsExistStatus()
        '   Get current device list
        Dim oDeviceInfoList As List(Of PortInfo) = Me.EnumCommPortInfoList
        Dim Device As PortInfo
        Dim szPortName As String
        Dim iIndex As Int32

        For Each Device In oDeviceInfoList

            oDeviceExistList.SetPortExistStatus(Device.PortNumber, True)

            ' SetPortExistStatus returns True only for a port not already marked, so each arrival
            ' is reported once. If a device-change message already marked the port, nothing is
            ' posted here.
            If Me.m_oPortsExistStatus.SetPortExistStatus(Device.PortNumber, True) Then
                If bIsPostEvent Then
                    szPortName = Device.PortName
                    ' A new port gets NEW_PORT_DELAY, so opening it within 1500 ms of detection
                    ' waits out the rest of that time.
                    Me.m_oPortDelayList.AddDelay(szPortName, PortOpenDelay.NEW_PORT_DELAY)
                    Me.PostEvent(PostEventArgs.PostEventConstants.OnPortEvent, CommPortEventConstants.comEvPlugIn, szPortName)
                    Debug.Print("MSComm.CheckCommPortsChanged: comEvPlugin, " & Device.PortName)
                End If
            End If
        Next
        With Me.m_oPortsExistStatus
            For iIndex = .MinPortNumber To .MaxPortNumber
                ' Each number in range that was marked before but is absent now counts as removed.
                ' Ports outside COM1 to COM256 are never tracked.
                If (.IsPortExist(iIndex) AndAlso (Not oDeviceExistList.IsPortExist(iIndex))) Then
                    '   A port is disappearing...
                    szPortName = Me.m_oPortsExistStatus.PortNamePrefix & CStr(iIndex)
                    Dim oCommPortEvent As CommPortEventConstants
                    If (PortOpen() OrElse m_bIsPortOpen) AndAlso ((Me.CommPort = szPortName)) Then
                        ' The vanished port is this component's open port, so it is closed through
                        ' PortOpen, which also records RE_OPEN_DELAY. The event becomes
                        ' comEvRemoveClosed.
                        PortOpen = False
                        oCommPortEvent = CommPortEventConstants.comEvRemoveClosed
                    End If
                    ' The bit is cleared even when bIsPostEvent is False, so a silent check still
                    ' updates the bitmap.
                    If .SetPortExistStatus(iIndex, False) Then
                        'If this port existing status has changed.
                        If bIsPostEvent Then
                            Me.PostEvent(PostEventArgs.PostEventConstants.OnPortEvent, oCommPortEvent, szPortName)
                            Debug.Print("MSComm.CheckCommPortsChanged: " & oCommPortEvent.ToString & ", " & szPortName)
                        End If
                    End If
                End If
            Next
        End With

        'Take a new snapshot
        SyncLock Me.m_oPortInfoList
            ' Replaces the snapshot read by EnumCommPort and EnumCommPortEx with this enumeration,
            ' under the snapshot's lock.
            With Me.m_oPortInfoList
                .Clear()
                If 0 < oDeviceInfoList.Count Then
                    .AddRange(oDeviceInfoList)
                End If
            End With
        End SyncLock
    End Sub

    ''' <summary>
    ''' Enumerates again, replaces the snapshot and returns its size. Because enumeration sets
    ''' m_bSkipListPorts, calling this and then EnumCommPort(0) enumerates only once.
    ''' </summary>
    Public Function NumberOfCommPorts() As Integer Implements IMSComm.NumberOfCommPorts
        '   sets the port name for the next EnumCommPort request
        Dim iNumberOfComm As Int32 = 0
        Dim oPortInfoList As List(Of PortInfo) = Me.EnumCommPortInfoList()

        SyncLock Me.m_oPortInfoList
            With Me.m_oPortInfoList
                .Clear()
                If 0 < oPortInfoList.Count Then
                    .AddRange(oPortInfoList)
                End If
                iNumberOfComm = .Count
            End With
        End SyncLock
        Return iNumberOfComm
    End Function

    Private Function GetPortInfo(Index As Int32) As PortInfo
        '   Gets the port name for the next EnumCommPort request
        Dim oPortInfo As PortInfo = Nothing
        SyncLock Me.m_oPortInfoList
            With Me.m_oPortInfoList
                ' Out-of-range indexes, including negative ones, return Nothing.
                If Index >= 0 AndAlso Index < .Count Then
                    oPortInfo = .Item(Index)
                End If
            End With
        End SyncLock
        Return oPortInfo
    End Function

    ''' <summary>
    ''' Numeric text is treated as an index, so "2" is the third port. Other text must equal a
    ''' PortName exactly, and the last match is returned.
    ''' </summary>
    Private Function GetPortInfo(Index As String) As PortInfo
        '   Gets the port name for the next EnumCommPort request
        Dim oPortInfo As PortInfo = Nothing
        If Index IsNot Nothing Then
            If IsNumeric(Index) Then
                Dim iIndex As Int32
                If Int32.TryParse(Index, iIndex) Then
                    SyncLock Me.m_oPortInfoList
                        With Me.m_oPortInfoList
                            If iIndex >= 0 AndAlso iIndex < .Count Then
                                oPortInfo = .Item(iIndex)
                            End If
                        End With
                    End SyncLock
                End If
            Else
                SyncLock Me.m_oPortInfoList
                    With Me.m_oPortInfoList
                        For iIndex As Int32 = 0 To .Count - 1
                            If (.Item(iIndex).PortName = Index) Then
                                oPortInfo = .Item(iIndex)
                            End If
                        Next
                    End With
                End SyncLock
            End If

        End If

        Return oPortInfo
    End Function

    ''' <summary>
    ''' Returns the communication port names.
    ''' </summary>
    ''' <param name="Index">Represents the name of the next communication port.</param>
    ''' <returns>The rest of the avaiable port.</returns>
    Public Function EnumCommPort(Index As Integer) As String Implements IMSComm.EnumCommPort
        Dim oPortInfo As PortInfo
        Dim szPortName As String = Nothing
        ' Index 0 starts a pass. The snapshot is rebuilt unless one was just built, and the skip
        ' flag is then cleared so the next pass rebuilds.
        If 0 = Index Then
            If (Not m_bSkipListPorts) Then
                NumberOfCommPorts()
            End If
            m_bSkipListPorts = False
        End If
        ' Other indexes read the current snapshot. Past its end they return Nothing, which ends a
        ' caller's loop.
        oPortInfo = GetPortInfo(Index)
        If oPortInfo IsNot Nothing Then
            szPortName = oPortInfo.PortName
        End If
        Return szPortName
    End Function

    ''' <summary>
    ''' Returns a comma-delimited string of full device instance IDs
    ''' </summary>
    ''' <param name="Index">Represents the name of the next communication port.</param>
    ''' <returns>The rest of the avaiable port.</returns>
    Public Function EnumCommPortEx(Index As Integer) As String Implements IMSComm.EnumCommPortEx
        ' Never refreshes; it reads the snapshot left by the last enumeration, so call
        ' EnumCommPort(0) or NumberOfCommPorts first to get current data.
        Dim oPortInfo As PortInfo
        Dim szPortName As String = Nothing
        '   sets the port name for the next EnumCommPort request
        oPortInfo = GetPortInfo(Index)
        If oPortInfo IsNot Nothing Then
            szPortName = oPortInfo.PortClass
        End If
        Return szPortName
    End Function

    ''' <summary>
    ''' Accepts either an index as text or a port name such as "COM3".
    ''' </summary>
    Public Function EnumCommPortEx(Index As String) As String Implements IMSComm.EnumCommPortEx
        Dim oPortInfo As PortInfo
        Dim szPortName As String = Nothing
        '   sets the port name for the next EnumCommPort request
        oPortInfo = GetPortInfo(Index)
        If oPortInfo IsNot Nothing Then
            szPortName = oPortInfo.PortClass
        End If
        Return szPortName
    End Function

    Private Sub PostCommEvent(iCommEvent As CommEventConstants)
        ' Posts the event code in WParam under message code &H401 to m_oWinMsg's window.
        ' m_oWinMsg_WindowProc recognises the same code, so OnComm is raised while that window
        ' handles messages, not on the SerialPort event thread.
        Dim oMsg As New Message
        With oMsg
            .HWnd = Me.m_oWinMsg.hWnd
            .Msg = &H401
            .WParam = New IntPtr(CInt(iCommEvent))
        End With
        Me.m_oWinMsg.PostMessage(oMsg)
    End Sub

    Private Sub m_oSerialPort_DataReceived(sender As Object, e As SerialDataReceivedEventArgs) Handles m_oSerialPort.DataReceived
        Try
            Dim port As SerialPort = CType(sender, SerialPort)
            ' Acts only as a hint, because fireOnCommEvent checks the byte count again when the
            ' message is handled and more data may have arrived by then. Exceptions are swallowed
            ' so a failing BytesToRead cannot escape the serial event thread.
            If Me.m_iRThreshold > 0 Then                ' Reports Receive notify when this defined size arrives.
                If port.BytesToRead < Me.m_iRThreshold Then
                    'Continues to streaming
                Else
                    PostCommEvent(CommEventConstants.comEvReceive)
                End If
            End If


        Catch ex As Exception

        End Try
    End Sub

    Private Sub m_oSerialPort_ErrorReceived(sender As Object, e As System.IO.Ports.SerialErrorReceivedEventArgs) Handles m_oSerialPort.ErrorReceived
        ' Each listed SerialError maps to its comEvent code; unlisted values post nothing.
        Select Case (e.EventType)
            Case SerialError.Frame
                PostCommEvent(CommEventConstants.comEventFrame)
            Case SerialError.Overrun
                PostCommEvent(CommEventConstants.comEventOverrun)
            Case SerialError.RXOver
                PostCommEvent(CommEventConstants.comEventRxOver)
            Case SerialError.RXParity
                PostCommEvent(CommEventConstants.comEventRxParity)
            Case SerialError.TXFull
                PostCommEvent(CommEventConstants.comEventTxFull)
            Case Else

        End Select
    End Sub

    Private Sub m_oSerialPort_PinChanged(sender As Object, e As System.IO.Ports.SerialPinChangedEventArgs) Handles m_oSerialPort.PinChanged
        ' Break changes post nothing; every other listed pin change maps to its comEv code.
        Select Case (e.EventType)
            Case SerialPinChange.Break
            Case SerialPinChange.CDChanged
                PostCommEvent(CommEventConstants.comEvCD)
            Case SerialPinChange.CtsChanged
                PostCommEvent(CommEventConstants.comEvCTS)
            Case SerialPinChange.DsrChanged
                PostCommEvent(CommEventConstants.comEvDSR)
            Case SerialPinChange.Ring
                PostCommEvent(CommEventConstants.comEvRing)
        End Select
    End Sub

    Private Sub PostEvent(iEvent As PostEventArgs.PostEventConstants, iEventParam As Int32, szEventParam As String)
        ' The PostEventArgs object travels as an IUnknown pointer in LParam under message code
        ' &H402. GetIUnknownForObject adds a COM reference that keeps the object alive while the
        ' message is queued, and m_oWinMsg_WindowProc releases that reference after dispatch.
        Dim oMsg As New Message
        With oMsg
            .HWnd = Me.m_oWinMsg.hWnd
            .Msg = &H402
            .LParam = Marshal.GetIUnknownForObject(New PostEventArgs(iEvent, iEventParam, szEventParam))
        End With
        Me.m_oWinMsg.PostMessage(oMsg)
    End Sub

    Private Sub PostEvent(iEvent As PostEventArgs.PostEventConstants, iEventParam As Int32)
        PostEvent(iEvent, iEventParam, Nothing)
    End Sub

    Private Sub PostEvent(iEvent As PostEventArgs.PostEventConstants, iEventParam As String)
        ' -1 as EventParam marks that there is no numeric parameter.
        PostEvent(iEvent, -1, iEventParam)
    End Sub

    <DebuggerNonUserCode()>
    Private Sub m_oWinMsg_DeviceChange(szDevice As String, iAction As WinMsgMgr.DeviceChangeConstants) Handles m_oWinMsg.DeviceChange
        ' Handles only names starting with "COM". Colons are removed, so "COM3:" becomes "COM3"
        ' and matches the stored port names.
        If Mid(szDevice, 1, 3) = "COM" Then
            Dim szPortName As String = szDevice.Replace(":", "")
            If (iAction = WinMsgMgr.DeviceChangeConstants.DBT_DEVICEARRIVAL) Then
                ' Shares m_oPortsExistStatus with CheckCommPortsChanged, so an arrival already
                ' recorded by a registry poll posts nothing here, and the reverse also holds.
                If Me.m_oPortsExistStatus.SetPortExistStatus(szPortName, True) Then
                    '   A new port is added.
                    Me.m_oPortDelayList.AddDelay(szPortName, PortOpenDelay.NEW_PORT_DELAY)
                    Me.PostEvent(PostEventArgs.PostEventConstants.OnPortEvent, CommPortEventConstants.comEvPlugIn, szPortName)
                    Debug.Print("MSComm.DeviceChange: comEvPlugin, " & szPortName)
                End If
            ElseIf (iAction = WinMsgMgr.DeviceChangeConstants.DBT_DEVICEREMOVECOMPLETE) Then
                ' Declared per call, so it starts as comEvRemove (0). It becomes comEvRemoveClosed
                ' only when this component had the removed port open and closes it here.
                Dim iCommPortEvent As CommPortEventConstants
                If (PortOpen() OrElse m_bIsPortOpen) AndAlso ((Me.CommPort = szPortName)) Then
                    PortOpen = False
                    iCommPortEvent = CommPortEventConstants.comEvRemoveClosed
                End If
                ' Posting depends on a real transition of the bit, so a removal already recorded
                ' by a poll is not reported twice.
                If Me.m_oPortsExistStatus.SetPortExistStatus(szPortName, False) Then
                    Me.PostEvent(PostEventArgs.PostEventConstants.OnPortEvent, iCommPortEvent, szPortName)
                    Debug.Print("MSComm.DeviceChange: " & iCommPortEvent.ToString & ", " & szPortName)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks if the COM port list has changed.
    ''' </summary>
    Private Sub m_oTimerDeviceNodeCheck_Tick(sender As Object, e As EventArgs) Handles m_oTimerDeviceNodeCheck.Tick
        ' Disabling the timer first makes it one-shot, so each burst of device-node changes runs
        ' one check, with posting enabled.
        If m_oTimerDeviceNodeCheck IsNot Nothing Then
            m_oTimerDeviceNodeCheck.Enabled = False
        End If
        Try
            CheckCommPortsChanged(True)
        Catch ex As Exception
            Debug.Print("m_oTimerDeviceNodeCheck_Tick: " & ex.ToString)
        End Try
    End Sub
    '   Timer for check the existing COM ports.
    Private WithEvents m_oTimerDeviceNodeCheck As System.Windows.Forms.Timer = Nothing


    <DebuggerNonUserCode()>
    Private Sub m_oWinMsg_DeviceNodesChange() Handles m_oWinMsg.DeviceNodesChange
        'check peripheral device
        If m_oTimerDeviceNodeCheck Is Nothing Then
            m_oTimerDeviceNodeCheck = New System.Windows.Forms.Timer
        End If
        ' Restarting the timer on every notification debounces them: the check runs 500 ms after
        ' the last change in a burst.
        With (m_oTimerDeviceNodeCheck)
            .Enabled = False
            .Interval = 500
            .Enabled = True
        End With
    End Sub

    ''' <summary>
    ''' Queue of pending OnComm events. It also serves as the lock for m_bIsFireOnCommEvent.
    ''' </summary>
    Private m_iCommEventList As List(Of CommEventConstants) = New List(Of CommEventConstants)
    ''' <summary>
    ''' True while a fireOnCommEvent call is draining the queue.
    ''' </summary>
    Private m_bIsFireOnCommEvent As Boolean

    <DebuggerNonUserCode()>
    Private Sub m_oWinMsg_WindowProc(ByRef oMsg As System.Windows.Forms.Message) Handles m_oWinMsg.WindowProc
        ' Comm event codes arrive directly in WParam. Messages with code &H402 carry a
        ' PostEventArgs pointer, which is unwrapped, dispatched and then released even if a
        ' handler throws.
        If oMsg.Msg = &H401 Then
            Dim iCommEvent As CommEventConstants = CType(oMsg.WParam.ToInt32, CommEventConstants)
            fireOnCommEvent(iCommEvent)
        ElseIf oMsg.Msg = &H402 Then
            Dim oPostEventArg As PostEventArgs = CType(Marshal.GetTypedObjectForIUnknown(oMsg.LParam, GetType(PostEventArgs)), PostEventArgs)
            Try
                With (oPostEventArg)
                    Select Case (.PostEvent)
                        Case PostEventArgs.PostEventConstants.OnPortEvent
                            RaiseEvent OnPort(Me, CType(.EventParam, CommPortEventConstants), .EventParamText)
                        Case PostEventArgs.PostEventConstants.OnCommEvent
                            fireOnCommEvent(CType(.EventParam, CommEventConstants))
                    End Select
                End With
            Catch ex As Exception
                Debug.Print("MSComm.firOnCommEvent: " & ex.ToString)
            End Try
            ' Balances the reference added by GetIUnknownForObject in PostEvent.
            Marshal.Release(oMsg.LParam)
        End If
    End Sub

    <DebuggerNonUserCode()>
    Private Sub fireOnCommEvent(iCommEvent As CommEventConstants)
        ' Every call enqueues its event first, and only the call that sets m_bIsFireOnCommEvent
        ' drains the queue. If an OnComm handler pumps messages and a nested call arrives, that
        ' call only enqueues, and the outer loop raises the event afterwards in order.
        SyncLock (Me.m_iCommEventList)
            Me.m_iCommEventList.Add(iCommEvent)
        End SyncLock
        Dim bIsFireOnCommEvent As Boolean = False
        SyncLock (Me.m_iCommEventList)
            If (Not Me.m_bIsFireOnCommEvent) Then
                Me.m_bIsFireOnCommEvent = True
                bIsFireOnCommEvent = True
            End If
        End SyncLock
        If (bIsFireOnCommEvent) Then
            Try
                While (Me.m_iCommEventList.Count > 0)
                    SyncLock (Me.m_iCommEventList)
                        iCommEvent = Me.m_iCommEventList(0)
                        Me.m_iCommEventList.RemoveAt(0)
                    End SyncLock
                    ' Receive notifications are filtered out when RThreshold is 0, when
                    ' BytesToRead equals the count seen at the previous check, or when fewer than
                    ' RThreshold bytes are waiting. With RThreshold 8: 5 bytes is skipped, 12
                    ' fires, 12 again is skipped, and after a Read resets the count, 12 fires
                    ' again.
                    If iCommEvent = CommEventConstants.comEvReceive Then
                        If Me.m_iRThreshold > 0 Then        ' Reports Receive notify when this defined size arrives.
                            Dim iBytesToRead As Int32
                            Try
                                iBytesToRead = Me.m_oSerialPort.BytesToRead
                            Catch ex As Exception
                                iBytesToRead = 0
                                Debug.Print("MSComm.firOnCommEvent: " & ex.ToString)
                            End Try
                            If (Me.m_iPrevBytesToRead <> iBytesToRead) Then    'Avoids duplicate firings
                                Me.m_iPrevBytesToRead = iBytesToRead
                            Else
                                Continue While       'Ignores duplicate notifications
                            End If

                            If iBytesToRead < Me.m_iRThreshold Then
                                Continue While 'Continues streaming
                            Else
                                '   Fires the event
                            End If
                        Else
                            Continue While
                        End If

                    ElseIf iCommEvent = CommEventConstants.comEventFrame Then
                        ' A framing error closes and reopens the open port under the lock before
                        ' OnComm reports comEventFrame.
                        SyncLock (SerialPortSyncLock)
                            With Me.m_oSerialPort
                                If (.IsOpen) Then
                                    'Workaround for the driver bug CmTxp64.sys 
                                    .Close()
                                    .Open()
                                End If
                            End With
                        End SyncLock
                    End If
                    Try
                        ' CommEvent is set just before raising, so handlers read this event.
                        ' Handler exceptions are printed, and the loop continues with the next
                        ' queued event.
                        Me.m_iCommEvent = iCommEvent
                        RaiseEvent OnComm(Me)
                    Catch ex As Exception
                        Debug.Print("MSComm.firOnCommEvent: " & ex.ToString)
                    End Try
                End While
            Catch ex As Exception
                Debug.Print("MSComm.firOnCommEvent: " & ex.ToString)
            End Try
            ' Clearing the flag under the queue lock lets the next call become the drainer.
            SyncLock (Me.m_iCommEventList)
                Me.m_bIsFireOnCommEvent = False
            End SyncLock
        End If
    End Sub

End Class
End Namespace
