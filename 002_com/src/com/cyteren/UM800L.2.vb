Imports System.Threading

Imports com.cyteren.Gen2
Imports com.cyteren.GNetPlus

Namespace com.cyteren
Partial Class UM800L
    Inherits System.ComponentModel.Component

    '+++ Others
    Private Function NewTagInfo(ByVal iDeviceID As Int32, ByVal iIndex As Int32, ByVal iRSSI As Int32, ByVal iFrequencyKHz As Integer, _
                                ByVal bIsXEPCWithTID As Boolean, ByVal bEPCs() As Byte, ByVal bTIDs() As Byte, ByVal oData As TagData, _
                                ByVal iAntenna As Integer) As TagInfo
        ' Builds a tag object of the caller-chosen type m_oNewTagType through
        ' Activator.CreateInstance, passing the same nine arguments as the TagInfo constructor.
        ' Any failure is swallowed: a missing matching constructor, a constructor that throws, or
        ' a type that DirectCast cannot turn into TagInfo. In each of those cases the code falls
        ' back to a plain TagInfo, so callers never see Nothing unless the TagInfo constructor
        ' itself throws.
        Dim oTagInfo As TagInfo = Nothing
        If m_oNewTagType IsNot Nothing Then
            Try
                oTagInfo = DirectCast(Activator.CreateInstance(m_oNewTagType, iDeviceID, iIndex, iRSSI, iFrequencyKHz, bIsXEPCWithTID, bEPCs, bTIDs, oData, iAntenna), TagInfo)
            Catch ex As Exception

            End Try
        End If
        ' Reached both when no custom type is set and when the custom creation failed above, so
        ' one fallback covers both cases.
        If oTagInfo Is Nothing Then
            oTagInfo = New TagInfo(iDeviceID, iIndex, iRSSI, iFrequencyKHz, bIsXEPCWithTID, bEPCs, bTIDs, oData, iAntenna)
        End If
        Return oTagInfo
    End Function

    ''' <summary>
    ''' Shorter form for callers that have no TagData; it forwards Nothing as oData and keeps the
    ''' other values in the same order.
    ''' </summary>
    Private Function NewTagInfo(ByVal iDeviceID As Int32, ByVal iIndex As Int32, ByVal iRSSI As Int32, _
                                ByVal iFrequencyKHz As Integer, ByVal bIsXEPCWithTID As Boolean, ByVal bEPCs() As Byte, _
                                ByVal bTIDs() As Byte, ByVal iAntenna As Integer) As TagInfo
        Return NewTagInfo(iDeviceID, iIndex, iRSSI, iFrequencyKHz, bIsXEPCWithTID, bEPCs, bTIDs, Nothing, iAntenna)
    End Function

#Region " GigaNetPlus Function "
    ''' <summary>
    ''' Opens the link and reports whether the port ended up open; any exception returns False
    ''' instead of propagating. The baud rate is taken only from the text before the first comma of
    ''' Settings, so "9600,n,8,1" gives 9600. Text that is not a number falls back to 19200. The
    ''' parsed rate only picks the reply timeout, while the full Settings string is handed to
    ''' GNetPlus unchanged.
    ''' </summary>
    Public Function Connect(ByVal PortName As String, ByVal Settings As String) As Boolean
        Dim szSettings As String
        Dim iBaudRate As Integer
        Dim iPos As Integer
        Try
            Connect = False
            Dim bOpenPortError As Boolean = False
            ' Resets the EEPROM transfer limit on every connect, so a limit lowered for an earlier
            ' device does not carry over.
            m_iMaxEEPRomReadWriteLen = MAX_EEPROM_READ_WRITE_LEN

            '---
            szSettings = Settings
            ' InStr is 1-based, so a comma at position 5 keeps the first 4 characters.
            iPos = InStr(szSettings, ",")
            If iPos > 0 Then
                szSettings = Mid(szSettings, 1, iPos - 1)
            End If
            If Int32.TryParse(szSettings, iBaudRate) = False Then
                iBaudRate = 19200
            End If
            '---

            With m_oGNetPlus
                ' An already open port is closed and a fixed 250 ms pause is taken before the new
                ' name and settings are applied, because the name cannot simply be swapped on an
                ' open link.
                If .PortOpen Then
                    .PortOpen = False
                    Thread.Sleep(250)
                End If

                .PortName = PortName
                .Settings = Settings
                ' The port is opened twice at most: one retry follows after 100 ms, and no further
                ' attempts are made.
                .PortOpen = True
                If .PortOpen = False Then
                    Thread.Sleep(100)
                    .PortOpen = True
                End If

                .SThreshold = 0
                .RThreshold = 1
                .CommMonitorType = GNetPlus.CommMonitorTypeConstants.comMonitorRAW
                ' Slow links get more time per reply, for example 4800 baud gets 1500 ms and 19200
                ' gets 1000 ms. This overwrites any Timeout set before Connect, so custom timeouts
                ' must be set afterwards.
                If iBaudRate < 9600 Then
                    .GNetTimeout = 1500
                Else
                    .GNetTimeout = 1000
                End If
                .GNetEvent = GNetPlus.GNetEventConstants.GNetEvent_Both

                ' The result is the port state read back after setup, not the result of the open
                ' call.
                Connect = .PortOpen
                If Connect Then
                    ' After a short pause, any bytes already sitting in the receive buffer are
                    ' discarded so they are not read as part of the first reply.
                    Thread.Sleep(50)
                    If 0 < .InBufferCount Then
                        .InBufferCount = 0
                    End If
                End If
            End With
        Catch ex As Exception
            Connect = False
        End Try
    End Function

    ''' <summary>
    ''' Gives callers direct access to the underlying GNetPlus object, including settings that this
    ''' class does not wrap.
    ''' </summary>
    Public ReadOnly Property GNetPlus() As GNetPlus
        Get
            Return m_oGNetPlus
        End Get
    End Property

    ''' <summary>
    ''' This property and the ones after it read and write straight through to m_oGNetPlus. Nothing
    ''' is cached here, so each read reflects the link's current value.
    ''' </summary>
    Public Property CommPort() As String
        Get
            Return m_oGNetPlus.CommPort
        End Get
        Set(ByVal Value As String)
            m_oGNetPlus.CommPort = Value
        End Set
    End Property

    Public Property PortOpen() As Boolean
        Get
            Return m_oGNetPlus.PortOpen
        End Get
        Set(ByVal Value As Boolean)
            m_oGNetPlus.PortOpen = Value
        End Set
    End Property

    ''' <summary>
    ''' Read-only view of the open error state held by GNetPlus; Connect itself does not consult it.
    ''' </summary>
    Public ReadOnly Property IsOpenPortError() As Boolean
        Get
            Return m_oGNetPlus.IsOpenPortError
        End Get
    End Property

    Public Property Settings() As String
        Get
            Return m_oGNetPlus.Settings
        End Get
        Set(ByVal Value As String)
            m_oGNetPlus.Settings = Value
        End Set
    End Property

    ''' <summary>
    ''' The port enumeration members below only forward to GNetPlus and add no filtering of their
    ''' own.
    ''' </summary>
    Public Function NumberOfCommPorts() As Integer
        Return m_oGNetPlus.NumberOfCommPorts
    End Function

    Public Function EnumCommPort(ByVal Index As Integer) As String
        Return m_oGNetPlus.EnumCommPort(Index)
    End Function

    Public Function EnumCommPortEx(ByVal Index As Integer) As String
        Return m_oGNetPlus.EnumCommPortEx(Index)
    End Function

    Public Function EnumCommPortEx(ByVal Index As String) As String
        Return m_oGNetPlus.EnumCommPortEx(Index)
    End Function

    Public Function EnumCommPort() As GNetPlus.PortInfo()
        Return m_oGNetPlus.EnumCommPort()
    End Function


    ''' <summary>
    ''' Re-raises port events with this component as the sender. Exceptions thrown by the caller's
    ''' handlers are swallowed so they never flow back into the GNetPlus code that raised the event.
    ''' </summary>
    <DebuggerNonUserCode()>
    Private Sub m_oGNetPlus_OnPort(ByVal sender As Object, ByVal iAction As IMSComm.CommPortEventConstants, ByVal CommPort As String) Handles m_oGNetPlus.OnPort
        Try
            RaiseEvent OnPort(Me, iAction, CommPort)
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Forwards raw traffic monitor data unchanged. Connect selects comMonitorRAW, so the buffer
    ''' holds raw bytes, and handler exceptions are swallowed as in OnPort.
    ''' </summary>
    <DebuggerNonUserCode()>
    Private Sub m_oGNetPlus_OnMonitor(ByVal sender As Object,
                                             ByVal iType As CommMonitorTypeConstants,
                                             ByVal iEvent As CommMonitorEventConstants,
                                             ByVal bBuffer() As Byte) Handles m_oGNetPlus.OnMonitor
        Try
            RaiseEvent OnMonitor(Me, iType, iEvent, bBuffer)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' On every open, all per-device cached state is reset so values learned from a previously
    ''' connected reader are not reused. This covers the selected tag, EEPROM limit, sensitivities,
    ''' security code, device info, GPIO pin count, trigger count, tag event support and reflect
    ''' power value. For non-listener links the device is then checked through IsCYTERENDevice with
    ''' its checked flag cleared. If that check fails, the port is closed again and OnPortOpen is
    ''' not raised, so the caller never sees the open. A close notification only raises the event.
    ''' </summary>
    <DebuggerNonUserCode()>
    Private Sub m_oGNetPlus_OnPortOpen(sender As Object, bIsPortOpened As Boolean) Handles m_oGNetPlus.OnPortOpen
        Dim bRaiseEvent As Boolean = True
        If bIsPortOpened Then
            m_oCurrentTag = Nothing
            m_iMaxEEPRomReadWriteLen = MAX_EEPROM_READ_WRITE_LEN
            m_bIsSupportEEPRomReadLenChecked = False
            m_iLastSensitivitys = Nothing
            m_szLastSensitivityDeviceInfo = Nothing
            m_bIsSupportSecurityCode = False
            m_szSecurityCode = Nothing
            m_oDeviceInfo = Nothing
            m_bIsCYTERENDevice = False
            m_bIsCYTERENDeviceChecked = False
            m_bIsCheckGPIOMaxPins = False
            m_iGPIOMaxPins = GPIO_DEFAULT_MAX_PINS
            m_bGPIOMaxPinNo = GPIOPinNoConstants.GPIO13
            m_bIsCheckTriggerMaxSourceCount = False
            m_iTriggerMaxSourceCount = 0
            ' Checked and supported flags are reset together, so the tag event capability is
            ' looked up again for the new device.
            m_bIsTagEventTypeChecked = False
            m_bIsTagEventTypeSupported = False
            m_iReflectPowerGValue = -1

            ' Connections of type TCPListenerComm skip the device check and always raise the
            ' event.
            If TypeOf (m_oGNetPlus.CurrentMSComm) IsNot TCPListenerComm Then
                If Not IsCYTERENDevice Then
                    m_oGNetPlus.PortOpen = False
                    bRaiseEvent = False
                End If
            End If
        End If

        ' Handler exceptions are swallowed so a faulty subscriber cannot break the open or close
        ' sequence.
        If bRaiseEvent Then
            Try
                RaiseEvent OnPortOpen(Me, bIsPortOpened)
            Catch ex As Exception

            End Try
        End If
    End Sub


    Public Property RTSEnable() As Boolean
        Get
            Return m_oGNetPlus.RTSEnable
        End Get
        Set(ByVal Value As Boolean)
            m_oGNetPlus.RTSEnable = Value
        End Set
    End Property

    Public Property DTREnable() As Boolean
        Get
            Return m_oGNetPlus.DTREnable
        End Get
        Set(ByVal Value As Boolean)
            m_oGNetPlus.DTREnable = Value
        End Set
    End Property

    Public ReadOnly Property CDHolding() As Boolean
        Get
            Return m_oGNetPlus.CDHolding
        End Get
    End Property

    Public ReadOnly Property DSRHolding() As Boolean
        Get
            Return m_oGNetPlus.DSRHolding
        End Get
    End Property

    Public ReadOnly Property CTSHolding() As Boolean
        Get
            Return m_oGNetPlus.CTSHolding
        End Get
    End Property


    ''' <summary>
    ''' Maps to GNetTimeout, the same value Connect sets to 1000 or 1500 ms.
    ''' </summary>
    Public Property Timeout() As Integer
        Get
            Return m_oGNetPlus.GNetTimeout
        End Get
        Set(ByVal Value As Integer)
            m_oGNetPlus.GNetTimeout = Value
        End Set
    End Property

    ''' <summary>
    ''' Besides addressing the reader, this value is stamped as the device ID on every TagInfo
    ''' returned by InventoryTags and SelectTag.
    ''' </summary>
    Public Property CurrentAddress() As Byte
        Get
            Return m_oGNetPlus.CurrentAddress
        End Get
        Set(ByVal Value As Byte)
            m_oGNetPlus.CurrentAddress = Value
        End Set
    End Property

    ''' <summary>
    ''' The overloads below fill in defaults: INVENTORY_TAG_TIMEOUT as the wait between tag replies,
    ''' and raising OnNewTag for each tag.
    ''' </summary>
    Public Function InventoryTags() As List(Of TagInfo)
        Return InventoryTags(False, INVENTORY_TAG_TIMEOUT, True)
    End Function
    Public Function InventoryTags(ByVal iWaitNextTagTimeout As Integer) As List(Of TagInfo)
        Return InventoryTags(False, iWaitNextTagTimeout, True)
    End Function
    Public Function InventoryTags(ByVal bIsReplyTagWithTID As Boolean) As List(Of TagInfo)
        Return InventoryTags(bIsReplyTagWithTID, INVENTORY_TAG_TIMEOUT, True)
    End Function
    Public Function InventoryTags(ByVal bInvetoryTagMode As InvetoryTagModeConstants) As List(Of TagInfo)
        Return InventoryTags(bInvetoryTagMode, INVENTORY_TAG_TIMEOUT, True)
    End Function
    Public Function InventoryTags(ByVal bIsReplyTagWithTID As Boolean, ByVal iWaitNextTagTimeout As Integer) As List(Of TagInfo)
        Return InventoryTags(bIsReplyTagWithTID, iWaitNextTagTimeout, True)
    End Function
    Public Function InventoryTags(ByVal bInvetoryTagMode As InvetoryTagModeConstants, ByVal iWaitNextTagTimeout As Integer) As List(Of TagInfo)
        Return InventoryTags(bInvetoryTagMode, iWaitNextTagTimeout, True)
    End Function
    ''' <summary>
    ''' Maps the Boolean onto a mode: True asks for XEPC replies that carry the TID, and False asks
    ''' for EPC only.
    ''' </summary>
    Public Function InventoryTags(ByVal bIsReplyTagWithTID As Boolean, ByVal iWaitNextTagTimeout As Integer, ByVal bIsRaiseNewTagEvent As Boolean) As List(Of TagInfo)
        Dim bInvetoryTagMode As InvetoryTagModeConstants = InvetoryTagModeConstants.EPC
        If bIsReplyTagWithTID Then
            bInvetoryTagMode = InvetoryTagModeConstants.XEPC
        End If
        Return InventoryTags(bInvetoryTagMode, iWaitNextTagTimeout, bIsRaiseNewTagEvent)
    End Function
    ''' <summary>
    ''' Sends inventory command &amp;H43 with the mode byte, then parses each of the multiple
    ''' replies into a TagInfo. The caller's wait is applied to WaitMultipleReplyTimeout only for
    ''' this call. The saved value is restored afterwards, including after an exception, because the
    ''' Catch does not exit early. The method returns Nothing when the query fails or brings no
    ''' replies, and an empty list when every reply is rejected.
    ''' </summary>
    Public Function InventoryTags(ByVal bInvetoryTagMode As InvetoryTagModeConstants _
                                  , ByVal iWaitNextTagTimeout As Integer, ByVal bIsRaiseNewTagEvent As Boolean) As List(Of TagInfo)
        Dim oTagList As List(Of TagInfo) = Nothing
        Dim oTagInfo As TagInfo
        Dim oGNetPlus As GNetPlus
        Dim iInvetoryTagTimeout As Integer
        Dim iDeviceID As Integer
        Dim bTagDatas() As Byte
        Dim iRepliesCount As Integer
        Dim y As Integer

        oGNetPlus = m_oGNetPlus
        iInvetoryTagTimeout = oGNetPlus.WaitMultipleReplyTimeout
        oGNetPlus.WaitMultipleReplyTimeout = iWaitNextTagTimeout
        Try
            ' Modes outside 1 to 7 are forced to XEPC, so a mode of 0 or 8 still runs an inventory
            ' instead of failing.
            If CByte(bInvetoryTagMode) < 1 OrElse CByte(bInvetoryTagMode) > 7 Then
                bInvetoryTagMode = InvetoryTagModeConstants.XEPC
            End If
            If oGNetPlus.Query(&H43, bInvetoryTagMode) Then
                iDeviceID = oGNetPlus.CurrentAddress
                iRepliesCount = oGNetPlus.GetReplyValuesCount
                ' The list is created only when at least one reply arrived; this is why callers
                ' get Nothing rather than an empty list when the reader stays silent.
                If iRepliesCount > 0 Then
                    oTagList = New List(Of TagInfo)
                    For y = 0 To iRepliesCount - 1
                        bTagDatas = Nothing
                        If oGNetPlus.GetReplyValues(y, bTagDatas, -1, 0) Then
                            If bTagDatas IsNot Nothing Then
                                ' Replies of 6 bytes or fewer are skipped without an error, and
                                ' parsing of the remaining replies continues.
                                If bTagDatas.Length > 6 Then
                                    oTagInfo = BytesToTagInfo(iDeviceID, bTagDatas, 0)
                                    If oTagInfo IsNot Nothing Then
                                        oTagList.Add(oTagInfo)
                                        ' Events are raised in reply order, while the list is
                                        ' still being filled. An exception from a handler is
                                        ' reported through DisplayException, and the loop goes on
                                        ' to the next tag.
                                        If bIsRaiseNewTagEvent Then
                                            Try
                                                RaiseEvent OnNewTag(Me, oTagInfo)
                                            Catch ex As Exception
                                                DisplayException("UM800L.InventoryTags - ", ex)
                                            End Try
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            DisplayException("UM800L.InventoryTags - ", ex)
        End Try
        ' Restores the reply wait saved before the query, so the temporary value never outlives
        ' this call.
        oGNetPlus.WaitMultipleReplyTimeout = iInvetoryTagTimeout
        oGNetPlus = Nothing
        Return oTagList
    End Function

    ''' <summary>
    ''' Selects a tag by exact EPC. The parameter block is one length byte followed by the EPC, so a
    ''' 12-byte EPC sends 13 bytes starting with 12. Empty input, or an EPC longer than
    ''' UHF_PC_EPC_MAX_BYTE_LENGTH, returns False without sending anything. Success also requires
    ''' that the reply parses into a tag, and that parsed tag becomes the current tag. This form
    ''' does not clear m_oCurrentTag first, so a failed select leaves the previous current tag in
    ''' place.
    ''' </summary>
    Public Function SelectTag(ByVal bEPCs() As Byte) As Boolean
        Dim bResult As Boolean = False
        Dim iEPCLen As Integer = 0
        Dim bParams() As Byte = Nothing
        If bEPCs IsNot Nothing Then
            iEPCLen = bEPCs.Length
        End If
        If iEPCLen > 0 AndAlso iEPCLen <= UHF_PC_EPC_MAX_BYTE_LENGTH Then
            ReDim bParams(0 To 0 + iEPCLen + 1 - 1)
            bParams(0) = CByte(iEPCLen)
            Array.Copy(bEPCs, 0, bParams, 1, iEPCLen)
            bResult = m_oGNetPlus.Query(&H33, bParams, -1, 0, 0, 0, -1)
            If bResult Then
                If SelectTagGetReplyTagInfo() Is Nothing Then
                    bResult = False
                End If
            End If
        End If
        Return bResult
    End Function
    ''' <summary>
    ''' Hex text that HexToBytes cannot turn into bytes leads to the empty input path above, which
    ''' returns False.
    ''' </summary>
    Public Function SelectTag(ByVal szEPCHex As String) As Boolean
        Return SelectTag(HexToBytes(szEPCHex))
    End Function
    Public Function SelectTag(ByVal bMemBank As MemBank, ByVal bMaskDatas() As Byte) As TagInfo
        Return SelectTag(New SelectTagInfo(bMemBank, bMaskDatas))
    End Function
    Public Function SelectTag(ByVal ParamArray oMemBanks() As SelectMemBankData) As TagInfo
        Return SelectTag(New SelectTagInfo(oMemBanks))
    End Function
    ''' <summary>
    ''' A Nothing list throws on ToArray before anything is sent.
    ''' </summary>
    Public Function SelectTag(ByVal oMemBankList As List(Of SelectMemBankData)) As TagInfo
        Return SelectTag(New SelectTagInfo(oMemBankList.ToArray))
    End Function
    ''' <summary>
    ''' Builds one select command covering one or more memory bank masks. The 3-byte header is 0,
    ''' session, target. Each bank then adds 7 bytes: action, bank, mask start bit as four
    ''' big-endian bytes, and the low byte of the mask bit length. The mask bytes follow those 7
    ''' bytes. For example, a 96-bit EPC mask adds 7 + 12 = 19 bytes, giving 22 in total. The
    ''' current tag is cleared up front, so any failure leaves no current tag.
    ''' </summary>
    Public Function SelectTag(ByVal oSelectTagInfo As SelectTagInfo) As TagInfo
        Dim oTagInfo As TagInfo = Nothing
        If oSelectTagInfo IsNot Nothing AndAlso oSelectTagInfo.MemBanks IsNot Nothing Then
            Dim bParams(0 To 255) As Byte
            Dim oSelectMemBankInfo As SelectMemBankInfo
            Dim iMaskBitLen As Integer
            Dim iMaskByteCount As Integer
            Dim iIndex As Integer
            Dim y As Integer

            m_oCurrentTag = Nothing
            iIndex = 0
            For y = 0 To oSelectTagInfo.MemBanks.Length - 1
                oSelectMemBankInfo = oSelectTagInfo.MemBanks(y)
                iMaskBitLen = oSelectMemBankInfo.MaskBitLength
                ' Rounds bits up to whole bytes, for example 12 bits needs 2 bytes and 96 bits
                ' needs 12.
                iMaskByteCount = (iMaskBitLen + 7) >> 3
                oSelectMemBankInfo = Nothing
                ' A bank with a zero-length mask, or one that would push the block to 255 bytes,
                ' abandons the whole select. Banks already written are discarded, nothing is sent,
                ' and Nothing is returned.
                If iMaskByteCount = 0 OrElse iIndex + iMaskByteCount + 7 >= 255 Then
                    iIndex = 0
                    Exit For
                End If
                ' The session and target header is written only once, before the first bank.
                If iIndex = 0 Then
                    bParams(0) = 0
                    With oSelectTagInfo
                        bParams(1) = CByte(.Sesstion)
                        bParams(2) = CByte(.Target)
                    End With
                    iIndex = 3
                End If
                With oSelectTagInfo.MemBanks(y)
                    bParams(iIndex + 0) = CByte(.Action)
                    bParams(iIndex + 1) = CByte(.MemBank)
                    bParams(iIndex + 2) = CByte((.MaskStartBit >> 24) And &HFF)
                    bParams(iIndex + 3) = CByte((.MaskStartBit >> 16) And &HFF)
                    bParams(iIndex + 4) = CByte((.MaskStartBit >> 8) And &HFF)
                    bParams(iIndex + 5) = CByte(.MaskStartBit And &HFF)
                    bParams(iIndex + 6) = CByte(iMaskBitLen And &HFF)
                    iIndex += 7
                    ' MaskDatas must hold at least iMaskByteCount bytes, or Array.Copy throws out
                    ' of this method.
                    Array.Copy(.MaskDatas, 0, bParams, iIndex, iMaskByteCount)
                    iIndex += iMaskByteCount
                End With
            Next
            If iIndex > 0 Then
                ' Trims the 256-byte work buffer to the bytes actually written before sending.
                ReDim Preserve bParams(0 To iIndex - 1)
                If m_oGNetPlus.Query(&H33, bParams, -1, 0, 0, 0, -1) Then
                    oTagInfo = SelectTagGetReplyTagInfo()
                End If
            End If
        End If
        Return oTagInfo
    End Function
    ''' <summary>
    ''' Parses the select reply into the current tag. Byte 0 is the tag length, and the PC+EPC
    ''' begins at byte 1, with its length derived from the byte at index 1. If the tag length
    ''' exceeds the PC+EPC length, the rest is an inline TID. For example, a tag length of 20 with a
    ''' PC+EPC of 14 gives a 6-byte TID at bytes 15 to 20. Otherwise a separate TID length byte
    ''' follows the tag. In both layouts one optional trailing byte is read as bXTID.
    ''' </summary>
    Private Function SelectTagGetReplyTagInfo() As TagInfo
        Dim oTagInfo As TagInfo = Nothing
        Dim bReplyDatas() As Byte = Nothing
        Dim iDeviceID As Integer
        Dim iEPCLen As Integer
        Dim bTIDLen As Integer
        Dim bXTID As Integer
        Dim bEPCs() As Byte
        Dim bTIDs() As Byte
        Dim iIndex As Integer
        Dim iTagLen As Integer
        Dim bIsXEPCWithTID As Boolean

        iDeviceID = m_oGNetPlus.CurrentAddress
        If m_oGNetPlus.GetReplyValue(bReplyDatas, -1, 0) Then
            ' A reply shorter than 3 bytes leaves iTagLen at 0, so no tag is returned.
            If bReplyDatas.Length >= 3 Then
                iTagLen = CInt(bReplyDatas(0))
            End If
            If iTagLen > 0 Then
                bEPCs = Nothing
                bTIDs = Nothing
                bXTID = -1
                iIndex = 0
                bTIDLen = 0
                bXTID = -1
                bIsXEPCWithTID = False
                iEPCLen = GetPCEPCByteLength(bReplyDatas(1))
                If iTagLen > iEPCLen Then
                    bTIDLen = iTagLen - iEPCLen
                    iIndex = 1 + iEPCLen
                    bIsXEPCWithTID = True
                Else
                    iIndex = 1 + iTagLen
                    If iIndex < bReplyDatas.Length Then
                        bTIDLen = bReplyDatas(iIndex)
                        iIndex += 1
                    End If
                End If
                If bTIDLen > 0 Then
                    Dim iNewIndex As Integer = iIndex + bTIDLen
                    ' The TID is copied only when it fits inside the reply; a truncated TID is
                    ' dropped instead of being read past the end.
                    If iNewIndex <= bReplyDatas.Length Then
                        ReDim bTIDs(0 To bTIDLen - 1)
                        Array.Copy(bReplyDatas, iIndex, bTIDs, 0, bTIDLen)
                        iIndex = iNewIndex
                        bIsXEPCWithTID = True
                    End If
                End If
                If iIndex < bReplyDatas.Length Then
                    bXTID = bReplyDatas(iIndex)
                    iIndex += 1
                End If
                If iIndex > bReplyDatas.Length Then
                    iTagLen = 0
                Else
                    ' Only a positive PC+EPC length produces a tag. Index -1, RSSI Int32.MinValue
                    ' and frequency 0 are filled in because a select reply carries no inventory
                    ' details.
                    If iEPCLen > 0 Then
                        ReDim bEPCs(0 To iEPCLen - 1)
                        Array.Copy(bReplyDatas, 1, bEPCs, 0, iEPCLen)
                        oTagInfo = NewTagInfo(iDeviceID, -1, Int32.MinValue, 0, bIsXEPCWithTID, bEPCs, bTIDs, bXTID)
                        m_oCurrentTag = oTagInfo
                    End If
                End If
            End If
        End If
        Return oTagInfo
    End Function
    ''' <summary>
    ''' Turns a known tag into select masks: the full EPC on the EPC bank, and a prefix of the TID
    ''' on the TID bank starting at bit 0. The TID prefix is 8 bytes, or 2 plus twice the serial
    ''' number word count when XTID is supported. Four more bytes are then added and the total is
    ''' capped at the TID length. Without XTID and with a 12-byte TID this gives 12 bytes, or 96
    ''' bits. The bit count must fit in a byte, because CByte throws OverflowException above 255. A
    ''' tag with neither EPC nor TID yields Nothing, and then SelectTag sends nothing.
    ''' </summary>
    Private Function GetSelectTagInfo(ByVal oTagInfo As TagInfo) As SelectTagInfo
        Dim oSelectTagInfoList As New List(Of SelectMemBankData)
        Dim oSelectTagInfo As SelectTagInfo = Nothing
        If oTagInfo IsNot Nothing Then
            With oTagInfo
                If .EPCs IsNot Nothing Then
                    oSelectTagInfoList.Add(New SelectMemBankData(MemBank.EPC, .EPCs))
                End If
                If .TIDs IsNot Nothing Then
                    Dim oTIDInfo As TIDInfo = .TIDInfo
                    Dim iDataBitLen As Integer '以bit數為單位
                    Dim iDataByteLen As Integer
                    If oTIDInfo.IsXTIDSupported Then
                        iDataByteLen = (2 + (oTIDInfo.SerialNumberWordLength << 1))
                    Else
                        iDataByteLen = 8
                    End If
                    oTIDInfo = Nothing
                    iDataBitLen = (4 + iDataByteLen)
                    If iDataBitLen > .TIDs.Length Then
                        iDataBitLen = .TIDs.Length
                    End If
                    iDataBitLen <<= 3
                    oSelectTagInfoList.Add(New SelectMemBankData(MemBank.TID, 0, CByte(iDataBitLen), .TIDs))
                End If

            End With
            If oSelectTagInfoList.Count > 0 Then
                oSelectTagInfo = New SelectTagInfo(oSelectTagInfoList)
            End If
        End If
        Return oSelectTagInfo
    End Function
    ''' <summary>
    ''' Reselects a tag from an earlier inventory using both its EPC and TID masks, so two tags
    ''' sharing an EPC can still be told apart.
    ''' </summary>
    Public Function SelectTag(ByVal oTagInfo As TagInfo) As TagInfo
        Return SelectTag(GetSelectTagInfo(oTagInfo))
    End Function

    ''' <summary>
    ''' Stores the reply-with-TID choice in m_bXEPCExternFlag, which every DirectGen2Command sends
    ''' as the XEPC extern flag.
    ''' </summary>
    Public Property ReplyXEPCWithTID() As Boolean
        Get
            Dim bReplyXEPCWithTID As Boolean = False
            If (m_bXEPCExternFlag And XEPCExternFlagConstants.ReplyWithTID) <> 0 Then
                bReplyXEPCWithTID = True
            End If
            Return bReplyXEPCWithTID
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                m_bXEPCExternFlag = (m_bXEPCExternFlag Or XEPCExternFlagConstants.ReplyWithTID)
            Else
                ' Masking with &HFE clears only the lowest bit and leaves the other flag bits as
                ' they were.
                m_bXEPCExternFlag = (m_bXEPCExternFlag And &HFE)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds the shared header for tag access commands and returns the used length in iLen; it
    ''' returns False when the password or EPC is rejected. With no password (Nothing), the header
    ''' is a single zero byte. An empty or unparseable password becomes four zero bytes, and any
    ''' password that is not exactly 4 bytes fails. The EPC must be hex of even length, at least 2
    ''' bytes. Unparseable EPC hex is simply treated as no EPC. The header also sets m_oCurrentTag
    ''' from the EPC, before the command itself is sent.
    ''' </summary>
    Private Function MakePasswordWithXEPCHeader(ByRef bParams() As Byte, ByRef iLen As Integer,
                                                szAccessPassword As String, szEPC As String, bExternFlag As XEPCExternFlagConstants) As Boolean
        '密碼(四個 bytes)
        '+ EPC(長度是二的倍數, 長度 1 ~ 31)
        '+ XEXPC EXTERN-FLAG(1 bytes)
        Dim iEPCLen As Integer
        Dim bEPCs() As Byte
        Dim bAccessPassword As Boolean
        Dim iLoop As Integer
        Dim bTagLen As Byte

        iLen = 1
        bAccessPassword = True
        ReDim bParams(0 To 1 - 1)
        If szAccessPassword IsNot Nothing Then
            Dim iPasswordLen As Integer = 0
            Dim bPassword() As Byte = Nothing
            If szAccessPassword.Length > 0 Then
                bPassword = HexToBytes(szAccessPassword)
                If bPassword IsNot Nothing Then
                    iPasswordLen = bPassword.Length
                End If
            End If
            If iPasswordLen = 0 Then
                iPasswordLen = 4
                ReDim bPassword(0 To iPasswordLen - 1)
            End If
            If iPasswordLen = 4 Then
                iLen += iPasswordLen
                ReDim bParams(0 To iLen - 1)
                ' When a password is present, byte 0 starts as MAX_EEPROM_READ_WRITE_LEN; the EPC
                ' length or the marker bits are ORed into it below.
                bParams(0) = MAX_EEPROM_READ_WRITE_LEN
                Array.Copy(bPassword, 0, bParams, 1, iPasswordLen)
            Else
                bAccessPassword = False
            End If
        End If

        iEPCLen = 0
        bEPCs = Nothing
        If szEPC IsNot Nothing Then
            ' The PREVIOUS_EPC marker sends no EPC bytes and sets the low seven bits of byte 0 to
            ' &H7F instead.
            If String.Compare(szEPC, PREVIOUS_EPC) = 0 Then
                bParams(0) = CByte(bParams(0) Or &H7F)
            Else
                bEPCs = HexToBytes(szEPC)
                If bEPCs IsNot Nothing Then
                    iEPCLen = bEPCs.Length
                    If iEPCLen < 2 OrElse (iEPCLen And &H1) <> 0 Then
                        iEPCLen = 0
                        bAccessPassword = False
                    End If
                End If
            End If
        End If

        If bAccessPassword Then
            iLoop = iLen
            If 0 < iEPCLen Then
                iLoop += iEPCLen
                ' The EPC length is carried in the low seven bits of byte 0.
                bParams(0) = CByte(bParams(0) Or (iEPCLen And &H7F))
            End If
            ' With a nonzero extern flag, the low seven bits of byte 0 become &H7E while bit 7 is
            ' kept. The flag byte and the original length byte follow the password. Example: a
            ' 4-byte password, a 12-byte EPC and a flag give 1 + 4 + 2 + 12 = 19 bytes; without a
            ' password the same call gives 15.
            If bExternFlag <> 0 Then
                iLoop += 2
            End If
            ReDim Preserve bParams(0 To iLoop - 1)
            If bExternFlag <> 0 Then
                bTagLen = bParams(0)
                bParams(0) = CByte((&H80 And bTagLen) Or &H7E)
                bTagLen = CByte(bTagLen And &H7F)
                bParams(iLen) = CByte(bExternFlag)
                bParams(iLen + 1) = bTagLen
                iLen += 2
            End If
            If 0 < iEPCLen Then
                Dim bTIDs() As Byte
                Dim iPCEPCLen As Integer
                Dim iTIDLen As Integer
                Dim bIsTIDExists As Boolean

                Array.Copy(bEPCs, 0, bParams, iLen, iEPCLen)
                iLen += iEPCLen

                bTIDs = Nothing
                ' Bytes beyond the length implied by the PC word are split off as the TID, so an
                ' XEPC hex string is recorded as separate EPC and TID in the current tag.
                iPCEPCLen = GetPCEPCByteLength(bEPCs(0))
                If iEPCLen > iPCEPCLen Then
                    iTIDLen = iEPCLen - iPCEPCLen
                    ReDim bTIDs(0 To iTIDLen - 1)
                    bIsTIDExists = True
                    Array.Copy(bEPCs, iPCEPCLen, bTIDs, 0, iTIDLen)
                    ReDim Preserve bEPCs(0 To iPCEPCLen - 1)
                End If
                m_oCurrentTag = NewTagInfo(-1, -1, Int32.MinValue, 0, bIsTIDExists, bEPCs, bTIDs, -1)
            End If
        End If
        Return bAccessPassword
    End Function
    ''' <summary>
    ''' Sends a raw Gen2 command with command code &amp;H65. The layout is the access header, the
    ''' command code, the Rx bit length and Tx bit length each as 2 big-endian bytes, then the
    ''' command data. The data length must equal the Tx bits rounded up to bytes, for example 20
    ''' bits needs 3 bytes. A mismatch returns False without sending. On success the reply bits are
    ''' copied into bRxBuffer when one is given.
    ''' </summary>
    Public Function DirectGen2Command(ByVal szAccessPassword As String, ByVal szEPC As String, ByVal bDirectGen2CommandCode As DirectGen2CommandCode _
                                        , ByVal iRxBitLength As Integer, ByVal iTxBitLength As Integer, ByVal bCommandDatas() As Byte _
                                        , ByVal bRxBuffer() As Byte, ByVal iRxBufferOffset As Integer, ByVal iRxBufferLength As Integer) As Boolean
        '密碼(四個 bytes)
        '+ EPC(長度是二的倍數, 長度 2 ~ 62)
        '+ XEXPC EXTERN-FLAG(1 bytes)
        '+ Direct Gen 2 Command Code(1 bytes)
        '+ Rx bit length(2 bytes)
        '+ Tx bit length(2 bytes)
        '+ Command Datas(m bytes, m = (n bits + 7) >> 3)
        Dim bResult As Boolean = False
        Dim bParams() As Byte
        Dim iLen As Integer = 0

        bParams = Nothing
        bResult = MakePasswordWithXEPCHeader(bParams, iLen, szAccessPassword, szEPC, m_bXEPCExternFlag)
        If bResult Then
            Dim iCommandLen As Integer = 0
            If bCommandDatas IsNot Nothing Then
                iCommandLen = bCommandDatas.Length
            End If
            ' Grows the header by the 5 fixed bytes plus the data, keeping the password and EPC
            ' part already written.
            ReDim Preserve bParams(0 To iLen + 5 + iCommandLen - 1)
            bParams(iLen) = CByte(bDirectGen2CommandCode)
            ' Only the low 16 bits of each bit length are sent.
            bParams(iLen + 1) = CByte((iRxBitLength >> 8) And &HFF)
            bParams(iLen + 2) = CByte(iRxBitLength And &HFF)
            bParams(iLen + 3) = CByte((iTxBitLength >> 8) And &HFF)
            bParams(iLen + 4) = CByte(iTxBitLength And &HFF)
            iLen += 5
            bResult = ((iTxBitLength + 7) >> 3) = iCommandLen
            If bResult Then
                If iCommandLen > 0 Then
                    Array.Copy(bCommandDatas, 0, bParams, iLen, iCommandLen)
                    iLen += iCommandLen
                End If
                ' The EPC-addressed query path is used so the reply data can be taken apart from
                ' the tag's EPC.
                bResult = QueryWithReplyEPC(&H65, bParams, -1, 0, 0, 0)
                If bResult AndAlso bRxBuffer IsNot Nothing Then
                    '把原本接收的資料複製到參數指定的 Buffer
                    '若有多組 Read Tag 的資料就只有把最後一組複製到指定的 Buffer

                    Try
                        ' Copy errors, such as a buffer that is too small or a bad offset, make
                        ' the method return False, since bRxBuffer may stay
                        ' unfilled.
                        m_oGNetPlusBitsReplyWithoutEPC.CopyTo(bRxBuffer, iRxBufferOffset, iRxBufferLength)
                    Catch ex As Exception
                        bResult = False
                    End Try
                End If
            End If
        End If
        Return bResult
    End Function
    ''' <summary>
    ''' Addresses the tag by its XEPC hex from the TagInfo; a Nothing tag sends no EPC.
    ''' </summary>
    Public Function DirectGen2Command(ByVal szAccessPassword As String, ByVal oTag As TagInfo _
                                        , ByVal bDirectCommandCode As DirectGen2CommandCode _
                                        , ByVal iRxBitLength As Integer, ByVal iTxBitLength As Integer _
                                        , ByVal bCommandDatas() As Byte _
                                        , ByVal bRxBuffer() As Byte, ByVal iRxBufferOffset As Integer, ByVal iRxBufferLength As Integer) As Boolean
        '副程式功能 :  直接發送 Direct Gen 2 Command 到使用指定密碼且目前在 Reader 中有效的 Tag。
        '             接收到的資料可存入參數 rxbuffer, 並自定 rxbuffer 內的 offset 開始複制資料(長度由參數指定)。

        '發送資料
        '密碼(四個 bytes)
        '+ EPC(長度是二的倍數 長度 2 - 62)
        '+ XEXPC EXTERN-FLAG(1 byte)
        '+ Direct Gen 2 Command Code(1 bytes)
        '+ Rx bit length(2 bytes)
        '+ Tx bit length(2 bytes)
        '+ Command Datas(m bytes, m = (n bits + 7) >> 3)

        '傳回資料
        'bRxBuffer(iRxBufferOffset To iRxBufferOffset + iRxBufferLength - 1) = 實際收到的資料

        Return DirectGen2Command(szAccessPassword, GetTagXEPC(oTag) _
                                 , bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas _
                                 , bRxBuffer, iRxBufferOffset, iRxBufferLength)
    End Function
    Public Function DirectGen2Command(ByVal szAccessPassword As String, ByVal bDirectCommandCode As DirectGen2CommandCode _
                                        , ByVal iRxBitLength As Integer, ByVal iTxBitLength As Integer _
                                        , ByVal bCommandDatas() As Byte _
                                        , ByVal bRxBuffer() As Byte, ByVal iRxBufferOffset As Integer, ByVal iRxBufferLength As Integer) As Boolean
        ' Nothing as the EPC means no EPC bytes are put in the header.
        Return DirectGen2Command(szAccessPassword, CStr(Nothing), bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas _
                                 , bRxBuffer, iRxBufferOffset, iRxBufferLength)
    End Function
    Public Function DirectGen2Command(ByVal bDirectCommandCode As DirectGen2CommandCode _
                                        , ByVal iRxBitLength As Integer, ByVal iTxBitLength As Integer _
                                        , ByVal bCommandDatas() As Byte _
                                        , ByVal bRxBuffer() As Byte, ByVal iRxBufferOffset As Integer, ByVal iRxBufferLength As Integer) As Boolean

        ' With no password and no EPC, the header is the single zero byte built by
        ' MakePasswordWithXEPCHeader.
        Return DirectGen2Command((CStr(Nothing)), CStr(Nothing), bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas _
                                 , bRxBuffer, iRxBufferOffset, iRxBufferLength)
    End Function
    Public Function DirectGen2Command(ByVal szAccessPassword As String, ByVal szEPC As String _
                                        , ByVal bDirectCommandCode As DirectGen2CommandCode _
                                        , ByVal iRxBitLength As Integer, ByVal iTxBitLength As Integer _
                                        , ByVal bCommandDatas() As Byte) As Boolean
        ' Forms without an Rx buffer send the same command but discard the reply data.
        Return DirectGen2Command(szAccessPassword, szEPC, bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, Nothing, 0, 0)
    End Function
    Public Function DirectGen2Command(ByVal szAccessPassword As String, ByVal oTag As TagInfo _
                                        , ByVal bDirectCommandCode As DirectGen2CommandCode _
                                        , ByVal iRxBitLength As Integer, ByVal iTxBitLength As Integer _
                                        , ByVal bCommandDatas() As Byte) As Boolean
        Return DirectGen2Command(szAccessPassword, GetTagXEPC(oTag), bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, Nothing, 0, 0)
    End Function
    Public Function DirectGen2Command(ByVal szAccessPassword As String, ByVal bDirectCommandCode As DirectGen2CommandCode _
                                        , ByVal iRxBitLength As Integer, ByVal iTxBitLength As Integer _
                                        , ByVal bCommandDatas() As Byte) As Boolean
        Return DirectGen2Command(szAccessPassword, CStr(Nothing), bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, Nothing, 0, 0)
    End Function
    Public Function DirectGen2Command(ByVal bDirectCommandCode As DirectGen2CommandCode _
                                        , ByVal iRxBitLength As Integer, ByVal iTxBitLength As Integer _
                                        , ByVal bCommandDatas() As Byte) As Boolean
        Return DirectGen2Command(CStr(Nothing), CStr(Nothing), bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, Nothing, 0, 0)
    End Function

    ''' <summary>
    ''' Returns Nothing for a Nothing tag, which the header builder treats as no EPC.
    ''' </summary>
    Private Function GetTagXEPC(ByVal oTagInfo As TagInfo) As String
        Dim szEPC As String = Nothing
        If oTagInfo IsNot Nothing Then
            szEPC = oTagInfo.XEPCHex
        End If
        Return szEPC
    End Function

#Region " Multi Read "
    ''' <summary>
    ''' Every overload in this region funnels into MultiReadTag with a password, an EPC and a
    ''' MemBankData array. Missing arguments become Nothing, and a bank given without a range uses
    ''' start 0 and length 0.
    ''' </summary>
    Public Function MultiReadTag(ByVal bMemBank As MemBank) As MultiResultList
        Return MultiReadTag(CStr(Nothing), CStr(Nothing) _
                            , New MemBankData() {New MemBankData(bMemBank, 0, 0)})
    End Function
    Public Function MultiReadTag(ByVal bMemBank As MemBank, ByVal iStartWordAdress As Integer, ByVal iWordLength As Integer) As MultiResultList
        Return MultiReadTag(CStr(Nothing), CStr(Nothing) _
                            , New MemBankData() {New MemBankData(bMemBank, iStartWordAdress, iWordLength)})
    End Function
    Public Function MultiReadTag(ByVal ParamArray TagMemBankList() As MemBankData) As MultiResultList
        Return MultiReadTag(CStr(Nothing), CStr(Nothing), TagMemBankList)
    End Function
    ''' <summary>
    ''' A Nothing list throws on ToArray before any read is attempted; the same holds for the other
    ''' list overloads.
    ''' </summary>
    Public Function MultiReadTag(ByVal TagMemBankList As List(Of MemBankData)) As MultiResultList
        Return MultiReadTag(CStr(Nothing), CStr(Nothing), TagMemBankList.ToArray)
    End Function
    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal bMemBank As MemBank) As MultiResultList
        Return MultiReadTag(AccessPassword, CStr(Nothing) _
                            , New MemBankData() {New MemBankData(bMemBank, 0, 0)})
    End Function
    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal bMemBank As MemBank, ByVal iStartWordAdress As Integer, ByVal iWordLength As Integer) As MultiResultList
        Return MultiReadTag(AccessPassword, CStr(Nothing) _
                            , New MemBankData() {New MemBankData(bMemBank, iStartWordAdress, iWordLength)})
    End Function
    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal ParamArray TagMemBankList() As MemBankData) As MultiResultList
        Return MultiReadTag(AccessPassword, CStr(Nothing), TagMemBankList)
    End Function
    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal TagMemBankList As List(Of MemBankData)) As MultiResultList
        Return MultiReadTag(AccessPassword, CStr(Nothing), TagMemBankList.ToArray)
    End Function
    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal bMemBank As MemBank) As MultiResultList
        Return MultiReadTag(AccessPassword, EPC _
                            , New MemBankData() {New MemBankData(bMemBank, 0, 0)})
    End Function
    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal EPC As String _
                                 , ByVal bMemBank As MemBank, ByVal iStartWordAdress As Integer, ByVal iWordLength As Integer) As MultiResultList
        Return MultiReadTag(AccessPassword, EPC _
                            , New MemBankData() {New MemBankData(bMemBank, iStartWordAdress, iWordLength)})
    End Function
    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal TagMemBankList As List(Of MemBankData)) As MultiResultList
        Return MultiReadTag(AccessPassword, EPC, TagMemBankList.ToArray)
    End Function
    ''' <summary>
    ''' The TagInfo forms address the read by the tag's XEPC hex through GetTagXEPC, so a Nothing
    ''' tag reads without an EPC.
    ''' </summary>
    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal bMemBank As MemBank) As MultiResultList
        Return MultiReadTag(AccessPassword, GetTagXEPC(oTag) _
                            , New MemBankData() {New MemBankData(bMemBank, 0, 0)})
    End Function
    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal bMemBank As MemBank, ByVal iStartWordAdress As Integer, ByVal iWordLength As Integer) As MultiResultList
        Return MultiReadTag(AccessPassword, GetTagXEPC(oTag) _
                            , New MemBankData() {New MemBankData(bMemBank, iStartWordAdress, iWordLength)})
    End Function
    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal TagMemBankList As List(Of MemBankData)) As MultiResultList
        Return MultiReadTag(AccessPassword, GetTagXEPC(oTag), TagMemBankList.ToArray)
    End Function
#End Region

#End Region

End Class
End Namespace
