Option Explicit On

Imports System.Text
Imports System.Windows.Forms

Namespace com.cyteren
    ''' <summary>
    ''' Sits on NetTCPClient and takes over its receive path: incoming bytes are split into binary
    ''' SOH packets, text STX packages and loose bytes, and only the loose bytes reach the base
    ''' class unchanged. DebuggerNonUserCode makes the debugger step over this code.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Friend Class GNetTCPClient
        Inherits NetTCPClient

        ''' <summary>
        ''' Preset and polynomial for the right-shifting loop in GNetPlusCRC16.
        ''' </summary>
        Private Const CRC_PRESET As Integer = 65535
        Private Const CRC_POLYNOM As Integer = 40961
        Private Const ASC_NUL As Byte = 0
        Private Const ASC_SOH As Byte = 1
        Private Const ASC_STX As Byte = 2
        Private Const ASC_CR As Byte = 13
        Private Const ASC_ACK As Byte = 6
        Private Const ASC_NAK As Byte = 21
        ''' <summary>
        ''' Byte offsets within a binary packet: SOH, address, function or reply code, data length,
        ''' data, then two CRC bytes with the high byte first. A packet with n data bytes is
        ''' PACKAGE_HEADER_SIZE + n bytes long; for example, 3 data bytes give 9 bytes with the CRC
        ''' at offsets 7 and 8.
        ''' </summary>
        Private Const PACKAGE_HEADER As Integer = 0
        Private Const PACKAGE_ADDRESS As Integer = 1
        Private Const PACKAGE_CODE As Integer = 2
        Private Const PACKAGE_DATA_LENGTH As Integer = 3
        Private Const PACKAGE_DATA As Integer = 4
        ''' <summary>
        ''' Event packets use the first data byte as the event ID, so PACKAGE_EVENT_ID equals
        ''' PACKAGE_DATA and the event data starts one byte later.
        ''' </summary>
        Private Const PACKAGE_EVENT_ID As Integer = 4
        Private Const PACKAGE_EVENT_DATA As Integer = 5
        ''' <summary>
        ''' These CRC offsets hold only for a packet with no data; with data, the code places the
        ''' CRC at PACKAGE_DATA plus the data length.
        ''' </summary>
        Private Const PACKAGE_CRC16_HIGH As Integer = 4
        Private Const PACKAGE_CRC16_LOW As Integer = 5
        Private Const PACKAGE_CRC16_SIZE As Integer = 2
        Private Const PACKAGE_HEADER_SIZE As Integer = 6
        Private Const PACKAGE_GNET_CODE As Integer = 1
        Private Const PACKAGE_GNET_DATA As Integer = 2

        ''' <summary>
        ''' Keeps Query calls from overlapping: Idle means free, Waiting is set for the whole
        ''' exchange, and OnGNetPlusPackage changes it to Ack or Nak when the reply arrives.
        ''' </summary>
        Private m_iQueryStatus As SendCmdStepConstants = SendCmdStepConstants.Idle
        ''' <summary>
        ''' Lock object for the receive queue and the m_bIsOnReceive flag; string literals are
        ''' interned, so every instance locks on the same object.
        ''' </summary>
        Private ReadOnly RECEIVE_BUFFER_LOCK As String = "RECEIVE_BUFFER_LOCK"
        ''' <summary>
        ''' Chunks that arrive while another call is parsing wait here until a call drains them.
        ''' </summary>
        Private m_oRxBufferList As New List(Of Byte())
        ''' <summary>
        ''' Last ACK or NAK packet, set by OnGNetPlusPackage and read by Query after its wait.
        ''' </summary>
        Private m_bReplyBuffer() As Byte = Nothing
        ''' <summary>
        ''' Number of bytes of the packet being built in m_bRxBuffer; zero means no packet is open,
        ''' and the next byte decides the frame type.
        ''' </summary>
        Private m_iRxBufferCount As Integer = 0
        Private m_bRxBuffer() As Byte
        Private m_bIsOnReceive As Boolean
        ''' <summary>
        ''' Tick count at the end of the last parsed receive; a gap of more than 3000 ms drops a
        ''' half-built packet.
        ''' </summary>
        Private m_iReceiveTickCount As Integer = System.Environment.TickCount
        ''' <summary>
        ''' EventID value for packets that carry no event ID.
        ''' </summary>
        Public Const EVENT_ID_NOT_EVENT As Integer = -1

        ''' <summary>
        ''' Raised for every CRC-checked binary packet that Query does not consume.
        ''' </summary>
        Public Event OnGNetPlusEvent(ByVal sender As Object, ByVal e As GNetPlusEventArgs)
        ''' <summary>
        ''' Raised with the text of an STX package that SendGNetCMD does not consume.
        ''' </summary>
        Public Event OnGNetEvent(ByVal sender As Object, ByVal szEvent As String)

        ''' <summary>
        ''' Computes the 16-bit CRC over iLength bytes starting at iOffset: start from the preset
        ''' and XOR in each byte, then for each of its 8 bits shift right and XOR the polynomial
        ''' when the bit shifted out was 1. Callers cover the address, code, length and data, never
        ''' the SOH byte or the CRC itself. The result stays within 16 bits because the preset and
        ''' polynomial do and every step shifts right.
        ''' </summary>
        Protected Shared Function GNetPlusCRC16(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
            Dim iCRC16 As Integer = CRC_PRESET
            Dim i, j As Integer

            For i = iOffset To iOffset + iLength - 1
                iCRC16 = iCRC16 Xor bBuffer(i)
                For j = 0 To 7
                    If (iCRC16 And &H1) = &H1 Then
                        iCRC16 = (iCRC16 >> 1) Xor CRC_POLYNOM
                    Else
                        iCRC16 >>= 1
                    End If
                Next
            Next
            Return iCRC16
        End Function

        ''' <summary>
        ''' Splits the TCP stream into frames. Each chunk is queued under the lock, and only a call
        ''' that finds m_bIsOnReceive clear takes the whole queue and parses it outside the lock.
        ''' Calls that arrive in the meantime only queue their chunk for the draining call. One packet is
        ''' kept in m_bRxBuffer across calls, so a packet may span several chunks.
        ''' </summary>
        Protected Overrides Sub fireOnReceive(ByVal iBytesToReceive As Integer, ByVal bBuffer() As Byte)
            Dim oGNetList As New List(Of Byte)
            Dim oRxBufList As List(Of Byte()) = Nothing
            Dim iCurTickCount As Integer
            Dim bIsOnReceive As Boolean
            Dim bIsRepeat As Boolean

            SyncLock RECEIVE_BUFFER_LOCK
                bIsOnReceive = m_bIsOnReceive

                iCurTickCount = System.Environment.TickCount
                ' A pause of more than 3000 ms since the last parsed data discards any partial
                ' packet, so the next byte starts a new frame.
                If Math.Abs(iCurTickCount - m_iReceiveTickCount) > 3000 Then
                    m_iRxBufferCount = 0 'reset it
                End If
                ' The first byte of a chunk that arrives with no packet open is kept as a possible
                ' one-byte ACK or NAK reply for SendGNetCMD.
                If iBytesToReceive > 0 AndAlso m_iRxBufferCount = 0 Then
                    m_bOneByteReplay = bBuffer(0)
                End If
                If m_bRxBuffer Is Nothing Then
                    ' 263 bytes holds the largest binary packet, which is 261 bytes when the data
                    ' length byte is 255.
                    ReDim m_bRxBuffer(262)
                End If
                Try
                    m_oRxBufferList.Add(bBuffer)
                Catch ex As Exception
                    fireOnError("GNetTCPClient.fireOnReceive()", ex)
                End Try
                ' Only the call that finds the flag clear drains the queue; its bIsOnReceive stays
                ' False, and only that call clears the flag at the end.
                If Not bIsOnReceive Then
                    m_bIsOnReceive = True

                    Try
                        oRxBufList = New List(Of Byte())
                        ' The queue is copied and cleared under the lock so that parsing can run
                        ' without holding it.
                        oRxBufList.AddRange(m_oRxBufferList)
                        m_oRxBufferList.Clear()
                    Catch ex As Exception
                        fireOnError("GNetTCPClient.fireOnReceive()", ex)
                    End Try

                End If
            End SyncLock

ParseQueue:
            oGNetList.Clear()
            Try
                If oRxBufList IsNot Nothing Then
                    Dim bTmp() As Byte

                    Try
                        Dim i, j As Integer
                        Dim bTmp2 As Byte
                        Dim bDataByte As Integer
                        Dim bCheckSum As Integer

                        iCurTickCount = System.Environment.TickCount

                        ' Chunks are parsed in arrival order.
                        While oRxBufList.Count > 0
                            bBuffer = oRxBufList.Item(0)
                            oRxBufList.Remove(bBuffer)
                            iBytesToReceive = bBuffer.Length

                            For i = 0 To iBytesToReceive - 1
                                bTmp2 = bBuffer(i)

                                ' If a packet fills the buffer without completing, the count wraps
                                ' to zero and this byte starts a new frame.
                                If m_iRxBufferCount >= m_bRxBuffer.Length Then
                                    m_iRxBufferCount = 0 'reset it
                                End If
                                ' With no packet open, SOH starts a binary packet and STX a text
                                ' package; any other byte goes to the base class as loose data.
                                If m_iRxBufferCount = 0 Then
                                    Select Case bTmp2
                                        Case ASC_SOH
                                            m_bRxBuffer(m_iRxBufferCount) = bTmp2
                                            m_iRxBufferCount += 1
                                        Case ASC_STX
                                            m_bRxBuffer(m_iRxBufferCount) = bTmp2
                                            m_iRxBufferCount += 1
                                        Case Else
                                            oGNetList.Add(bTmp2)
                                    End Select
                                Else
                                    Select Case m_bRxBuffer(0)
                                        Case ASC_SOH
                                            m_bRxBuffer(m_iRxBufferCount) = bTmp2
                                            m_iRxBufferCount += 1
                                            'check complete package size
                                            If m_iRxBufferCount >= PACKAGE_HEADER_SIZE Then
                                                ' Here bCheckSum holds the data length byte, and the
                                                ' packet is complete at PACKAGE_HEADER_SIZE plus
                                                ' that length. For a length of 2 the packet is 8
                                                ' bytes: the CRC covers offsets 1 to 5 and is
                                                ' compared with offset 6 (high) and offset 7 (low).
                                                bCheckSum = CInt(m_bRxBuffer(PACKAGE_DATA_LENGTH))
                                                If m_iRxBufferCount >= (PACKAGE_HEADER_SIZE + bCheckSum) Then
                                                    bDataByte = GNetPlusCRC16(m_bRxBuffer, PACKAGE_ADDRESS, PACKAGE_HEADER_SIZE + bCheckSum - PACKAGE_CRC16_SIZE - PACKAGE_ADDRESS)
                                                    ' On a CRC mismatch the packet is dropped and the
                                                    ' next byte starts a new frame.
                                                    If bDataByte = (CInt(m_bRxBuffer(PACKAGE_DATA + bCheckSum)) << 8 Or CInt(m_bRxBuffer(PACKAGE_DATA + bCheckSum + PACKAGE_ADDRESS))) Then
                                                        ' The packet is copied out before the count is
                                                        ' reset, so the handler gets its own array and the
                                                        ' shared buffer can be reused.
                                                        ReDim bTmp(m_iRxBufferCount - 1)
                                                        System.Array.Copy(m_bRxBuffer, 0, bTmp, 0, m_iRxBufferCount)
                                                        m_iRxBufferCount = 0 'reset
                                                        OnGNetPlusPackage(bTmp)
                                                    Else
                                                        m_iRxBufferCount = 0 'reset
                                                    End If
                                                End If
                                            End If
                                        Case ASC_STX
                                            ' An SOH inside a text package ends it: the bytes
                                            ' gathered so far go to the base class as loose data,
                                            ' and the SOH opens a binary packet.
                                            If bTmp2 = ASC_SOH Then
                                                'not enter GNet+ mode
                                                For j = 0 To m_iRxBufferCount - 1
                                                    oGNetList.Add(m_bRxBuffer(j))
                                                Next
                                                m_bRxBuffer(0) = bTmp2
                                                m_iRxBufferCount = 1
                                            Else
                                                m_bRxBuffer(m_iRxBufferCount) = bTmp2
                                                m_iRxBufferCount += 1
                                                ' A CR closes a text package, which is handed over
                                                ' with its STX and CR still included.
                                                If bTmp2 = ASC_CR Then
                                                    ReDim bTmp(m_iRxBufferCount - 1)
                                                    System.Array.Copy(m_bRxBuffer, 0, bTmp, 0, m_iRxBufferCount)
                                                    m_iRxBufferCount = 0 'reset
                                                    OnGNetPackage(bTmp)
                                                End If
                                            End If
                                    End Select
                                End If
                            Next
                        End While
                    Catch ex As Exception
                        fireOnError("GNetTCPClient.fireOnReceive()", ex)
                    End Try

                    ' A SendGNetCMD waiting for a bare ACK or NAK is released when the first byte
                    ' of an unopened chunk was one of those and the last parsed chunk was one byte
                    ' long.
                    If m_iSendCMDStatus = SendCmdStepConstants.Waiting Then
                        Select Case m_bOneByteReplay
                            Case ASC_ACK, ASC_NAK
                                If iBytesToReceive = 1 Then
                                    m_oSendCmdWait.Set()
                                End If
                        End Select
                    End If

                    ' Bytes outside any frame are passed to the base class as an ordinary receive.
                    If oGNetList.Count > 0 Then
                        bTmp = oGNetList.ToArray
                        MyBase.fireOnReceive(oGNetList.Count, bTmp)
                    End If

                    iCurTickCount = System.Environment.TickCount
                    m_iReceiveTickCount = iCurTickCount
                End If
            Catch ex As Exception
                fireOnError("GNetTCPClient.fireOnReceive()", ex)
            End Try

            ' Only the draining call touches the flag here: chunks queued while it parsed are
            ' taken and parsed again, and the flag is cleared once the queue is empty.
            bIsRepeat = False
            SyncLock RECEIVE_BUFFER_LOCK
                If Not bIsOnReceive Then
                    If m_oRxBufferList.Count > 0 Then
                        oRxBufList = New List(Of Byte())
                        oRxBufList.AddRange(m_oRxBufferList)
                        m_oRxBufferList.Clear()
                        bIsRepeat = True
                    Else
                        m_bIsOnReceive = False
                    End If
                End If
            End SyncLock
            If bIsRepeat Then GoTo ParseQueue
        End Sub

        ''' <summary>
        ''' Routes a CRC-checked binary packet. An ACK or NAK always becomes the Query reply and
        ''' wakes the waiting Query. If a Query was waiting, the packet is consumed there; otherwise
        ''' it is raised as OnGNetPlusEvent, like packets with every other code.
        ''' </summary>
        Private Sub OnGNetPlusPackage(ByVal bPackageBuffer() As Byte)
            Dim bGNetPlusEvnet As Boolean = True

            Dim iReplyCode As ReplyCodeConstants = CType(bPackageBuffer(PACKAGE_CODE), ReplyCodeConstants)
            Select Case iReplyCode
                Case ReplyCodeConstants.ACK, ReplyCodeConstants.NAK
                    m_bReplyBuffer = bPackageBuffer
                    m_oQueryWait.Set()

                    If m_iQueryStatus = SendCmdStepConstants.Waiting Then
                        If iReplyCode = ReplyCodeConstants.ACK Then
                            m_iQueryStatus = SendCmdStepConstants.Ack
                        Else
                            m_iQueryStatus = SendCmdStepConstants.Nak
                        End If
                        bGNetPlusEvnet = False
                    End If
            End Select

            If bGNetPlusEvnet Then
                Dim iEventID As Integer = EVENT_ID_NOT_EVENT
                Dim bResultBuff() As Byte
                Dim sDatas As Integer = PACKAGE_DATA
                Dim iAddress As Integer = bPackageBuffer(PACKAGE_ADDRESS)
                Dim bDataLength As Integer = CInt(bPackageBuffer(PACKAGE_DATA_LENGTH))
                ' An EVENT packet with at least two data bytes has its first data byte split off
                ' as the event ID: for data 07 AA BB the event ID is 7 and Datas is AA BB. With
                ' one data byte or fewer, the packet is reported as plain data with
                ' EVENT_ID_NOT_EVENT.
                If iReplyCode = ReplyCodeConstants.EVENT Then
                    'Apply Event package
                    If bDataLength > 1 Then
                        bDataLength = bDataLength - 1
                        sDatas = PACKAGE_EVENT_DATA
                        iEventID = CInt(bPackageBuffer(PACKAGE_EVENT_ID))
                    End If
                End If

                ' A data length of zero gives ReDim an upper bound of -1, which makes an empty
                ' array.
                ReDim bResultBuff(bDataLength - 1)

                System.Array.Copy(bPackageBuffer, sDatas, bResultBuff, 0, bDataLength)

                Dim e As New GNetPlusEventArgs(iAddress, iReplyCode, iEventID, bResultBuff)
                fireGNetPlusEvent(e)
            End If
        End Sub

        ''' <summary>
        ''' Exceptions from event handlers are swallowed here, so they do not reach the receive
        ''' path.
        ''' </summary>
        Protected Overridable Sub fireGNetPlusEvent(ByVal oGNetPlusEvent As GNetPlusEventArgs)
            Try
                RaiseEvent OnGNetPlusEvent(Me, oGNetPlusEvent)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Builds a binary request from SOH, address, function, length, data and the CRC, high byte
        ''' first. For address 1, function &amp;H10 and one data byte 0, the packet is 7 bytes: the
        ''' CRC covers offsets 1 to 4 and is stored at offsets 5 and 6. Nothing for bParams gives a
        ''' 6-byte packet with length 0; more than 255 params overflow CByte and throw.
        ''' </summary>
        Private Function MakeGNetPlusPackage(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal bParams() As Byte) As Byte()
            Dim bDataLength As Integer = 0
            Dim iCrc As Integer
            If Not bParams Is Nothing Then
                bDataLength = bParams.Length
            End If
            Dim bRet(PACKAGE_HEADER_SIZE + bDataLength - 1) As Byte
            bRet(PACKAGE_HEADER) = ASC_SOH
            bRet(PACKAGE_ADDRESS) = bAddress
            bRet(PACKAGE_CODE) = bFunction
            bRet(PACKAGE_DATA_LENGTH) = CByte(bDataLength)
            'setting Data
            If bDataLength > 0 Then
                System.Array.Copy(bParams, 0, bRet, PACKAGE_DATA, bDataLength)
            End If
            'setting CRC16
            iCrc = GNetPlusCRC16(bRet, PACKAGE_ADDRESS, PACKAGE_HEADER_SIZE + bDataLength - PACKAGE_CRC16_SIZE - PACKAGE_ADDRESS)
            bRet(PACKAGE_DATA + bDataLength) = CByte((iCrc >> 8) And &HFF)
            bRet(PACKAGE_DATA + bDataLength + 1) = CByte((iCrc) And &HFF)

            Return bRet
        End Function

        Private m_bCurrentAddress As Byte = 0
        ''' <summary>
        ''' Address used by the Query overloads that take no address.
        ''' </summary>
        Public Property CurrentAddress() As Byte
            Get
                Return m_bCurrentAddress
            End Get
            Set(ByVal value As Byte)
                m_bCurrentAddress = value
            End Set
        End Property

        Private m_iGNetTimeout As Integer = 3000
        ''' <summary>
        ''' Wait in milliseconds used by the Query and SendGNetCMD overloads that take no timeout.
        ''' </summary>
        Public Property GNetTimeout() As Integer
            Get
                Return m_iGNetTimeout
            End Get
            Set(ByVal value As Integer)
                m_iGNetTimeout = value
            End Set
        End Property

        ''' <summary>
        ''' Reply code byte of a received binary packet, read at PACKAGE_CODE.
        ''' </summary>
        Public Enum ReplyCodeConstants As Integer
            ACK = &H6
            [EVENT] = &H11
            NAK = &H15
        End Enum

        Private m_bIsCancel As Boolean = False
        ''' <summary>
        ''' Start of the current wait, shared by Query and SendGNetCMD.
        ''' </summary>
        Private m_iQueryTickCount As Integer
        ''' <summary>
        ''' Set by OnGNetPlusPackage when an ACK or NAK arrives; Query resets it before sending.
        ''' </summary>
        Private m_oQueryWait As New System.Threading.ManualResetEvent(False)
        ''' <summary>
        ''' Sends one binary request and waits for its ACK or NAK. Only one Query runs at a time:
        ''' while another is in progress, it returns False at once with bResultBuffer set to
        ''' Nothing. The result is True only for ACK, but reply data is returned for NAK too.
        ''' </summary>
        Public Function Query(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal bParams() As Byte, ByRef bResultBuffer() As Byte, ByVal iTimeout As Integer) As Boolean
            Dim bRet As Boolean = False

            bResultBuffer = Nothing
            If m_iQueryStatus = SendCmdStepConstants.Idle Then
                m_iQueryStatus = SendCmdStepConstants.Waiting
                Try
                    Dim bCmd() As Byte
                    Dim iLength As Integer

                    m_bReplyBuffer = Nothing
                    m_oQueryWait.Reset()
                    bCmd = MakeGNetPlusPackage(bAddress, bFunction, bParams)
                    If AsyncSend(bCmd, 0, bCmd.Length) Then
                        ' The wait pumps Windows messages with Application.DoEvents and checks the
                        ' event every millisecond, so other handlers can run meanwhile; it ends on
                        ' a reply, cancel or timeout. A timeout of TIMEOUT_INFINITE or less skips
                        ' the wait, so only a reply that has already arrived counts.
                        If iTimeout > TIMEOUT_INFINITE Then
                            m_iQueryTickCount = System.Environment.TickCount
                            While Not (m_bIsCancel OrElse (Math.Abs(System.Environment.TickCount - m_iQueryTickCount) > iTimeout))
                                Try
                                    Application.DoEvents()
                                Catch ex As Exception
                                End Try
                                If m_oQueryWait.WaitOne(1, False) Then
                                    Exit While
                                End If
                            End While
                        End If

                        ' Reply data is copied from offset PACKAGE_DATA; a zero length leaves
                        ' bResultBuffer as Nothing.
                        If Not m_bReplyBuffer Is Nothing Then
                            If m_bReplyBuffer(PACKAGE_CODE) = CByte(ReplyCodeConstants.ACK) Then
                                bRet = True
                            End If

                            iLength = CInt(m_bReplyBuffer(PACKAGE_DATA_LENGTH))
                            If iLength > 0 Then
                                ReDim bResultBuffer(iLength - 1)
                                System.Array.Copy(m_bReplyBuffer, PACKAGE_DATA, bResultBuffer, 0, iLength)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    fireOnError("GNetPlus.Query()", ex)
                End Try

                ' Reset on every path, including after an exception, so the next Query can run.
                m_iQueryStatus = SendCmdStepConstants.Idle
            End If

            Return bRet
        End Function

        ''' <summary>
        ''' Fills in CurrentAddress and GNetTimeout.
        ''' </summary>
        Public Function Query(ByVal bFunction As Byte, ByVal bParams() As Byte, ByRef bResultBuffer() As Byte) As Boolean
            Return Query(m_bCurrentAddress, bFunction, bParams, bResultBuffer, m_iGNetTimeout)
        End Function

        Public Function Query(ByVal bFunction As Byte, ByRef bResultBuffer() As Byte) As Boolean
            Dim bParam() As Byte = Nothing

            Return Query(m_bCurrentAddress, bFunction, bParam, bResultBuffer, m_iGNetTimeout)
        End Function

        Public Function Query(ByVal bFunction As Byte) As Boolean
            Dim bParams() As Byte = Nothing
            Dim bResult() As Byte = Nothing

            Return Query(m_bCurrentAddress, bFunction, bParams, bResult, m_iGNetTimeout)
        End Function

        ''' <summary>
        ''' Sends function &amp;H10 with one parameter byte of 0 and decodes the data of an ACK
        ''' reply with the system default code page; returns Nothing when the query fails.
        ''' </summary>
        Public Function GetVersion() As String
            Dim bResult() As Byte = Nothing
            Dim szVersion As String = Nothing
            Dim bParams() As Byte = Nothing

            ReDim bParams(0)
            bParams(0) = 0
            If Query(CByte(&H10), bParams, bResult) Then
                szVersion = System.Text.Encoding.Default.GetString(bResult)
            End If

            Return szVersion
        End Function

        ''' <summary>
        ''' Sends function 0 with no data to the given address. Returns -1 on failure or when no
        ''' data comes back; otherwise returns the first one or two data bytes read big-endian, so a
        ''' reply of 12 34 gives &amp;H1234.
        ''' </summary>
        Public Function Polling(ByVal bAddress As Byte) As Integer
            Dim bParams() As Byte = Nothing
            Dim bResult() As Byte = Nothing
            Dim iRet As Integer = -1

            If Query(bAddress, CByte(0), bParams, bResult, m_iGNetTimeout) Then
                If bResult IsNot Nothing Then
                    iRet = bResult(0)
                    If bResult.Length > 1 Then
                        iRet = (iRet << 8) Or bResult(1)
                    End If
                End If
            End If

            Return iRet
        End Function

        ''' <summary>
        ''' Timeouts are in milliseconds, and 0 means no wait; GPIO timeouts go to the device in
        ''' units of TIMEOUT_UNIT_MS.
        ''' </summary>
        Public Const TIMEOUT_INFINITE As Integer = 0
        Public Const TIMEOUT_UNIT_MS As Integer = 100

        ''' <summary>
        ''' Set on a pin byte to signal that a timeout byte follows it.
        ''' </summary>
        Public Const WITH_TIMEOUT_FLAG As Byte = &H40
        ''' <summary>
        ''' NormalHighToggle equals NormalHighFlag Or ToggleFlag, and NormalLowToggle equals
        ''' ToggleFlag Or High.
        ''' </summary>
        Public Enum IOStatusConstants As Byte
            Low = 0
            High = 1
            NormalHighFlag = 64 '0x40
            ToggleFlag = 32 '0x20
            NormalHighToggle = &H60
            NormalLowToggle = &H21
        End Enum

        ''' <summary>
        ''' One pin setting for GPIOSetStatus; Timeout is in milliseconds, and TIMEOUT_INFINITE
        ''' means none.
        ''' </summary>
        <System.Diagnostics.DebuggerDisplay("PinNo: {PinNo}, {Status}")> _
        Public Class GPIOStatus
            Public ReadOnly PinNo As Byte
            Public ReadOnly Status As IOStatusConstants
            Public ReadOnly Timeout As Integer

            Public Sub New(ByVal bPinNo As Byte, ByVal bStatus As IOStatusConstants, ByVal iTimeout As Integer)
                PinNo = bPinNo
                Status = bStatus
                Me.Timeout = iTimeout
            End Sub

            Public Sub New(ByVal bPinNo As Byte, ByVal bStatus As IOStatusConstants)
                Me.New(bPinNo, bStatus, TIMEOUT_INFINITE)
            End Sub

        End Class

        ''' <summary>
        ''' Sends function &amp;HDC with the parameters 0 and 2, followed for each pin by the pin
        ''' byte, the status byte and an optional timeout byte. Nothing or an empty array returns
        ''' False without sending.
        ''' </summary>
        Public Function GPIOSetStatus(ByVal ParamArray oGPIOStatuses() As GPIOStatus) As Boolean
            Dim bResult() As Byte
            Dim bRet As Boolean = False
            Dim bParams() As Byte
            Dim iCount As Integer = 0
            Dim i As Integer

            If oGPIOStatuses IsNot Nothing Then
                iCount = oGPIOStatuses.Length
                If iCount > 0 Then
                    Dim oParamList As New List(Of Byte)
                    oParamList.Add(0)
                    oParamList.Add(2)
                    Dim iTimeout As Integer
                    Dim bPin As Byte

                    For i = 0 To iCount - 1
                        With oGPIOStatuses(i)
                            ' Only the low four bits of the pin number are sent, so pin numbers
                            ' above 15 wrap.
                            bPin = CByte(.PinNo And &HF)
                            iTimeout = .Timeout
                            If iTimeout <> TIMEOUT_INFINITE Then
                                ' The timeout is converted to 100 ms units, rounded down, and sent
                                ' only if it falls in 1 to 127. For example, 500 ms on pin 3 sends
                                ' &H43, the status and 05, while 50 ms (0 units) or 20000 ms (200
                                ' units) sends no timeout byte.
                                iTimeout = CInt(Int(iTimeout / TIMEOUT_UNIT_MS))
                                Select Case iTimeout
                                    Case 1 To 127
                                        bPin = bPin Or WITH_TIMEOUT_FLAG
                                End Select
                            End If
                            oParamList.Add(bPin)
                            oParamList.Add(CByte(.Status))
                            If (bPin And WITH_TIMEOUT_FLAG) <> 0 Then
                                oParamList.Add(CByte(iTimeout))
                            End If
                        End With
                    Next
                    bParams = oParamList.ToArray
                    bResult = Nothing
                    bRet = Query(CByte(&HDC), bParams, bResult)
                End If
            End If

            Return bRet
        End Function

        ''' <summary>
        ''' A Nothing or empty list returns False without sending.
        ''' </summary>
        Public Function GPIOSetStatus(ByVal oGPIOStatusList As List(Of GPIOStatus)) As Boolean
            Dim bRet As Boolean = False

            If oGPIOStatusList IsNot Nothing AndAlso oGPIOStatusList.Count > 0 Then
                bRet = GPIOSetStatus(oGPIOStatusList.ToArray)
            End If

            Return bRet
        End Function

        ''' <summary>
        ''' The status byte is cast directly to IOStatusConstants, so any combination of flags can
        ''' be passed.
        ''' </summary>
        Public Function GPIOSetStatus(ByVal bPinNo As Byte, ByVal bStatus As Byte) As Boolean
            Return GPIOSetStatus(New GPIOStatus(bPinNo, CType(bStatus, IOStatusConstants)))
        End Function

        Public Function GPIOSetStatus(ByVal bPinNo As Byte, ByVal bStatus As Byte, ByVal iTimeout As Integer) As Boolean
            Return GPIOSetStatus(New GPIOStatus(bPinNo, CType(bStatus, IOStatusConstants), iTimeout))
        End Function

        ''' <summary>
        ''' First byte of the latest chunk that arrived with no packet open. SendGNetCMD clears it
        ''' before sending and treats ASC_ACK here as success when no text reply came.
        ''' </summary>
        Private m_bOneByteReplay As Byte

        Private Enum SendCmdStepConstants As Integer
            Idle = 0
            Waiting
            Ack
            Nak
        End Enum

        ''' <summary>
        ''' Keeps SendGNetCMD calls from overlapping, as m_iQueryStatus does for Query.
        ''' </summary>
        Private m_iSendCMDStatus As SendCmdStepConstants = SendCmdStepConstants.Idle
        Private m_oSendCmdWait As New System.Threading.ManualResetEvent(False)
        ''' <summary>
        ''' Text reply captured for the SendGNetCMD in progress; Nothing means none has arrived yet.
        ''' </summary>
        Private m_bGNetBuffer() As Byte

        ''' <summary>
        ''' Gives a complete STX package to the waiting SendGNetCMD when one is in progress and no
        ''' reply is stored yet. Any other package is raised as OnGNetEvent, without its leading STX
        ''' and closing CR.
        ''' </summary>
        Private Sub OnGNetPackage(ByVal bPackageBuffer() As Byte)
            If bPackageBuffer IsNot Nothing Then
                If m_iSendCMDStatus <> SendCmdStepConstants.Idle AndAlso m_bGNetBuffer Is Nothing Then
                    m_bGNetBuffer = bPackageBuffer
                    m_oSendCmdWait.Set()
                Else
                    Dim iLength As Integer = bPackageBuffer.Length

                    If iLength >= 2 Then iLength -= 2
                    Try
                        fireGNetEvent(System.Text.Encoding.Default.GetString(bPackageBuffer, 1, iLength))
                    Catch ex As Exception
                        fireOnError("GNetTCPClient.OnGNetPackage()", ex)
                    End Try

                End If
            End If
        End Sub

        ''' <summary>
        ''' Handler exceptions are reported through fireOnError instead of propagating.
        ''' </summary>
        Protected Overridable Sub fireGNetEvent(ByVal szEvent As String)
            Try
                RaiseEvent OnGNetEvent(Me, szEvent)
            Catch ex As Exception
                fireOnError("GNetTCPClient.fireGNetEvent()", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Discards the reply text and uses GNetTimeout.
        ''' </summary>
        Public Function SendGNetCMD(ByVal szCMD As String, ByVal bIsRxChkSum As Boolean, ByVal bIsTxChkSum As Boolean) As Boolean
            Dim szResult As String = Nothing

            Return SendGNetCMD(szResult, szCMD, bIsRxChkSum, bIsTxChkSum, m_iGNetTimeout)
        End Function

        Public Function SendGNetCMD(ByRef szResult As String, ByVal szCMD As String, ByVal bIsRxChkSum As Boolean, ByVal bIsTxChkSum As Boolean) As Boolean
            Return SendGNetCMD(szResult, szCMD, bIsRxChkSum, bIsTxChkSum, m_iGNetTimeout)
        End Function

        ''' <summary>
        ''' Sends a text command framed as STX, the command bytes, an optional two-character
        ''' checksum and CR, then waits for a reply. Only one runs at a time; a busy call or an
        ''' empty command returns False without sending. Success means the reply text starts with
        ''' "A", or, when no text came and no receive checksum is expected, a bare ACK byte.
        ''' </summary>
        Public Function SendGNetCMD(ByRef szResult As String, ByVal szCMD As String, ByVal bIsRxChkSum As Boolean, ByVal bIsTxChkSum As Boolean, ByVal iTimeout As Integer) As Boolean
            Dim oCmdBuf As New System.Text.StringBuilder
            Dim iBufLen As Integer
            Dim bSuccess As Boolean = False

            szResult = Nothing
            If m_iSendCMDStatus = SendCmdStepConstants.Idle Then
                m_iSendCMDStatus = SendCmdStepConstants.Waiting
                Try
                    Dim i, iGNetLen As Integer
                    Dim bCmdBuf() As Byte
                    Dim bRxBuf() As Byte
                    Dim bChecksum As Integer

                    If Not szCMD Is Nothing Then
                        iBufLen = szCMD.Length
                    End If
                    If iBufLen > 0 Then
                        'Prepare CMD message
                        bCmdBuf = System.Text.Encoding.Default.GetBytes(szCMD)
                        ' The byte count under the default encoding can differ from the character
                        ' count, so the length is taken from the encoded bytes.
                        iBufLen = bCmdBuf.Length
                        If bIsTxChkSum Then
                            ReDim bRxBuf(iBufLen + 3)
                        Else
                            ReDim bRxBuf(iBufLen + 1)
                        End If
                        System.Array.Copy(bCmdBuf, 0, bRxBuf, 1, iBufLen)
                        bRxBuf(0) = ASC_STX
                        ' The checksum is the byte sum modulo 256, written as two uppercase hex
                        ' digits: for "AB" the sum is &H83 and the frame is STX A B 8 3 CR.
                        If bIsTxChkSum Then
                            'Calculate Checksum
                            For i = 0 To UBound(bCmdBuf)
                                bChecksum += bCmdBuf(i)
                                bChecksum = bChecksum And &HFF
                            Next
                            bRxBuf(iBufLen + 1) = CByte(bChecksum >> 4)
                            bRxBuf(iBufLen + 2) = CByte(bChecksum And &HF)
                            For i = iBufLen + 1 To iBufLen + 2
                                If CInt(bRxBuf(i)) > &H9 Then
                                    bRxBuf(i) += &H37 '(&H41 - &HA)
                                Else
                                    bRxBuf(i) += &H30
                                End If
                            Next
                        End If
                        bRxBuf(UBound(bRxBuf)) = ASC_CR
                        bCmdBuf = Nothing

                        ' The reply slots are cleared before sending, so a reply stored before
                        ' this send is not read as this command's reply.
                        m_bGNetBuffer = Nothing
                        m_bOneByteReplay = 0
                        m_oSendCmdWait.Reset()
                        If AsyncSend(bRxBuf, 0, bRxBuf.Length) Then
                            If iTimeout > TIMEOUT_INFINITE Then
                                m_iQueryTickCount = System.Environment.TickCount
                                While Not (m_bIsCancel OrElse (Math.Abs(System.Environment.TickCount - m_iQueryTickCount) > iTimeout))
                                    Try
                                        Application.DoEvents()
                                    Catch ex As Exception
                                    End Try
                                    ' The event is set either by a text package or by a one-byte
                                    ' ACK or NAK, so bSuccess here means only that something
                                    ' arrived.
                                    If m_oSendCmdWait.WaitOne(1, False) Then
                                        bSuccess = True
                                        Exit While
                                    End If
                                End While
                            End If
                        End If
                        If bSuccess Then
                            bSuccess = False
                            iGNetLen = 0
                            If Not m_bGNetBuffer Is Nothing Then
                                iGNetLen = m_bGNetBuffer.Length
                            End If

                            ' The checksum covers bytes 1 through iGNetLen - 4. After the loop, i
                            ' is iGNetLen - 3, so the two bytes before the closing CR are read as
                            ' the hex checksum. The returned text is iGNetLen - 4 bytes starting
                            ' at index 1.
                            If bIsRxChkSum Then
                                bChecksum = 0
                                If iGNetLen > 3 Then
                                    For i = 1 To iGNetLen - 4
                                        bChecksum += m_bGNetBuffer(i)
                                        bChecksum = bChecksum And &HFF
                                    Next
                                    If bChecksum = Int("&H" & Chr(CInt(m_bGNetBuffer(i))) & Chr(CInt(m_bGNetBuffer(i + 1)))) Then
                                        szResult = System.Text.Encoding.Default.GetString(m_bGNetBuffer, 1, iGNetLen - 4)
                                        If Left(szResult, 1) = "A" Then
                                            bSuccess = True
                                        End If
                                    End If
                                End If
                            Else
                                ' With no text package, a NAK byte or a timeout leaves the result
                                ' False.
                                If iGNetLen = 0 Then
                                    If m_bOneByteReplay = ASC_ACK Then
                                        bSuccess = True
                                    End If
                                Else
                                    ' Without a receive checksum, the text is everything after
                                    ' STX, including the closing CR.
                                    szResult = System.Text.Encoding.Default.GetString(m_bGNetBuffer, 1, iGNetLen - 1)
                                    If Left(szResult, 1) = "A" Then
                                        bSuccess = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    fireOnError("GNetTCPClient.SendGNetCmd()", ex)
                End Try

                ' Reset on every path so the next command can be sent.
                m_iSendCMDStatus = SendCmdStepConstants.Idle
            End If

            Return bSuccess
        End Function

        ''' <summary>
        ''' True while a Query or a SendGNetCMD is in progress.
        ''' </summary>
        Public ReadOnly Property IsBusy() As Boolean
            Get
                Return (m_iQueryStatus <> SendCmdStepConstants.Idle) Or (m_iSendCMDStatus <> SendCmdStepConstants.Idle)
            End Get
        End Property

#Region "Event Args"
        ''' <summary>
        ''' Data for OnGNetPlusEvent; Address is the packet's address byte, and EventID is
        ''' EVENT_ID_NOT_EVENT unless the packet is an event that carries an ID.
        ''' </summary>
        <System.Diagnostics.DebuggerDisplay("{Address}, {ReplyCode}, {EventID}, {Datas}")> _
        Public Class GNetPlusEventArgs
            Inherits EventArgs

            Public ReadOnly Address As Integer
            Public ReadOnly ReplyCode As ReplyCodeConstants
            Public ReadOnly EventID As Integer
            Public ReadOnly Datas() As Byte

            Public Sub New(ByVal iAddress As Integer, ByVal iReplyCode As ReplyCodeConstants, ByVal iEventID As Integer, ByVal bDatas() As Byte)
                Address = iAddress
                ReplyCode = iReplyCode
                EventID = iEventID
                Datas = bDatas
            End Sub

            ''' <summary>
            ''' Joins address, reply code, event ID and data with commas, with the numbers in hex,
            ''' and skips any part that is absent: address 1, EVENT, ID 7 and data AA BB give
            ''' "01,EVENT,07,AABB". An unknown reply code prints "?".
            ''' </summary>
            Public Overrides Function ToString() As String
                Dim sbValue As New System.Text.StringBuilder

                With sbValue
                    If Address > -1 Then
                        .Append(Address.ToString("X").PadLeft(2, "0"c))
                        .Append(",")
                    End If
                    Select Case ReplyCode
                        Case ReplyCodeConstants.ACK, ReplyCodeConstants.EVENT, ReplyCodeConstants.NAK
                            .Append(ReplyCode.ToString())
                        Case Else
                            .Append("?")
                    End Select
                    If EventID <> -1 Then
                        .Append(",")
                        .Append(EventID.ToString("X").PadLeft(2, "0"c))
                    End If
                    If Not Datas Is Nothing AndAlso Datas.Length > 0 Then
                        .Append(",")
                        .Append(System.BitConverter.ToString(Datas).Replace("-", ""))
                    End If
                End With

                Return sbValue.ToString()
            End Function

        End Class
#End Region


    End Class
End Namespace
