' Wraps a GNetPlus link object for a UHF reader. The class opens and configures the port, forwards
' the link's port and monitor events, and exposes its line signals, timeout and address. It also
' packs parameters into byte frames for inventory, tag selection and direct Gen2 commands. The
' many public overloads fill in defaults and end in one full overload, which sends its frame
' through m_oGNetPlus and decodes the reply bytes into TagInfo objects. The OnPortOpen handler
' clears per-device caches when a port opens. m_oCurrentTag is cleared there and at the start of a
' mask select, and it is set by SelectTagGetReplyTagInfo and MakePasswordWithEPCHeader. Every
' query goes through the same m_oGNetPlus instance, so Connect must succeed first.
Imports System.ComponentModel

Namespace CYTEREN.UHF
Partial Public Class UM800L
    Inherits System.ComponentModel.Component



#Region " GNetPlus Methods Wrapped "

    ''' <summary>
    ''' Forwards to the nine-argument NewTagInfo with Nothing in the eighth position, for decoders
    ''' that have no value for it.
    ''' </summary>
    Private Function NewTagInfo(ByVal iDeviceID As Integer, ByVal iIndex As Integer, ByVal iRSSI As Integer, ByVal iFrequencyKHz As Integer, ByVal bIsXEPCWithTID As Boolean, ByVal bEPCs As Byte(), ByVal bTIDs As Byte(), ByVal iAntenna As Integer) As TagInfo
        Return NewTagInfo(iDeviceID, iIndex, iRSSI, iFrequencyKHz, bIsXEPCWithTID, bEPCs, bTIDs, Nothing, iAntenna)
    End Function

    ''' <summary>
    ''' Returns True only if the port is open after configuration, and False on any exception. The
    ''' baud rate is read from the text of Settings before the first comma and is used only to
    ''' choose the reply timeout.
    ''' </summary>
    Public Function Connect(ByVal PortName As String, ByVal Settings As String) As Boolean
        Dim bResult As Boolean
        Dim szBaud As String
        Dim iGNBaud, iPosFound As Integer

        Dim bSwitchedMode As Boolean = False

        Try
            bResult = False
            ' Resets the EEPROM transfer limit on every connect, so a smaller limit found on an
            ' earlier device does not carry over.
            m_iMaxEEPRomReadWriteLen = MAX_EEPROM_READ_WRITE_LEN

            szBaud = Settings
            ' InStr is 1-based, so Mid keeps the characters before the comma: "115200,n,8,1" has
            ' its comma at 7, which leaves "115200". Text that does not parse falls back to 19200.
            iPosFound = InStr(szBaud, ",")
            If iPosFound > 0 Then
                szBaud = Mid(szBaud, 1, iPosFound - 1)
            End If
            If Not Integer.TryParse(szBaud, iGNBaud) Then
                iGNBaud = 19200
            End If

            With m_oGNetPlus

                ' An already open port is closed, with a 250 ms pause, before the new name and
                ' settings are applied.
                If .PortOpen Then
                    .PortOpen = False
                    System.Threading.Thread.Sleep(250)
                End If
                .PortName = PortName
                .Settings = Settings

                ' Makes a single retry after 100 ms if the first open does not take effect.
                .PortOpen = True
                If Not .PortOpen Then
                    System.Threading.Thread.Sleep(100)
                    .PortOpen = True
                End If

                .SThreshold = 0
                .RThreshold = 1
                .CommMonitorType = GNetPlus.CommMonitorTypeConstants.comMonitorRAW

                ' Slow links get more time. At 4800 baud the timeout is 1500, while 9600, 19200
                ' and the unparsed fallback all get 1000.
                If iGNBaud < 9600 Then
                    .GNetTimeout = 1500
                Else
                    .GNetTimeout = 1000
                End If
                .GNetEvent = GNetPlus.GNetEventConstants.GNetEvent_Both


                bResult = .PortOpen
                ' After a 150 ms settle, any bytes already waiting are discarded, so the first
                ' query's reply is not mixed with leftover input.
                If bResult Then
                    System.Threading.Thread.Sleep(150)
                    If .InBufferCount > 0 Then
                        .InBufferCount = 0
                    End If
                End If
            End With
        Catch ex As Exception
            bResult = False
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Exposes the wrapped instance itself, so callers can reach members that this class does not
    ''' forward.
    ''' </summary>
    Public ReadOnly Property GNetPlus As GNetPlus
        Get
            Return m_oGNetPlus
        End Get
    End Property

    ''' <summary>
    ''' This property and the ones that follow are straight pass-throughs to m_oGNetPlus with no
    ''' caching, so they always reflect the live link.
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
    ''' Re-raises the link's port event with this component as sender. Subscriber exceptions are
    ''' printed to the debug output and do not propagate back into m_oGNetPlus.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Private Sub m_oGNetPlus_OnPort(ByVal sender As System.Object, ByVal iAction As IMSComm.CommPortEventConstants, ByVal CommPort As String) Handles m_oGNetPlus.OnPort
        Try
            RaiseEvent OnPort(Me, iAction, CommPort)
        Catch ex As Exception
            Debug.Print("UM800L.GNetPlus_OnPort - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards monitor traffic unchanged, with the raw buffer passed as received. Subscriber
    ''' exceptions are only printed.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Private Sub m_oGNetPlus_OnMonitor(ByVal sender As System.Object, ByVal iType As GNetPlus.CommMonitorTypeConstants, ByVal iEvent As GNetPlus.CommMonitorEventConstants, ByVal bBuffer() As Byte) Handles m_oGNetPlus.OnMonitor
        Try
            RaiseEvent OnMonitor(Me, iType, iEvent, bBuffer)
        Catch ex As Exception
            Debug.Print("UM800L.GNetPlus_OnMonitor - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' On a close notification nothing is reset and the event is always forwarded. On an open
    ''' notification the caches are cleared before the device check below. Exceptions thrown by
    ''' subscribers are swallowed silently.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Private Sub m_oGNetPlus_OnPortOpen(ByVal sender As System.Object, ByVal bIsPortOpened As Boolean) Handles m_oGNetPlus.OnPortOpen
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
            m_bIsTagEventTypeChecked = False
            m_bIsTagEventTypeSupported = False
            m_iReflectPowerGValue = -1
            ' Each new connection starts from a clean state. All per-device caches are reset, so
            ' values from the previous reader are not reused. On any port type except
            ' TCPListenerComm, a device for which IsCYTERENDevice is False has its port closed
            ' again, and OnPortOpen is not raised for it.
            If Not (TypeOf m_oGNetPlus.CurrentMSComm Is TCPListenerComm) Then
                ' This check runs after the reset above, so it sees m_bIsCYTERENDeviceChecked and
                ' m_oDeviceInfo already cleared for the new connection.
                If Not IsCYTERENDevice Then
                    m_oGNetPlus.PortOpen = False
                    bRaiseEvent = False
                End If
            End If
        End If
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
    ''' Maps to GNetTimeout, the same value Connect sets to 1000 or 1500, so setting it after
    ''' Connect overrides that choice.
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
    ''' InventoryTags and SelectTagGetReplyTagInfo read this value after a query and store it as the
    ''' device ID of each TagInfo they return.
    ''' </summary>
    Public Property CurrentAddress() As Byte
        Get
            Return m_oGNetPlus.CurrentAddress
        End Get
        Set(ByVal Value As Byte)
            m_oGNetPlus.CurrentAddress = Value
        End Set
    End Property
#End Region

#Region "GNetPlus Enumerate Functions"

    ''' <summary>
    ''' The enumeration helpers forward to m_oGNetPlus unchanged, and their Index meaning is defined
    ''' there.
    ''' </summary>
    Public Function NumberOfCommPorts() As Integer
        Return m_oGNetPlus.NumberOfCommPorts()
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
#End Region
#Region "Inventory Tag"

    ''' <summary>
    ''' Defaults are EPC-only mode, INVENTORY_TAG_TIMEOUT as the wait for the next tag, and OnNewTag
    ''' raised. Every overload ends in the mode-based three-argument overload.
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
    ''' The Boolean form maps False to EPC mode and True to XEPC mode.
    ''' </summary>
    Public Function InventoryTags(ByVal bIsReplyTagWithTID As Boolean, ByVal iWaitNextTagTimeout As Integer, ByVal bIsRaiseNewTagEvent As Boolean) As List(Of TagInfo)
        Dim bInvetoryTagMode As InvetoryTagModeConstants = InvetoryTagModeConstants.EPC

        If bIsReplyTagWithTID Then
            bInvetoryTagMode = InvetoryTagModeConstants.XEPC
        End If

        Return InventoryTags(bInvetoryTagMode, iWaitNextTagTimeout, bIsRaiseNewTagEvent)
    End Function
    ''' <summary>
    ''' Temporarily replaces WaitMultipleReplyTimeout with the per-tag wait, sends the inventory
    ''' query and decodes every reply value into a TagInfo. Returns Nothing when the query fails or
    ''' yields no replies. The list can still be empty if every reply is rejected. The previous
    ''' timeout is restored after the Try block, including after a caught exception.
    ''' </summary>
    Public Function InventoryTags(ByVal bInvetoryTagMode As InvetoryTagModeConstants, ByVal iWaitNextTagTimeout As Integer, ByVal bIsRaiseNewTagEvent As Boolean) As List(Of TagInfo)
        Dim iWaitMultiTimeout As Integer
        Dim oReturn As List(Of TagInfo) = Nothing
        Dim bParams As Byte()
        Dim iAddress, iCount, iIndex As Integer
        Dim oTag As TagInfo
        With m_oGNetPlus
            iWaitMultiTimeout = .WaitMultipleReplyTimeout
            .WaitMultipleReplyTimeout = iWaitNextTagTimeout

            Try
                ' Mode values outside 1..7 are coerced to XEPC, so 0 or 8 both become XEPC.
                If CInt(bInvetoryTagMode) < 1 OrElse CInt(bInvetoryTagMode) > 7 Then
                    bInvetoryTagMode = InvetoryTagModeConstants.XEPC
                End If

                If .Query(&H43, CByte(bInvetoryTagMode)) Then
                    ' The address is read once after the query and is used as the device ID of
                    ' every tag in this pass.
                    iAddress = .CurrentAddress
                    iCount = .GetReplyValuesCount()
                    If iCount > 0 Then
                        oReturn = New List(Of TagInfo)
                        For iIndex = 0 To iCount - 1
                            bParams = Nothing
                            If .GetReplyValues(iIndex, bParams, -1, 0) Then
                                If Not bParams Is Nothing Then
                                    ' Replies of 6 bytes or fewer are skipped without a tag.
                                    ' BytesToTagInfo parses from offset 0, and a Nothing result
                                    ' from it is also skipped.
                                    If bParams.Length > 6 Then
                                        oTag = BytesToTagInfo(iAddress, bParams, 0)

                                        If Not oTag Is Nothing Then
                                            oReturn.Add(oTag)
                                            ' OnNewTag fires once per accepted tag, in reply order
                                            ' and before the list is returned. A subscriber
                                            ' exception is reported and the loop continues with
                                            ' the next reply.
                                            If bIsRaiseNewTagEvent Then
                                                Try
                                                    RaiseEvent OnNewTag(Me, oTag)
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
            .WaitMultipleReplyTimeout = iWaitMultiTimeout
        End With
        Return oReturn
    End Function

    ''' <summary>
    ''' Selects by a raw PC+EPC byte string. Lengths of 0, or above UHF_PC_EPC_MAX_BYTE_LENGTH,
    ''' return False without sending anything. Unlike the SelectTagInfo overload, m_oCurrentTag is
    ''' not cleared before the query.
    ''' </summary>
    Public Function SelectTag(ByVal bEPCs As Byte()) As Boolean
        Dim bResult As Boolean
        Dim bParams As Byte()
        Dim iLen As Integer = 0

        If Not bEPCs Is Nothing Then
            iLen = bEPCs.Length
        End If
        If iLen > 0 AndAlso iLen <= UHF_PC_EPC_MAX_BYTE_LENGTH Then
            ' The frame is a length byte followed by the EPC bytes, so 12 EPC bytes give a 13-byte
            ' frame that starts with 12.
            ReDim bParams(0 To 1 + iLen - 1)
            bParams(0) = CByte(iLen)
            Array.Copy(bEPCs, 0, bParams, 1, iLen)
            bResult = m_oGNetPlus.Query(&H33, bParams, -1, 0, 0, 0, -1)
            ' A successful query still returns False if the reply does not decode into a tag.
            If bResult Then
                Dim oTag As TagInfo

                oTag = SelectTagGetReplyTagInfo()
                If oTag Is Nothing Then
                    bResult = False
                End If
            End If
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Converts the hex text with HexToBytes. A Nothing or empty result makes the byte overload
    ''' return False.
    ''' </summary>
    Public Function SelectTag(ByVal szEPCHex As String) As Boolean
        Return SelectTag(HexToBytes(szEPCHex))
    End Function

    Public Function SelectTag(ByVal bMemBank As Gen2.MemBank, ByVal bMaskDatas As Byte()) As TagInfo
        Return SelectTag(New Gen2.SelectTagInfo(bMemBank, bMaskDatas))
    End Function

    Public Function SelectTag(ByVal ParamArray oMemBanks As Gen2.SelectMemBankData()) As TagInfo
        Return SelectTag(New Gen2.SelectTagInfo(oMemBanks))
    End Function

    ''' <summary>
    ''' The list must not be Nothing, because ToArray is called on it directly.
    ''' </summary>
    Public Function SelectTag(ByVal oMemBankList As System.Collections.Generic.List(Of Gen2.SelectMemBankData)) As TagInfo
        Return SelectTag(New Gen2.SelectTagInfo(oMemBankList.ToArray()))
    End Function

    ''' <summary>
    ''' Builds a multi-mask select frame. It starts with a 0 byte, the session and the target, and
    ''' each mask then adds action, bank, a 4-byte start bit, a 1-byte bit length and the mask
    ''' bytes. Returns Nothing for a null input, a failed query, a zero-length mask or a frame that
    ''' would grow too long. m_oCurrentTag is cleared first, so a failed select leaves no current
    ''' tag.
    ''' </summary>
    Public Function SelectTag(ByVal oSelectTagInfo As Gen2.SelectTagInfo) As TagInfo
        Dim oReturn As TagInfo = Nothing
        If Not oSelectTagInfo Is Nothing AndAlso Not oSelectTagInfo.MemBanks Is Nothing Then
            Dim bOutRet As Boolean

            Dim bParams As Byte()
            Dim iIndex, iLen, iBitLength, iByteLen, iStartBit As Integer

            ReDim bParams(0 To 255)
            m_oCurrentTag = Nothing
            iIndex = 0
            iLen = 0
            For iLen = 0 To oSelectTagInfo.MemBanks.Length - 1
                With oSelectTagInfo.MemBanks(iLen)
                    iBitLength = .MaskBitLength
                    ' Rounds bits up to whole bytes: 96 bits give 12 bytes and 20 bits give 3.
                    iByteLen = (iBitLength + 7) >> 3
                End With
                ' A zero-length mask, or one that would push the frame past the limit, abandons
                ' the whole select. Setting iIndex to 0 means nothing is sent.
                If iByteLen = 0 OrElse (iIndex + iByteLen + 7 >= 255) Then
                    iIndex = 0
                    Exit For
                End If

                ' The three header bytes are written only once, before the first mask.
                If iIndex = 0 Then
                    bParams(0) = 0
                    With oSelectTagInfo
                        bParams(1) = CByte(.Sesstion)
                        bParams(2) = CByte(.Target)
                        iIndex = 3
                    End With
                End If
                With oSelectTagInfo.MemBanks(iLen)
                    bParams(iIndex + 0) = CByte(.Action)
                    bParams(iIndex + 1) = CByte(.MemBank)
                    iStartBit = .MaskStartBit
                    ' The start bit is written big-endian, so 32 becomes 00 00 00 20.
                    bParams(iIndex + 2) = CByte((iStartBit >> 24) And &HFF)
                    bParams(iIndex + 3) = CByte((iStartBit >> 16) And &HFF)
                    bParams(iIndex + 4) = CByte((iStartBit >> 8) And &HFF)
                    bParams(iIndex + 5) = CByte(iStartBit And &HFF)

                    ' Only the low byte of the bit length is sent, so 96 becomes &H60.
                    bParams(iIndex + 6) = CByte(iBitLength And &HFF)
                    iIndex += 7
                    ' MaskDatas must hold at least iByteLen bytes, or Array.Copy throws. That
                    ' exception is not caught here.
                    Array.Copy(.MaskDatas, 0, bParams, iIndex, iByteLen)
                    iIndex += iByteLen
                End With
            Next
            If iIndex > 0 Then
                ' Trims the 256-byte buffer to the bytes actually written. One 96-bit EPC mask
                ' gives 3 + 7 + 12 = 22 bytes.
                ReDim Preserve bParams(0 To iIndex - 1)
                bOutRet = m_oGNetPlus.Query(&H33, bParams, -1, 0, 0, 0, -1)
                If bOutRet Then
                    oReturn = SelectTagGetReplyTagInfo()
                End If
            End If
        End If
        Return oReturn
    End Function

    ''' <summary>
    ''' Decodes a select reply and stores the tag it finds in m_oCurrentTag. Byte 0 is a length L,
    ''' and the PC+EPC starts at byte 1 with its size taken from Gen2.GetPCEPCByteLength. The TID
    ''' either lies inside L or follows as a separate length byte plus data, and a final antenna
    ''' byte is optional.
    ''' </summary>
    Private Function SelectTagGetReplyTagInfo() As TagInfo
        Dim iAddress As Integer
        Dim oReturn As TagInfo = Nothing
        Dim bParams As Byte() = Nothing
        Dim iLen As Integer
        iAddress = m_oGNetPlus.CurrentAddress
        If m_oGNetPlus.GetReplyValue(bParams, -1, 0) Then

            ' Replies shorter than 3 bytes leave iLen at 0 and produce Nothing.
            If bParams.Length >= 3 Then
                iLen = bParams(0)
            End If

            If iLen > 0 Then

                Dim bEPCs As Byte() = Nothing
                Dim bTIDs As Byte() = Nothing
                Dim iAntenna As Integer = -1
                Dim iTIDLen, iIndex, iEPCLen, iCheckIndex As Integer
                Dim bIsXEPCWithTID As Boolean

                iTIDLen = 0
                iIndex = 0
                iAntenna = -1
                bIsXEPCWithTID = False

                iEPCLen = Gen2.GetPCEPCByteLength(bParams(1))
                ' If L is larger than the PC+EPC size, the rest of L is the TID. For example, L =
                ' 26 with a PC+EPC of 14 gives a 12-byte TID at index 15. Otherwise the byte just
                ' after L bytes, if present, is the TID length.
                If iLen > iEPCLen Then
                    '### EPC + TID
                    iTIDLen = iLen - iEPCLen
                    iIndex = 1 + iEPCLen
                    bIsXEPCWithTID = True
                Else
                    iIndex = 1 + iLen
                    If iIndex < bParams.Length Then
                        iTIDLen = bParams(iIndex)
                        iIndex += 1
                    End If
                End If

                If iTIDLen > 0 Then
                    iCheckIndex = iIndex + iTIDLen
                    ' The TID is copied only if it lies fully inside the reply. Otherwise it is
                    ' ignored and the index does not move.
                    If iCheckIndex <= bParams.Length Then
                        ReDim bTIDs(0 To iTIDLen - 1)
                        Array.Copy(bParams, iIndex, bTIDs, 0, iTIDLen)
                        iIndex = iCheckIndex
                        bIsXEPCWithTID = True
                    End If
                End If

                ' The byte after the TID, if any, is the antenna. Without it the antenna stays -1.
                If iIndex < bParams.Length Then
                    iAntenna = bParams(iIndex)
                    iIndex += 1
                End If

                ' Rejects a reply whose declared length runs past its end. For example, L = 14 in
                ' a 10-byte reply gives index 15, which is beyond the end, so no tag is made.
                If iIndex > bParams.Length Then
                    iLen = 0
                ElseIf iEPCLen > 0 Then
                    ReDim bEPCs(0 To iEPCLen - 1)
                    Array.Copy(bParams, 1, bEPCs, 0, iEPCLen)
                    ' The index is -1, RSSI is Integer.MinValue and frequency is 0, because this
                    ' reply carries no fields for them.
                    oReturn = NewTagInfo(iAddress, -1, Integer.MinValue, 0, bIsXEPCWithTID, bEPCs, bTIDs, iAntenna)
                    m_oCurrentTag = oReturn
                End If
            End If
        End If
        Return oReturn
    End Function

    ''' <summary>
    ''' Rebuilds select masks from a known tag: one mask over its EPC bytes and one TID mask from
    ''' bit 0. The TID mask covers 4 bytes plus either the XTID serial span (2 + 2 per serial word)
    ''' or 8 bytes, capped at the TID length and then converted to bits. Returns Nothing for a null
    ''' tag, or for a tag with neither EPC nor TID.
    ''' </summary>
    Private Function GetSelectTagInfo(ByVal oTagInfo As TagInfo) As Gen2.SelectTagInfo
        Dim oList As List(Of Gen2.SelectMemBankData)
        Dim oReturn As Gen2.SelectTagInfo = Nothing
        oList = New List(Of Gen2.SelectMemBankData)

        If Not oTagInfo Is Nothing Then
            With oTagInfo
                If Not .EPCs Is Nothing Then
                    oList.Add(New Gen2.SelectMemBankData(Gen2.MemBank.EPC, .EPCs))
                End If
                If Not .TIDs Is Nothing Then
                    Dim iReplyByteLen, iReplyBitLen As Integer
                    With .TIDInfo
                        If .IsXTIDSupported Then
                            iReplyByteLen = 2 + ((.SerialNumberWordLength) << 1)
                        Else
                            iReplyByteLen = 8
                        End If
                    End With
                    ' iReplyBitLen holds a byte count until the shift below. Without XTID it is 8
                    ' + 4 = 12 bytes, giving 96 bits, but an 8-byte TID caps it at 64 bits.
                    iReplyBitLen = 4 + iReplyByteLen
                    If iReplyBitLen > .TIDs.Length Then
                        iReplyBitLen = .TIDs.Length
                    End If
                    iReplyBitLen = iReplyBitLen << 3
                    oList.Add(New Gen2.SelectMemBankData(Gen2.MemBank.TID, 0, CByte(iReplyBitLen), .TIDs))
                End If
            End With

            If oList.Count > 0 Then
                oReturn = New Gen2.SelectTagInfo(oList)
            End If
        End If
        Return oReturn
    End Function

    ''' <summary>
    ''' A null tag yields a null SelectTagInfo, so this returns Nothing without querying.
    ''' </summary>
    Public Function SelectTag(ByVal oTagInfo As TagInfo) As TagInfo
        Return SelectTag(GetSelectTagInfo(oTagInfo))
    End Function
#End Region

#Region "Read And Write Tag Memory Bank Data"

    ''' <summary>
    ''' Builds the header shared by tag-access commands. Byte 0 holds flags and the EPC length,
    ''' followed by an optional 4-byte password and optional EPC bytes. iLen returns the bytes
    ''' written, which is 1 when both inputs are Nothing. Returns False if the password does not
    ''' convert to exactly 4 bytes, or if the EPC is shorter than 2 bytes or odd in length.
    ''' </summary>
    Private Function MakePasswordWithEPCHeader(ByRef bParams As Byte(), ByRef iLen As Integer, ByVal szAccessPassword As String, ByVal szEPC As String) As Boolean
        Dim bResult As Boolean
        Dim bTemps As Byte()
        Dim iByteLen As Integer
        iLen = 1
        ReDim bParams(0 To 0)
        bResult = True
        If Not szAccessPassword Is Nothing Then
            iByteLen = 0
            bTemps = Nothing
            If szAccessPassword.Length > 0 Then
                bTemps = HexToBytes(szAccessPassword)
                If Not bTemps Is Nothing Then
                    iByteLen = bTemps.Length
                End If
            End If
            ' An empty or unconvertible password is replaced by a new 4-byte array, so it passes
            ' the length check below.
            If iByteLen = 0 Then
                iByteLen = 4
                ReDim bTemps(0 To iByteLen - 1)
            End If
            ' A password that converts to 3 or 5 bytes makes the method return False. Any EPC is
            ' still processed after that.
            If iByteLen = 4 Then
                iLen += iByteLen
                ReDim bParams(0 To iLen - 1)
                bParams(0) = &H80
                Array.Copy(bTemps, 0, bParams, 1, iByteLen)
            Else
                bResult = False
            End If
        End If
        If Not szEPC Is Nothing Then
            ' The PREVIOUS_EPC value sets all seven low bits of byte 0, appends no EPC bytes and
            ' leaves m_oCurrentTag unchanged.
            If String.Compare(szEPC, PREVIOUS_EPC) = 0 Then
                bParams(0) = bParams(0) Or &H7F
            Else
                bTemps = HexToBytes(szEPC)
                iByteLen = bTemps.Length
                ' The low seven bits of byte 0 carry the EPC byte count, so a password plus a
                ' 14-byte EPC gives &H80 Or 14 = &H8E. The frame keeps all the EPC bytes,
                ' including any TID tail.
                If iByteLen >= 2 AndAlso (iByteLen And 1) = 0 Then
                    Dim iPCEPCLen As Integer
                    ReDim Preserve bParams(0 To iLen + iByteLen - 1)
                    Array.Copy(bTemps, 0, bParams, iLen, iByteLen)
                    iLen += iByteLen
                    bParams(0) = CByte((bParams(0) Or (iByteLen And &H7F)))

                    Dim bIsXEPCWithTID As Boolean

                    Dim bNewTIDs As Byte() = Nothing

                    ' Bytes beyond the PC+EPC size from the first byte are treated as a TID. For
                    ' example, 26 bytes with a 14-byte PC+EPC split into a 14-byte EPC and a
                    ' 12-byte TID.
                    iPCEPCLen = Gen2.GetPCEPCByteLength(bTemps(0))
                    If iByteLen > iPCEPCLen Then
                        Dim iNewEPCLen As Integer

                        bIsXEPCWithTID = True
                        iNewEPCLen = iByteLen - iPCEPCLen
                        ReDim bNewTIDs(0 To iNewEPCLen - 1)
                        Array.Copy(bTemps, iPCEPCLen, bNewTIDs, 0, iNewEPCLen)
                        ReDim Preserve bTemps(0 To iPCEPCLen - 1)
                    End If

                    ' m_oCurrentTag is set here with device ID -1, before any command is sent.
                    m_oCurrentTag = NewTagInfo(-1, -1, Integer.MinValue, 0, bIsXEPCWithTID, bTemps, bNewTIDs, -1)
                Else
                    bResult = False
                End If
            End If
        End If
        Return bResult
    End Function

#End Region

#Region "Read Tag Memory Bank Data"

    ''' <summary>
    ''' Every MultiReadTag overload forwards to the (password, EPC, MemBankData array) form. The
    ''' single-bank forms without a range pass start 0 and length 0.
    ''' </summary>
    Public Function MultiReadTag(ByVal bMemBank As Gen2.MemBank) As MultiResultList
        ' CType(Nothing, String) selects the String EPC overload rather than the TagInfo one, and
        ' means no EPC is added to the header.
        Return MultiReadTag(Nothing, CType(Nothing, String), New Gen2.MemBankData() {New Gen2.MemBankData(bMemBank, 0, 0)})
    End Function

    Public Function MultiReadTag(ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal iWordLength As Integer) As MultiResultList
        Return MultiReadTag(Nothing, CType(Nothing, String), New Gen2.MemBankData() {New Gen2.MemBankData(bMemBank, iStartWordAdress, iWordLength)})
    End Function

    Public Function MultiReadTag(ByVal ParamArray TagMemBankList As Gen2.MemBankData()) As MultiResultList
        Return MultiReadTag(Nothing, CType(Nothing, String), TagMemBankList)
    End Function

    Public Function MultiReadTag(ByVal TagMemBankList As List(Of Gen2.MemBankData)) As MultiResultList
        Return MultiReadTag(Nothing, CType(Nothing, String), TagMemBankList.ToArray())
    End Function

    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal bMemBank As Gen2.MemBank) As MultiResultList
        Return MultiReadTag(AccessPassword, CType(Nothing, String), New Gen2.MemBankData() {New Gen2.MemBankData(bMemBank, 0, 0)})
    End Function

    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal iWordLength As Integer) As MultiResultList
        Return MultiReadTag(AccessPassword, CType(Nothing, String), New Gen2.MemBankData() {New Gen2.MemBankData(bMemBank, iStartWordAdress, iWordLength)})
    End Function

    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal ParamArray TagMemBankList As Gen2.MemBankData()) As MultiResultList
        Return MultiReadTag(AccessPassword, CType(Nothing, String), TagMemBankList)
    End Function

    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As MultiResultList
        Return MultiReadTag(AccessPassword, CType(Nothing, String), TagMemBankList.ToArray)
    End Function

    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal bMemBank As Gen2.MemBank) As MultiResultList
        Return MultiReadTag(AccessPassword, EPC, New Gen2.MemBankData() {New Gen2.MemBankData(bMemBank, 0, 0)})
    End Function

    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal iWordLength As Integer) As MultiResultList
        Return MultiReadTag(AccessPassword, EPC, New Gen2.MemBankData() {New Gen2.MemBankData(bMemBank, iStartWordAdress, iWordLength)})
    End Function

    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As MultiResultList
        Return MultiReadTag(AccessPassword, EPC, TagMemBankList.ToArray)
    End Function

    ''' <summary>
    ''' The TagInfo forms pass the tag's XEPCHex text as the EPC. A null tag passes Nothing.
    ''' </summary>
    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal bMemBank As Gen2.MemBank) As MultiResultList
        Return MultiReadTag(AccessPassword, GetTagXEPC(oTag), New Gen2.MemBankData() {New Gen2.MemBankData(bMemBank, 0, 0)})
    End Function

    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal iWordLength As Integer) As MultiResultList
        Return MultiReadTag(AccessPassword, GetTagXEPC(oTag), New Gen2.MemBankData() {New Gen2.MemBankData(bMemBank, iStartWordAdress, iWordLength)})
    End Function

    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As MultiResultList
        Return MultiReadTag(AccessPassword, GetTagXEPC(oTag), TagMemBankList.ToArray)
    End Function
    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal ParamArray TagMemBankList As Gen2.MemBankData()) As MultiResultList
        Return MultiReadTag(AccessPassword, GetTagXEPC(oTag), TagMemBankList)
    End Function
#End Region


#Region "Direct Generation-2 Command"

    Private Function GetTagXEPC(ByVal oTagInfo As TagInfo) As String
        Dim szReturn As String = Nothing
        If Not oTagInfo Is Nothing Then
            szReturn = oTagInfo.XEPCHex
        End If
        Return szReturn
    End Function


    ''' <summary>
    ''' The frame is the header from MakePasswordWithEPCHeader, then the command code, a big-endian
    ''' 16-bit receive bit length, a big-endian 16-bit transmit bit length and the command bytes.
    ''' Returns False without sending if the header fails, or if the command bytes do not equal the
    ''' transmit bits rounded up to whole bytes.
    ''' </summary>
    Public Function DirectGen2Command(ByVal szAccessPassword As String, ByVal szEPC As String, ByVal bDirectGen2CommandCode As DirectGen2CommandCode, ByVal iRxBitLength As Integer, ByVal iTxBitLength As Integer, ByVal bCommandDatas() As Byte, ByVal bRxBuffer() As Byte, ByVal iRxBufferOffset As Integer, ByVal iRxBufferLength As Integer) As Boolean
        Dim bResult As Boolean = False
        Dim bParams As Byte()
        Dim iIndex As Integer = 0
        bParams = Nothing
        bResult = MakePasswordWithEPCHeader(bParams, iIndex, szAccessPassword, szEPC)
        If bResult Then
            Dim iTxByteLength As Integer
            iTxByteLength = 0
            If Not bCommandDatas Is Nothing Then
                iTxByteLength = bCommandDatas.Length
            End If
            ' Grows the frame by 5 + the transmit bytes. With a password and a 12-byte EPC, iIndex
            ' is 1 + 4 + 12 = 17, and 3 command bytes make the frame 25 bytes long.
            ReDim Preserve bParams(0 To iIndex + 5 + iTxByteLength - 1)
            bParams(iIndex) = CByte(bDirectGen2CommandCode)
            ' The receive bit length 300 is written as 01 2C.
            bParams(iIndex + 1) = CByte((iRxBitLength >> 8) And &HFF)
            bParams(iIndex + 2) = CByte(iRxBitLength And &HFF)
            bParams(iIndex + 3) = CByte((iTxBitLength >> 8) And &HFF)
            bParams(iIndex + 4) = CByte(iTxBitLength And &HFF)
            iIndex += 5

            ' 20 transmit bits need exactly 3 command bytes. A 2-byte or 4-byte array fails here.
            bResult = ((iTxBitLength + 7) >> 3) = iTxByteLength

            If bResult Then
                If iTxByteLength > 0 Then
                    Array.Copy(bCommandDatas, 0, bParams, iIndex, iTxByteLength)
                    iIndex = iIndex + iTxByteLength
                End If
                ' After QueryWithReplyEPC succeeds, the contents of m_oGNetPlusReplyWithoutEPC are
                ' copied into the caller's buffer. A copy error is only printed, and the result
                ' stays True.
                bResult = QueryWithReplyEPC(&H65, bParams, -1, 0, 0, 0)
                If bResult AndAlso Not bRxBuffer Is Nothing Then
                    Try
                        m_oGNetPlusReplyWithoutEPC.CopyTo(bRxBuffer, iRxBufferOffset, iRxBufferLength)
                    Catch ex As Exception
                        Debug.Print("DirectGen2Command.CopyToBuffer - " & ex.ToString)
                    End Try
                End If
            End If
        End If
        Return bResult
    End Function


    ''' <summary>
    ''' The remaining overloads only fill in defaults. A TagInfo goes through GetTagXEPC, a missing
    ''' EPC or password becomes Nothing, and a missing receive buffer becomes Nothing with offset 0
    ''' and length 0, so no reply is copied.
    ''' </summary>
    Public Function DirectGen2Command(ByVal szAccessPassword As String, ByVal oTag As TagInfo, ByVal bDirectCommandCode As DirectGen2CommandCode, ByVal iRxBitLength As Integer, ByVal iTxBitLength As Integer, ByVal bCommandDatas As Byte(), ByVal bRxBuffer As Byte(), ByVal iRxBufferOffset As Integer, ByVal iRxBufferLength As Integer) As Boolean
        Return DirectGen2Command(szAccessPassword, GetTagXEPC(oTag), bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, bRxBuffer, iRxBufferOffset, iRxBufferLength)
    End Function

    Public Function DirectGen2Command(ByVal szAccessPassword As String, ByVal bDirectCommandCode As DirectGen2CommandCode, ByVal iRxBitLength As Integer, ByVal iTxBitLength As Integer, ByVal bCommandDatas As Byte(), ByVal bRxBuffer As Byte(), ByVal iRxBufferOffset As Integer, ByVal iRxBufferLength As Integer) As Boolean
        Return DirectGen2Command(szAccessPassword, CType(Nothing, String), bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, bRxBuffer, iRxBufferOffset, iRxBufferLength)
    End Function

    Public Function DirectGen2Command(ByVal bDirectCommandCode As DirectGen2CommandCode, ByVal iRxBitLength As Integer, ByVal iTxBitLength As Integer, ByVal bCommandDatas As Byte(), ByVal bRxBuffer As Byte(), ByVal iRxBufferOffset As Integer, ByVal iRxBufferLength As Integer) As Boolean
        Return DirectGen2Command(Nothing, CType(Nothing, String), bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, bRxBuffer, iRxBufferOffset, iRxBufferLength)
    End Function

    Public Function DirectGen2Command(ByVal szAccessPassword As String, ByVal szEPC As String, ByVal bDirectCommandCode As DirectGen2CommandCode, ByVal iRxBitLength As Integer, ByVal iTxBitLength As Integer, ByVal bCommandDatas() As Byte) As Boolean
        Return DirectGen2Command(szAccessPassword, szEPC, bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, Nothing, 0, 0)
    End Function

    Public Function DirectGen2Command(ByVal szAccessPassword As String, ByVal oTag As TagInfo, ByVal bDirectCommandCode As DirectGen2CommandCode, ByVal iRxBitLength As Integer, ByVal iTxBitLength As Integer, ByVal bCommandDatas As Byte()) As Boolean
        Return DirectGen2Command(szAccessPassword, GetTagXEPC(oTag), bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, Nothing, 0, 0)
    End Function

    Public Function DirectGen2Command(ByVal szAccessPassword As String, ByVal bDirectCommandCode As DirectGen2CommandCode, ByVal iRxBitLength As Integer, ByVal iTxBitLength As Integer, ByVal bCommandDatas As Byte()) As Boolean
        Return DirectGen2Command(szAccessPassword, CType(Nothing, String), bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, Nothing, 0, 0)
    End Function

    Public Function DirectGen2Command(ByVal bDirectCommandCode As DirectGen2CommandCode, ByVal iRxBitLength As Integer, ByVal iTxBitLength As Integer, ByVal bCommandDatas As Byte()) As Boolean
        Return DirectGen2Command(Nothing, CType(Nothing, String), bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, Nothing, 0, 0)
    End Function
#End Region

End Class
End Namespace
