' Wraps one or more serial-port objects behind the IMSComm interface and runs two framed protocols
' over them. One is a binary protocol: SOH frames with a CRC-16, sent by QueryEx and answered by
' ACK or NAK replies. The other is a text protocol: STX...CR frames sent by SendGNetCMD. Incoming
' bytes are pulled by a background receive thread or by the blocking command loops, then parsed by
' doDataReceive into replies, a pass-through buffer for Read and Input, or queued events. Queued
' events are raised later on the message window's thread through a posted message and a short
' timer. Property setters cache their values so each port open reapplies them.
Imports System.Threading

Namespace CYTEREN.UHF
''' <summary>
''' Shared-state rules: m_oMSCommList is the lock that serialises commands across threads, the mode
''' bits and m_bIsSendCMD reject nested commands on one thread, m_bIsOnDataReceived lets only one
''' thread parse at a time, and the post list carries events from whichever thread parsed to the
''' message window's thread.
''' </summary>
<System.Diagnostics.DebuggerNonUserCode()> _
Public Class GNetPlus
    Inherits System.ComponentModel.Component
    Implements IMSComm

    ''' <summary>
    ''' Largest data length a binary frame can carry, because the length travels in one byte; the
    ''' code also uses this value as an 0xFF byte mask when splitting addresses, lengths and CRCs.
    ''' </summary>
    Public Const GNETPLUS_PACKAGE_MAX_DATA_SIZE As Integer = 255        '// 0x00 - 0xff
    ''' <summary>
    ''' Floor applied by the MaxPackageDataSize setter; any value of 16 or less becomes 16.
    ''' </summary>
    Public Const GNETPLUS_PACKAGE_MIN_DATA_SIZE As Integer = 16

    ''' <summary>
    ''' Chunk size GetRegister and SetRegister fall back to when MaxPackageDataSize is below 1, and
    ''' the limit Polling keeps when the poll reply has fewer than two bytes.
    ''' </summary>
    Private Const GNETPLUS_PACKAGE_DEFALUT_DATA_SIZE As Integer = 128

    ''' <summary>
    ''' Also used by QueryEx as the 50 ms pause between retry passes.
    ''' </summary>
    Private Const MAX_POST_EVENT_COUNT As Integer = 50

#Region "Declarations (Events)"

    ''' <summary>
    ''' Receives the bytes of a frame that could not be completed or failed its check, with the
    ''' frame's start byte put back in front.
    ''' </summary>
    Public Delegate Sub OnGNetErrorHandler(ByVal sender As Object, ByVal bBuffer As Byte())
    Public Delegate Sub OnGNetEventHandler(ByVal sender As Object, ByVal szEvent As String)
    ''' <summary>
    ''' iAddress is the address byte of an unsolicited binary frame whose function code equals
    ''' GNetPlusEventCode; bBuffer holds that frame's data as copied by GNetCopyTo.
    ''' </summary>
    Public Delegate Sub OnGNetPlusEventHandler(ByVal sender As Object, ByVal iAddress As Integer, ByVal bBuffer As Byte())
    Public Delegate Sub OnMonitorEventHandler(ByVal sender As Object, ByVal iType As CommMonitorTypeConstants, ByVal iEvent As CommMonitorEventConstants, ByVal bBuffer As Byte())
    Public Delegate Sub OnPortOpenHandler(ByVal sender As Object, ByVal bIsPortOpened As Boolean)
    Public Delegate Sub OnReplyWithoutQueryHandler(ByVal sender As Object, ByVal e As OnReplyWithoutQueryArgs)

    ''' <summary>
    ''' Mirrors the port's comm events and the overflow and receive-threshold events queued by the
    ''' parser; handlers read CommEvent to learn which one fired.
    ''' </summary>
    Public Event OnComm As IMSComm.OnCommEventHandler Implements IMSComm.OnComm
    Public Event OnPort As IMSComm.OnPortEventHandler Implements IMSComm.OnPort

    ''' <summary>
    ''' Raised with False when PortOpen, CommPort or Settings closes an open port, and with True
    ''' after a successful open.
    ''' </summary>
    Public Event OnPortOpen As OnPortOpenHandler

    ''' <summary>
    ''' Carries the text of an STX frame that arrived while no SendGNetCMD was waiting for a reply.
    ''' </summary>
    Public Event OnGNetEvent As OnGNetEventHandler

    Public Event OnGNetPlus As OnGNetPlusEventHandler

    ''' <summary>
    ''' Setting Handled to True from the handler keeps the frame out of the pass-through receive
    ''' buffer and out of the reply list read by GetReplyValues.
    ''' </summary>
    Public Class OnReplyWithoutQueryArgs
        Inherits EventArgs

        Public Handled As Boolean = False

        Public ReadOnly Address As Integer
        Public ReadOnly ReplyCode As Integer

        Public ReadOnly ReplyDatas As Byte()
        ''' <summary>
        ''' ReplyDatas is Nothing when the frame had no data bytes.
        ''' </summary>
        Public Sub New(ByVal iAddress As Integer, ByVal iReplyCode As Integer, ByVal bReplyDatas As Byte())
            Address = iAddress
            ReplyCode = iReplyCode
            ReplyDatas = bReplyDatas
        End Sub

        ''' <summary>
        ''' Zero when ReplyDatas is Nothing, so handlers need not test for it.
        ''' </summary>
        Public ReadOnly Property ReplyDataLength() As Integer
            Get
                Dim iReturn As Integer = 0
                If Me.ReplyDatas IsNot Nothing Then iReturn = Me.ReplyDatas.Length
                Return iReturn
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Raised directly on the parsing thread, which may be the receive thread, and not through the
    ''' post queue; it fires for each valid non-event binary frame that arrives while no query is
    ''' running.
    ''' </summary>
    Public Event OnReplyWithoutQuery As OnReplyWithoutQueryHandler

    ''' <summary>
    ''' Raised with a CRC-failing or stale binary frame prefixed with SOH, or with a stale text
    ''' frame prefixed with STX when the idle gap flushes it.
    ''' </summary>
    Public Event OnGNetPlusError As OnGNetErrorHandler

    ''' <summary>
    ''' Raised with a partial text frame that another STX cut off, prefixed with STX.
    ''' </summary>
    Public Event OnGNetError As OnGNetErrorHandler

    ''' <summary>
    ''' Outgoing copies are raised at once on the calling thread; incoming copies pass through the
    ''' post queue. Each kind fires only when its bit is set in CommMonitorType.
    ''' </summary>
    Public Event OnMonitor As OnMonitorEventHandler

#End Region

#Region "Declarations (Public)"

    '// GNetPlus Variables
    Public CurrentAddress As Byte = 0
    ''' <summary>
    ''' Number of send-and-wait passes QueryEx makes before it reports a timeout.
    ''' </summary>
    Public GNetRetry As Integer = 1

#End Region

#Region "Declarations (Private)"

    ''' <summary>
    ''' Result of the last operation, read through LastErrorCode; each QueryEx call resets it to OK
    ''' before doing anything else.
    ''' </summary>
    Private m_iGNetErrorCode As GNetErrorConstants = GNetErrorConstants.IDS_MF_ERR_OK

    ''' <summary>
    ''' Function code that marks an unsolicited event frame; such frames are posted as OnGNetPlus
    ''' and never count as a query reply. The setter refuses ACK and NAK.
    ''' </summary>
    Private m_bGNetPlusEventCode As Byte = &H12

    ''' <summary>
    ''' Bit set telling which protocol command is in flight. The parser uses it to decide whether
    ''' SOH or STX opens a frame, and each command refuses to start while its own bit is set.
    ''' </summary>
    Private m_iGNetCMDMode As GNetCMDModeConstants = GNetCMDModeConstants.GNetCMD_None
    ''' <summary>
    ''' Tick of the last read that produced bytes. A gap of GNetTimeout or more before the next read
    ''' makes doDataReceive flush any half-built frame.
    ''' </summary>
    Private m_iLastReceivedTicks As Integer = Environment.TickCount

    ''' <summary>
    ''' Nesting count of running QueryEx and SendGNetCMD calls, exposed as GNetBusy.
    ''' </summary>
    Private m_iBusy As Integer = 0

    ''' <summary>
    ''' Hidden message window; its WindowProc raises queued events on the thread that owns it.
    ''' </summary>
    Private WithEvents m_oWinMsg As New WinMsgMgr()

    ''' <summary>
    ''' Chunk limit used by GetRegister and SetRegister. It is reset to 255 on every open and
    ''' lowered by Polling.
    ''' </summary>
    Private m_iMaxPackageDataSize As Integer = GNETPLUS_PACKAGE_MAX_DATA_SIZE

    ''' <summary>
    ''' One enumerated port: its name and the class string that its owning port object reports for
    ''' it.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Class PortInfo
        Public ReadOnly PortName As String
        Public ReadOnly PortClass As String

        Public Sub New(ByVal szPortName As String, ByVal szPortClass As String)
            Me.PortName = szPortName
            Me.PortClass = szPortClass
        End Sub
    End Class

    ''' <summary>
    ''' Cache filled by NumberOfCommPorts from every registered port object; EnumCommPort and
    ''' EnumCommPortEx read from it.
    ''' </summary>
    Private m_oPortInfoList As New List(Of PortInfo)
    ''' <summary>
    ''' Tick of the last enumeration, used to refresh the cache at most once per 100 ms.
    ''' </summary>
    Private m_iPortListTickCount As Integer

    ''' <summary>
    ''' Guards SendGNetCMD against re-entry from the same thread while DoEvents runs, because
    ''' SyncLock lets the thread that already holds it in again.
    ''' </summary>
    Private m_bIsSendCMD As Boolean

    ''' <summary>
    ''' Bit set from CommMonitorTypeConstants choosing which traffic is copied to OnMonitor; it is
    ''' sampled once per query and once per read.
    ''' </summary>
    Public CommMonitorType As CommMonitorTypeConstants = CommMonitorTypeConstants.comMonitorNone

    ''' <summary>
    ''' Set by the OnComm handler on a framing error; it ends the current QueryEx wait pass early.
    ''' </summary>
    Private m_bIsFrameError As Boolean

#End Region

#Region "CYTEREN.GfxMgr.CommMgr.GNet"

#Region "Variables"

    ''' <summary>
    ''' Start bytes and terminator of the two frame formats: SOH opens a binary frame, while STX
    ''' opens a text frame that CR closes.
    ''' </summary>
    Private Const GNET_SOH As Byte = &H1S        ' SOH Start of Heading
    Private Const GNET_STX As Byte = &H2S        ' STX Start of Text
    Private Const GNET_CR As Byte = &HDS         ' CR End of Text

    ''' <summary>
    ''' Function codes in a binary reply: ACK for success and NAK for an error code. EVN has the
    ''' same value as the default event code.
    ''' </summary>
    Private Const GNET_ACK As Byte = &H6S
    Private Const GNET_NAK As Byte = &H15S
    Private Const GNET_EVN As Byte = &H12S

#End Region

#Region "Declarations (Types Variant)"

    ''' <summary>
    ''' Offsets into a received binary frame as the parser stores it, that is without its SOH byte.
    ''' </summary>
    Friend Const GNETPACKAGE_ADDR As Integer = 0     '// Address 1 Byte
    Friend Const GNETPACKAGE_FUNCTION As Integer = 1 '// Function 1 Byte
    Friend Const GNETPACKAGE_LENGTH As Integer = 2   '// Length 1 Byte
    Friend Const GNETPACKAGE_DATA As Integer = 3     '// Data + CRC   (Max 255 + 2 Byte)

    '// ex : <SOH><GNETPACKAGE_ADDR><GNETPACKAGE_FUNCTION><GNETPACKAGE_LENGTH>   [Length of GNETPACKAGE_DATA] <CRC16H><CRC16L>
    Friend Const GNETPACKAGE_HEADER_SIZE As Integer = 5

    ''' <summary>
    ''' Indices of the seven BCD bytes exchanged by SetDateTime and GetDateTime, seconds first and
    ''' year last.
    ''' </summary>
    Private Const GNETTIME_SECOND As Integer = 0
    Private Const GNETTIME_MINUTE As Integer = 1
    Private Const GNETTIME_HOUR As Integer = 2
    Private Const GNETTIME_DAYOFWEEK As Integer = 3
    Private Const GNETTIME_DAY As Integer = 4
    Private Const GNETTIME_MONTH As Integer = 5
    Private Const GNETTIME_YEAR As Integer = 6

    ''' <summary>
    ''' Pass-through buffer behind Read, Input and InBufferCount. It holds bytes found outside
    ''' frames, flushed start bytes and, when no query runs, unhandled replies with their SOH.
    ''' </summary>
    Private m_oRxBuffer As New ByteBuffer
    ''' <summary>
    ''' Bytes of the frame currently being parsed, stored without its start byte.
    ''' </summary>
    Private m_oGNetBuffer As New GNetBuffer

    ''' <summary>
    ''' Data part of the last binary reply, read by the GetReplyValue overloads and replaced by
    ''' GetRegister.
    ''' </summary>
    Private m_oGNetPlusReply As New ByteBuffer

    ''' <summary>
    ''' Every valid non-event binary frame not handled by OnReplyWithoutQuery, up to 1024 entries.
    ''' QueryEx clears it at the start, and GetReplyValues reads it by index.
    ''' </summary>
    Private m_oGNetPlusReplys As New List(Of GNetBuffer)

#Region "Declarations (Variant)"

    ''' <summary>
    ''' Last complete frame of one protocol plus flags: IsReceived ends a command's waiting loop,
    ''' and IsCheckSum tells whether the frame passed its check.
    ''' </summary>
    Private Class GNetPackage
        Public IsReceived As Boolean
        Public IsCheckSum As Boolean

        Public Package As New GNetBuffer
    End Class

    ''' <summary>
    ''' Latest binary reply; only the parser fills it, always after a CRC match.
    ''' </summary>
    Private m_tGNetPlus As New GNetPackage
    ''' <summary>
    ''' Latest text reply. SendGNetCMD sets IsCheckSum before sending to request a checksum check,
    ''' and the parser replaces it with the outcome.
    ''' </summary>
    Private m_tGNet As New GNetPackage

#End Region

#Region "Declarations (Types Constants Protected)"

    ''' <summary>
    ''' Flags combinable with Or; comMonitorAll is 7.
    ''' </summary>
    Public Enum CommMonitorTypeConstants
        comMonitorNone = &H0S
        comMonitorRAW = &H1S
        comMonitorGNetPlus = &H2S
        comMonitorGNet = &H4S
        comMonitorAll = comMonitorRAW Or comMonitorGNetPlus Or comMonitorGNet
    End Enum

    ''' <summary>
    ''' GNetCMD_GNetPlus and GNetCMD_GNet are bits of m_iGNetCMDMode. Each _Mask is the bitwise Not
    ''' of its bit and is combined with And to clear only that bit.
    ''' </summary>
    Private Enum GNetCMDModeConstants
        GNetCMD_None = &H0S
        GNetCMD_GNetPlus = &H1S
        GNetCMD_GNetPlus_Mask = Not GNetCMD_GNetPlus
        GNetCMD_GNet = &H2S
        GNetCMD_GNet_Mask = Not GNetCMD_GNet
    End Enum

    Public Enum CommMonitorEventConstants                                   ' for IMSComm IF
        comEvOutput = &H0S
        comEvInput = &H1S
    End Enum

    ''' <summary>
    ''' Selects which unsolicited frame types the parser recognises when no command of that kind is
    ''' running. With GNetEvent_None, every byte is also copied to the pass-through buffer.
    ''' </summary>
    Public Enum GNetEventConstants
        GNetEvent_None = &H0
        GNetEvent_GNetPlus = &H1S
        GNetEvent_GNet = &H2S
        GNetEvent_Both = &H3S
    End Enum

    Public Enum GNetDataTypeConstants
        gnetByte = 0
        gnetByteArray = 1
        gnetString = 2
    End Enum

    ''' <summary>
    ''' Values below 512 are taken as received from a NAK reply's error code, after masking; values
    ''' from 512 up are set by this class itself.
    ''' </summary>
    Public Enum GNetErrorConstants
        IDS_MF_ERR_OK = 0
        IDS_MF_ERR_CRCNZ = 1
        IDS_MF_ERR_CRC = 2
        IDS_MF_ERR_EMPTY = 3
        IDS_MF_ERR_AUTH = 4
        IDS_MF_ERR_PTY = 5
        IDS_MF_ERR_CODE = 6
        IDS_MF_ERR_UNKNOWN = 7
        IDS_MF_ERR_SERNR = 8
        IDS_MF_ERR_KEY = 9
        IDS_MF_ERR_NOAUTH = 10
        IDS_MF_ERR_BITCOUNT = 11
        IDS_MF_ERR_BYTECOUNT = 12
        IDS_MF_ERR_IDLE = 13
        IDS_MF_ERR_TRANSFER = 14
        IDS_MF_ERR_WRITE = 15
        IDS_MF_ERR_INCR = 16
        IDS_MF_ERR_DECR = 17
        IDS_MF_ERR_READ = 18
        IDS_MF_ERR_ORVERFLOW = 19
        IDS_MF_ERR_POLLING = 20
        IDS_MF_ERR_FRAMING = 21
        IDS_MF_ERR_ACCESS = 22
        IDS_MF_ERR_UNKNOWNCMD = 23
        IDS_MF_ERR_COLLISION = 24
        IDS_MF_ERR_INIT = 25
        IDS_MF_ERR_INTERFACE = 26
        IDS_MF_ERR_TIMEOUT = 27
        IDS_MF_ERR_NOBIT = 28
        IDS_MF_ERR_MFUNKNOWN = 29
        IDS_MF_ERR_QUIT = 30
        IDS_MF_ERR_NOTAG = 31
        IDS_MF_ERR_CHKFAILED = 32
        IDS_MF_ERR_COMP = 33
        IDS_MF_ERR_RXBUFOVER = 34
        IDS_MF_ERR_SENDNR = 35
        IDS_MF_ERR_TXBUFOVER = 36
        IDS_MF_ERR_BAUDRATE = 37
        IDS_MF_ERR_BAUD_REQ = 38
        IDS_MF_ERR_PARAM = 39
        IDS_MF_ERR_BREAK = 40
        IDS_MF_ERR_NY_IMP = 41
        IDS_MF_ERR_NORC500 = 42
        IDS_MF_ERR_RC500NOTAUTH = 43
        IDS_MF_ERR_DESMODE = 44
        IDS_MF_ERR_HOSTAUTH = 45
        IDS_MF_ERR_LOADMODE = 46
        IDS_MF_ERR_DESKEY = 47
        IDS_MF_ERR_KEYLOAD = 48
        IDS_MF_ERR_FIFOBUF = 49
        IDS_MF_ERR_ADDRESS = 50
        IDS_MF_ERR_DES_KEYLOAD = 51
        IDS_MF_ERR_SEL_CNT = 52
        IDS_MF_ERR_TESTMODE = 53
        IDS_MF_ERR_TEST = 54
        IDS_MF_ERR_TIMEOUTCOUNT = 55
        IDS_MF_ERR_CMDABORT = 56
        IDS_MF_ERR_INVALID_BASE = 57
        IDS_MF_ERR_RC500_RESET = 58
        IDS_MF_ERR_WRONG_VALUE = 59
        IDS_MF_ERR_VALUE = 60
        IDS_MF_ERR_SAK = 61
        IDS_MF_ERR_DENY = 224
        IDS_MF_ERR_ILLEGAL = 228
        IDS_MF_ERR_OVERRUN = 230
        IDS_MF_ERR_CRC_ERROR = 231
        IDS_MF_ERR_OUTOFMEM = 237
        IDS_MF_ERR_OUTOFRANGE = 238
        IDS_MF_ERR_UNKNOWN_ERROR = 239
        IDS_GNET_ERR_UNKNOWN = 512
        IDS_GNET_ERR_PORTCLOSE = 513
        IDS_GNET_ERR_TIMEOUT = 514
        IDS_GNET_ERR_LOSTBYTE = 515
        IDS_GNET_ERR_OUTOFSIZE = 516
        IDS_GNET_ERR_GNETCHKERR = 517
        IDS_GNET_ERR_WAITCMDDONE = 518
        IDS_GNET_ERR_USERCANCEL = 519
    End Enum

    ''' <summary>
    ''' Parser state: outside a frame, inside a binary frame, or inside a text frame.
    ''' </summary>
    Private Enum OnReceivedConstants
        OnReceived_None = 0
        OnReceived_SOH = 1
        OnReceived_STX = 2
    End Enum

#End Region

#End Region

#End Region

#Region "Instance (Private)"

    ''' <summary>
    ''' Port object that all I/O currently goes through. CommPort picks it from m_oMSCommList, and
    ''' WithEvents hooks its OnComm event.
    ''' </summary>
    Private WithEvents m_oMSComm As IMSComm

    ''' <summary>
    ''' Registered port objects, at most one per concrete type. The list also serves as the lock
    ''' object that serialises QueryEx and SendGNetCMD.
    ''' </summary>
    Private m_oMSCommList As New List(Of IMSComm)

#End Region

#Region "Components"

    ''' <summary>
    ''' Returns the process id and managed thread id joined by a dot, for example "4120.9".
    ''' </summary>
    Protected Function GetCurrentProccessThreadID() As String
        Return System.Diagnostics.Process.GetCurrentProcess.Id & "." & Thread.CurrentThread.ManagedThreadId
    End Function

    ''' <summary>
    ''' MyClass.New() runs the ParamArray constructor with no ports, so a default MSComm is
    ''' registered before the container takes the component.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If

    End Sub

    ''' <summary>
    ''' The port is closed first, which stops the receive thread and empties the queues. A failure
    ''' there is swallowed so the base dispose still runs.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        Try
            MyClass.PortOpen = False
        Catch ex As Exception

        End Try

        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    ''' <summary>
    ''' One shared delegate instance, so every registered port reports OnPort through the same
    ''' handler.
    ''' </summary>
    Private ReadOnly m_oOnPortHandler As IMSComm.OnPortEventHandler = AddressOf m_oMSComms_OnPort

    ''' <summary>
    ''' True when the last PortOpen = True left the port closed; any later PortOpen assignment
    ''' clears it.
    ''' </summary>
    Private m_bIsOpenPortError As Boolean = False

    ''' <summary>
    ''' Timer for SendGNetCMD. The parser restarts it on every text byte, so the wait counts from
    ''' the last byte received rather than from the send.
    ''' </summary>
    Private m_oSendGNetCmdTimeout As New Timeout

    ''' <summary>
    ''' CRC parameters for binary frames: the register starts at 0xFFFF, and the reflected
    ''' polynomial 0xA001 is folded in one bit at a time.
    ''' </summary>
    Private Const CRC_PRESET As Integer = &HFFFF
    Private Const CRC_POLYNOM As Integer = &HA001

    ''' <summary>
    ''' The default GNetEvent_Both lets the parser recognise both unsolicited frame types even when
    ''' no command is pending.
    ''' </summary>
    Public GNetEvent As GNetEventConstants = GNetEventConstants.GNetEvent_Both
    ''' <summary>
    ''' Milliseconds. Used as the per-pass reply wait in QueryEx, the wait in SendGNetCMD, the idle
    ''' gap that flushes a half frame, and the overall cap in WaitReceiveEmpty.
    ''' </summary>
    Public GNetTimeout As Integer = 1000
    ''' <summary>
    ''' When above zero, a successful command waits until the line has been quiet for this many
    ''' milliseconds before returning.
    ''' </summary>
    Public HalfDuplexTimeout As Integer = 0

    ''' <summary>
    ''' Encoding for string commands, parameters and register text. Input in text mode uses
    ''' Encoding.Default directly instead.
    ''' </summary>
    Private m_oEncoding As System.Text.Encoding = System.Text.Encoding.Default

    ''' <summary>
    ''' Skips null entries, and AddMSComm drops any port object whose type is already registered. If
    ''' nothing was accepted, a default MSComm is added, so m_oMSComm is set once construction ends.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal ParamArray oMSComms() As IMSComm)
        MyBase.New()

        If oMSComms IsNot Nothing Then
            For Each oMSComm As IMSComm In oMSComms
                If oMSComm IsNot Nothing Then
                    Me.AddMSComm(oMSComm)
                End If
            Next
        End If

        If m_oMSCommList.Count = 0 Then Me.AddMSComm(New MSComm)
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Only sets a flag. The waiting loops in QueryEx and SendGNetCMD test it on each pass and
    ''' stop; QueryEx then reports IDS_GNET_ERR_USERCANCEL. Each new command clears the flag when it
    ''' starts.
    ''' </summary>
    Public Sub Cancel()
        m_bIsCancel = True
    End Sub

    ''' <summary>
    ''' Kept until the next operation sets it; the GetReplyValue and GetReplyValues calls can also
    ''' change it.
    ''' </summary>
    Public ReadOnly Property LastErrorCode() As GNetPlus.GNetErrorConstants
        Get
            Return m_iGNetErrorCode
        End Get
    End Property

#Region "Events"

    ''' <summary>
    ''' A receive notification only wakes the receive thread when one exists, so parsing stays on
    ''' that thread; without a thread the bytes are parsed right here. Other events go straight to
    ''' OnComm, after a framing error has been noted for QueryEx.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub m_oMSComm_OnComm(ByVal sender As Object) Handles m_oMSComm.OnComm
        Dim iCommEvent As IMSComm.CommEventConstants
        Dim oMSComm As IMSComm

        If TypeOf sender Is IMSComm Then
            oMSComm = DirectCast(sender, IMSComm)
        Else
            oMSComm = m_oMSComm
        End If
        iCommEvent = m_oMSComm.CommEvent

        If IMSComm.CommEventConstants.comEvReceive = iCommEvent Then
            If m_oReceiveThreadWait IsNot Nothing Then
                Me.ReceiveThreadWaitSet()
            Else
                OnDataReceive()
            End If
        Else
            If IMSComm.CommEventConstants.comEventFrame = iCommEvent Then
                m_bIsFrameError = True
            End If
            fireOnCommEvent(iCommEvent)
        End If
    End Sub

    ''' <summary>
    ''' Queued rather than raised, so OnPort fires on the message window's thread whatever thread
    ''' the port object used.
    ''' </summary>
    Private Sub m_oMSComms_OnPort(ByVal sender As Object, ByVal iAction As IMSComm.CommPortEventConstants, ByVal CommPort As String)
        Me.PostEvent(PostEventArgs.PostEventConstants.OnPortEvent, CInt(iAction), CommPort)

        System.Diagnostics.Debug.Print("GNetPlus.OnPort: " & iAction.ToString & ", " & CommPort)
    End Sub

#End Region

    ''' <summary>
    ''' Rejects Nothing, an instance already in the list, and a second object of an already
    ''' registered type, such as two MSComm instances. The first object accepted becomes current.
    ''' </summary>
    Public Sub AddMSComm(ByVal oMSComm As IMSComm)

        If oMSComm IsNot Nothing Then

            With m_oMSCommList
                If Not (.Contains(oMSComm)) Then
                    Dim bIsJump As Boolean = False
                    Dim iType As Type = oMSComm.GetType

                    For iIndex As Integer = 0 To .Count - 1 Step 1
                        bIsJump = iType.Equals(.Item(iIndex).GetType)
                        If bIsJump Then Exit For
                    Next

                    If Not bIsJump Then
                        .Add(oMSComm)
                        AddHandler oMSComm.OnPort, m_oOnPortHandler
                        If m_oMSComm Is Nothing Then m_oMSComm = oMSComm
                    End If
                End If
            End With

        End If
    End Sub

    Public ReadOnly Property MSCommCount() As Integer
        Get
            Return m_oMSCommList.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for an index outside the list instead of throwing.
    ''' </summary>
    Public ReadOnly Property MSComm(ByVal Index As Integer) As IMSComm
        Get
            Dim oReturn As IMSComm = Nothing

            If (Index >= 0) AndAlso (Index < m_oMSCommList.Count) Then
                oReturn = m_oMSCommList.Item(Index)
            End If

            Return oReturn
        End Get

    End Property

    ''' <summary>
    ''' The object that CommPort selected last; it starts as the first one registered.
    ''' </summary>
    Public ReadOnly Property CurrentMSComm() As IMSComm
        Get
            Return m_oMSComm
        End Get
    End Property

#End Region

#Region "Properties"

    ''' <summary>
    ''' This property and the line-state properties below go straight to the current port object
    ''' without caching.
    ''' </summary>
    Public Property [Break]() As Boolean Implements IMSComm.Break
        Get
            Return m_oMSComm.Break
        End Get
        Set(ByVal value As Boolean)
            m_oMSComm.Break = value
        End Set
    End Property

    Public ReadOnly Property CDHolding() As Boolean Implements IMSComm.CDHolding
        Get
            Return (m_oMSComm.CDHolding)
        End Get
    End Property

    Private m_iCommEvent As IMSComm.CommEventConstants = CType(0, IMSComm.CommEventConstants)
    ''' <summary>
    ''' Zero except while fireOnCommEvent is raising OnComm, when it holds the event being reported.
    ''' </summary>
    Public ReadOnly Property CommEvent() As IMSComm.CommEventConstants Implements IMSComm.CommEvent
        Get
            Return (m_iCommEvent)
        End Get
    End Property

    ''' <summary>
    ''' Same as CommPort, including the name filtering and the port switching.
    ''' </summary>
    Public Property PortName() As String
        Get
            Return (Me.CommPort)
        End Get
        Set(ByVal Value As String)
            Me.CommPort = Value
        End Set
    End Property

    ''' <summary>
    ''' Names containing a colon pass unchanged. Otherwise it gathers letters, plus digits that
    ''' follow a letter, and stops at any other character or at a leading digit. So "COM12 (USB)"
    ''' gives "COM12", while "12" and "COM" give Nothing because one part is empty.
    ''' </summary>
    Private Function FilterPortName(ByVal szPortName As String) As String
        If szPortName IsNot Nothing Then

            Dim iColon As Integer = szPortName.IndexOf(":"c)

            If 0 > iColon Then

                Dim szName As New System.Text.StringBuilder
                Dim szNO As New System.Text.StringBuilder

                For iIndex As Integer = 0 To szPortName.Length - 1 Step 1
                    Dim iChar As Char = szPortName.Chars(iIndex)
                    If Char.IsNumber(iChar) Then
                        If 0 < szName.Length Then
                            szNO.Append(iChar)
                        Else
                            Exit For
                        End If
                    ElseIf Char.IsLetter(iChar) Then
                        szName.Append(iChar)
                    Else
                        Exit For
                    End If
                Next

                ' Reset so that a name missing either its letter part or its digit part comes back
                ' as Nothing.
                szPortName = Nothing

                If (0 < szName.Length) AndAlso (0 < szNO.Length) Then
                    Dim oName As System.Text.StringBuilder = szName
                    oName.Append(szNO)
                    szPortName = oName.ToString
                End If

            End If

        End If

        Return szPortName
    End Function

    ''' <summary>
    ''' Reading gives the current port object's name, or Nothing when there is no port object.
    ''' </summary>
    Public Property CommPort() As String Implements IMSComm.CommPort
        Get
            Dim szReturn As String = Nothing
            If Not m_oMSComm Is Nothing Then
                szReturn = (m_oMSComm.CommPort)
            End If
            Return szReturn
        End Get
        Set(ByVal Value As String)
            ' If the current object does not own the filtered name, the port is closed, with
            ' OnPortOpen False and a 250 ms pause. The first registered object that owns the name
            ' then becomes current. The port is not reopened here.
            If Not m_oMSComm Is Nothing Then
                Dim iIndex As Integer
                Dim szPortName As String = FilterPortName(Value)

                With m_oMSComm
                    If Not .IsMyCommPort(szPortName) Then
                        If .PortOpen Then
                            .PortOpen = False
                            Try
                                RaiseEvent OnPortOpen(Me, False)
                            Catch ex As Exception

                            End Try

                            System.Threading.Thread.Sleep(250)
                        End If

                        For iIndex = 0 To m_oMSCommList.Count - 1 Step 1
                            If m_oMSCommList.Item(iIndex).IsMyCommPort(szPortName) Then
                                m_oMSComm = m_oMSCommList.Item(iIndex)

                                Exit For
                            End If
                        Next
                    End If
                End With

                With m_oMSComm
                    ' The raw value is passed when the chosen object accepts it as given;
                    ' otherwise the filtered form is passed, for example "COM3" for "COM3 (USB)".
                    If Not .IsMyCommPort(Value) Then
                        Value = szPortName
                    End If

                    .CommPort = Value
                End With
            End If
        End Set
    End Property

    Public ReadOnly Property CTSHolding() As Boolean Implements IMSComm.CTSHolding
        Get
            Return (m_oMSComm.CTSHolding)
        End Get
    End Property

    Public ReadOnly Property DSRHolding() As Boolean Implements IMSComm.DSRHolding
        Get
            Return (m_oMSComm.DSRHolding)
        End Get
    End Property

    ''' <summary>
    ''' Cached settings like this one are reapplied to the port by PortOpen = True, so an object
    ''' chosen later by CommPort gets the same configuration. The getters report the live port
    ''' instead.
    ''' </summary>
    Private m_bIsDTREnable As Boolean

    Public Property DTREnable() As Boolean Implements IMSComm.DTREnable
        Get
            Return (m_oMSComm.DTREnable)
        End Get
        Set(ByVal value As Boolean)
            m_bIsDTREnable = value
            m_oMSComm.DTREnable = value
        End Set
    End Property

    Public Property EOFEnable() As Boolean Implements IMSComm.EOFEnable
        Get
            Return (m_oMSComm.EOFEnable)
        End Get
        Set(ByVal Value As Boolean)
            m_oMSComm.EOFEnable = Value
        End Set
    End Property

    Private m_iHandShaking As IMSComm.HandshakeConstants = IMSComm.HandshakeConstants.comNone

    Public Property HandShaking() As IMSComm.HandshakeConstants Implements IMSComm.HandShaking
        Get
            Return (m_oMSComm.HandShaking)
        End Get
        Set(ByVal Value As IMSComm.HandshakeConstants)
            m_iHandShaking = Value
            m_oMSComm.HandShaking = Value
        End Set
    End Property

    ''' <summary>
    ''' Reading first parses any bytes waiting in the driver, then reports the pass-through buffer
    ''' size. That size excludes framed replies the parser consumed, so it can be lower than the
    ''' driver count.
    ''' </summary>
    Public Property InBufferCount() As Integer Implements IMSComm.InBufferCount
        Get
            With m_oMSComm
                If .PortOpen Then
                    If .InBufferCount > 0 Then Me.OnDataReceive()
                End If
            End With
            Return (m_oRxBuffer.Size)
        End Get
        Set(ByVal Value As Integer)
            ' Only zero is forwarded to the port; other values are ignored, and the pass-through
            ' buffer is left as it is.
            If Value = 0 Then
                m_oMSComm.InBufferCount = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Besides sizing the port, this caps the pass-through buffer in doDataReceive, which never
    ''' uses a cap below 4096 bytes.
    ''' </summary>
    Private m_iInBufferSize As Integer = 10240

    Public Property InBufferSize() As Integer Implements IMSComm.InBufferSize
        Get
            Return (m_oMSComm.InBufferSize)
        End Get
        Set(ByVal Value As Integer)
            m_iInBufferSize = Value
            m_oMSComm.InBufferSize = Value
        End Set
    End Property

    ''' <summary>
    ''' Parses pending driver bytes, then takes up to iLength bytes from the pass-through buffer,
    ''' also clipped to the room after iOffset. With 10 bytes buffered, iLength 4, a 6-byte array
    ''' and iOffset 4, it copies 2. It returns 0 when nothing is taken.
    ''' </summary>
    Public Function Read(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer Implements IMSComm.Read
        m_oLastError = Nothing

        With m_oMSComm
            If .PortOpen Then
                If .InBufferCount > 0 Then
                    Me.OnDataReceive()
                End If
            End If
        End With

        Dim iSize As Integer = m_oRxBuffer.Size

        If (iSize > iLength) Then iSize = iLength
        If (iSize + iOffset) > bBuffer.Length Then iSize = (bBuffer.Length - iOffset)

        If iSize > 0 Then
            Read = m_oRxBuffer.Take(bBuffer, iOffset, iSize)
        End If
    End Function

    ''' <summary>
    ''' Returns at most InputLen bytes when InputLen is positive, otherwise every buffered byte.
    ''' With an empty buffer, text mode gives an empty string and binary mode gives Nothing.
    ''' </summary>
    Public ReadOnly Property Input() As Object Implements IMSComm.Input
        Get
            Dim bBuffer() As Byte = Nothing
            Dim oReturn As Object = Nothing

            With m_oMSComm
                If .PortOpen Then
                    If (.InBufferCount > 0) Then OnDataReceive()
                End If
            End With

            Dim iSize As Integer = m_oRxBuffer.Size

            If iSize > 0 Then
                If m_iInputLen > 0 AndAlso iSize > m_iInputLen Then iSize = m_iInputLen
                If iSize > 0 Then
                    ReDim bBuffer(iSize - 1)
                    Read(bBuffer, 0, iSize)
                End If

            End If

            ' The mode is read from the live port object, not from the cached value.
            If Me.InputMode = IMSComm.InputModeConstants.comInputModeText Then
                If bBuffer IsNot Nothing Then
                    oReturn = System.Text.Encoding.Default.GetString(bBuffer)
                Else
                    oReturn = String.Empty
                End If

            Else
                oReturn = bBuffer
            End If

            Return oReturn
        End Get
    End Property

    ''' <summary>
    ''' Cached for reopening, and also used by Input to cap how much one read returns.
    ''' </summary>
    Private m_iInputLen As Integer = 0

    Public Property InputLen() As Integer Implements IMSComm.InputLen
        Get
            Return (m_oMSComm.InputLen)
        End Get
        Set(ByVal Value As Integer)
            m_iInputLen = Value
            m_oMSComm.InputLen = Value
        End Set
    End Property

    Private m_iInputMode As IMSComm.InputModeConstants = IMSComm.InputModeConstants.comInputModeBinary

    Public Property InputMode() As IMSComm.InputModeConstants Implements IMSComm.InputMode
        Get
            Return (m_oMSComm.InputMode)
        End Get
        Set(ByVal Value As IMSComm.InputModeConstants)
            m_iInputMode = Value
            m_oMSComm.InputMode = Value
        End Set
    End Property

    Public Property NullDiscard() As Boolean Implements IMSComm.NullDiscard
        Get
            Return (m_oMSComm.NullDiscard)
        End Get
        Set(ByVal Value As Boolean)
            m_oMSComm.NullDiscard = Value
        End Set
    End Property

    Public Property OutBufferCount() As Integer Implements IMSComm.OutBufferCount
        Get
            Return (m_oMSComm.OutBufferCount)
        End Get
        Set(ByVal Value As Integer)
            m_oMSComm.OutBufferCount = Value
        End Set
    End Property

    Private m_iOutBufferSize As Integer = 10240

    Public Property OutBufferSize() As Integer Implements IMSComm.OutBufferSize
        Get
            Return (m_oMSComm.OutBufferSize)
        End Get
        Set(ByVal Value As Integer)
            m_iOutBufferSize = Value
            m_oMSComm.OutBufferSize = Value
        End Set
    End Property

    ''' <summary>
    ''' Clips the length to the array end and copies the slice, so the monitor event gets exactly
    ''' the bytes written. Exceptions become IDS_GNET_ERR_UNKNOWN, with the exception kept in
    ''' m_oLastError. It returns 0 when the port is closed or nothing is given.
    ''' </summary>
    Public Function Write(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer Implements IMSComm.Write
        m_oLastError = Nothing

        Dim iWrites As Integer = 0

        If (m_oMSComm IsNot Nothing) AndAlso m_oMSComm.PortOpen AndAlso (bBuffer IsNot Nothing) Then
            If (iLength + iOffset) > bBuffer.Length Then iLength = (bBuffer.Length - iOffset)
            If iLength > 0 Then

                Dim bOut(iLength - 1) As Byte

                System.Array.Copy(bBuffer, iOffset, bOut, 0, iLength)

                Try
                    iWrites = m_oMSComm.Write(bOut, 0, iLength)

                    If iWrites > 0 Then
                        If (Me.CommMonitorType And (CommMonitorTypeConstants.comMonitorRAW)) <> 0 Then
                            RaiseEvent OnMonitor(Me, (CommMonitorTypeConstants.comMonitorRAW), (CommMonitorEventConstants.comEvOutput), bOut)
                        End If
                    End If

                Catch ex As Exception
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                    m_oLastError = ex
                End Try
            End If

        End If

        Return iWrites
    End Function

    ''' <summary>
    ''' Accepts Byte(), a String encoded with m_oEncoding, or a single Byte. Any other type is
    ''' ignored without an error code. A closed port sets IDS_GNET_ERR_PORTCLOSE.
    ''' </summary>
    Public WriteOnly Property Output() As Object Implements IMSComm.Output
        Set(ByVal Value As Object)
            Dim bBuffer() As Byte = Nothing
            Dim bResult As Boolean = True

            m_oLastError = Nothing

            If (m_oMSComm IsNot Nothing) AndAlso m_oMSComm.PortOpen Then
                Try
                    If TypeOf Value Is Byte() Then
                        bBuffer = DirectCast(Value, Byte())

                    ElseIf TypeOf Value Is String Then
                        bBuffer = m_oEncoding.GetBytes(CStr(Value))

                    ElseIf TypeOf Value Is Byte Then
                        ReDim bBuffer(0)
                        bBuffer(0) = CByte(Value)

                    Else
                        bResult = False

                    End If

                    If bResult Then
                        m_oMSComm.Output = bBuffer
                        If (Me.CommMonitorType And (CommMonitorTypeConstants.comMonitorRAW)) <> 0 Then
                            RaiseEvent OnMonitor(Me, (CommMonitorTypeConstants.comMonitorRAW), CommMonitorEventConstants.comEvOutput, bBuffer)
                        End If
                    End If

                Catch ex As Exception
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                    m_oLastError = ex
                End Try
            Else
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
            End If
        End Set
    End Property

    Public Property ParityReplace() As String Implements IMSComm.ParityReplace
        Get
            Return (m_oMSComm.ParityReplace)
        End Get
        Set(ByVal Value As String)
            m_oMSComm.ParityReplace = Value
        End Set
    End Property

    ''' <summary>
    ''' Reading returns False when there is no port object.
    ''' </summary>
    Public Property PortOpen() As Boolean Implements IMSComm.PortOpen
        Get
            Dim bReturn As Boolean

            If Not (m_oMSComm Is Nothing) Then
                bReturn = m_oMSComm.PortOpen
            End If

            Return bReturn
        End Get
        Set(ByVal Value As Boolean)
            ' Every assignment, True or False, first stops the receive thread and drops queued
            ' events and buffered input, so each open starts from an empty state.
            m_bIsOpenPortError = False

            ReceiveThreadDestroy()
            If m_oPostEventList IsNot Nothing Then m_oPostEventList.Clear()
            If m_oRxBuffer IsNot Nothing Then m_oRxBuffer.Clear()

            If Not (m_oMSComm Is Nothing) Then
                Dim bCurrentState As Boolean

                With m_oMSComm
                    bCurrentState = .PortOpen
                    ' The port is closed unconditionally, so an open is always close then open.
                    ' That reapplies the cached settings, possibly to a different port object
                    ' chosen by CommPort.
                    .PortOpen = False
                    If bCurrentState Then
                        Try
                            ' Port was open, report the close
                            RaiseEvent OnPortOpen(Me, False)
                        Catch ex As Exception
                            System.Diagnostics.Debug.Print("GNetPlus.PortOpen: " & ex.ToString)
                        End Try
                    End If

                    m_oRxBuffer.Clear()

                    If Value Then
                        ' A newly opened device may accept large chunks again until Polling learns
                        ' its limit.
                        m_iMaxPackageDataSize = GNETPLUS_PACKAGE_MAX_DATA_SIZE

                        ' Cached settings are pushed while the port is still closed, and both port
                        ' buffers are emptied before opening.
                        .DTREnable = m_bIsDTREnable
                        .RTSEnable = m_bIsRTSEnable
                        .HandShaking = m_iHandShaking
                        .InputLen = m_iInputLen
                        .InputMode = m_iInputMode
                        .InBufferSize = m_iInBufferSize
                        .OutBufferSize = m_iOutBufferSize
                        .Settings = m_szSettings
                        .RThreshold = m_iRThreshold
                        .SThreshold = m_iSThreshold
                        .InBufferCount = 0
                        .OutBufferCount = 0

                        .PortOpen = True

                        If .PortOpen Then
                            ' The receive thread starts only after a successful open. A failed
                            ' open leaves IsOpenPortError True and starts no thread.
                            ReceiveThreadCreate()

                            Try
                                RaiseEvent OnPortOpen(Me, True)
                            Catch ex As Exception
                                System.Diagnostics.Debug.Print("GNetPlus.PortOpen: " & ex.ToString)
                            End Try

                        Else
                            m_bIsOpenPortError = True
                        End If
                    End If
                End With
            End If
        End Set
    End Property

    Public ReadOnly Property IsOpenPortError() As Boolean
        Get
            Return m_bIsOpenPortError
        End Get
    End Property

    ''' <summary>
    ''' Also the pass-through buffer level at which doDataReceive queues a comEvReceive event; zero
    ''' turns that event off.
    ''' </summary>
    Private m_iRThreshold As Integer = 1

    Public Property RThreshold() As Integer Implements IMSComm.RThreshold
        Get
            Return (m_oMSComm.RThreshold)
        End Get
        Set(ByVal Value As Integer)
            m_iRThreshold = Value
            m_oMSComm.RThreshold = Value
        End Set
    End Property

    Private m_bIsRTSEnable As Boolean

    Public Property RTSEnable() As Boolean Implements IMSComm.RTSEnable
        Get
            Return (m_oMSComm.RTSEnable)
        End Get
        Set(ByVal Value As Boolean)
            m_bIsRTSEnable = Value
            m_oMSComm.RTSEnable = Value
        End Set
    End Property

    ''' <summary>
    ''' Default line settings, applied on every open until the Settings setter replaces them.
    ''' </summary>
    Private m_szSettings As String = "19200,N,8,1"

    Public Property Settings() As String Implements IMSComm.Settings
        Get
            Return (m_oMSComm.Settings)
        End Get
        Set(ByVal Value As String)
            ' Raises OnPortOpen if applying the new settings opened or closed the port.
            m_szSettings = Value

            With m_oMSComm
                Dim bCurrentState As Boolean = .PortOpen
                .Settings = Value
                If bCurrentState <> .PortOpen Then
                    Try
                        RaiseEvent OnPortOpen(Me, .PortOpen)
                    Catch ex As Exception

                    End Try
                End If
            End With
        End Set
    End Property

    Private m_iSThreshold As Integer = 1

    Public Property SThreshold() As Integer Implements IMSComm.SThreshold
        Get
            Return (m_oMSComm.SThreshold)
        End Get
        Set(ByVal Value As Integer)
            m_iSThreshold = Value
            m_oMSComm.SThreshold = Value
        End Set
    End Property

    Public Function IsMyCommPort(ByVal szPortName As String) As Boolean Implements IMSComm.IsMyCommPort
        Return (m_oMSComm.IsMyCommPort(szPortName))
    End Function

    ''' <summary>
    ''' Rebuilds the port cache from every registered object, skipping empty names, and stamps the
    ''' time. It returns the total count.
    ''' </summary>
    Public Function NumberOfCommPorts() As Integer Implements IMSComm.NumberOfCommPorts
        m_oPortInfoList.Clear()

        For Each oMSComm As IMSComm In m_oMSCommList

            With oMSComm
                Dim szPortName As String
                Dim iNumberOfCommPorts As Integer = .NumberOfCommPorts

                For iIndex As Integer = 0 To iNumberOfCommPorts - 1 Step 1
                    szPortName = .EnumCommPort(iIndex)

                    If (szPortName IsNot Nothing) AndAlso szPortName.Length > 0 Then
                        Dim szPortClass As String = .EnumCommPortEx(szPortName)
                        m_oPortInfoList.Add(New PortInfo(szPortName, szPortClass))
                    End If
                Next
            End With

        Next

        m_iPortListTickCount = Environment.TickCount

        Return m_oPortInfoList.Count
    End Function

    ''' <summary>
    ''' Refreshes and returns the cache only when more than 100 ms have passed since the last
    ''' enumeration. Otherwise, or when no ports are found, it returns Nothing.
    ''' </summary>
    Public Function EnumCommPort() As PortInfo()
        Dim oPortInfoList As PortInfo() = Nothing

        If Math.Abs(System.Environment.TickCount - m_iPortListTickCount) > 100 Then
            If NumberOfCommPorts() > 0 Then
                oPortInfoList = m_oPortInfoList.ToArray
            End If
        End If

        Return oPortInfoList
    End Function

    ''' <summary>
    ''' Only index 0 refreshes a stale cache, so callers should walk indexes from 0 upward; other
    ''' indexes read the cache as it is.
    ''' </summary>
    Public Function EnumCommPort(ByVal Index As Integer) As String Implements IMSComm.EnumCommPort
        Dim szPortName As String = Nothing

        If (Index = 0) AndAlso (Math.Abs(System.Environment.TickCount - m_iPortListTickCount) > 100) Then NumberOfCommPorts()

        If (Index >= 0) AndAlso (Index < m_oPortInfoList.Count) Then
            szPortName = m_oPortInfoList.Item(Index).PortName
        End If

        Return szPortName
    End Function

    Public Function EnumCommPortEx(ByVal Index As Integer) As String Implements IMSComm.EnumCommPortEx
        Dim szPortClass As String = Nothing

        If (Index = 0) AndAlso (Math.Abs(System.Environment.TickCount - m_iPortListTickCount) > 100) Then NumberOfCommPorts()

        If (Index >= 0) AndAlso (Index < m_oPortInfoList.Count) Then
            szPortClass = m_oPortInfoList.Item(Index).PortClass
        End If

        Return szPortClass
    End Function

    ''' <summary>
    ''' A numeric string is treated as an index. Any other string is matched case-insensitively
    ''' against cached port names, without refreshing the cache.
    ''' </summary>
    Public Function EnumCommPortEx(ByVal Index As String) As String Implements IMSComm.EnumCommPortEx
        Dim szPortClass As String = Nothing
        Dim iIndex As Integer

        If IsNumeric(Index) Then
            Dim iPortIndex As Integer
            If Int32.TryParse(Index, iPortIndex) Then szPortClass = EnumCommPortEx(iPortIndex)
        Else
            With m_oPortInfoList
                For iIndex = 0 To .Count - 1 Step 1
                    With .Item(iIndex)
                        If (String.Compare(.PortName, Index, True) = 0) Then
                            szPortClass = .PortClass
                            Exit For
                        End If
                    End With
                Next
            End With
        End If

        Return szPortClass
    End Function

    ''' <summary>
    ''' Alias for GNetTimeout.
    ''' </summary>
    Public Property Timeout() As Integer
        Get
            Return Me.GNetTimeout
        End Get
        Set(ByVal Value As Integer)
            Me.GNetTimeout = Value
        End Set
    End Property
#End Region

#Region "Methods (Public)"

#Region "CYTEREN.GfxMgr.CommMgr.GNet"

    ''' <summary>
    ''' Sends one text frame and waits up to GNetTimeout, counted from the last reply byte, for a
    ''' CR-terminated reply. It returns the reply text, or Nothing on timeout, cancel, a closed port
    ''' or a nested call. bIsTxChkSum puts two hex digits of the byte sum before CR: "AB" sums
    ''' 0x41+0x42=0x83 and goes out as STX A B 8 3 CR. bIsRxChkSum makes the parser check and strip
    ''' the reply's last two characters.
    ''' </summary>
    Public Function SendGNetCMD(ByVal szCMD As String, Optional ByVal bIsRxChkSum As Boolean = False, Optional ByVal bIsTxChkSum As Boolean = False) As String
        '// Frame: <STX> + "ABCDE....." [+ checksum] + <CR>

        Dim szReply As String = Nothing
        Dim oCmd As Byte() = Nothing
        Dim oTxCmd As Byte()
        Dim iBCC As Integer
        Dim iLength As Integer
        Dim iIndex As Integer

        ' Counted before the lock, so GNetBusy is already True while a call waits for another
        ' thread's command.
        m_iBusy += 1

        ' Shared with QueryEx, so a text command and a binary query never interleave across
        ' threads.
        SyncLock m_oMSCommList

            If Not m_bIsSendCMD Then
                m_bIsSendCMD = True
                ' Setting this bit makes the parser accept STX frames and keeps them from also
                ' being posted as OnGNetEvent.
                m_iGNetCMDMode = m_iGNetCMDMode Or GNetCMDModeConstants.GNetCMD_GNet
                m_bIsCancel = False

                Try
                    iLength = 0

                    If (szCMD IsNot Nothing) Then
                        iLength = (szCMD.Length)
                        oCmd = m_oEncoding.GetBytes(szCMD)
                        iLength = oCmd.Length
                    End If

                    ' The array holds the data plus STX and CR, plus two checksum digits when
                    ' requested. ReDim takes the upper bound, hence +3 or +1.
                    If bIsTxChkSum Then
                        ReDim oTxCmd(iLength + 3)
                    Else
                        ReDim oTxCmd(iLength + 1)
                    End If

                    If iLength > 0 Then
                        System.Array.Copy(oCmd, 0, oTxCmd, 1, iLength)
                    End If

                    oTxCmd(&H0) = GNET_STX

                    If bIsTxChkSum Then
                        If (iLength > 0) Then
                            For iIndex = 0 To UBound(oCmd)
                                iBCC += oCmd(iIndex)
                                iBCC = iBCC And &HFF
                            Next

                            ' The sum is split into nibbles, and each nibble becomes an ASCII hex
                            ' digit: values above 9 add 0x37, so 12 becomes 'C', while the others
                            ' add 0x30.
                            oTxCmd(iLength + 1) = CByte(iBCC >> 4)
                            oTxCmd(iLength + 2) = CByte((iBCC And &HF))

                            For iIndex = iLength + 1 To (iLength + 2)
                                If oTxCmd(iIndex) > 9 Then
                                    oTxCmd(iIndex) += &H37
                                Else
                                    oTxCmd(iIndex) += &H30
                                End If
                            Next
                        End If
                    End If

                    oTxCmd(UBound(oTxCmd)) = GNET_CR

                    oCmd = Nothing

                    ' Armed before sending; Reset restarts it right after the output.
                    m_oSendGNetCmdTimeout.i = Me.GNetTimeout

                    With m_tGNet
                        .IsReceived = False
                        ' Asks the parser to verify the reply's checksum; the parser overwrites
                        ' this flag with the outcome.
                        .IsCheckSum = bIsRxChkSum
                    End With

                    With m_oMSComm
                        If .PortOpen Then
                            .Output = oTxCmd

                            m_oSendGNetCmdTimeout.Reset()
                            ' Each pass pumps messages and parses any waiting bytes, so queued
                            ' events keep firing while the call blocks the caller's thread.
                            Do While (Not m_bIsCancel) AndAlso Not m_oSendGNetCmdTimeout.IsTimeout
                                Me.DoSleepAndEvents()
                                Try
                                    If Not .PortOpen Then Exit Do

                                    If .InBufferCount > 0 Then OnDataReceive()

                                Catch ex As Exception
                                End Try
                                If m_tGNet.IsReceived Then
                                    m_tGNet.Package.CopyTo(szReply)

                                    Exit Do
                                End If

                            Loop

                        End If
                    End With

                Catch ex As Exception

                End Try

                ' The half-duplex wait runs only after a reply, letting trailing traffic pass
                ' before the next command.
                If m_tGNet.IsReceived Then
                    If Me.HalfDuplexTimeout > 0 Then
                        Me.WaitReceiveEmpty(Me.HalfDuplexTimeout)
                    End If
                End If

                ' Clearing the bit lets later STX frames be posted as OnGNetEvent again and allows
                ' the next SendGNetCMD.
                m_iGNetCMDMode = m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet_Mask
                m_bIsSendCMD = False
            End If

        End SyncLock

        m_iBusy -= 1

        Return szReply
    End Function

    ''' <summary>
    ''' Bitwise CRC-16: each byte is XORed into the register, then eight steps shift it right,
    ''' XORing in the polynomial whenever the bit shifted out was 1. An index outside the array
    ''' yields 0xFFFF. The result is masked to 16 bits; senders put its high byte first.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function GNetPlusCRC16(ByVal bBuffer As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer, Optional ByVal iCRCPreset As Integer = 65535) As Integer
        '// CRC-16, reflected polynomial 0xA001
        GNetPlusCRC16 = iCRCPreset

        Try
            Dim i As Integer

            For iByte As Integer = iOffset To (iOffset + iLength - 1) Step 1
                GNetPlusCRC16 = GNetPlusCRC16 Xor bBuffer(iByte)

                For i = 0 To 7 Step 1
                    If (GNetPlusCRC16 And &H1S) <> 0 Then
                        GNetPlusCRC16 = (GNetPlusCRC16 >> 1) Xor CRC_POLYNOM
                    Else
                        GNetPlusCRC16 = (GNetPlusCRC16 >> 1)
                    End If
                Next
            Next

        Catch ex As Exception
            GNetPlusCRC16 = CRC_PRESET
        End Try

        Return GNetPlusCRC16 And CRC_PRESET
    End Function

#Region "Query"

    ''' <summary>
    ''' All Query overloads address CurrentAddress, which each valid reply replaces with its own
    ''' address.
    ''' </summary>
    Public Function Query(ByVal bFunction As Byte) As Boolean
        Dim Params As Byte() = Nothing

        Return QueryEx(Me.CurrentAddress, bFunction, Params)
    End Function

    Public Function Query(ByVal bFunction As Byte, ByVal Param As Byte) As Boolean

        Dim Params As Byte() = New Byte(0) {}

        Params(0) = Param

        Return QueryEx(Me.CurrentAddress, bFunction, Params)
    End Function

    ''' <summary>
    ''' Multi-byte parameters use BitConverter's machine byte order, which is low byte first on
    ''' little-endian hosts: Int16 0x1234 goes out as 34 12.
    ''' </summary>
    Public Function Query(ByVal bFunction As Byte, ByVal Param As Int16) As Boolean
        Return QueryEx(Me.CurrentAddress, bFunction, System.BitConverter.GetBytes(Param))
    End Function

    Public Function Query(ByVal bFunction As Byte, ByVal Param As Int32) As Boolean
        Return QueryEx(Me.CurrentAddress, bFunction, System.BitConverter.GetBytes(Param))
    End Function

    Public Function Query(ByVal bFunction As Byte, ByVal Param As Int64) As Boolean
        Return QueryEx(Me.CurrentAddress, bFunction, System.BitConverter.GetBytes(Param))
    End Function

    ''' <summary>
    ''' Strings are encoded with m_oEncoding before sending.
    ''' </summary>
    Public Function Query(ByVal bFunction As Byte, ByVal Param As String) As Boolean
        Return QueryEx(Me.CurrentAddress, bFunction, m_oEncoding.GetBytes(Param))
    End Function

    ''' <summary>
    ''' The optional arguments keep their QueryEx meanings; iLength -1 sends from iOffset to the end
    ''' of Params.
    ''' </summary>
    Public Function Query(ByVal bFunction As Byte, ByVal Params As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, Optional ByVal iTimeout As Integer = 0, Optional ByVal iReSendCmdTimeout As Integer = 0, Optional ByVal iWaitMultipleReplyTimeout As Integer = -1) As Boolean
        Return QueryEx(Me.CurrentAddress, bFunction, Params, iLength, iOffset, iTimeout, iReSendCmdTimeout, iWaitMultipleReplyTimeout)
    End Function

    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte) As Boolean
        Dim Params As Byte() = Nothing

        Return QueryEx(bAddress, bFunction, Params)
    End Function

    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Byte) As Boolean

        Dim Params As Byte() = New Byte(0) {}

        Params(0) = Param

        Return QueryEx(bAddress, bFunction, Params)
    End Function

    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Int16) As Boolean
        Return QueryEx(bAddress, bFunction, System.BitConverter.GetBytes(Param))
    End Function

    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Int32) As Boolean
        Return QueryEx(bAddress, bFunction, System.BitConverter.GetBytes(Param))
    End Function

    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Int64) As Boolean
        Return QueryEx(bAddress, bFunction, System.BitConverter.GetBytes(Param))
    End Function

    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As String) As Boolean
        Return QueryEx(bAddress, bFunction, m_oEncoding.GetBytes(Param))
    End Function

    ''' <summary>
    ''' Sleeps one millisecond and then pumps Windows messages, unless __PDA__ is defined. The pump
    ''' lets posted events and timer ticks run during blocking waits, and it may run UI code that
    ''' calls back into this class.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub DoSleepAndEvents()

        Try
            Thread.Sleep(1)

#If Not __PDA__ Then
            System.Windows.Forms.Application.DoEvents()
#End If

        Catch ex As Exception
            System.Diagnostics.Debug.Print("DoSleepAndEvents " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Restarts its quiet timer whenever bytes wait in the driver or the read counter moves, so
    ''' reads done by the receive thread count too. With GNetTimeout 1000 and iTimeout 50, it
    ''' returns after 50 quiet ms or after 1000 ms in total, whichever comes first. It also ends
    ''' when the port closes.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub WaitReceiveEmpty(ByVal iTimeout As Integer)
        '// Wait until the line stays quiet for iTimeout, at most GNetTimeout.

        Dim oTimeout As New Timeout
        Dim oWaitTimeout As New Timeout
        Dim iBeforeDoDataReceivedCount As Integer = Me.m_iDoDataReceivedCount

        If iTimeout > Me.GNetTimeout Then iTimeout = Me.GNetTimeout

        With oTimeout
            .i = Me.GNetTimeout
            .Reset()
        End With

        oWaitTimeout.i = iTimeout

        With m_oMSComm
            Do While .PortOpen AndAlso Not oWaitTimeout.IsTimeout
                DoSleepAndEvents()
                If .InBufferCount > 0 Then
                    oWaitTimeout.Reset()
                    Me.OnDataReceive()
                End If

                If iBeforeDoDataReceivedCount <> Me.m_iDoDataReceivedCount Then
                    iBeforeDoDataReceivedCount = Me.m_iDoDataReceivedCount
                    oWaitTimeout.Reset()
                End If
                If oTimeout.IsTimeout Then Exit Do
            Loop
        End With
    End Sub

    Private Const SOH As Byte = &H1
    Private Const ACK As Byte = &H6
    Private Const NAK As Byte = &H15
    Private Const EVN As Byte = &H12

    ''' <summary>
    ''' Offsets into an outgoing binary frame, which still has SOH at index 0, so each is one more
    ''' than the GNETPACKAGE_ offset for the same field. The two CRC offsets hold only for a frame
    ''' with no data.
    ''' </summary>
    Private Const GNETPLUS_HEADER As Integer = 0
    Private Const GNETPLUS_ADDRESS As Integer = 1
    Private Const GNETPLUS_FUNCTION As Integer = 2
    Private Const GNETPLUS_LENGTH As Integer = 3
    Private Const GNETPLUS_CRC16_H As Integer = 4
    Private Const GNETPLUS_CRC16_L As Integer = 5
    Private Const GNETPLUS_NO_DATA_SIZE As Integer = 6
    Private Const GNETPLUS_DATA As Integer = 4
    Private Const GNETPLUS_WITHOUT_CRC_SIZE As Integer = 3

    ' Error code length of a NAK reply
    Private m_iErrorCodeLength As Integer = 0
    ''' <summary>
    ''' Mask applied to NAK error codes; -1 keeps every bit until ErrorCodeLength is set.
    ''' </summary>
    Private m_iErrorCodeMask As Integer = -1
    ''' <summary>
    ''' Masks for error codes of 1, 2, 3 and 4 bytes, in that order.
    ''' </summary>
    Private Shared ReadOnly ERROR_CODE_MASKS() As Integer = New Integer() {&HFF, &HFFFF, &HFFFFFF, &HFFFFFFFF}

    ''' <summary>
    ''' Values 1 to 3 are kept and anything else becomes 4; then the matching mask is chosen. With
    ''' length 2, an error integer of &amp;H10027 keeps its low 16 bits, &amp;H27 (39,
    ''' IDS_MF_ERR_PARAM).
    ''' </summary>
    Public Property ErrorCodeLength As Integer
        Get
            Return m_iErrorCodeLength
        End Get
        Set(value As Integer)
            Select Case value
                Case 1 To 3
                    m_iErrorCodeLength = value
                Case Else
                    m_iErrorCodeLength = 4
            End Select
            m_iErrorCodeMask = ERROR_CODE_MASKS(((m_iErrorCodeLength - 1) And 3))
        End Set
    End Property

    ''' <summary>
    ''' Per-pass reply timer for QueryEx. The parser restarts it while a non-event binary frame is
    ''' still arriving, so a long reply is not cut off in the middle.
    ''' </summary>
    Private m_oQueryTimeout As New Timeout

    ''' <summary>
    ''' Builds SOH, address, function, length, data and a CRC-16 sent high byte first, then waits
    ''' through up to GNetRetry passes of iTimeout (GNetTimeout when 0 or less). It returns True
    ''' only for an ACK; a NAK stores its masked error code, and any other code gives
    ''' IDS_GNET_ERR_UNKNOWN. Reply data goes to the GetReplyValue buffer and each frame to the
    ''' GetReplyValues list. A nested call returns False with IDS_GNET_ERR_WAITCMDDONE.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Params As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, Optional ByVal iTimeout As Integer = 0, Optional ByVal iReSendCmdTimeout As Integer = 0, Optional ByVal iWaitMultipleReplyTimeout As Integer = -1) As Boolean

        Dim bTmp() As Byte
        Dim iTmp As Integer
        Dim somePara As Byte()
        Dim eCommMonitor As CommMonitorTypeConstants
        Dim oReSendCmdTimeout As New Timeout(iReSendCmdTimeout)
        Dim bNeedSend As Boolean
        Dim iGNetPlusReplys As Integer
        Dim bIsGNetPlusACK As Boolean = False
        Dim bDynamic As Boolean

        m_iBusy += 1

        SyncLock m_oMSCommList

            m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK
            m_oLastError = Nothing

            ' m_oMSComm is set during construction, so only the open state is checked here.
            If m_oMSComm.PortOpen Then
                m_bIsCancel = False

                ' A bit test is used on top of the lock because DoEvents may re-enter on the same
                ' thread, which SyncLock allows.
                If (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNetPlus) = 0 Then

                    m_iGNetCMDMode = m_iGNetCMDMode Or GNetCMDModeConstants.GNetCMD_GNetPlus
                    ' While this is True, valid frames are neither offered to OnReplyWithoutQuery
                    ' nor copied to the pass-through buffer. A negative iWaitMultipleReplyTimeout
                    ' is then replaced by the WaitMultipleReplyTimeout property.
                    m_bIsQuerying = True

                    '# Dynamic WaitMultipleReplyTimeout
                    If iWaitMultipleReplyTimeout < 0 Then iWaitMultipleReplyTimeout = m_iWaitMultipleReplyTimeout

                    Try
                        SyncLock m_oGNetPlusReplys
                            m_oGNetPlusReplys.Clear()
                        End SyncLock

                        ' Nothing, or an offset past the end, sends no data. iLength -1 means up
                        ' to the end of Params, and a range running past the end is clipped.
                        If Params Is Nothing Then
                            iLength = 0
                            iOffset = 0

                        ElseIf iOffset >= Params.Length Then
                            iLength = 0
                            iOffset = 0
                        Else
                            If iLength = -1 Then iLength = Params.Length
                            If (iOffset + iLength) > Params.Length Then iLength = (Params.Length - iOffset)
                        End If

                        ' The length field is a single byte, so only the low 8 bits are kept: 300
                        ' becomes 44.
                        iLength = iLength And GNETPLUS_PACKAGE_MAX_DATA_SIZE

                        ' An upper bound of iLength+5 gives iLength+6 bytes: SOH, address,
                        ' function, length, data, CRC high and CRC low. With no data the frame is
                        ' 6 bytes.
                        ReDim bTmp(iLength + GNETPACKAGE_HEADER_SIZE)

                        bTmp(0) = GNET_SOH

                        bTmp(1) = bAddress
                        bTmp(2) = bFunction
                        bTmp(3) = CByte(iLength)

                        If iLength > 0 Then
                            Array.Copy(Params, iOffset, bTmp, 4, iLength)
                        End If
                        ' The CRC covers address, function, length and data, that is iLength+3
                        ' bytes starting at index 1, and leaves out SOH.
                        iTmp = GNetPlusCRC16(bTmp, GNETPLUS_ADDRESS, iLength + GNETPLUS_WITHOUT_CRC_SIZE, CRC_PRESET)

                        bTmp(4 + iLength) = CByte(iTmp >> 8)
                        bTmp(4 + iLength + 1) = CByte(iTmp And GNETPLUS_PACKAGE_MAX_DATA_SIZE)

                        ' Monitor flags are sampled once, so a whole query reports consistently
                        ' even if CommMonitorType changes meanwhile.
                        eCommMonitor = Me.CommMonitorType

                        If iTimeout <= 0 Then iTimeout = (Me.GNetTimeout)
                        If iReSendCmdTimeout > 0 Then iReSendCmdTimeout = 0

                        ' Each pass clears the framing-error, short-reply and received flags,
                        ' re-arms the reply timer and sends the frame once.
                        For iLoop As Integer = 1 To Me.GNetRetry Step 1
                            m_bIsFrameError = False

                            bNeedSend = True

                            m_bIsReplyWithoutData = False

                            With m_tGNetPlus
                                .IsReceived = False
                            End With

                            m_oQueryTimeout.i = iTimeout

                            ' A pass ends on timeout, on Cancel, or on a framing error reported
                            ' through OnComm; a received reply leaves the retry loop altogether.
                            Do While Not (m_oQueryTimeout.IsTimeout OrElse m_bIsCancel OrElse m_bIsFrameError)
                                If (iReSendCmdTimeout > 0) AndAlso oReSendCmdTimeout.IsTimeout Then
                                    bNeedSend = True
                                    oReSendCmdTimeout.Reset()
                                End If

                                If bNeedSend Then
                                    bNeedSend = False   '// Reset waiting receive again.

                                    Try
                                        m_oMSComm.Output = bTmp

                                        ' Copies are built only when some monitor bit is set; the
                                        ' raw and protocol views get the same outgoing bytes.
                                        If eCommMonitor <> 0 Then
                                            ReDim somePara(iLength + GNETPACKAGE_HEADER_SIZE)
                                            If (eCommMonitor And CommMonitorTypeConstants.comMonitorRAW) <> 0 Then

                                                Try
                                                    Array.Copy(bTmp, somePara, bTmp.Length)
                                                    RaiseEvent OnMonitor(Me, CommMonitorTypeConstants.comMonitorRAW, CommMonitorEventConstants.comEvOutput, somePara)
                                                Catch ex As Exception
                                                    System.Diagnostics.Debug.Print("OnMonitro.RAW - " & ex.ToString)
                                                End Try

                                            End If

                                            If (eCommMonitor And CommMonitorTypeConstants.comMonitorGNetPlus) <> 0 Then
                                                Try
                                                    Array.Copy(bTmp, somePara, bTmp.Length)
                                                    RaiseEvent OnMonitor(Me, CommMonitorTypeConstants.comMonitorGNetPlus, CommMonitorEventConstants.comEvOutput, somePara)
                                                Catch ex As Exception
                                                    System.Diagnostics.Debug.Print("OnMonitro.GNetPlus - " & ex.ToString)
                                                End Try

                                            End If
                                            somePara = Nothing
                                        End If

                                    Catch ex As Exception
                                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                                        m_oLastError = ex
                                        ' A failed write stops all remaining retries and keeps the
                                        ' exception in m_oLastError.
                                        Exit For
                                    End Try

                                End If

                                Me.DoSleepAndEvents()

                                Try
                                    With m_oMSComm
                                        ' Exit For leaves the retry loop, so a closed port or
                                        ' Cancel is classified in the no-reply branch below.
                                        If (Not (.PortOpen) OrElse m_bIsCancel) Then Exit For

                                        '// make sure the control is not handle invalid exception
                                        If (.InBufferCount > 0) Then
                                            OnDataReceive()
                                        End If
                                    End With
                                Catch ex As Exception
                                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                                    m_oLastError = ex
                                End Try

                                If m_tGNetPlus.IsReceived Then
                                    Exit For
                                End If

                            Loop

                            ' Cancel stops the remaining passes; otherwise passes are spaced by 50
                            ' ms.
                            If m_bIsCancel Then Exit For

                            If iLoop < Me.GNetRetry Then
                                System.Threading.Thread.Sleep(MAX_POST_EVENT_COUNT)
                            End If

                        Next

                        If m_tGNetPlus.IsReceived Then
                            If m_tGNetPlus.IsCheckSum Then
                                Dim iReplyLength As Integer

                                ' The reply's address replaces CurrentAddress, which
                                ' SetSlaveAddress then compares with the new address.
                                Me.CurrentAddress = (m_tGNetPlus.Package.Buffer(0))

                                m_oGNetPlusReply.Clear()
                                Dim oGNetBuffer As GNetBuffer = m_tGNetPlus.Package
                                ' Frame size minus address, function, length and the two CRC
                                ' bytes: a 9-byte stored frame holds 4 data bytes.
                                iReplyLength = oGNetBuffer.GetSize() - GNETPACKAGE_HEADER_SIZE

                                If iReplyLength > 0 Then
                                    m_oGNetPlusReply.AllocMem(iReplyLength)
                                    oGNetBuffer.GNetCopyTo(m_oGNetPlusReply.Buffer, m_oGNetPlusReply.LBound, iReplyLength)
                                End If

                                Select Case oGNetBuffer.Buffer(1)           ' = Function Code
                                    Case GNET_ACK
                                        bIsGNetPlusACK = True

                                    Case GNET_NAK
                                        Dim iError As Integer
                                        ' The NAK data is read as an integer and cut down with the
                                        ' mask chosen through ErrorCodeLength.
                                        m_tGNetPlus.Package.GNetCopyTo(iError)
                                        iError = iError And m_iErrorCodeMask
                                        m_iGNetErrorCode = CType(iError, GNetErrorConstants)

                                    Case Else
                                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN

                                End Select

                            Else
                                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_GNETCHKERR
                            End If

                            ' The extra wait for more replies runs when iWaitMultipleReplyTimeout
                            ' is positive. It is skipped after a lone non-ACK reply whose data is
                            ' a single byte, such as a NAK carrying only an error code.
                            bDynamic = (iWaitMultipleReplyTimeout > 0)
                            If Not bIsGNetPlusACK Then
                                If Not (m_oGNetPlusReplys.Count > 1) Then
                                    If m_oGNetPlusReply.GetSize() = 1 Then bDynamic = False
                                End If
                            End If

                            If bDynamic Then
                                Dim oWaitTimeout As New Timeout

                                iGNetPlusReplys = m_oGNetPlusReplys.Count
                                oWaitTimeout.i = iWaitMultipleReplyTimeout

                                ' The wait restarts on each new reply. Without new replies it
                                ' stops early once an ACK with no data or a NAK with one byte has
                                ' been seen; otherwise it stops at the timeout or on Cancel.
                                Do While Not oWaitTimeout.IsTimeout AndAlso Not m_bIsCancel
                                    Me.DoSleepAndEvents()
                                    Try
                                        With m_oMSComm
                                            If .PortOpen Then
                                                If .InBufferCount > 0 Then OnDataReceive()
                                            End If
                                        End With
                                    Catch ex As Exception
                                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                                        m_oLastError = ex
                                    End Try

                                    If iGNetPlusReplys <> m_oGNetPlusReplys.Count Then
                                        iGNetPlusReplys = m_oGNetPlusReplys.Count
                                        oWaitTimeout.Reset()
                                    ElseIf m_bIsReplyWithoutData Then
                                        Exit Do
                                    End If
                                Loop
                            End If

                        Else
                            ' No reply arrived: Cancel takes precedence over a timeout, and a
                            ' closed port is distinguished from a silent device.
                            If m_bIsCancel Then
                                bIsGNetPlusACK = False
                                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_USERCANCEL
                            Else
                                If m_oMSComm.PortOpen Then
                                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_TIMEOUT
                                Else
                                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
                                End If

                            End If

                        End If

                    Catch ex As Exception
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                        m_oLastError = ex
                    End Try

                    ' Clearing the bit allows the next query. It also stops the parser from
                    ' opening binary frames, unless GNetEvent includes GNetEvent_GNetPlus.
                    m_iGNetCMDMode = m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNetPlus_Mask
                    m_bIsQuerying = False

                Else
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_WAITCMDDONE
                End If
            Else
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
            End If

            ' The half-duplex wait runs only after an ACK from a non-zero address.
            If bIsGNetPlusACK AndAlso (bAddress > 0) AndAlso (Me.HalfDuplexTimeout > 0) Then
                Me.WaitReceiveEmpty(Me.HalfDuplexTimeout)
            End If

        End SyncLock

        m_iBusy -= 1

        Return bIsGNetPlusACK
    End Function

#End Region

#Region "CYTEREN.GfxMgr.CommMgr.GNet ReceiveThread"

    ''' <summary>
    ''' Polls the port. When no bytes are waiting, it sleeps 1 ms, checks again, then blocks up to
    ''' 100 ms on an event that OnComm sets when data arrives, so bytes are handled promptly without
    ''' spinning. It ends on ReceiveThreadDestroy's flag, on application exit, on a closed wait
    ''' handle or on any exception, and clears its own fields so ReceiveThreadDestroy can stop
    ''' waiting.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub ReceiveThreadProc()
        Dim iSize As Integer
        Dim bTest As Boolean

        m_bIsReceiveThreadAlive = True
        Dim oReceiveThreadWait As New ManualResetEvent(False)
        m_oReceiveThreadWait = oReceiveThreadWait

        ' Registered so that application exit sets and closes this event, which wakes the thread.
        m_oAppExitToSetWaitHandle.Add(m_oReceiveThreadWait)

        Do While (Not m_bIsCloseReceiveThread AndAlso Not m_oAppExitToSetWaitHandle.IsApplicationExited)
            Try
                iSize = 0
                SyncLock m_oMSComm
                    iSize = m_oMSComm.InBufferCount
                End SyncLock

                If iSize = 0 Then
                    Thread.Sleep(1)
                    If m_bIsCloseReceiveThread Then Exit Do
                    If m_oAppExitToSetWaitHandle.IsApplicationExited Then Exit Do

                    SyncLock m_oMSComm
                        iSize = m_oMSComm.InBufferCount
                    End SyncLock

                    If iSize = 0 Then
                        SyncLock oReceiveThreadWait

                            Dim oWaitHandle As Microsoft.Win32.SafeHandles.SafeWaitHandle
                            With oReceiveThreadWait
                                oWaitHandle = .SafeWaitHandle

                                ' A handle closed by the application-exit hook ends the loop.
                                If oWaitHandle.IsInvalid OrElse oWaitHandle.IsClosed Then
                                    Exit Do
                                End If

                                If m_bIsCloseReceiveThread Then Exit Do
                                If m_oAppExitToSetWaitHandle.IsApplicationExited Then Exit Do

                                ' Reset before waiting, so only a Set after this point wakes the
                                ' thread early.
                                .Reset()
                                bTest = .WaitOne(100, False)
                            End With

                        End SyncLock

                        SyncLock m_oMSComm
                            iSize = m_oMSComm.InBufferCount
                        End SyncLock
                    End If
                End If

                If iSize > 0 Then
                    OnDataReceive()
                End If

            Catch ex As Exception
                System.Diagnostics.Debug.Print("ReceiveThreadProc: " & ex.ToString)
                Exit Do
            End Try

        Loop

        ' Cleanup runs after the loop however it ended, so the event leaves the exit list and its
        ' handle is closed once.
        m_oAppExitToSetWaitHandle.Remove(oReceiveThreadWait)

        With oReceiveThreadWait.SafeWaitHandle
            If Not .IsClosed AndAlso Not .IsInvalid Then
                .Close()
            End If
        End With

        m_oReceiveThreadWait = Nothing

        m_oReceiveThread = Nothing

        ' Cleared last, after the other fields, because ReceiveThreadDestroy spins on this flag.
        m_bIsReceiveThreadAlive = False
    End Sub

    Private m_oReceiveThread As Thread = Nothing
    Private m_oReceiveThreadWait As ManualResetEvent = Nothing
    Private m_bIsCloseReceiveThread As Boolean = False
    Private m_bIsReceiveThreadAlive As Boolean = False

    ''' <summary>
    ''' Shared by all instances: one application-exit hook serves every receive thread.
    ''' </summary>
    Private Shared m_oAppExitToSetWaitHandle As New AppExitToSetWaitHandle

    ''' <summary>
    ''' Copies the field first, because the thread may set it to Nothing at any moment, and skips a
    ''' handle that is already closed.
    ''' </summary>
    Private Sub ReceiveThreadWaitSet()

        If m_oReceiveThreadWait IsNot Nothing Then
            Try
                Dim oReceiveThreadWait As ManualResetEvent = m_oReceiveThreadWait

                If oReceiveThreadWait IsNot Nothing Then
                    With oReceiveThreadWait
                        If Not .SafeWaitHandle.IsClosed AndAlso Not .SafeWaitHandle.IsInvalid Then
                            .Set()
                        End If
                    End With
                End If

            Catch ex As Exception
                System.Diagnostics.Debug.Print("ReceiveThreadWaitSet: " & ex.ToString)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Any previous thread is stopped first, so at most one receive thread runs per instance.
    ''' </summary>
    Private Sub ReceiveThreadCreate()
        ReceiveThreadDestroy()

        m_oReceiveThread = New Thread(AddressOf ReceiveThreadProc)
        m_bIsCloseReceiveThread = False
        m_oReceiveThread.Start()

    End Sub

    ''' <summary>
    ''' Raises the close flag and keeps waking the thread until it reports that it has ended. It
    ''' returns at once when there is no thread or no wait event.
    ''' </summary>
    Private Sub ReceiveThreadDestroy()

        Try
            m_bIsCloseReceiveThread = True
            If (m_oReceiveThread IsNot Nothing) AndAlso (m_oReceiveThreadWait IsNot Nothing) Then

                Do While m_bIsReceiveThreadAlive
                    m_bIsCloseReceiveThread = True
                    Me.ReceiveThreadWaitSet()
                    Thread.Sleep(1)
                Loop

            End If
        Catch ex As Exception
            System.Diagnostics.Debug.Print("ReceiveThreadDestroy: " & ex.ToString)
        End Try

        m_oReceiveThread = Nothing

    End Sub

    ''' <summary>
    ''' Last exception caught by Write, Output or QueryEx. Read, Write, Output and QueryEx clear it
    ''' when they start.
    ''' </summary>
    Private m_oLastError As Exception

#End Region

#Region "CYTEREN.GfxMgr.CommMgr.CommPort ComReceiveData"

    ''' <summary>
    ''' Count of reads that produced bytes, wrapping to 0 at Integer.MaxValue; WaitReceiveEmpty
    ''' watches it for activity.
    ''' </summary>
    Private m_iDoDataReceivedCount As Integer = 0

    ''' <summary>
    ''' Set while some thread is parsing, so only one thread runs doDataReceive at a time.
    ''' </summary>
    Private m_bIsOnDataReceived As Boolean = False

    Private m_iReceiveAction As OnReceivedConstants = OnReceivedConstants.OnReceived_None

    Private m_bIsCancel As Boolean

    Private m_bIsQuerying As Boolean

    ''' <summary>
    ''' Set by the parser when a reply is an ACK without data or a NAK with one byte; QueryEx uses
    ''' it to stop waiting for more replies.
    ''' </summary>
    Private m_bIsReplyWithoutData As Boolean = False

    ''' <summary>
    ''' Enters doDataReceive only if no other call is parsing. A caller that loses the race sleeps 1
    ''' ms and returns, leaving the bytes in the driver for the next call.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub OnDataReceive()

        Dim bRet As Boolean = False    ' Return Value

        SyncLock m_oMSComm

            If Not m_bIsOnDataReceived Then
                m_bIsOnDataReceived = True
                bRet = True
            End If
        End SyncLock

        If bRet Then
            Try
                Me.doDataReceive()

            Catch ex As Exception
                System.Diagnostics.Debug.Print("OnDataReceive: " & ex.ToString)
            End Try

            SyncLock m_oMSComm
                m_bIsOnDataReceived = False
            End SyncLock
        Else
            Try
                Thread.Sleep(1)
            Catch ex As Exception
                System.Diagnostics.Debug.Print("OnDataReceive: " & ex.ToString)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads everything waiting in the driver and feeds it through a state machine. Outside a
    ''' frame, bytes go to the pass-through buffer; SOH or STX opens a frame when that kind is
    ''' enabled. Binary frames end by their length and are checked by CRC, while text frames end at
    ''' CR. Finished frames become replies, events or error events, and overflow and threshold
    ''' events are queued at the end.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub doDataReceive()

        Dim bTmp() As Byte = Nothing
        Dim oMonitorType As CommMonitorTypeConstants
        Dim iBidBuffer As Integer

        Dim iDataLen As Integer = 0

        ' The port lock is held only while reading the driver; parsing runs outside it, guarded by
        ' m_bIsOnDataReceived.
        SyncLock m_oMSComm

            Dim oMSComm As IMSComm

            oMSComm = m_oMSComm

            Try
                iDataLen = oMSComm.InBufferCount

                If iDataLen > 0 Then
                    ReDim bTmp(iDataLen - 1)
                    iDataLen = oMSComm.Read(bTmp, 0, iDataLen)
                    oMonitorType = Me.CommMonitorType

                    ' The pass-through buffer cap is InBufferSize, but never less than 4096 bytes.
                    If Me.m_iInBufferSize < 4096 Then
                        iBidBuffer = 4096
                    Else
                        iBidBuffer = m_iInBufferSize
                    End If
                End If

            Catch ex As Exception
                '// When the USB port is unplugged, assume that the port cannot be recovered, so drop it.
                iDataLen = 0
            End Try

            oMSComm = Nothing

        End SyncLock

        If iDataLen > 0 Then
            Dim oRxBuffer As New ByteBuffer

            Dim bBuffFull As Boolean = False
            Dim bUseBuffer As Boolean
            Dim bCanTake As Boolean
            Dim bMonitor As Byte()
            Dim iTmp As Byte
            Dim iGNetSize As Integer

            If Me.m_iDoDataReceivedCount < Integer.MaxValue Then
                m_iDoDataReceivedCount += 1
            Else
                Me.m_iDoDataReceivedCount = 0
            End If

            ' A silence of GNetTimeout or more since the last read marks any half-built frame as
            ' stale, and the first pass of the loop below flushes it.
            If Math.Abs(System.Environment.TickCount - m_iLastReceivedTicks) >= Me.GNetTimeout Then
                '// First Reply Time out.
                bUseBuffer = True
            End If

            Dim bGNetPlusEvent As Boolean
            Dim bGNetEvent As Boolean

            bGNetPlusEvent = False       ' Normal Mode
            ' A binary frame is recognised when GNetEvent has the GNetPlus bit or a query is
            ' running; the text flag below works the same way for STX.
            If (Me.GNetEvent And GNetEventConstants.GNetEvent_GNetPlus) <> 0 Then
                bGNetPlusEvent = True

            ElseIf (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNetPlus) <> 0 Then
                bGNetPlusEvent = True

            End If
            bGNetEvent = False       ' Normal Mode
            If (Me.GNetEvent And GNetEventConstants.GNetEvent_GNet) <> 0 Then
                bGNetEvent = True

            ElseIf (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet) <> 0 Then
                bGNetEvent = True
            End If

            If iDataLen > 0 Then
                ' Raw input copies are queued, not raised, because this code may be running on the
                ' receive thread.
                If (oMonitorType And CommMonitorTypeConstants.comMonitorRAW) <> 0 Then
                    Try
                        ReDim bMonitor(iDataLen - 1)
                        Array.Copy(bTmp, bMonitor, iDataLen)

                        Me.PostEvent(PostEventArgs.PostEventConstants.OnMonitorEvent, CommMonitorTypeConstants.comMonitorRAW, CommMonitorEventConstants.comEvInput, bMonitor)

                        bMonitor = Nothing

                    Catch ex As Exception
                        System.Diagnostics.Debug.Print("OnMonitro.RAW - " & ex.ToString)
                    End Try
                End If
            End If

            Dim iPos As Integer = 0

            ' Bytes come from oRxBuffer first, which holds the replayed bytes of a flushed frame,
            ' and then from the new read.
            Do While (iPos < iDataLen)
                bCanTake = True

                ' Once the pass-through buffer is full, further bytes are not stored there, and a
                ' comEventRxOver event is queued after the loop.
                If Not (m_oRxBuffer.Size < iBidBuffer) Then
                    bBuffFull = True
                    bCanTake = False
                End If

                ' Flushes a stale or CRC-failed frame. Its start byte goes to the pass-through
                ' buffer. The stored bytes are posted as OnGNetPlusError with the start byte in
                ' front, and also queued in oRxBuffer to be parsed again as plain input, so a real
                ' start byte hidden inside can open a new frame.
                If bUseBuffer Then
                    bUseBuffer = False
                    If Me.m_iReceiveAction <> OnReceivedConstants.OnReceived_None Then
                        Dim bGNetBuf As Byte()
                        Dim bBeginCode As Byte = GNET_SOH

                        If Me.m_iReceiveAction = OnReceivedConstants.OnReceived_STX Then bBeginCode = GNET_STX

                        If Not bBuffFull Then
                            m_oRxBuffer.Append(bBeginCode)
                        End If

                        bGNetBuf = Nothing
                        m_oGNetBuffer.Take(bGNetBuf)

                        If bGNetBuf IsNot Nothing Then
                            oRxBuffer.Append(bGNetBuf)

                            Dim iLength As Integer = bGNetBuf.Length
                            If iLength > 0 Then
                                Dim bBuf2() As Byte

                                ReDim bBuf2(iLength)
                                Array.Copy(bGNetBuf, 0, bBuf2, 1, iLength)
                                bBuf2(0) = bBeginCode

                                PostEvent(PostEventArgs.PostEventConstants.OnGNetPlusErrorEvent, 0, bBuf2)
                            End If
                        End If

                    End If
                    m_iReceiveAction = OnReceivedConstants.OnReceived_None
                End If

                If oRxBuffer.Size > 0 Then
                    oRxBuffer.Take(iTmp)
                Else
                    iTmp = bTmp(iPos)
                    iPos += 1
                End If

                ' With GNetEvent_None, every byte is copied to the pass-through buffer in addition
                ' to any frame parsing.
                If Me.GNetEvent = GNetEventConstants.GNetEvent_None Then
                    If bCanTake Then
                        m_oRxBuffer.Append(iTmp)
                        bCanTake = False
                    End If
                End If

                Select Case m_iReceiveAction
                    Case OnReceivedConstants.OnReceived_None
                        ' A start byte opens a frame only when its kind is enabled; otherwise it
                        ' is treated as a plain byte.
                        Select Case iTmp
                            Case GNET_SOH
                                If bGNetPlusEvent Then
                                    m_iReceiveAction = OnReceivedConstants.OnReceived_SOH

                                    m_oGNetBuffer.Clear()
                                End If

                            Case GNET_STX
                                If bGNetEvent Then
                                    m_iReceiveAction = OnReceivedConstants.OnReceived_STX

                                    m_oGNetBuffer.Clear()
                                End If

                        End Select

                        ' Only bytes that did not open a frame are stored in the pass-through
                        ' buffer.
                        If bCanTake Then
                            If m_iReceiveAction = OnReceivedConstants.OnReceived_None Then m_oRxBuffer.Append(iTmp)
                        End If

                    Case OnReceivedConstants.OnReceived_SOH
                        Dim bBuf As Byte() = Nothing

                        m_oGNetBuffer.Append(iTmp)
                        iGNetSize = m_oGNetBuffer.Size

                        ' Once address, function and length are in, the frame is complete at
                        ' length+5 bytes. For example, address 1, function ACK and length 0 is
                        ' done after 5 bytes, the last two being CRC high and low.
                        If iGNetSize > 2 Then     ' Length received
                            Dim iDataLength As Integer

                            iDataLength = m_oGNetBuffer.Buffer(GNETPACKAGE_LENGTH)
                            If Not (iGNetSize < (iDataLength + GNETPACKAGE_HEADER_SIZE)) Then
                                Dim iCRC As Integer

                                m_oGNetBuffer.CopyTo(bBuf)
                                iCRC = (CInt(bBuf(GNETPACKAGE_DATA + iDataLength)) << 8) + bBuf(iDataLength + GNETPACKAGE_DATA + 1)

                                ' The CRC is computed over all but the last two bytes and compared
                                ' with those two read high byte first.
                                If GNetPlusCRC16(bBuf, GNETPACKAGE_ADDR, iGNetSize - 2, CRC_PRESET) = iCRC Then

                                    ' Event frames are posted with their address and never count
                                    ' as a reply.
                                    If bBuf(GNETPACKAGE_FUNCTION) = Me.m_bGNetPlusEventCode Then
                                        Dim bEvent As Byte() = Nothing

                                        m_oGNetBuffer.GNetCopyTo(bEvent)
                                        PostEvent(PostEventArgs.PostEventConstants.OnGNetPlusEvent, CInt(bBuf(GNETPACKAGE_ADDR)), bEvent)
                                        bEvent = Nothing

                                    Else
                                        Dim bReplyWithoutQuery As Boolean = False

                                        ' Stored as the latest reply for QueryEx even when no
                                        ' query is running.
                                        With m_tGNetPlus
                                            Dim oPackageBuffer As GNetBuffer = .Package
                                            With oPackageBuffer
                                                .Clear()
                                                .Append(bBuf, 0, iGNetSize)
                                            End With

                                            .IsCheckSum = True
                                            .IsReceived = True
                                        End With

                                        ' Outside a query, the frame is offered to
                                        ' OnReplyWithoutQuery, raised right here on the parsing
                                        ' thread. If no handler sets Handled, the frame goes to
                                        ' the pass-through buffer with its SOH, provided there is
                                        ' room.
                                        If Not m_bIsQuerying Then
                                            Dim iReplyLength As Integer = iGNetSize
                                            Dim bReplyDatas As Byte() = Nothing

                                            If iReplyLength > GNETPACKAGE_HEADER_SIZE Then
                                                iReplyLength = (iReplyLength - GNETPACKAGE_HEADER_SIZE)
                                                ReDim bReplyDatas(iReplyLength - 1)
                                                Array.Copy(bBuf, GNETPACKAGE_DATA, bReplyDatas, 0, iReplyLength)
                                            Else
                                                iReplyLength = 0
                                            End If

                                            Dim oArgs As New OnReplyWithoutQueryArgs(bBuf(GNETPACKAGE_ADDR), bBuf(GNETPACKAGE_FUNCTION), bReplyDatas)
                                            Try
                                                RaiseEvent OnReplyWithoutQuery(Me, oArgs)
                                                bReplyWithoutQuery = oArgs.Handled
                                            Catch ex As Exception
                                                System.Diagnostics.Debug.Print("OnReplyWithoutQuery Error: " & ex.ToString)
                                            End Try

                                            If Not bReplyWithoutQuery Then
                                                With m_oRxBuffer
                                                    If .Size < iBidBuffer Then
                                                        .Append(GNET_SOH)
                                                        .Append(bBuf, 0, iGNetSize)
                                                    End If
                                                End With
                                            End If

                                            bReplyDatas = Nothing
                                        End If

                                        If iDataLength = 0 AndAlso bBuf(GNETPACKAGE_FUNCTION) = GNET_ACK Then
                                            '// ACK without data
                                            Me.m_bIsReplyWithoutData = True

                                        ElseIf (iDataLength = 1) AndAlso bBuf(GNETPACKAGE_FUNCTION) = GNET_NAK Then
                                            '// NAK with error code only
                                            Me.m_bIsReplyWithoutData = True
                                        End If

                                        ' Handled frames are also kept out of the reply list, and
                                        ' the list stops growing at 1024 frames.
                                        If Not bReplyWithoutQuery Then
                                            SyncLock m_oGNetPlusReplys
                                                If m_oGNetPlusReplys.Count < 1024 Then
                                                    m_oGNetPlusReplys.Add(New GNetBuffer(bBuf, GNETPACKAGE_ADDR, iGNetSize))
                                                End If
                                            End SyncLock
                                        End If
                                    End If

                                Else
                                    ' A CRC failure posts the frame with SOH in front and leaves
                                    ' the parser in the SOH state, so the flush step at the top of
                                    ' the loop replays the frame.
                                    ReDim bBuf(iGNetSize)
                                    m_oGNetBuffer.GNetCopyTo(bBuf, 1)
                                    bBuf(0) = GNET_SOH

                                    PostEvent(PostEventArgs.PostEventConstants.OnGNetPlusErrorEvent, 0, bBuf)

                                    System.Diagnostics.Debug.Print("CRC Error: " & BitConverter.ToString(bBuf).Replace("-", ""))

                                    bBuf = Nothing

                                    bUseBuffer = True
                                End If

                                ' The monitor copy has SOH restored and is sent for good and bad
                                ' frames alike.
                                If (oMonitorType And CommMonitorTypeConstants.comMonitorGNetPlus) <> 0 Then
                                    ReDim bMonitor(iGNetSize)
                                    m_oGNetBuffer.CopyTo(bMonitor, 1)
                                    bMonitor(0) = GNET_SOH

                                    PostEvent(PostEventArgs.PostEventConstants.OnMonitorEvent, CommMonitorTypeConstants.comMonitorGNetPlus, CommMonitorEventConstants.comEvInput, bMonitor)
                                    bMonitor = Nothing
                                End If

                                ' After a good frame the parser returns to idle; after a bad one,
                                ' the flush step does that.
                                If Not bUseBuffer Then
                                    m_oGNetBuffer.Clear()
                                    m_iReceiveAction = OnReceivedConstants.OnReceived_None

                                End If

                            ElseIf m_oGNetBuffer.Buffer(1) <> m_bGNetPlusEventCode Then
                                ' While a reply is still arriving, its bytes keep restarting the
                                ' query timer, unless the frame carries the event code.
                                m_oQueryTimeout.Reset()
                            End If
                        End If

                    Case OnReceivedConstants.OnReceived_STX
                        iGNetSize = m_oGNetBuffer.Size

                        Select Case iTmp
                            ' An SOH inside a text frame drops the text collected so far and opens
                            ' a binary frame.
                            Case GNET_SOH
                                m_iReceiveAction = OnReceivedConstants.OnReceived_SOH

                                m_oGNetBuffer.Clear()

                            ' A second STX reports the partial text as OnGNetError and starts a
                            ' new text frame.
                            Case GNET_STX
                                Dim bTmp2() As Byte

                                ReDim bTmp2(iGNetSize)
                                m_oGNetBuffer.GNetCopyTo(bTmp2, 1)
                                bTmp2(0) = GNET_STX
                                PostEvent(PostEventArgs.PostEventConstants.OnGNetErrorEvent, 0, bTmp2)

                                m_oGNetBuffer.Clear()

                                bTmp2 = Nothing

                            ' CR completes the text frame; the package is rebuilt from the
                            ' collected bytes.
                            Case GNET_CR
                                m_tGNet.Package.Clear()
                                If m_tGNet.IsCheckSum Then

                                    m_tGNet.IsCheckSum = False

                                    ' Checksum mode reads the last two characters as a hex number
                                    ' and compares it with the byte sum of the rest. For "AB83"
                                    ' the digits give 0x83, and 0x41+0x42 is also 0x83, so
                                    ' IsCheckSum becomes True and the package keeps "AB". Fewer
                                    ' than three characters leave the package empty.
                                    If iGNetSize > 2 Then
                                        Dim sz As String = "&H" & Chr(m_oGNetBuffer.Buffer(iGNetSize - 2)) & Chr(m_oGNetBuffer.Buffer(iGNetSize - 1))
                                        If IsNumeric(sz) Then
                                            Dim bResult As Byte

                                            bResult = CByte(sz)
                                            If bResult = GNetCheckSum(m_oGNetBuffer.Buffer, GNETPACKAGE_ADDR, iGNetSize - 2) Then
                                                m_tGNet.IsCheckSum = True
                                            End If
                                        End If
                                        m_tGNet.Package.Append(m_oGNetBuffer.Buffer, 0, iGNetSize - 2)

                                    End If
                                Else
                                    m_tGNet.Package.Append(m_oGNetBuffer.Buffer, 0, iGNetSize)
                                End If

                                ' Posted as OnGNetEvent only when no SendGNetCMD is waiting, so a
                                ' command's reply is not reported twice.
                                If (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet) = 0 Then
                                    Dim szEvent As String = Nothing

                                    If m_oGNetBuffer.CopyTo(szEvent) <> 0 Then
                                        PostEvent(PostEventArgs.PostEventConstants.OnGNetEvent, szEvent)
                                    End If
                                End If
                                If (oMonitorType And CommMonitorTypeConstants.comMonitorGNet) <> 0 Then
                                    ReDim bMonitor(iGNetSize + 1)
                                    m_oGNetBuffer.CopyTo(bMonitor, 1)
                                    bMonitor(0) = GNET_STX
                                    bMonitor(UBound(bMonitor)) = GNET_CR
                                    PostEvent(PostEventArgs.PostEventConstants.OnMonitorEvent, CommMonitorTypeConstants.comMonitorGNet, CommMonitorEventConstants.comEvInput, bMonitor)
                                    bMonitor = Nothing
                                End If

                                m_oGNetBuffer.Clear()

                                ' Set after the package is filled, because SendGNetCMD copies the
                                ' package as soon as it sees this flag.
                                m_tGNet.IsReceived = True    ' Ready to Reply Data.

                                m_iReceiveAction = OnReceivedConstants.OnReceived_None

                            Case Else
                                m_oGNetBuffer.Append(iTmp)
                                ' Restarts SendGNetCMD's timer on every text byte.
                                m_oSendGNetCmdTimeout.Reset()

                        End Select

                End Select

            Loop

            ' Events are queued after the whole read is parsed: one overflow notice, and
            ' comEvReceive when the pass-through buffer holds at least RThreshold bytes.
            If bBuffFull Then PostEvent(PostEventArgs.PostEventConstants.OnCommEvent, CInt(IMSComm.CommEventConstants.comEventRxOver))
            If m_iRThreshold > 0 AndAlso Not (m_oRxBuffer.Size < m_iRThreshold) Then PostEvent(PostEventArgs.PostEventConstants.OnCommEvent, CInt(IMSComm.CommEventConstants.comEvReceive))

            bTmp = Nothing

            ' This stamp drives the stale-frame flush at the start of the next read.
            m_iLastReceivedTicks = Environment.TickCount
        End If
    End Sub

#End Region

#Region "CYTEREN.GfxMgr.CommMgr.Protected PostEvent"

    ''' <summary>
    ''' Events waiting to be raised on the message window's thread; it is emptied whenever the port
    ''' is opened or closed.
    ''' </summary>
    Private m_oPostEventList As New List(Of PostEventArgs)

    ''' <summary>
    ''' Queues an event under the list lock and posts the wake-up message only when the list was
    ''' empty. That way one message drains a whole burst of events, and the timer covers the rest.
    ''' </summary>
    Private Sub PostEvent(ByVal iEvent As PostEventArgs.PostEventConstants, ByVal iEventParam As Integer, ByVal iEventParamEx As Integer, ByVal szEventParam As String, ByVal bEventParams As Byte())
        SyncLock m_oPostEventList
            With m_oPostEventList
                .Add(New PostEventArgs(iEvent, iEventParam, iEventParamEx, szEventParam, bEventParams))

                If Not (.Count > 1) Then
                    Me.sendGNetPostEvent()
                End If
            End With
        End SyncLock
    End Sub

    ''' <summary>
    ''' Posts message &amp;H402 to the message window when events are waiting; WindowProc then
    ''' drains the list on the window's thread.
    ''' </summary>
    Private Sub sendGNetPostEvent()
        Dim oMsg As System.Windows.Forms.Message = Nothing

        SyncLock m_oPostEventList
            If m_oPostEventList.Count > 0 Then
                oMsg.HWnd = CType(m_oWinMsg.hWnd, IntPtr)
                oMsg.Msg = &H402

                m_oWinMsg.PostMessage(oMsg)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The shorter overloads fill unused parameters with -1 or Nothing.
    ''' </summary>
    Private Sub PostEvent(ByVal iEvent As PostEventArgs.PostEventConstants, ByVal iEventParam As Integer, ByVal szEventParam As String)
        PostEvent(iEvent, iEventParam, -1, szEventParam, Nothing)
    End Sub

    Private Sub PostEvent(ByVal iEvent As PostEventArgs.PostEventConstants, ByVal iEventParam As Integer)
        PostEvent(iEvent, iEventParam, -1, Nothing, Nothing)
    End Sub

    Private Sub PostEvent(ByVal iEvent As PostEventArgs.PostEventConstants, ByVal szEventParam As String)
        PostEvent(iEvent, -1, -1, szEventParam, Nothing)
    End Sub

    Private Sub PostEvent(ByVal iEvent As PostEventArgs.PostEventConstants, ByVal iEventParam As Integer, ByVal bEventParams As Byte())
        PostEvent(iEvent, iEventParam, -1, Nothing, bEventParams)
    End Sub

    Private Sub PostEvent(ByVal iEvent As PostEventArgs.PostEventConstants, ByVal iEventParam As Integer, ByVal iEventParamEx As Integer, ByVal bEventParams As Byte())
        PostEvent(iEvent, iEventParam, iEventParamEx, Nothing, bEventParams)
    End Sub

#End Region

#Region "CYTEREN.GfxMgr.CommMgr.GNet Protected CheckSum, Polling"

    ''' <summary>
    ''' Byte sum modulo 256 of iLength bytes from iOffset; -1, or a length past the end, means up to
    ''' the end of the array. Bytes 0x41 and 0x42 give 0x83.
    ''' </summary>
    Private Function GNetCheckSum(ByVal bBuffer As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer) As Byte
        Dim iSum As Integer = 0

        Dim iSize As Integer = bBuffer.Length - iOffset

        If (iLength = -1) OrElse (iLength > iSize) Then iLength = iSize

        For iIndex As Integer = iOffset To iOffset + iLength - 1 Step 1
            iSum = (iSum + bBuffer(iIndex)) And &HFF
        Next

        Return CByte(iSum)
    End Function

    ''' <summary>
    ''' Queries function 0 at bAddress. It returns -1 when the query fails, otherwise the reply read
    ''' as an integer, or 0 when there is no reply data. It also records the device's chunk limit.
    ''' </summary>
    Public Function Polling(ByVal bAddress As Byte) As Integer
        Polling = -1

        If QueryEx(bAddress, 0) Then
            Polling = 0

            Dim iDataLength As Integer = GNETPLUS_PACKAGE_DEFALUT_DATA_SIZE

            Dim bReply As Byte()
            bReply = Nothing
            If GetReplyValue(bReply) Then
                If (bReply IsNot Nothing) AndAlso (bReply.Length > 0) Then
                    Dim iReplyLength As Integer = bReply.Length
                    ' Short replies are padded with zeros to four bytes and read low byte first.
                    ' The reply 05 40 gives &H4005 = 16389, and its second byte, 64, becomes the
                    ' chunk limit.
                    If bReply.Length < 4 Then
                        ReDim Preserve bReply(3)
                    End If
                    Polling = BitConverter.ToInt32(bReply, 0)
                    If iReplyLength >= 2 Then
                        iDataLength = bReply(1)
                    End If
                End If
            End If

            ' Set directly, so the 16 to 255 clamp of MaxPackageDataSize does not apply here.
            m_iMaxPackageDataSize = iDataLength

        End If

    End Function

    ''' <summary>
    ''' Clamps to 16..255: a value of 10 becomes 16, and 300 becomes 255.
    ''' </summary>
    Public Property MaxPackageDataSize() As Integer
        Get
            Return m_iMaxPackageDataSize
        End Get
        Set(value As Integer)

            If (value <= GNETPLUS_PACKAGE_MIN_DATA_SIZE) Then
                value = GNETPLUS_PACKAGE_MIN_DATA_SIZE
            ElseIf (value > GNETPLUS_PACKAGE_MAX_DATA_SIZE) Then
                value = GNETPLUS_PACKAGE_MAX_DATA_SIZE
            End If

            m_iMaxPackageDataSize = value
        End Set
    End Property
#End Region

#End Region

#Region "GNetPlus Functions"

    ''' <summary>
    ''' Sends function 1. A single trailing zero byte is dropped, and the rest is decoded with
    ''' Encoding.Default. It returns Nothing on failure or an empty reply.
    ''' </summary>
    Public Function GetVersion() As String
        Dim Value As String = Nothing

        If Query(&H1) Then
            Dim oVersion() As Byte = Nothing

            If GetReplyValue(oVersion) Then
                Dim iLength As Integer

                iLength = 0
                If oVersion IsNot Nothing Then iLength = oVersion.Length

                If iLength > 0 AndAlso oVersion(iLength - 1) = 0 Then iLength -= 1

                If iLength > 0 Then Value = System.Text.Encoding.Default.GetString(oVersion, 0, iLength)
            End If
        End If

        Return Value
    End Function

    ''' <summary>
    ''' True only when a non-empty version string came back.
    ''' </summary>
    Public Function GetVersion(ByRef szVersion As String) As Boolean
        szVersion = Me.GetVersion
        Return (szVersion IsNot Nothing) AndAlso (szVersion.Length > 0)
    End Function

    ''' <summary>
    ''' Sends function 2 with the new address. It succeeds only if the ACK reply came from the new
    ''' address, since QueryEx copies the reply address into CurrentAddress.
    ''' </summary>
    Public Function SetSlaveAddress(ByVal bCurrentAddress As Byte, ByVal bNewAddress As Byte) As Boolean
        Dim Value As Boolean = False

        If QueryEx(bCurrentAddress, 2, bNewAddress) Then
            If (Me.CurrentAddress = bNewAddress) Then Value = True
        End If

        Return Value
    End Function

    Public Function SetSlaveAddress(ByVal bNewAddress As Byte) As Boolean
        Return SetSlaveAddress(Me.CurrentAddress, bNewAddress)
    End Function

    ''' <summary>
    ''' Parameters are the new address followed by the serial number high byte first (after the
    ''' reverse on a little-endian host): serial &amp;H01020304 gives new address, 01, 02, 03, 04.
    ''' </summary>
    Public Function SetSlaveAddress(ByVal bCurrentAddress As Byte, ByVal bNewAddress As Byte, ByVal iSlaveSerialNumber As Integer) As Boolean
        Dim bParams(4) As Byte

        bParams(0) = bNewAddress
        Dim bTmp As Byte() = BitConverter.GetBytes(iSlaveSerialNumber)
        Array.Reverse(bTmp)
        Array.Copy(bTmp, 0, bParams, 1, bTmp.Length)

        Dim Value As Boolean

        If QueryEx(bCurrentAddress, 2, bParams) Then
            If (Me.CurrentAddress = bNewAddress) Then Value = True
        End If

        Return Value
    End Function

    Public Function SetSlaveAddress(ByVal bNewAddress As Byte, ByVal iSlaveSerialNumber As Integer) As Boolean
        Return SetSlaveAddress(Me.CurrentAddress, bNewAddress, iSlaveSerialNumber)
    End Function

    ''' <summary>
    ''' Sends function 3 with the password bytes; the string overload encodes with m_oEncoding.
    ''' </summary>
    Public Function Login(ByVal bPasswords() As Byte) As Boolean
        Return Query(3, bPasswords)
    End Function

    Public Function Login(ByVal szPassword As String) As Boolean
        Return Login(m_oEncoding.GetBytes(szPassword))
    End Function

    Public Function Logoff() As Boolean
        Return Query(4)
    End Function

    Public Function SetPassword(ByVal bPasswords() As Byte) As Boolean
        Return Query(5, bPasswords)
    End Function

    Public Function SetPassword(ByVal szPassword As String) As Boolean
        Return SetPassword(m_oEncoding.GetBytes(szPassword))
    End Function

    ''' <summary>
    ''' Reads the hex digits as decimal: &amp;H59 gives "59", that is 59. A value with a digit above
    ''' 9, such as &amp;H5A, fails to parse and gives -1.
    ''' </summary>
    Private Function BCDToValue(ByVal iBCDValue As Integer) As Integer
        Dim iValue As Integer = 0
        If Not Integer.TryParse(iBCDValue.ToString("X"), iValue) Then
            iValue = -1
        End If
        Return iValue
    End Function

    ''' <summary>
    ''' Reads the decimal digits as hex: 59 becomes &amp;H59, that is 89. A negative value fails to
    ''' parse and gives -1.
    ''' </summary>
    Private Function ValueToBCD(ByVal iValue As Integer) As Integer
        Dim iBCDValue As Integer = 0
        If Not Integer.TryParse(CStr(iValue), Globalization.NumberStyles.HexNumber, Nothing, iBCDValue) Then
            iBCDValue = -1
        End If
        Return iBCDValue
    End Function

    ''' <summary>
    ''' Sends function 7 with seven BCD bytes, seconds first and the year as an offset from 2000; a
    ''' minute of 45 is sent as &amp;H45. Years outside 2000..2099 send nothing and set
    ''' IDS_GNET_ERR_OUTOFSIZE.
    ''' </summary>
    Public Function SetDateTime(ByVal dtDateAndTime As Date) As Boolean
        Dim Value As Boolean = False
        Dim iYear As Integer = Year(dtDateAndTime)

        Select Case iYear
            Case 2000 To 2099
                Dim bDateTime(6) As Byte

                bDateTime(GNETTIME_YEAR) = CByte(ValueToBCD(iYear - 2000))
                bDateTime(GNETTIME_MONTH) = CByte(ValueToBCD(Month(dtDateAndTime)))
                bDateTime(GNETTIME_DAY) = CByte(ValueToBCD(Day(dtDateAndTime)))
                bDateTime(GNETTIME_DAYOFWEEK) = CByte(ValueToBCD(Weekday(dtDateAndTime))) ' vbSunday
                bDateTime(GNETTIME_HOUR) = CByte(ValueToBCD(Hour(dtDateAndTime)))
                bDateTime(GNETTIME_MINUTE) = CByte(ValueToBCD(Minute(dtDateAndTime)))
                bDateTime(GNETTIME_SECOND) = CByte(ValueToBCD(Second(dtDateAndTime)))

                If Query(7, bDateTime) Then
                    Value = True
                End If

            Case Else
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
        End Select

        Return Value
    End Function

    ''' <summary>
    ''' Returns the default Date value when the read fails.
    ''' </summary>
    Public Function GetDateTime() As Date
        Dim dtDateTime As Date = Nothing

        GetDateTime(dtDateTime)

        Return dtDateTime
    End Function

    ''' <summary>
    ''' Sends function 8 and decodes seven BCD bytes. The weekday byte is ignored, and the year byte
    ''' is added to 2000.
    ''' </summary>
    Public Function GetDateTime(ByRef dtDateTime As Date) As Boolean
        Dim dtValue As Date
        Dim bResult As Boolean = False

        dtValue = Date.MinValue
        If Query(8) Then
            Dim bDateTime(6) As Byte

            If GetReplyValue(bDateTime) Then
                dtValue = New Date(BCDToValue(bDateTime(GNETTIME_YEAR)) + 2000,
                    BCDToValue(bDateTime(GNETTIME_MONTH)),
                    BCDToValue(bDateTime(GNETTIME_DAY)),
                    BCDToValue(bDateTime(GNETTIME_HOUR)),
                    BCDToValue(bDateTime(GNETTIME_MINUTE)),
                    BCDToValue(bDateTime(GNETTIME_SECOND)))
                bResult = True
            End If
        End If

        dtDateTime = dtValue

        Return bResult
    End Function

    ''' <summary>
    ''' Reads iLength bytes from iAddress into Value starting at iOffset, using function 9 with a
    ''' request of address high, address low and chunk length. A null Value with a positive length
    ''' is allocated as offset plus length bytes, and a length of 0 or less means all of Value. It
    ''' stops at the first failed chunk.
    ''' </summary>
    Public Function GetRegister(ByVal iAddress As Integer,
                                ByVal iLength As Integer,
                                ByRef Value() As Byte,
                                ByVal iOffset As Integer) As Boolean
        Dim bResult As Boolean = False

        If iOffset < 0 Then iOffset = 0
        If Value IsNot Nothing Then
            If iLength <= 0 Then iLength = Value.Length
            If CInt(iOffset + iLength) > Value.Length Then iLength = CInt(Value.Length - iOffset)
        Else
            If iLength > 0 Then
                ReDim Value(iOffset + iLength - 1)
            End If

        End If

        If iLength > 0 Then
            Dim iDataSize As Integer
            Dim bData(2) As Byte

            bResult = True      '//  Initialize

            iDataSize = m_iMaxPackageDataSize
            If iDataSize > GNETPLUS_PACKAGE_MAX_DATA_SIZE Then
                iDataSize = GNETPLUS_PACKAGE_MAX_DATA_SIZE
            ElseIf iDataSize < 1 Then
                iDataSize = GNETPLUS_PACKAGE_DEFALUT_DATA_SIZE
            End If

            Dim i As Integer
            Dim iLengthTmp As Integer
            Dim iPackmentAddr As Integer

            ' Chunks follow the chunk limit: 600 bytes with a limit of 255 go as 255, 255 and 90
            ' bytes, at iAddress, iAddress+255 and iAddress+510.
            For i = 0 To iLength - 1 Step iDataSize
                iLengthTmp = (iLength - i)
                If iLengthTmp > iDataSize Then iLengthTmp = iDataSize

                iPackmentAddr = iAddress + i

                bData(0) = CByte((iPackmentAddr >> 8) And GNETPLUS_PACKAGE_MAX_DATA_SIZE)   '0xFF
                bData(1) = CByte(iPackmentAddr And GNETPLUS_PACKAGE_MAX_DATA_SIZE)          '0xFF
                bData(2) = CByte(iLengthTmp And GNETPLUS_PACKAGE_MAX_DATA_SIZE)             '0xFF

                bResult = Query(9, bData)
                If bResult Then
                    bResult = GetReplyValue(Value, iLengthTmp, iOffset + i)
                End If

                If Not bResult Then
                    Exit For
                End If

            Next

            ' On full success the assembled data replaces both reply stores, so later
            ' GetReplyValue and GetReplyValues calls see every chunk, not only the last.
            If bResult Then
                Me.m_oGNetPlusReply.Clear()
                m_oGNetPlusReply.Append(Value)

                SyncLock m_oGNetPlusReplys
                    m_oGNetPlusReplys.Clear()
                    m_oGNetPlusReplys.Add(New GNetBuffer(Value))
                End SyncLock
            End If

        Else
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE

        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Len gives the size of the value type: 1 byte here, and 2, 4 and 8 in the overloads below.
    ''' Results are decoded in BitConverter's machine byte order.
    ''' </summary>
    Public Function GetRegister(ByVal iAddress As Integer, ByRef Value As Byte) As Boolean
        Dim bTmp() As Byte
        Dim bResult As Boolean
        Dim iLength As Integer

        iLength = Len(Value)        '#Byte
        ReDim bTmp(iLength - 1)
        bResult = GetRegister(iAddress, iLength, bTmp, 0)
        If bResult Then
            Value = bTmp(0)
        End If

        Return bResult
    End Function

    Public Function GetRegister(ByVal iAddress As Integer, ByRef Value As Short) As Boolean
        Dim bTmp() As Byte
        Dim bResult As Boolean
        Dim iLength As Integer

        iLength = Len(Value)        '#Int16
        ReDim bTmp(iLength - 1)
        bResult = GetRegister(iAddress, iLength, bTmp, 0)
        If bResult Then
            Value = BitConverter.ToInt16(bTmp, 0)
        End If

        Return bResult
    End Function

    Public Function GetRegister(ByVal iAddress As Integer,
                                ByRef Value As Integer) As Boolean
        Dim bTmp() As Byte
        Dim bResult As Boolean
        Dim iLength As Integer

        iLength = Len(Value)        '#Int32
        ReDim bTmp(iLength - 1)

        bResult = GetRegister(iAddress, iLength, bTmp, 0)

        If bResult Then
            Value = BitConverter.ToInt32(bTmp, 0)
        End If

        Return bResult
    End Function

    Public Function GetRegister(ByVal iAddress As Integer, ByRef Value As Long) As Boolean
        Dim bTmp() As Byte
        Dim bResult As Boolean
        Dim iLength As Integer

        iLength = Len(Value)        '#Int64
        ReDim bTmp(iLength - 1)

        bResult = GetRegister(iAddress, iLength, bTmp, 0)

        If bResult Then
            Value = BitConverter.ToInt64(bTmp, 0)
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Decodes the bytes with m_oEncoding. Value is Nothing when iLength is 0 or less or the read
    ''' fails.
    ''' </summary>
    Public Function GetRegister(ByVal iAddress As Integer,
                                ByVal iLength As Integer,
                                ByRef Value As String) As Boolean
        Dim bTmp() As Byte
        Dim bResult As Boolean = False

        Value = Nothing     '// Clear Start

        If iLength > 0 Then
            ReDim bTmp(iLength - 1)
            bResult = GetRegister(iAddress, iLength, bTmp, 0)

            If bResult Then
                Value = m_oEncoding.GetString(bTmp)
            End If

        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Writes iLength bytes of Value from iOffset, in chunks sent with function 10 as address high,
    ''' address low, then data. A length of 0 or less means all of Value; it stops at the first
    ''' rejected chunk.
    ''' </summary>
    Public Function SetRegister(ByVal iAddress As Integer,
                                ByVal iLength As Integer,
                                ByVal Value() As Byte,
                                ByVal iOffset As Integer) As Boolean
        Dim bResult As Boolean = False

        If iOffset < 0 Then iOffset = 0
        If Value IsNot Nothing Then
            If iLength <= 0 Then iLength = Value.Length
            If CInt(iOffset + iLength) > Value.Length Then iLength = CInt(Value.Length - iOffset)
        Else
            iLength = 0
        End If

        If iLength > 0 Then
            bResult = True      'Initialize Value
            Dim iDataLength As Integer

            iDataLength = Me.m_iMaxPackageDataSize
            ' Chunks are at most 253 bytes, so the two address bytes plus data fit the one-byte
            ' length: 300 bytes go as 253 then 47.
            If iDataLength > GNETPLUS_PACKAGE_MAX_DATA_SIZE - 2 Then
                iDataLength = GNETPLUS_PACKAGE_MAX_DATA_SIZE - 2
            ElseIf iDataLength < 1 Then
                iDataLength = GNETPLUS_PACKAGE_DEFALUT_DATA_SIZE
            End If

            Dim bData As Byte() = Nothing

            Dim iPackmentAddr As Integer
            Dim iLengthTmp As Integer

            For iOffsetTmp As Integer = 0 To iLength - 1 Step iDataLength
                iLengthTmp = (iLength - iOffsetTmp)
                If iLengthTmp > iDataLength Then iLengthTmp = iDataLength

                iPackmentAddr = iAddress + iOffsetTmp

                ' The parameter array is reallocated only when the chunk size changes; otherwise
                ' it is cleared and reused.
                If (bData Is Nothing) OrElse (2 + iLengthTmp <> bData.Length) Then
                    ReDim bData(1 + iLengthTmp)
                Else
                    Array.Clear(bData, 0, bData.Length)
                End If

                bData(0) = CByte((iPackmentAddr >> 8) And GNETPLUS_PACKAGE_MAX_DATA_SIZE)   '0xFF
                bData(1) = CByte(iPackmentAddr And GNETPLUS_PACKAGE_MAX_DATA_SIZE)          '0xFF

                Array.Copy(Value, iOffset + iOffsetTmp, bData, 2, iLengthTmp)

                bResult = Query(10, bData)
                If Not bResult Then
                    Exit For
                End If

            Next

        Else
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Single values go through the array overload in BitConverter's machine byte order, using the
    ''' whole array as the length.
    ''' </summary>
    Public Function SetRegister(ByVal iAddress As Integer, ByVal Value As Byte) As Boolean
        Dim bTmp() As Byte
        bTmp = New Byte() {Value}
        Return SetRegister(iAddress, -1, bTmp, 0)
    End Function

    Public Function SetRegister(ByVal iAddress As Integer, ByVal Value As Int16) As Boolean
        Dim bTmp() As Byte

        bTmp = BitConverter.GetBytes(Value)
        Return SetRegister(iAddress, -1, bTmp, 0)
    End Function

    Public Function SetRegister(ByVal iAddress As Integer, ByVal Value As Int32) As Boolean
        Dim bTmp() As Byte

        bTmp = BitConverter.GetBytes(Value)
        Return SetRegister(iAddress, -1, bTmp, 0)
    End Function

    Public Function SetRegister(ByVal iAddress As Integer, ByVal Value As Int64) As Boolean
        Dim bTmp() As Byte

        bTmp = BitConverter.GetBytes(Value)
        Return SetRegister(iAddress, -1, bTmp, 0)
    End Function

    ''' <summary>
    ''' An iLength larger than the encoded text is clipped to it; 0 or less writes the whole text.
    ''' </summary>
    Public Function SetRegister(ByVal iAddress As Integer,
                                ByVal iLength As Integer,
                                ByVal Value As String) As Boolean
        Dim bTmp() As Byte

        bTmp = m_oEncoding.GetBytes(Value)
        Return SetRegister(iAddress, iLength, bTmp, 0)
    End Function

    Public Function SetRegister(ByVal iAddress As Integer,
                                ByVal Value As String) As Boolean
        Dim bTmp() As Byte

        bTmp = m_oEncoding.GetBytes(Value)
        Return SetRegister(iAddress, -1, bTmp, 0)
    End Function

    ''' <summary>
    ''' Sends function &amp;HB. The reply is reversed, since it arrives high byte first, then padded
    ''' to four bytes: 01 2C gives 300. It returns -1 on failure or an empty reply.
    ''' </summary>
    Public Function GetRecordCount() As Integer
        Dim Value As Integer

        Value = -1

        If Query(&HB) Then
            Dim oRecordCount() As Byte = Nothing

            If Me.GetReplyValue(oRecordCount) Then
                If (oRecordCount IsNot Nothing) AndAlso (oRecordCount.Length > 0) Then
                    Array.Reverse(oRecordCount, 0, oRecordCount.Length)
                    If oRecordCount.Length < 4 Then
                        ReDim Preserve oRecordCount(3)
                    End If
                    Value = BitConverter.ToInt32(oRecordCount, 0)

                End If
            End If
        End If

        Return Value
    End Function

    Public Function GetFirstRecord() As Boolean
        Return Query(&HC)
    End Function

    ''' <summary>
    ''' The reply text is read with GetReplyValue only when the query succeeded; otherwise Value
    ''' keeps what the caller passed.
    ''' </summary>
    Public Function GetFirstRecord(ByRef Value As String) As Boolean
        Dim bReturn As Boolean = Query(&HC)

        If bReturn Then
            GetReplyValue(Value)
        End If

        Return bReturn
    End Function

    Public Function GetFirstRecord(ByRef Value As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Dim bReturn As Boolean = Query(&HC)

        If bReturn Then
            GetReplyValue(Value, iLength, iOffset)
        End If

        Return bReturn
    End Function

    Public Function GetNextRecord() As Boolean
        Return Query(&HD)
    End Function

    Public Function GetNextRecord(ByRef Value As String) As Boolean
        Dim bReturn As Boolean = Query(&HD)
        If bReturn Then
            GetReplyValue(Value)
        End If

        Return bReturn
    End Function

    Public Function GetNextRecord(ByRef Value As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Dim bReturn As Boolean = Query(&HD)
        If bReturn Then
            GetReplyValue(Value, iLength, iOffset)
        End If

        Return bReturn
    End Function

    Public Function EraseRecords() As Boolean
        Return Query(&HE)
    End Function

    Public Function RecoverRecords() As Boolean
        Return Query(&H10)
    End Function

    Public Function AddRecord(ByVal Value As String) As Boolean
        Return AddRecord(m_oEncoding.GetBytes(Value))
    End Function

    ''' <summary>
    ''' Sends function &amp;HF with the given slice, using Query's iLength and iOffset rules.
    ''' </summary>
    Public Function AddRecord(ByVal Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Return Query(&HF, Value, iLength, iOffset)
    End Function

    Public Function Reset() As Boolean
        Return Query(&H1E)
    End Function

    Public Function GoToISP() As Boolean
        Return Query(&H1F)
    End Function

#Region "New Func for CheckLostByte"

    ''' <summary>
    ''' Keeps bResult as given. Only when it is False and no error code is set yet does it check the
    ''' last binary reply, and it reports IDS_GNET_ERR_LOSTBYTE if that package says a byte was
    ''' lost.
    ''' </summary>
    Private Function m_bCheckLostByte(ByVal bResult As Boolean) As Boolean
        If Not bResult AndAlso m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK Then
            If m_tGNetPlus.Package.IsLostByte Then
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_LOSTBYTE
            End If
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Recomputes LastErrorCode from one stored reply: OK or LOSTBYTE for an ACK, the NAK error
    ''' code cut to ErrorCodeLength bytes as the query does, UNKNOWN otherwise.
    ''' </summary>
    Private Function m_bCheckLostByte(ByVal oGNetBuffer As GNetBuffer, ByVal bResult As Boolean) As Boolean
        With oGNetBuffer
            m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK
            Select Case .Buffer(GNETPACKAGE_FUNCTION)
                Case GNET_ACK

                    If .IsLostByte Then
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_LOSTBYTE
                    End If

                Case GNET_NAK
                    Dim iError As Integer
                    .GNetCopyTo(iError)
                    iError = iError And m_iErrorCodeMask
                    m_iGNetErrorCode = CType(iError, GNetErrorConstants)

                Case Else
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN

            End Select

        End With

        Return bResult
    End Function

#End Region

    ''' <summary>
    ''' Default used by QueryEx when its iWaitMultipleReplyTimeout argument is negative; 0 turns the
    ''' extra wait off.
    ''' </summary>
    Private m_iWaitMultipleReplyTimeout As Integer = 0

    Public Property WaitMultipleReplyTimeout() As Integer
        Get
            Return Me.m_iWaitMultipleReplyTimeout
        End Get
        Set(value As Integer)
            m_iWaitMultipleReplyTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Counts the frames collected by the last query, or the single entry a successful GetRegister
    ''' leaves.
    ''' </summary>
    Public Function GetReplyValuesCount() As Integer
        Return m_oGNetPlusReplys.Count
    End Function

    Public Function GetReplyValuesSize(ByVal iIndex As Integer) As Integer
        Return m_oGNetPlusReplys(iIndex).GetDataSize()
    End Function

    Friend Function GetReplyValues() As List(Of GNetBuffer)
        Return m_oGNetPlusReplys
    End Function

    ''' <summary>
    ''' Reads stored reply iIndex; an index outside the list throws from List.Item. It returns
    ''' whether data was copied, recomputes LastErrorCode from that reply, and sets bReplyCode to
    ''' the reply's function code, such as ACK or NAK.
    ''' </summary>
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Byte) As Boolean
        Dim bResult As Boolean = False
        bReplyCode = 0

        Dim oReply As GNetBuffer = m_oGNetPlusReplys.Item(iIndex)
        If oReply IsNot Nothing Then
            bResult = m_bCheckLostByte(oReply, oReply.GNetCopyTo(Value) <> 0)
            bReplyCode = oReply.Buffer(GNETPACKAGE_FUNCTION)
        End If

        Return bResult
    End Function

    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Byte) As Boolean
        Dim bResult As Boolean = False

        Dim oReply As GNetBuffer = m_oGNetPlusReplys.Item(iIndex)
        If oReply IsNot Nothing Then bResult = m_bCheckLostByte(oReply, oReply.GNetCopyTo(Value) <> 0)

        Return bResult
    End Function

    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Dim bResult As Boolean = False
        bReplyCode = 0

        Dim oReply As GNetBuffer = m_oGNetPlusReplys.Item(iIndex)
        If oReply IsNot Nothing Then
            bResult = m_bCheckLostByte(oReply, oReply.GNetCopyTo(Value, iOffset, iLength) <> 0)
            bReplyCode = oReply.Buffer(GNETPACKAGE_FUNCTION)
        End If

        Return bResult
    End Function

    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Dim bResult As Boolean = False

        Dim oReply As GNetBuffer = m_oGNetPlusReplys.Item(iIndex)
        If oReply IsNot Nothing Then bResult = m_bCheckLostByte(oReply, oReply.GNetCopyTo(Value, iOffset, iLength) <> 0)

        Return bResult
    End Function

    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Int16) As Boolean
        Dim bResult As Boolean = False
        bReplyCode = 0

        Dim oReply As GNetBuffer = m_oGNetPlusReplys.Item(iIndex)
        If oReply IsNot Nothing Then
            bResult = m_bCheckLostByte(oReply, oReply.GNetCopyTo(Value) <> 0)
            bReplyCode = oReply.Buffer(GNETPACKAGE_FUNCTION)
        End If

        Return bResult
    End Function

    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Int16) As Boolean
        Dim bResult As Boolean = False

        Dim oReply As GNetBuffer = m_oGNetPlusReplys.Item(iIndex)
        If oReply IsNot Nothing Then bResult = m_bCheckLostByte(oReply, oReply.GNetCopyTo(Value) <> 0)

        Return bResult
    End Function

    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Int32) As Boolean
        Dim bResult As Boolean = False
        bReplyCode = 0

        Dim oReply As GNetBuffer = m_oGNetPlusReplys.Item(iIndex)
        If oReply IsNot Nothing Then
            bResult = m_bCheckLostByte(oReply, oReply.GNetCopyTo(Value) <> 0)
            bReplyCode = oReply.Buffer(GNETPACKAGE_FUNCTION)
        End If

        Return bResult
    End Function

    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Int32) As Boolean
        Dim bResult As Boolean = False

        Dim oReply As GNetBuffer = m_oGNetPlusReplys.Item(iIndex)
        If oReply IsNot Nothing Then bResult = m_bCheckLostByte(oReply, oReply.GNetCopyTo(Value) <> 0)

        Return bResult
    End Function

    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As String) As Boolean
        Dim bResult As Boolean = False
        bReplyCode = 0

        Dim oReply As GNetBuffer = m_oGNetPlusReplys.Item(iIndex)
        If oReply IsNot Nothing Then
            bResult = m_bCheckLostByte(oReply, oReply.GNetCopyTo(Value) <> 0)
            bReplyCode = oReply.Buffer(GNETPACKAGE_FUNCTION)
        End If

        Return bResult
    End Function

    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As String) As Boolean
        Dim bResult As Boolean = False

        Dim oReply As GNetBuffer = m_oGNetPlusReplys.Item(iIndex)
        If oReply IsNot Nothing Then bResult = m_bCheckLostByte(oReply, oReply.GNetCopyTo(Value) <> 0)

        Return bResult
    End Function

    ''' <summary>
    ''' Gives direct access to the last reply's data buffer; callers see later replies in it too.
    ''' </summary>
    Friend Function GetReplyValue() As ByteBuffer
        Return m_oGNetPlusReply
    End Function

    ''' <summary>
    ''' These read only the data of the last reply; a failed copy may set LastErrorCode to
    ''' IDS_GNET_ERR_LOSTBYTE.
    ''' </summary>
    Public Function GetReplyValue(ByRef Value As Byte) As Boolean
        Return m_bCheckLostByte(m_oGNetPlusReply.CopyTo(Value) <> 0)
    End Function

    Public Function GetReplyValue(ByRef Value As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Return m_bCheckLostByte(m_oGNetPlusReply.CopyTo(Value, iOffset, iLength) <> 0)
    End Function

    Public Function GetReplyValue(ByRef Value As Int16) As Boolean
        Return m_bCheckLostByte(m_oGNetPlusReply.CopyTo(Value) <> 0)
    End Function

    Public Function GetReplyValue(ByRef Value As Int32) As Boolean
        Return m_bCheckLostByte(m_oGNetPlusReply.CopyTo(Value) <> 0)
    End Function

    Public Function GetReplyValue(ByRef Value As String) As Boolean
        Return m_bCheckLostByte(m_oGNetPlusReply.CopyTo(Value) <> 0)
    End Function

    Public Function GetReplyValueSize() As Integer
        Return m_oGNetPlusReply.GetSize
    End Function

#Region "Properties (Old)"

    ''' <summary>
    ''' True while any QueryEx or SendGNetCMD is running or waiting for the lock.
    ''' </summary>
    Public ReadOnly Property GNetBusy() As Boolean
        Get
            Return (m_iBusy <> 0)
        End Get

    End Property

    ''' <summary>
    ''' ACK and NAK are rejected silently, so replies are never mistaken for events.
    ''' </summary>
    Public Property GNetPlusEventCode() As Byte
        Get
            Return (m_bGNetPlusEventCode)
        End Get
        Set(ByVal Value As Byte)
            Select Case Value
                Case GNET_ACK, GNET_NAK
                    ' ACK and NAK cannot be used as event code
                Case Else
                    m_bGNetPlusEventCode = Value
            End Select
        End Set
    End Property

#End Region

#End Region

#End Region

#Region "Properties (Monitor)"

    ''' <summary>
    ''' Setting it switches all three monitor kinds on or off together; reading it is True when any
    ''' bit is set.
    ''' </summary>
    Public Property IsMonitor() As Boolean
        Get
            Return (Me.CommMonitorType <> 0)
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me.CommMonitorType = CommMonitorTypeConstants.comMonitorAll
            Else
                Me.CommMonitorType = CommMonitorTypeConstants.comMonitorNone
            End If
        End Set
    End Property

#End Region

#Region "Methods (Protected)"

    ''' <summary>
    ''' Makes CommEvent report iCommEvent only while OnComm is being raised, then restores the
    ''' previous value, which also holds during nested calls.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub fireOnCommEvent(ByVal iCommEvent As IMSComm.CommEventConstants)
        Dim iBeforeCommEvent As IMSComm.CommEventConstants

        iBeforeCommEvent = Me.m_iCommEvent
        Me.m_iCommEvent = iCommEvent
        RaiseEvent OnComm(Me)
        Me.m_iCommEvent = iBeforeCommEvent
    End Sub

    ''' <summary>
    ''' Depth of nested &amp;H402 handling, since event handlers may pump messages and re-enter
    ''' WindowProc.
    ''' </summary>
    Private m_iDoEventCount As Integer = 0

    ''' <summary>
    ''' One-millisecond timer that reposts the drain message when a 25 ms drain leaves events
    ''' behind.
    ''' </summary>
    Private WithEvents m_oTimerPostEvent As System.Windows.Forms.Timer = Nothing

    ''' <summary>
    ''' Message &amp;H401 carries a comm event in WParam, and a receive event parses the port here.
    ''' Message &amp;H402 drains the post queue and raises each event on this window's thread.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub m_oWinMsg_WindowProc(ByRef oMsg As System.Windows.Forms.Message) Handles m_oWinMsg.WindowProc
        If oMsg.Msg = &H401 Then
            Dim iCommEvent As IMSComm.CommEventConstants

            iCommEvent = CType(oMsg.WParam.ToInt32, IMSComm.CommEventConstants)
            If iCommEvent = IMSComm.CommEventConstants.comEvReceive Then
                Me.OnDataReceive()
            Else
                fireOnCommEvent(iCommEvent)
            End If

        ElseIf oMsg.Msg = &H402 Then

            Dim oArgs As PostEventArgs
            ' Each message drains events for at most 25 ms, so the owning thread is not held up.
            Dim oTimeout As New Timeout(25)

            '-' Start The Post Event
            If m_oTimerPostEvent Is Nothing Then

                m_oTimerPostEvent = New System.Windows.Forms.Timer
                m_oTimerPostEvent.Interval = 1

            End If

            m_oTimerPostEvent.Enabled = False

            With m_oPostEventList
                m_iDoEventCount += 1
                oTimeout.Reset()

                Do While (.Count > 0) AndAlso Not oTimeout.IsTimeout

                    ' Only the removal is locked; handlers run outside the lock, so they can queue
                    ' more events without deadlocking.
                    SyncLock m_oPostEventList
                        oArgs = .Item(0)
                        .Remove(oArgs)
                    End SyncLock

                    Try
                        With oArgs

                            Select Case .PostEvent
                                Case PostEventArgs.PostEventConstants.OnPortEvent
                                    RaiseEvent OnPort(Me, CType(.EventParam, IMSComm.CommPortEventConstants), .EventParamText)

                                Case PostEventArgs.PostEventConstants.OnGNetEvent
                                    RaiseEvent OnGNetEvent(Me, (.EventParamText))

                                Case PostEventArgs.PostEventConstants.OnGNetErrorEvent
                                    RaiseEvent OnGNetError(Me, .EventParamBytes)

                                Case PostEventArgs.PostEventConstants.OnGNetPlusEvent
                                    RaiseEvent OnGNetPlus(Me, (.EventParam), .EventParamBytes)

                                Case PostEventArgs.PostEventConstants.OnGNetPlusErrorEvent
                                    RaiseEvent OnGNetPlusError(Me, (.EventParamBytes))

                                Case PostEventArgs.PostEventConstants.OnCommEvent
                                    fireOnCommEvent(CType(oArgs.EventParam, IMSComm.CommEventConstants))

                                Case PostEventArgs.PostEventConstants.OnMonitorEvent
                                    RaiseEvent OnMonitor(Me, CType(.EventParam, CommMonitorTypeConstants), CType(.EventParamEx, CommMonitorEventConstants), .EventParamBytes)

                            End Select

                        End With

                    Catch ex As Exception

                    End Try

                Loop

                m_iDoEventCount -= 1

                ' Only the outermost call re-arms the timer, and its tick posts a fresh &H402 for
                ' whatever is left.
                If m_iDoEventCount = 0 Then
                    If (.Count > 0) Then
                        m_oTimerPostEvent.Enabled = True
                    End If
                End If
            End With

        End If

    End Sub

    ' GNet Event Wait
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub m_oTimerPostEvent_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_oTimerPostEvent.Tick
        ' Stopped before reposting, so each tick sends at most one message.
        m_oTimerPostEvent.Enabled = False
        Me.sendGNetPostEvent()
    End Sub

#End Region

#Region "Classes (Private)"

    ''' <summary>
    ''' Shared list of the receive threads' wait events. On Application.ApplicationExit it sets a
    ''' flag that every receive loop checks, then sets and closes each registered event so blocked
    ''' threads wake and exit, and finally unhooks itself.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Class AppExitToSetWaitHandle
        Inherits List(Of EventWaitHandle)

        Private m_bIsApplicationExited As Boolean = False

        Public ReadOnly Property IsApplicationExited() As Boolean
            Get
                Return m_bIsApplicationExited
            End Get
        End Property

        Private Sub OnApplicationExit(ByVal sender As Object, ByVal e As EventArgs)
            m_bIsApplicationExited = True

            Try
                Do While Me.Count > 0
                    Try
                        Dim oWaitHandle As EventWaitHandle = Me.Item(0)
                        Me.Remove(oWaitHandle)

                        Dim bIsValid As Boolean
                        With oWaitHandle
                            bIsValid = True
                            With .SafeWaitHandle
                                If .IsClosed OrElse .IsInvalid Then bIsValid = False
                            End With

                            If bIsValid Then
                                .Set()
                                .Close()
                            End If
                        End With

                    Catch ex As Exception

                    End Try
                Loop
            Catch

            End Try

            Try
                RemoveHandler System.Windows.Forms.Application.ApplicationExit, AddressOf OnApplicationExit
            Catch ex As Exception
                System.Diagnostics.Debug.Print("Application.ApplicationExit: " & ex.ToString)
            End Try
        End Sub

        Public Sub New()
            Try
                AddHandler System.Windows.Forms.Application.ApplicationExit, AddressOf OnApplicationExit
            Catch ex As Exception
                System.Diagnostics.Debug.Print("Application.ApplicationExit: " & ex.ToString)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' One queued event. The shorter PostEvent overloads fill EventParam and EventParamEx with -1
    ''' and the text or bytes with Nothing when unused.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Class PostEventArgs
        Public ReadOnly PostEvent As PostEventConstants = PostEventConstants.OnNothing
        Public ReadOnly EventParam As Integer
        Public ReadOnly EventParamEx As Integer
        Public ReadOnly EventParamText As String
        Public ReadOnly EventParamBytes As Byte()

        Public Sub New(ByVal iPostEvent As PostEventConstants, ByVal iEventParam As Integer, ByVal iEventParamEx As Integer, ByVal szEventParamText As String, ByVal bEventParamBytes As Byte())
            PostEvent = iPostEvent
            EventParam = iEventParam
            EventParamEx = iEventParamEx
            EventParamText = szEventParamText
            EventParamBytes = bEventParamBytes
        End Sub

        Public Enum PostEventConstants
            OnNothing = 0
            OnPortEvent = 1
            OnCommEvent = 2
            OnGNetPlusEvent = 3
            OnGNetEvent = 4
            OnMonitorEvent = 5
            OnGNetPlusErrorEvent = 6
            OnGNetErrorEvent = 7
        End Enum
    End Class

#End Region

End Class
End Namespace
