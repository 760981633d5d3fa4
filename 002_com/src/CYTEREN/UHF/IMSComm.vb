Imports System.Collections.Generic

Namespace CYTEREN.UHF
    Partial Public Interface IMSComm

        'MSComm Control

        '
        ' 事件摘要:
        '     在 Microsoft 串行通讯控件中嵌入的事件。
        Event OnComm As OnCommEventHandler

        ''' <summary>
        ''' Raised when a COM port is plugged in or removed. szPortName is the bare name such as
        ''' "COM3", with any trailing colon stripped.
        ''' </summary>
        Event OnPort As OnPortEventHandler

        ' 摘要:
        '     发送一个 Break 信号。
        Property Break As Boolean

        ' 摘要:
        '     返回一个值指示串行端口上的载波检测行状态。
        ReadOnly Property CDHolding As Boolean

        ' 摘要:
        '     检查指定的端口号是否为串行端口。
        Property CommPort As String

        ' 摘要:
        '     返回一个值指示串行端口上清除发送线路。
        ReadOnly Property CTSHolding As Boolean

        ' 摘要:
        '     返回一个值指示串行端口上数据设置准备发现。
        ReadOnly Property DSRHolding As Boolean

        ' 摘要:
        '     启用或禁用串行端口数据终端准备。
        Property DTREnable As Boolean

        ' 摘要:
        '     返回或设置一个值，指示一个 End-Of-File 字符是否检测到禁用输入。
        Property EOFEnable As Boolean

        ' 摘要:
        '     返回或设置数据控制协议用于串行端口。
        Property HandShaking As HandshakeConstants

        ' 摘要:
        '     从接收缓冲区中检索中的字符数。
        Property InBufferCount As Integer

        ' 摘要:
        '     返回或设置接收端口缓冲区大小（以字节为单位）。
        Property InBufferSize As Integer

        ' 摘要:
        '     输入从接收端口缓冲区的数据。
        ReadOnly Property Input As Object

        ' 摘要:
        '     返回或设置接收、 检索的字节数。
        Property InputLen As Integer

        ' 摘要:
        '     返回或设置指示在接收缓冲区中接收到的字符格式。
        Property InputMode As InputModeConstants

        ' 摘要:
        '     返回或设置一个值否定 null 字符。
        Property NullDiscard As Boolean

        ' 摘要:
        '     检索在传输缓冲区中的字符数发送。
        Property OutBufferCount As Integer

        ' 摘要:
        '     返回或设置传输端口缓冲区的大小，在字节中的。
        Property OutBufferSize As Integer

        ' 摘要:
        '     将数据写入到传输缓冲区中的发送一次端口。
        WriteOnly Property Output As Object

        Property ParityReplace As String

        ''' <summary>
        ''' Setting True first closes the port if it is open, then opens CommPort. A failed open is
        ''' logged, not thrown, so read the property back to learn whether the open worked.
        ''' </summary>
        Property PortOpen As Boolean

        ''' <summary>
        ''' Number of waiting bytes needed before OnComm reports comEvReceive. Zero or less turns
        ''' those reports off.
        ''' </summary>
        Property RThreshold As Integer

        Property RTSEnable As Boolean

        ''' <summary>
        ''' Comma-separated text in the form "9600,N,8,1", that is, baud rate, parity letter, data
        ''' bits and stop bits.
        ''' </summary>
        Property Settings As String

        Property SThreshold As Integer

        ''' <summary>
        ''' The event or error being delivered by the current, or most recent, OnComm.
        ''' </summary>
        ReadOnly Property CommEvent As CommEventConstants

        ''' <summary>
        ''' Copies at most iLength bytes, further limited to the bytes waiting and to the room after
        ''' iOffset. Returns the number copied, or 0 when the port is closed, the buffer is Nothing,
        ''' or the read fails.
        ''' </summary>
        Function Read(bBuffer As Byte(), iOffset As Integer, iLength As Integer) As Integer

        ''' <summary>
        ''' Sends up to iLength bytes, cut to fit the buffer after iOffset. Returns the count handed
        ''' to the port, or 0 when the port is closed or the write fails.
        ''' </summary>
        Function Write(bBuffer As Byte(), iOffset As Integer, iLength As Integer) As Integer

        '
        ' Summary:
        '     Checks if a port number is associated with my program instance. It always
        '     returns true if the component initialization has not done. Returns false if
        '     a port is from another program instance. If you only create one control with
        '     in the project, it always returns true.
        '
        ' Parameters:
        '   szPortName:
        '     COM port name.
        '
        ' Returns:
        '     True if the component has been initilized; otherwise, false.
        Function IsMyCommPort(szPortName As String) As Boolean

        '
        ' Summary:
        '     Enumerate serial communication ports on the system. If index is 0, a port lists
        '     will be created or refreshed in the beginging of the function; otherwise, the
        '     previous list will be used unitl index back to 0.
        '
        ' Parameters:
        '   index:
        '     Index of the list starting at zero.
        '
        ' Returns:
        '     COM port name if it is found; otherwise, null. Returns null if the index is
        '     out of range of the list.
        Function EnumCommPort(index As Integer) As String

        '
        ' Summary:
        '     Enumerate serial communication ports on the system. If index is 0, a port lists
        '     will be created or refreshed in the beginging of the function; otherwise, the
        '     previous list will be used unitl index back to 0.
        '
        ' Parameters:
        '   index:
        '     Index of the list starting at zero.
        '
        ' Returns:
        '     COM port class name if it is found; otherwise, null. Returns null if the index
        '     is out of range of the list.
        Function EnumCommPortEx(index As Integer) As String

        '
        ' Summary:
        '     Enumerate serial communication ports on the system. If index is 0, a port lists
        '     will be created or refreshed in the beginging of the function; otherwise, the
        '     previous list will be used unitl index back to 0.
        '
        ' Parameters:
        '   szCommPort:
        '     Name of the COM port.
        '
        ' Returns:
        '     COM port class name if it is found; otherwise, null.
        Function EnumCommPortEx(szCommPort As String) As String

        Function NumberOfCommPorts() As Integer

        ''' <summary>
        ''' Plug-in and removal events that OnPort reports.
        ''' </summary>
        Enum CommPortEventConstants
            comEvRemove = 0
            comEvPlugin = 1
            comEvRemoveClosed = 2
        End Enum

        ''' <summary>
        ''' Errors (1001-1010) and events (1-7, 256) that CommEvent returns.
        ''' </summary>
        Enum CommEventConstants
            comEventBreak = 1001
            comEventFrame = 1004
            comEventOverrun = 1006
            comEventRxOver = 1008
            comEventRxParity = 1009
            comEventTxFull = 1010
            comEvSend = 1
            comEvReceive = 2
            comEvCTS = 3
            comEvDSR = 4
            comEvCD = 5
            comEvRing = 6
            comEvEOF = 7
            comEvPower = 256
        End Enum

        Enum HandshakeConstants
            comNone = 0
            comXonXoff = 1
            comRtsCts = 2
            comBoth = 3
        End Enum

        Enum InputModeConstants
            comInputModeText = 0
            comInputModeBinary = 1
        End Enum

        '
        ' Summary:
        '     Represents the method that handles the OnComm event. When OnComm event is
        '     triggered.
        '
        ' Parameters:
        '   sender:
        '     The source of the event.
        Delegate Sub OnCommEventHandler(sender As Object)

        '
        ' Summary:
        '     Represents the method that handles the OnPort event.
        '
        ' Parameters:
        '   sender:
        '     The source of the event.
        Delegate Sub OnPortEventHandler(sender As Object, iEvent As CommPortEventConstants, szPortName As String)
    End Interface
End Namespace
