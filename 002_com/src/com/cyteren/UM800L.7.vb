Imports System.Text

Namespace com.cyteren
Partial Friend Class UM800L
    Inherits System.ComponentModel.Component

#Region "Public field"
#Region "Constant"
#End Region
#Region "Variable"
#End Region
#End Region

#Region "Private field"
#Region "Constant"

#End Region

#Region "Variable"
#End Region
#End Region

#Region "Property"
#End Region

#Region "Private method"
#End Region

#Region "Public method"

#Region "GPIO"
    ''' <summary>
    ''' List wrapper over the array overload: returns Nothing when the input list is Nothing or the
    ''' array call yields Nothing, otherwise copies the returned items into a new list.
    ''' </summary>
    Public Function GPIOConfig(ByVal bConfigMode As GPIOConfigModeConstants, ByVal oConfigList As GPIOConfigList) As GPIOConfigList
        Dim oResultList As GPIOConfigList = Nothing
        Dim iResult As GPIOConfigItem()

        If Not oConfigList Is Nothing Then
            iResult = GPIOConfig(bConfigMode, oConfigList.ToArray)
            If Not iResult Is Nothing Then
                oResultList = New GPIOConfigList
                oResultList.AddRange(iResult)
            End If
        End If
        Return oResultList
    End Function

    ''' <summary>
    ''' Reads pin levels with command 220 and sub-command bytes 0,1, followed by the requested pin
    ''' numbers; passing no pins returns all sixteen pins GPIO0 to GPIO15. Returns Nothing when the
    ''' query fails or the reply is too short.
    ''' </summary>
    Public Function GPIOGetStatus(ByVal ParamArray bGPIONos As GPIOPinNoConstants()) As GPIOStatusList
        Dim oResultList As GPIOStatusList = Nothing
        Dim iPacket As Byte() = Nothing
        Dim iLength As Integer = 0

        Dim iValue As Integer
        Dim bStart As GPIOPinNoConstants
        Dim iOut As Integer
        Dim bIn As Byte

        If Not bGPIONos Is Nothing Then iLength = bGPIONos.Length

        ' Packet holds 2 header bytes plus one byte per requested pin, e.g. three pins give a
        ' 5-byte packet.
        ReDim iPacket(1 + iLength + 1 - 1)
        iPacket(0) = 0
        iPacket(1) = 1
        If iLength > 0 Then
            Array.Copy(bGPIONos, 0, iPacket, 2, iLength)
        End If

        If m_oGNetPlus.Query(220, iPacket, -1, 0, 0, 0, -1) Then
            Dim iResult As Byte() = Nothing

            If m_oGNetPlus.GetReplyValue(iResult, -1, 0) Then
                ' The levels sit in reply bytes 4 and 5, so at least 6 bytes are needed, and the
                ' first reply byte must also be at least 6 before anything is decoded.
                If Not iResult Is Nothing AndAlso iResult.Length >= 6 AndAlso (iResult(0) >= 6) Then
                    oResultList = New GPIOStatusList
                    ' Byte 5 is the high byte and byte 4 the low byte of a 16-bit level mask; e.g.
                    ' byte4=&H05 and byte5=&H80 give &H8005, so bits 0, 2 and 15 read as 1.
                    iValue = CInt(iResult(5)) << &H8 Or iResult(4)
                    If iLength <= 0 Then
                        For bStart = GPIOPinNoConstants.GPIO0 To GPIOPinNoConstants.GPIO15
                            ' Each pin's enum value is used as its bit position in the mask, and
                            ' the result keeps only that single bit (0 or 1).
                            oResultList.Add(New GPIOStatus(bStart, (iValue >> bStart) And 1))
                        Next
                    Else
                        ' When pins were named, results come back in the caller's order and
                        ' include duplicates if a pin was listed twice.
                        For iOut = 0 To iLength - 1
                            bIn = bGPIONos(iOut)
                            oResultList.Add(New GPIOStatus(bIn, (iValue >> bIn) And 1))
                        Next
                    End If
                End If
            End If
        End If
        Return oResultList
    End Function

    Public Function GPIOGetStatus(ByVal oGPIONoList As List(Of GPIOPinNoConstants)) As GPIOStatusList
        Dim iGPIONos As GPIOPinNoConstants() = Nothing

        If Not oGPIONoList Is Nothing Then iGPIONos = oGPIONoList.ToArray
        Return GPIOGetStatus(iGPIONos)
    End Function

    ''' <summary>
    ''' Sets pin levels with command 220 and sub-command bytes 0,2, followed by one (pin, level)
    ''' byte pair per entry. Returns False without sending anything when no statuses are given.
    ''' </summary>
    Public Function GPIOSetStatus(ByVal ParamArray oGPIOStatuses As GPIOStatus()) As Boolean
        Dim bIsSuccess As Boolean = False
        Dim iPacket As Byte()
        Dim iStatuses As Integer = 0

        Dim iIn As Integer
        Dim iOut As Integer

        If Not oGPIOStatuses Is Nothing Then iStatuses = oGPIOStatuses.Length
        If iStatuses > 0 Then
            ' Size is 2 header bytes plus 2 bytes per status, e.g. two statuses make a 6-byte
            ' packet.
            ReDim iPacket(1 + (iStatuses << 1) + 1 - 1)
            iPacket(0) = 0
            iPacket(1) = 2
            For iIn = 0 To iStatuses - 1
                iOut = &H2 + (iIn << 1)
                With oGPIOStatuses(iIn)
                    iPacket(iOut) = .PinNo
                    ' Only the lowest bit of the status is sent, so any non-zero even value is
                    ' sent as low.
                    iPacket(iOut + 1) = .Status And 1
                End With
            Next
            bIsSuccess = m_oGNetPlus.Query(220, iPacket, -1, 0, 0, 0, -1)
        End If

        Return bIsSuccess
    End Function

    Public Function GPIOSetStatus(ByVal bPinNo As GPIOPinNoConstants, ByVal bStatus As GPIOStatusConstants) As Boolean
        Return GPIOSetStatus(New GPIOStatus() {New GPIOStatus(bPinNo, bStatus)})
    End Function

    Public Function GPIOSetStatus(ByVal oGPIOStatusList As List(Of GPIOStatus)) As Boolean
        Dim bIsSuccess As Boolean = False

        If Not oGPIOStatusList Is Nothing AndAlso oGPIOStatusList.Count > 0 Then
            bIsSuccess = GPIOSetStatus(oGPIOStatusList.ToArray)
        End If
        Return bIsSuccess
    End Function

    ''' <summary>
    ''' Sends output actions with command 220, sub-command bytes 0,2, then per action a pin byte, an
    ''' action byte and, for timed actions, one timeout byte. Every entry is validated before
    ''' sending; one invalid timeout aborts the whole batch and nothing is queried.
    ''' </summary>
    Public Function GPIOSetOutputAction(ByVal ParamArray oGPIOActions As GPIOAction()) As Boolean
        Dim bIsSuccess As Boolean = False
        Dim iPacket As List(Of Byte)
        Dim iActions As Integer = 0

        Dim oAction As GPIOAction
        Dim bPinNo As Byte
        Dim bAction As Byte
        Dim iTimeoutValue As Integer

        Dim iIn As Integer

        Dim oSubAction As GPIOTimeoutAction

        If Not oGPIOActions Is Nothing Then
            iActions = oGPIOActions.Length

            If iActions > 0 Then
                iPacket = New List(Of Byte)
                iPacket.Add(0)
                iPacket.Add(2)
                bIsSuccess = True
                For iIn = 0 To iActions - 1
                    oAction = oGPIOActions(iIn)
                    With oAction
                        bPinNo = .PinNo
                        bAction = .Action
                    End With
                    iTimeoutValue = -1

                    ' The low 5 bits carry the pin number; bits &H40 and &H20 are reserved for the
                    ' flags set below, so any higher bits of the pin value are dropped first.
                    bPinNo = bPinNo And &H1F
                    If TypeOf (oAction) Is GPIOTimeoutAction Then
                        oSubAction = CType(oAction, GPIOTimeoutAction)
                        iTimeoutValue = oSubAction.Timeout
                        ' Timeouts are in milliseconds but travel as 100 ms units, so values that
                        ' are not an exact multiple of 100 are rejected.
                        If (iTimeoutValue Mod 100) <> 0 Then
                            '每100ms一單位
                            bIsSuccess = False
                            Exit For
                        End If
                        iTimeoutValue = Int(iTimeoutValue / 100)
                        ' Only 0 to 127 units (0 to 12700 ms) fit; negative values also land here,
                        ' e.g. -100 ms gives -1 unit and is rejected. Bit &H40 tells the reader a
                        ' timeout byte follows this pair.
                        Select Case iTimeoutValue
                            Case 0 To 127
                                bPinNo = bPinNo Or &H40
                            Case Else
                                iTimeoutValue = -1
                                bIsSuccess = False
                                Exit For
                        End Select
                        ' Bit &H20 marks a high idle level. Example: pin 3, 1500 ms, normal level
                        ' high gives pin byte &H03 Or &H40 Or &H20 = &H63, then the action byte,
                        ' then timeout byte &H0F.
                        If oSubAction.NormalLevel = GPIOStatusConstants.High Then bPinNo = bPinNo Or &H20
                    End If
                    With iPacket
                        .Add(bPinNo)
                        .Add(bAction)
                        ' Plain actions keep the -1 marker and so contribute only the two bytes.
                        If iTimeoutValue <> -1 Then
                            .Add(iTimeoutValue And &HFF)
                        End If
                    End With
                Next

                If bIsSuccess Then bIsSuccess = m_oGNetPlus.Query(220, iPacket.ToArray, -1, 0, 0, 0, -1)
            End If
        End If
        Return bIsSuccess
    End Function

    Public Function GPIOSetOutputAction(ByVal bPinNo As GPIOPinNoConstants, ByVal bAction As GPIOActionConstants) As Boolean
        Return GPIOSetOutputAction(New GPIOAction() {New GPIOAction(bPinNo, bAction)})
    End Function

    Public Function GPIOSetOutputAction(ByVal oGPIOActionList As List(Of GPIOAction)) As Boolean
        Dim bIsSuccess As Boolean = False

        If Not oGPIOActionList Is Nothing AndAlso oGPIOActionList.Count > 0 Then
            bIsSuccess = GPIOSetOutputAction(oGPIOActionList.ToArray)
        End If

        Return bIsSuccess
    End Function

    ''' <summary>
    ''' Timed single-action form; `iTimeout` is in milliseconds and must be a multiple of 100 up to
    ''' 12700.
    ''' </summary>
    Public Function GPIOSetOutputAction(ByVal bPinNo As GPIOPinNoConstants, ByVal bAction As GPIOActionConstants, ByVal iTimeout As Integer) As Boolean
        Return GPIOSetOutputAction(New GPIOAction() {New GPIOTimeoutAction(bPinNo, bAction, iTimeout)})
    End Function
#End Region

#Region "Trigger Input"
    ''' <summary>
    ''' Returns the cached source count, first triggering one register read through
    ''' `TriggerSourceConfig` if no reply has yet been received; gives 0 when the read fails or
    ''' returns no bytes.
    ''' </summary>
    Public ReadOnly Property TriggerMaxSourceCount As Integer
        Get
            Dim iResult As Integer

            iResult = 0
            If Not m_bIsCheckTriggerMaxSourceCount Then TriggerSourceConfig(TriggerConfigModeConstants.GetFromRegister, New TriggerSourceConfigInfo() {})
            If m_bIsCheckTriggerMaxSourceCount Then iResult = m_iTriggerMaxSourceCount
            Return iResult
        End Get
    End Property

    ''' <summary>
    ''' Modes 0 and 1 write trigger-to-source masks and then always read back using the mode plus 2;
    ''' modes 2 and 3 only read. The read rebuilds the array where each entry's index is the trigger
    ''' ID and its value is the reply byte at that index, and it refreshes the cached source count.
    ''' Returns Nothing if the write or the read fails.
    ''' </summary>
    Public Function TriggerSourceConfig(ByVal bConfigMode As TriggerConfigModeConstants, ByVal ParamArray oConfigs As TriggerSourceConfigInfo()) As TriggerSourceConfigInfo()
        Dim iResult As TriggerSourceConfigInfo() = Nothing
        Dim bIsSuccess As Boolean = True

        Dim iPacket As Byte()
        Dim iLength As Integer
        Dim iIndex As Integer

        Select Case bConfigMode
            Case &H0, &H1
                bIsSuccess = False
                ' A write needs between 1 and the reader's reported source count entries; reading
                ' `TriggerMaxSourceCount` here may itself perform a register read first.
                If Not oConfigs Is Nothing AndAlso oConfigs.Length > 0 AndAlso oConfigs.Length <= TriggerMaxSourceCount Then
                    ' Packet is [1, 0, mode] followed by a (trigger ID, source mask) pair per
                    ' entry, e.g. two entries give 7 bytes; both values are cut to their low byte.
                    ReDim iPacket(2 + oConfigs.Length * 2 + 1 - 1)
                    iPacket(0) = &H1
                    iPacket(1) = &H0
                    iPacket(2) = bConfigMode

                    For iLength = 0 To oConfigs.Length - 1
                        iIndex = &H3 + (iLength << 1)
                        With oConfigs(iLength)
                            iPacket(iIndex) = .TriggerID And &HFF
                            iPacket(iIndex + 1) = .SourceMask And &HFF
                        End With
                    Next
                    bIsSuccess = m_oGNetPlus.Query(220, iPacket, -1, 0, 0, 0, -1)
                End If
                ' Switching to the read mode makes a successful write return the reader's
                ' resulting configuration instead of an echo of the input.
                bConfigMode = bConfigMode + &H2
        End Select

        If bIsSuccess Then
            bIsSuccess = False
            Select Case bConfigMode
                Case &H2, &H3
                    ReDim iPacket(3 - 1)
                    iPacket(0) = &H1
                    iPacket(1) = &H0
                    iPacket(2) = bConfigMode

                    Dim iResult2 As Byte() = Nothing
                    ' Cleared before the query so a failed or empty read leaves the count at 0
                    ' rather than a stale value.
                    m_iTriggerMaxSourceCount = 0
                    If m_oGNetPlus.Query(220, iPacket, -1, 0, 0, 0, -1) Then
                        If m_oGNetPlus.GetReplyValue(iResult2, -1, 0) Then
                            m_bIsCheckTriggerMaxSourceCount = True

                            If Not iResult2 Is Nothing Then
                                iLength = iResult2.Length
                                If iLength > 0 Then
                                    ReDim iResult(iLength - 1)
                                    For iIndex = 0 To iLength - 1
                                        iResult(iIndex) = New TriggerSourceConfigInfo(iIndex, iResult2(iIndex))
                                    Next
                                    m_iTriggerMaxSourceCount = iLength
                                    bIsSuccess = True
                                End If
                            End If
                        End If
                    End If
            End Select
        End If

        Return iResult
    End Function

    ''' <summary>
    ''' Fires triggers with command 220 and sub-command bytes 1,2, followed by a (trigger ID,
    ''' action) pair each; calling with no actions sends a single `TriggerA` `Set`.
    ''' </summary>
    Public Function Trigger(ByVal ParamArray oTriggerActionList As TriggerAction()) As Boolean
        If oTriggerActionList Is Nothing OrElse oTriggerActionList.Length = 0 Then
            ReDim oTriggerActionList(0)
            oTriggerActionList(0) = New TriggerAction(TriggerIDConstants.TriggerA, TriggerActionConstants.Set)
        End If

        Dim iPacketLen As Integer = 2 + (oTriggerActionList.Length << 1)

        Dim iPacket(iPacketLen - 1) As Byte
        iPacket(0) = 1
        iPacket(1) = 2
        Dim iPacketCount As Integer = 2
        For Each oTriggerAction As TriggerAction In oTriggerActionList
            With oTriggerAction
                iPacket(iPacketCount) = .TriggerID
                iPacketCount += 1
                iPacket(iPacketCount) = .Action
                iPacketCount += 1
            End With
        Next
        Dim bIsSuccess As Boolean = m_oGNetPlus.Query(220, iPacket, -1, 0, 0, 0, -1)
        Return bIsSuccess
    End Function

    Public Function Trigger(ByVal bTriggerIdx As Byte, ByVal bTriggerAction As TriggerActionConstants) As Boolean
        Return Trigger(New TriggerAction() {New TriggerAction(bTriggerIdx, bTriggerAction)})
    End Function

    ''' <summary>
    ''' Reads trigger state with sub-command bytes 1,1 and builds the status from the first reply
    ''' byte; returns Nothing on a failed query or empty reply.
    ''' </summary>
    Public Function Trigger() As TriggerStatus
        Dim iPacket(2 - 1) As Byte
        iPacket(0) = &H1
        iPacket(1) = &H1

        Dim iResult As TriggerStatus = Nothing
        With m_oGNetPlus
            If .Query(220, iPacket, -1, 0, 0, 0, -1) Then
                Dim iResultBuff2 As Byte() = Nothing
                If .GetReplyValue(iResultBuff2, -1, 0) Then
                    If Not iResultBuff2 Is Nothing AndAlso iResultBuff2.Length >= 1 Then iResult = New TriggerStatus(iResultBuff2(0))
                End If
            End If
        End With
        Return iResult
    End Function
#End Region

#Region "Buzzer"
    Public Function BuzzerControl(ByVal bAction As DefaultBeepActionConstants) As Boolean
        Return BuzzerControl(BuzzerControlTypeConstants.DefaultBeeps, bAction)
    End Function
    ''' <summary>
    ''' Sends command &amp;HB0 with the buzzer type in the first byte and the action in the second;
    ''' the type is cut to its low byte.
    ''' </summary>
    Public Function BuzzerControl(ByVal iType As BuzzerControlTypeConstants, ByVal bAction As DefaultBeepActionConstants) As Boolean
        Dim bPacket(2 - 1) As Byte
        bPacket(0) = iType And &HFF
        bPacket(1) = bAction

        Return m_oGNetPlus.Query(&HB0, bPacket, -1, 0, 0, 0, -1)
    End Function
#End Region

#Region "Voice"
    ''' <summary>
    ''' Shares command &amp;HB0 with the buzzer, with lead bytes 1,1 selecting voice playback; the
    ''' voice number goes big-endian in two bytes, e.g. 300 becomes &amp;H01,&amp;H2C, and only its
    ''' low 16 bits are sent.
    ''' </summary>
    Public Function VoicePlay(ByVal iVoiceNumber As Integer) As Boolean
        Dim bPacket(4 - 1) As Byte
        bPacket(0) = 1
        bPacket(1) = 1
        bPacket(2) = (iVoiceNumber >> 8) And &HFF
        bPacket(3) = iVoiceNumber And &HFF

        Return m_oGNetPlus.Query(&HB0, bPacket, -1, 0, 0, 0, -1)
    End Function
#End Region

#Region "Select Antenna"
    ''' <summary>
    ''' Command &amp;H1E with payload [antenna, mode]; returns the first reply byte, or -1 when the
    ''' query fails or the reply is empty.
    ''' </summary>
    Private Function SetSelectAntennaMode(ByVal bMode As SelectAntennaModes, ByVal bAntenna As Byte) As Integer
        Dim bPacket As Byte() = New Byte(0 To 1) {}
        Dim iResult As Integer = -1
        Dim iResultBuff As Byte() = Nothing

        ' Modes above 4 fall back to Auto, and modes below 3 do not name an antenna, so the
        ' antenna byte is forced to 0 for them.
        If bMode > 4 Then bMode = SelectAntennaModes.Auto
        If bMode < 3 Then bAntenna = 0
        bPacket(0) = bAntenna
        bPacket(1) = bMode And &HFF

        If m_oGNetPlus.Query(&H1E, bPacket, -1, 0, 0, 0, -1) Then
            If m_oGNetPlus.GetReplyValue(iResultBuff, -1, 0) Then
                If Not iResultBuff Is Nothing AndAlso iResultBuff.Length >= 1 Then iResult = iResultBuff(0)
            End If
        End If
        Return iResult
    End Function

    ''' <summary>
    ''' Only mode values 0 to 2 pass through; anything else is sent as Auto.
    ''' </summary>
    Public Function SetSelectAntennaMode(ByVal iMode As SelectAntennaModeConstants) As Integer
        Dim oMode As SelectAntennaModes = SelectAntennaModes.Auto
        Select Case iMode
            Case 0 To 2
                oMode = iMode
        End Select
        Return SetSelectAntennaMode(oMode, 0)
    End Function

    Public Function SetSelectAntenna(ByVal bAntenna As Byte) As Integer
        ' Mode 3 selects the given antenna explicitly.
        Return SetSelectAntennaMode(3, bAntenna)
    End Function

    Public Function SetSelectAntenna(ByVal bAntenna As Byte, ByVal bIsAutoAntenna As Boolean) As Integer
        Dim oMode As SelectAntennaModes = SelectAntennaModes.SetAntenna
        If bIsAutoAntenna Then oMode = SelectAntennaModes.SetAntennaWithAuto
        Return SetSelectAntennaMode(oMode, bAntenna)
    End Function

    ''' <summary>
    ''' Command &amp;H1E with no payload reads the antenna state: byte 0 is the current antenna and
    ''' bytes 1 and 2 are a big-endian total. A reply of only 1 or 2 bytes keeps the default total
    ''' of 1, e.g. [2] gives current 2, total 1 while [2,0,4] gives total 4. Returns Nothing on
    ''' failure or an empty reply.
    ''' </summary>
    Public Function GetAntennaInfo() As AntennaInfo
        Dim oResult As AntennaInfo = Nothing
        Dim iCurrentAntenna As Integer = 0
        Dim iTotalAntenna As Integer = 1

        Dim iResultBuff As Byte()
        Dim iResultBuff2 As Byte() = Nothing

        Dim iResultBuffLen As Integer

        If m_oGNetPlus.Query(&H1E) Then
            If m_oGNetPlus.GetReplyValue(iResultBuff2, -1, 0) Then
                If Not iResultBuff2 Is Nothing Then
                    iResultBuff = iResultBuff2
                    iResultBuffLen = iResultBuff.Length
                    If iResultBuffLen >= 1 Then
                        iCurrentAntenna = iResultBuff(0)
                        If iResultBuffLen >= 3 Then iTotalAntenna = CInt(iResultBuff(1)) << 8 Or iResultBuff(2)
                        oResult = New AntennaInfo(iCurrentAntenna, iTotalAntenna)
                    End If
                End If
            End If
        End If
        Return oResult
    End Function

    ''' <summary>
    ''' Returns -1 when `GetAntennaInfo` yields nothing, so callers can tell a failed read from
    ''' antenna 0.
    ''' </summary>
    Public Function GetCurrentAntenna() As Integer
        Dim iResult As Integer = -1
        Dim oProfile As AntennaInfo = Nothing

        oProfile = GetAntennaInfo()
        If Not oProfile Is Nothing Then iResult = oProfile.CurrentAntenna
        Return iResult
    End Function
#End Region

#Region "Tag data"
    ''' <summary>
    ''' Writes tag data of the given type, addressed by access password and EPC (Nothing for no EPC,
    ''' `PREVIOUS_EPC` for the last tag). Empty or Nothing data returns a PARAMETER error without
    ''' contacting the reader. On success the result carries the EPC length for EPC writes or the
    ''' TID if one came back; otherwise it carries the mapped error code.
    ''' </summary>
    Public Function WriteTagDataEx(ByVal szAccessPassword As String, ByVal szEPC As String, ByVal bDataType As TagDataTypeConstants, ByVal bTagDatas As Byte()) As TagDataResult
        Dim iDatalen As Integer = 0
        Dim oResult As TagDataWithHeaderResult = Nothing
        Dim szTID As String = Nothing
        Dim iEPCLen As Integer = -1
        Dim oError As UM800LErrorCode

        If Not bTagDatas Is Nothing Then iDatalen = bTagDatas.Length

        oError = UM800LErrorCode.PARAMETER
        If 0 < iDatalen Then
            Dim iCommand As Byte() = Nothing
            Dim iIndex As Integer = 0
            Dim oExternFlag As XEPCExternFlagConstants

            oExternFlag = XEPCExternFlagConstants.None
            ' For type 1 (EPC data) the &H80 TID request bit is moved out of the type byte and
            ' into the header flag; for other types the bit stays in the type byte sent to the
            ' reader.
            If 1 = (bDataType And &H7F) Then
                If (&H80 And bDataType) <> 0 Then
                    bDataType = bDataType And &H7F
                    oExternFlag = XEPCExternFlagConstants.ReplyWithTID
                End If
            End If

            If MakePasswordWithXEPCHeader(iCommand, iIndex, szAccessPassword, szEPC, oExternFlag) Then
                ' Grows the header buffer by one type byte plus the data; the type and data are
                ' written starting at `iIndex`, immediately after the header bytes.
                ReDim Preserve iCommand(0 To iIndex + 1 + iDatalen - 1)
                iCommand(iIndex) = bDataType
                iIndex = iIndex + 1

                oError = UM800LErrorCode.SUCCESS
                Array.Copy(bTagDatas, 0, iCommand, iIndex, iDatalen)
                If 1 = (bDataType And &H7F) Then
                    'EPC DATA
                    iEPCLen = bTagDatas(0)
                    ' EPC writes use the EPC-reply query with command &H80; failures take their
                    ' error code from the transport's last error.
                    If Not QueryWithReplyEPC(&H80, iCommand, -1, 0, 0, 0) Then oError = ToUM800LErrorCode(m_oGNetPlus.LastErrorCode, True)
                Else
                    If m_oGNetPlus.Query(128, iCommand, -1, 0, 0, 0, -1) Then
                        Dim iResultBuff2 As Byte() = Nothing

                        If m_oGNetPlus.GetReplyValue(iResultBuff2, -1, 0) Then
                            If Not iResultBuff2 Is Nothing AndAlso 0 < iResultBuff2.Length Then
                                Dim iTIDLen As Integer

                                ' Reply layout is a TID length byte followed by that many bytes,
                                ' rendered as uppercase hex without separators, e.g.
                                ' [4,&HAA,&HBB,&HCC,&HDD] gives "AABBCCDD"; a short or zero-length
                                ' reply leaves the TID as Nothing.
                                iTIDLen = iResultBuff2(0)
                                If iTIDLen > 0 AndAlso (iTIDLen + 1) <= iResultBuff2.Length Then
                                    szTID = BitConverter.ToString(iResultBuff2, 1, iTIDLen).Replace("-", "")
                                End If
                            End If
                        End If
                        ' When the type asked for a TID, a write whose reply lacks one is reported
                        ' as UNKNOWN even though the query succeeded.
                        If (128 And bDataType) <> 0 AndAlso szTID Is Nothing Then oError = UM800LErrorCode.UNKNOWN
                    Else
                        oError = ToUM800LErrorCode(m_oGNetPlus.LastErrorCode, True)
                    End If
                End If
            End If
        End If

        If oError = UM800LErrorCode.SUCCESS Then
            oResult = New TagDataWithHeaderResult(bDataType, iEPCLen, Nothing, Nothing, szTID)
        Else
            oResult = New TagDataWithHeaderResult(bDataType, oError)
        End If
        Return oResult
    End Function

    Public Function WriteTagDataEx(ByVal szAccessPassword As String, ByVal bDataType As TagDataTypeConstants, ByVal bTagDatas As Byte()) As TagDataResult
        Return WriteTagDataEx(szAccessPassword, DirectCast(Nothing, String), bDataType, bTagDatas)
    End Function

    ''' <summary>
    ''' String data is converted with the system default ANSI code page, so the bytes written depend
    ''' on the machine's regional settings; a Nothing string gives a PARAMETER error.
    ''' </summary>
    Public Function WriteTagDataEx(ByVal szAccessPassword As String, ByVal szEPC As String, ByVal bDataType As TagDataTypeConstants, ByVal szTagData As String) As TagDataResult
        Return WriteTagDataEx(szAccessPassword, szEPC, bDataType, TextToBytes(szTagData))
    End Function

    Public Function WriteTagDataEx(ByVal szAccessPassword As String, ByVal bDataType As TagDataTypeConstants, ByVal szTagData As String) As TagDataResult
        Return WriteTagDataEx(szAccessPassword, DirectCast(Nothing, String), bDataType, szTagData)
    End Function

    Public Function WriteTagDataEx(ByVal szAccessPassword As String, ByVal bIsPreviousTag As Boolean, ByVal bTagDataType As TagDataTypeConstants, ByVal bTagDatas As Byte()) As TagDataResult
        Dim szEPC As String = Nothing

        If bIsPreviousTag Then szEPC = PREVIOUS_EPC
        Return WriteTagDataEx(szAccessPassword, szEPC, bTagDataType, bTagDatas)
    End Function

    Public Function WriteTagDataEx(ByVal szAccessPassword As String, ByVal bIsPreviousTag As Boolean, ByVal bTagDataType As TagDataTypeConstants, ByVal szTagData As String) As TagDataResult
        Return WriteTagDataEx(szAccessPassword, bIsPreviousTag, bTagDataType, TextToBytes(szTagData))
    End Function

    Public Function WriteTagDataEx(ByVal bIsPreviousTag As Boolean, ByVal bTagDataType As TagDataTypeConstants, ByVal bTagDatas As Byte()) As TagDataResult
        Return WriteTagDataEx(Nothing, bIsPreviousTag, bTagDataType, bTagDatas)
    End Function

    Public Function WriteTagDataEx(ByVal bTagDataType As TagDataTypeConstants, ByVal bTagDatas As Byte()) As TagDataResult
        Return WriteTagDataEx(Nothing, DirectCast(Nothing, String), bTagDataType, bTagDatas)
    End Function

    Public Function WriteTagDataEx(ByVal bTagDataType As TagDataTypeConstants, ByVal szTagData As String) As TagDataResult
        Return WriteTagDataEx(Nothing, DirectCast(Nothing, String), bTagDataType, TextToBytes(szTagData))
    End Function

    ''' <summary>
    ''' Accepts only EPC length 0 (no EPC filter) or &amp;H7F (previous tag) and maps them to an EPC
    ''' of Nothing or `PREVIOUS_EPC`; any other length returns a PARAMETER error without sending.
    ''' </summary>
    Private Function WriteTagData(ByVal bEPCLen As Byte, ByVal bDataType As TagDataTypeConstants, ByVal bTagDatas As Byte()) As TagDataResult
        Dim oResult As TagDataWithHeaderResult = Nothing

        Select Case bEPCLen
            Case 0, &H7F
                Dim szEPC As String = Nothing
                If &H7F = bEPCLen Then szEPC = PREVIOUS_EPC
                oResult = WriteTagDataEx(Nothing, szEPC, bDataType, bTagDatas)
            Case Else
                oResult = New TagDataWithHeaderResult(bDataType, UM800LErrorCode.PARAMETER)
        End Select
        Return oResult
    End Function

    Private Function WriteTagData(ByVal bEPCLen As Byte, ByVal bIsResultWithTID As Boolean, ByVal bTagDataType As TagDataTypeConstants, ByVal bTagDatas As Byte()) As TagDataResult
        ' Sets or clears the &H80 TID request bit in the data type, overriding whatever the
        ' caller's type value had there.
        If bIsResultWithTID Then
            bTagDataType = &H80 Or bTagDataType
        Else
            bTagDataType = bTagDataType And &H7F
        End If
        Return WriteTagData(bEPCLen, bTagDataType, bTagDatas)
    End Function

    Public Function WriteTagData(ByVal bIsPreviousTag As Boolean, ByVal bTagDataType As TagDataTypeConstants, ByVal bTagDatas As Byte()) As TagDataResult
        Dim bTagLen As Byte = 0

        If bIsPreviousTag Then bTagLen = &H7F
        ' The public non-Ex writes always request the TID, so a reply without one is an error.
        Return WriteTagData(bTagLen, True, bTagDataType, bTagDatas)
    End Function

    Public Function WriteTagData(ByVal bTagDataType As TagDataTypeConstants, ByVal bTagDatas As Byte()) As TagDataResult
        Return WriteTagData(False, bTagDataType, bTagDatas)
    End Function

    Public Function WriteTagData(ByVal bIsPreviousTag As Boolean, ByVal bTagDataType As TagDataTypeConstants, ByVal szTagData As String) As TagDataResult
        Dim bTagLen As Byte = 0

        If bIsPreviousTag Then bTagLen = &H7F
        Return WriteTagData(bTagLen, True, bTagDataType, TextToBytes(szTagData))
    End Function

    Public Function WriteTagData(ByVal bTagDataType As TagDataTypeConstants, ByVal szTagData As String) As TagDataResult
        Return WriteTagData(False, bTagDataType, szTagData)
    End Function

    ''' <summary>
    ''' Sends command &amp;H81 with [EPC length, data type] and parses the reply: an optional
    ''' header, a length-prefixed data block, an optional PC block, then an optional length-prefixed
    ''' TID. A query that succeeds but yields an unparsable reply gives UNKNOWN; a failed query
    ''' gives the transport's mapped error.
    ''' </summary>
    Private Function ReadTagDataEx(ByVal bEPCLen As Integer, ByVal bDataType As TagDataTypeConstants) As TagDataResult
        Dim oResult As TagDataWithHeaderResult

        Dim iDatas As Byte() = Nothing
        Dim iPacket(2 - 1) As Byte
        Dim szTID As String = Nothing
        Dim bUHFPC() As Byte = Nothing
        Dim iUHFPCLen As Integer = -1
        Dim oError As UM800LErrorCode
        Dim iResultBuff2 As Byte() = Nothing

        iPacket(0) = bEPCLen
        iPacket(1) = bDataType
        If m_oGNetPlus.Query(&H81, iPacket, -1, 0, 0, 0, -1) Then
            oError = UM800LErrorCode.UNKNOWN
            If m_oGNetPlus.GetReplyValue(iResultBuff2, -1, 0) Then
                If Not iResultBuff2 Is Nothing AndAlso iResultBuff2.Length > 0 Then
                    Dim iIndex As Integer = 0

                    ' With headers, reply byte 2 gives the PC length indicator and the data length
                    ' byte moves to index 3; without headers, the length byte is at index 0.
                    If (bDataType And &H7F) = TagDataTypeConstants.DataWithHeader Then
                        iUHFPCLen = iResultBuff2(2)
                        iIndex = 3
                    End If
                    Dim iTotal As Integer
                    Dim iDataLen As Integer = iResultBuff2(iIndex)
                    ' The data block is a length byte followed by that many bytes; only when it
                    ' passes these bounds checks is it copied and the result marked SUCCESS,
                    ' otherwise it stays UNKNOWN.
                    If iDataLen > 0 AndAlso (iDataLen + iIndex + 1 <= iResultBuff2.Length) Then
                        ReDim iDatas(0 To iDataLen - 1)
                        Array.Copy(iResultBuff2, iIndex + 1, iDatas, 0, iDataLen)
                        iIndex += iDataLen + 1
                        oError = UM800LErrorCode.SUCCESS
                    End If

                    If (bDataType And &H7F) = TagDataTypeConstants.DataWithHeader Then
                        ' When the indicator is &H30, the PC block is 3 bytes plus one byte per
                        ' started 8 units of the value two bytes in; e.g. a value of 16 adds
                        ' (16+7)>>3 = 2, giving 5 bytes. A block that would run past the reply end
                        ' turns the result into UNKNOWN.
                        If iUHFPCLen = &H30 Then
                            iTotal = 3
                            If iIndex + iTotal <= iResultBuff2.Length Then
                                Dim iPCWordLen As Integer = iResultBuff2(iIndex + 2)
                                If iPCWordLen > 0 Then
                                    iTotal = iTotal + ((iPCWordLen + 7) >> 3)
                                End If
                            End If

                            If iIndex + iTotal <= iResultBuff2.Length Then
                                ReDim bUHFPC(0 To iTotal - 1)
                                Array.Copy(iResultBuff2, iIndex, bUHFPC, 0, iTotal)
                                iIndex += iTotal
                            Else
                                oError = UM800LErrorCode.UNKNOWN
                            End If
                        End If
                    End If

                    ' The TID is parsed only after successful data parsing and only if bytes
                    ' remain; a TID length that overruns the reply leaves the TID as Nothing
                    ' without failing the read.
                    If oError = 0 AndAlso iIndex < iResultBuff2.Length Then
                        Dim iTIDLen As Integer

                        iTIDLen = iResultBuff2(iIndex)
                        If iIndex + iTIDLen + 1 <= iResultBuff2.Length Then
                            szTID = BitConverter.ToString(iResultBuff2, iIndex + 1, iTIDLen).Replace("-", "")
                        End If
                    End If
                End If
            End If

        Else
            oError = ToUM800LErrorCode(m_oGNetPlus.LastErrorCode, True)
        End If

        If oError = UM800LErrorCode.SUCCESS Then
            oResult = New TagDataWithHeaderResult(bDataType, iUHFPCLen, iDatas, bUHFPC, szTID)
        Else
            oResult = New TagDataWithHeaderResult(bDataType, oError)
        End If
        Return oResult
    End Function

    Public Function ReadTagDataEx(ByVal bIsPreviousTag As Boolean, ByVal bTagDataType As TagDataTypeConstants) As TagDataResult
        Dim bTagLen As Byte = 0

        If bIsPreviousTag Then bTagLen = &H7F
        Return ReadTagDataEx(CInt(bTagLen), bTagDataType)
    End Function

    Public Function ReadTagDataEx(ByVal bTagDataType As TagDataTypeConstants) As TagDataResult
        Return ReadTagDataEx(False, bTagDataType)
    End Function

    ''' <summary>
    ''' Sets or clears the &amp;H80 TID bit; when a TID was requested, a successful read that
    ''' returned none is replaced by a plain UNKNOWN result, dropping any data that was read.
    ''' </summary>
    Private Function ReadTagData(ByVal bEPCLen As Integer, ByVal bIsResultWithTID As Boolean, ByVal bTagDataType As TagDataTypeConstants) As TagDataResult
        Dim oResult As TagDataResult

        If bIsResultWithTID Then
            bTagDataType = &H80 Or bTagDataType
        Else
            bTagDataType = bTagDataType And &H7F
        End If
        oResult = ReadTagDataEx(bEPCLen, bTagDataType)
        If Not oResult Is Nothing Then
            With oResult
                If bIsResultWithTID AndAlso .IsSuccess Then
                    If .TID Is Nothing Then
                        oResult = New TagDataResult(UM800LErrorCode.UNKNOWN)
                    End If
                End If
            End With
        End If
        Return oResult
    End Function

    Public Function ReadTagData(ByVal bIsPreviousTag As Boolean, ByVal bTagDataType As TagDataTypeConstants) As TagDataResult
        Dim bTagLen As Byte = 0

        If bIsPreviousTag Then bTagLen = &H7F
        ' The public non-Ex reads always request the TID; `bIsPreviousTag` selects EPC length &H7F
        ' for the last tag, and 0 means no EPC filter.
        Return ReadTagData(CInt(bTagLen), True, bTagDataType)
    End Function

    Public Function ReadTagData(ByVal bTagDataType As TagDataTypeConstants) As TagDataResult
        Return ReadTagData(0, True, bTagDataType)
    End Function

    ''' <summary>
    ''' Uses `Encoding.Default`, the system ANSI code page, so non-ASCII text encodes differently
    ''' across machines; Nothing stays Nothing, which the callers treat as invalid input.
    ''' </summary>
    Private Shared Function TextToBytes(ByVal szText As String) As Byte()
        Dim bResult() As Byte = Nothing

        If Not szText Is Nothing Then bResult = System.Text.Encoding.Default.GetBytes(szText)
        Return bResult
    End Function
#End Region

#Region "Device data"
    Private Function IsDeviceDataIndexExist(ByVal iIndex As Integer) As Boolean
        Return [Enum].IsDefined(GetType(DeviceDataIndexConstants), iIndex)
    End Function

    ''' <summary>
    ''' Command &amp;HDD with [1, index, encryption type, data...]; the fields are taken from the
    ''' object only when its index is within 0 to 255. Nothing data sends just the 3-byte header.
    ''' Returns False without sending when the object is Nothing.
    ''' </summary>
    Public Function SetDeviceData(ByVal oDeviceData As DeviceData) As Boolean
        Dim bIsSuccess As Boolean = False

        If Not oDeviceData Is Nothing Then
            Dim iPacket As Byte()
            Dim iIndex As DeviceDataIndexConstants = DeviceDataIndexConstants.ProductName
            Dim iCrypTo As DeviceDataEncryptionTypeConstants = DeviceDataEncryptionTypeConstants.Unencrypted

            Dim iDatas As Byte() = Nothing
            Dim iDatasLen As Integer

            With oDeviceData
                Select Case .DataIndex
                    Case 0 To 255
                        iDatas = .Datas
                        iIndex = .DataIndex
                        iCrypTo = .CryptoType
                End Select
            End With

            iDatasLen = 0
            If Not iDatas Is Nothing Then iDatasLen = iDatas.Length
            ReDim iPacket(3 + iDatasLen - 1)

            iPacket(0) = 1
            iPacket(1) = iIndex
            iPacket(2) = iCrypTo
            If 0 < iDatasLen Then Array.Copy(iDatas, 0, iPacket, 3, iDatasLen)

            bIsSuccess = m_oGNetPlus.Query(&HDD, iPacket, -1, 0, 0, 0, -1)
        End If
        Return bIsSuccess
    End Function

    Public Function SetDeviceData(ByVal bDeviceDataIndex As Byte, ByVal bDeviceData As Byte()) As Boolean
        ' Convenience forms pass encryption type 0 for the stored data.
        Return SetDeviceData(New DeviceData(bDeviceDataIndex, 0, bDeviceData))
    End Function

    Public Function SetDeviceData(ByVal bDeviceDataIndex As Byte, ByVal szDeviceData As String) As Boolean
        Return SetDeviceData(New DeviceData(bDeviceDataIndex, 0, szDeviceData))
    End Function

    ''' <summary>
    ''' Command &amp;HDD with [0, index] reads one entry: the first reply byte is the encryption
    ''' type and the rest is the data. A reply of only the type byte gives data Nothing, e.g.
    ''' [0,&amp;H41,&amp;H42] gives type 0 and data &amp;H41,&amp;H42. Returns Nothing when the
    ''' query fails or no reply buffer comes back.
    ''' </summary>
    Public Function GetDeviceData(ByVal bDataIndex As Byte) As DeviceData
        Dim oResult As DeviceData
        Dim iPacket(2 - 1) As Byte

        iPacket(0) = 0
        iPacket(1) = bDataIndex
        oResult = Nothing
        If m_oGNetPlus.Query(&HDD, iPacket, -1, 0, 0, 0, -1) Then
            Dim iResultBuff As ByteBuffer = m_oGNetPlus.GetReplyValue
            If Not iResultBuff Is Nothing Then
                Dim iDatas As Byte() = Nothing
                Dim iResultData As Byte() = Nothing
                Dim iCrypTo As DeviceDataEncryptionTypeConstants = DeviceDataEncryptionTypeConstants.Unencrypted
                Dim iDatasLen As Integer

                iDatasLen = iResultBuff.Take(iDatas)
                If iDatasLen > 0 Then
                    iCrypTo = iDatas(&H0)
                    If iDatasLen >= 2 Then
                        ' Drops the leading encryption-type byte, so the data length is one less
                        ' than the reply length.
                        iDatasLen = iDatasLen - 1
                        ReDim iResultData(0 To iDatasLen - 1)
                        Array.Copy(iDatas, 1, iResultData, 0, iDatasLen)
                    End If
                End If
                oResult = New DeviceData(bDataIndex, iCrypTo, iResultData)
            End If
        End If
        Return oResult
    End Function

    ''' <summary>
    ''' Command &amp;HDD with [2, index, key bytes...]; a Nothing key returns False without sending,
    ''' while an empty key sends only the 2-byte header.
    ''' </summary>
    Public Function UnlockDeviceData(ByVal bDataIndex As Byte, ByVal bKeys As Byte()) As Boolean
        Dim bIsSuccess As Boolean = False

        If Not bKeys Is Nothing Then
            Dim iPacket As Byte()
            Dim iKeyLen As Integer

            iKeyLen = bKeys.Length
            ReDim iPacket(2 + iKeyLen - 1)
            iPacket(0) = 2
            iPacket(1) = bDataIndex
            Array.Copy(bKeys, 0, iPacket, 2, iKeyLen)
            bIsSuccess = m_oGNetPlus.Query(&HDD, iPacket, -1, 0, 0, 0, -1)
        End If

        Return bIsSuccess
    End Function

    Public Function UnlockDeviceData(ByVal bDataIndex As Byte, ByVal szKey As String) As Boolean
        Return UnlockDeviceData(bDataIndex, TextToBytes(szKey))
    End Function
#End Region

#Region "Extra Command"
    ''' <summary>
    ''' Wraps a raw payload as [extra ID, command type, bytes...] under command &amp;HEA and sends
    ''' it to an explicit device address; `iMultiReplayTimeout` is handed to `QueryEx` with the full
    ''' packet length.
    ''' </summary>
    Public Function ExtraCommand(ByVal bAddress As Byte, ByVal bExtraId As ExtraIdConstants, ByVal bExtraCommandType As ExtraCommandType, ByVal bCommands As Byte(), ByVal iMultiReplayTimeout As Integer) As Boolean
        Dim bIsSuccess As Boolean
        Dim iPacket As Byte()
        Dim iCommandLen As Integer = 0

        If Not bCommands Is Nothing Then iCommandLen = bCommands.Length
        ReDim iPacket(0 To 2 + iCommandLen - 1)
        iPacket(0) = bExtraId
        iPacket(1) = bExtraCommandType

        If iCommandLen > 0 Then Array.Copy(bCommands, 0, iPacket, 2, iCommandLen)
        bIsSuccess = m_oGNetPlus.QueryEx(bAddress, &HEA, iPacket, iPacket.Length, 0, 0, 0, iMultiReplayTimeout)
        Return bIsSuccess
    End Function

    Public Function ExtraCommand(ByVal bExtraId As ExtraIdConstants, ByVal bCommands As Byte()) As Boolean
        ' Uses the transport's current address, command type 0 and its default multiple-reply wait
        ' time.
        Return ExtraCommand(m_oGNetPlus.CurrentAddress, bExtraId, 0, bCommands, m_oGNetPlus.WaitMultipleReplyTimeout)
    End Function
#End Region
#End Region

End Class
End Namespace
