Imports System.Runtime.InteropServices

Namespace com.cyteren
    ''' <summary>
    ''' Every member of this interface is public, but the interface itself has no access modifier at
    ''' namespace level, so it is Friend and visible only inside this assembly. Its nested enums are
    ''' reached as com.cyteren.IMSComm.HandshakeConstants and so on, which is why the properties
    ''' below spell those names out in full.
    ''' </summary>
    Interface IMSComm

#Region "Enums"

        ''' <summary>
        ''' Handlers receive these values as the iAction argument of OnPortEventHandler, together
        ''' with the port name. A handler can tell a plugged-in device (1) from a removal (0) and
        ''' from a removal after the port was closed (2).
        ''' </summary>
        Enum CommPortEventConstants
            ''' <summary>
            ''' Device Removed
            ''' </summary>
            ''' <remarks></remarks>
            comEvRemove = 0
            ''' <summary>
            ''' Device Plugin
            ''' </summary>
            ''' <remarks></remarks>
            comEvPlugin = 1
            ''' <summary>
            ''' Device Removed after Port Closed
            ''' </summary>
            ''' <remarks></remarks>
            comEvRemoveClosed = 2
        End Enum

        ''' <summary>
        ''' Errors and ordinary events share this one enum because the read-only CommEvent property
        ''' returns either kind. Errors sit in 1001 to 1010, with 1002, 1003, 1005 and 1007
        ''' unassigned. Events sit in 1 to 7 plus 256, so comparing a value against 1000 separates
        ''' the two groups.
        ''' </summary>
        Enum CommEventConstants
            'Error Messages:
            ''' <summary>
            ''' Break Received
            ''' </summary>
            ''' <remarks></remarks>
            comEventBreak = 1001
            ''' <summary>
            ''' Framing Error
            ''' </summary>
            ''' <remarks></remarks>
            comEventFrame = 1004
            ''' <summary>
            ''' Port Overrun
            ''' </summary>
            ''' <remarks></remarks>
            comEventOverrun = 1006
            ''' <summary>
            ''' Receive Buffer Overflow.
            ''' </summary>
            ''' <remarks></remarks>
            comEventRxOver = 1008
            ''' <summary>
            ''' Parity Error
            ''' </summary>
            ''' <remarks></remarks>
            comEventRxParity = 1009
            ''' <summary>
            ''' Transmit Buffer Full
            ''' </summary>
            ''' <remarks></remarks>
            comEventTxFull = 1010

            'Events (Receive Thresholds)
            ''' <summary>
            ''' Send Threshold Event
            ''' </summary>
            ''' <remarks></remarks>
            comEvSend = 1
            ''' <summary>
            ''' Receive Threshold Event
            ''' </summary>
            ''' <remarks></remarks>
            comEvReceive = 2
            ''' <summary>
            ''' Change in CTS Line
            ''' </summary>
            ''' <remarks></remarks>
            comEvCTS = 3
            ''' <summary>
            ''' Change in DSR Line
            ''' </summary>
            ''' <remarks></remarks>
            comEvDSR = 4
            ''' <summary>
            ''' Change Carrier Detect Line
            ''' </summary>
            ''' <remarks></remarks>
            comEvCD = 5
            ''' <summary>
            ''' Ring Detected
            ''' </summary>
            ''' <remarks></remarks>
            comEvRing = 6
            ''' <summary>
            ''' End of File Character Received
            ''' </summary>
            ''' <remarks></remarks>
            comEvEOF = 7
            ''' <summary>
            ''' Power or Modem Status Changes
            ''' </summary>
            ''' <remarks></remarks>
            comEvPower = 256
        End Enum

        ''' <summary>
        ''' The values combine as bits: comBoth is 3, which equals comXonXoff Or comRtsCts (1 Or 2).
        ''' </summary>
        Enum HandshakeConstants
            ''' <summary>
            ''' No handshaking
            ''' </summary>
            comNone = 0
            ''' <summary>
            ''' XON/XOFF Handshaking
            ''' </summary>
            comXonXoff = 1
            ''' <summary>
            ''' RTS/CTS Handshaking
            ''' </summary>
            comRtsCts = 2
            ''' <summary>
            ''' XON/XOFF and RTS/CTS Handshaking
            ''' </summary>
            comBoth = 3
        End Enum

        ''' <summary>
        ''' This is the type of the InputMode property, which can be read and set.
        ''' </summary>
        Enum InputModeConstants
            ''' <summary>
            ''' Text
            ''' </summary>
            comInputModeText = 0
            ''' <summary>
            ''' Binary
            ''' </summary>
            comInputModeBinary = 1
        End Enum

#End Region

#Region "Properties & function"

        Property CommPort() As String
        Property Settings() As String
        Property Break() As Boolean
        ''' <summary>
        ''' CDHolding, CTSHolding and DSRHolding are read-only, while DTREnable and RTSEnable below
        ''' can also be set.
        ''' </summary>
        ReadOnly Property CDHolding() As Boolean
        ReadOnly Property CTSHolding() As Boolean
        ReadOnly Property DSRHolding() As Boolean
        Property DTREnable() As Boolean
        Property EOFEnable() As Boolean
        Property HandShaking() As com.cyteren.IMSComm.HandshakeConstants
        Property InBufferSize() As Int32
        ''' <summary>
        ''' Takes a buffer owned by the caller, a start offset and a length, the same shape as Write
        ''' below, and returns an Int32.
        ''' </summary>
        Function Read(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Int32
        ReadOnly Property Input() As Object '= COM not use this parameters, but for .Net convert byte buffer to Input parametrers.
        Property InputLen() As Int32
        Property InputMode() As com.cyteren.IMSComm.InputModeConstants
        Property NullDiscard() As Boolean
        Property OutBufferCount() As Int32
        Property OutBufferSize() As Int32
        Function Write(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Int32
        '=======================================================================================================================
        Property ParityReplace() As String
        Property PortOpen() As Boolean
        Property RThreshold() As Int32
        Property RTSEnable() As Boolean
        '=======================================================================================================================
        Property SThreshold() As Int32
        ''' <summary>
        ''' Takes a port name as a string, the same kind of value that CommPort holds and that the
        ''' enumeration functions return.
        ''' </summary>
        Function IsMyCommPort(ByVal szPortName As String) As Boolean
        Function NumberOfCommPorts() As Int32
        Function EnumCommPort(ByVal Index As Integer) As String
        '=======================================================================================================================
        Function EnumCommPortEx(ByVal Index As Integer) As String
        ''' <summary>
        ''' This String overload sits beside the Integer one, and the compiler picks between them by
        ''' the argument's declared type. Passing "3" as a string selects this overload, not the
        ''' index form.
        ''' </summary>
        Function EnumCommPortEx(ByVal Index As String) As String
#End Region

#Region "Events"

        ''' <summary>
        ''' The handler receives the object that raised the event, one CommPortEventConstants value
        ''' and the name of the affected port.
        ''' </summary>
        Delegate Sub OnPortEventHandler(ByVal sender As Object, ByVal iAction As CommPortEventConstants, ByVal CommPort As String)
        Event OnPort As OnPortEventHandler
        ''' <summary>
        ''' This delegate carries only the sender, so a handler must read CommEvent, the only member
        ''' typed CommEventConstants, to learn which event occurred.
        ''' </summary>
        Delegate Sub OnCommEventHandler(ByVal sender As Object)
        Event OnComm As OnCommEventHandler
        ReadOnly Property CommEvent() As CommEventConstants

#End Region

    End Interface
End Namespace
