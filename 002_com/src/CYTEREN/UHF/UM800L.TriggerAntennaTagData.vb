' Implements a UHF reader's device commands: GPIO outputs, trigger setup and firing, buzzer and
' voice playback, antenna selection, tag data read/write, device data slots and pass-through extra
' commands. Each public method packs its arguments into a byte payload and sends it with a command
' code through the shared m_oGNetPlus channel (Query or QueryEx). It then either returns that
' call's Boolean or fetches the reply with GetReplyValue and parses it into a result object.
' Convenience overloads turn lists into arrays, previous-tag flags into an EPC length byte of &H7F
' and strings into bytes, then hand off to one worker per feature. The trigger section caches the
' device's maximum trigger source count in m_iTriggerMaxSourceCount, with
' m_bIsCheckTriggerMaxSourceCount marking it as known, and refreshes both on every configuration
' read.
Imports System.Text
Imports CYTEREN.UHF.Gen2
Imports System.Collections.Generic
Imports System.ComponentModel

Namespace CYTEREN.UHF
Partial Public Class UM800L
    Inherits Component


#Region "GPIO"
    ''' <summary>
    ''' Wraps a single pin/status pair in a one-element array and forwards it to the array overload,
    ''' so both entry points share one code path.
    ''' </summary>
    Public Function GPIOSetStatus(ByVal bPinNo As GPIOPinNoConstants, ByVal bStatus As GPIOStatusConstants) As Boolean
        Return GPIOSetStatus(New GPIOStatus() {New GPIOStatus(bPinNo, bStatus)})
    End Function
    ''' <summary>
    ''' A Nothing or empty list returns False without contacting the device; otherwise the list is
    ''' copied to an array and handed to the array overload.
    ''' </summary>
    Public Function GPIOSetStatus(ByVal oGPIOStatusList As List(Of GPIOStatus)) As Boolean
        Dim bGPIOSetStatus As Boolean = False
        If Not oGPIOStatusList Is Nothing AndAlso oGPIOStatusList.Count > 0 Then
            bGPIOSetStatus = GPIOSetStatus(oGPIOStatusList.ToArray())
        End If
        Return bGPIOSetStatus
    End Function


    ''' <summary>
    ''' Builds one &amp;HDC payload that starts with the bytes 0, 2 and then holds per-action groups
    ''' of pin byte and action byte, plus a timeout byte for timed actions. Validation happens
    ''' before anything is sent: one invalid timeout makes the whole batch return False, and nothing
    ''' is transmitted. Nothing or an empty array also returns False.
    ''' </summary>
    Public Function GPIOSetOutputAction(ByVal ParamArray oGPIOActions As GPIOAction()) As Boolean
        Dim bGPIOSetOutputAction As Boolean = False
        Dim iActionCount As Integer = 0
        Dim oGPIOActionList As List(Of Byte)

        If Not oGPIOActions Is Nothing Then
            iActionCount = oGPIOActions.Length
            If iActionCount > 0 Then
                oGPIOActionList = New List(Of Byte)
                ' The leading two bytes (0, 2) are the sub-command prefix that tells this &HDC
                ' request apart from the trigger requests, which begin with 1.
                oGPIOActionList.Add(0)
                oGPIOActionList.Add(2)
                bGPIOSetOutputAction = True
                For i As Integer = 0 To iActionCount - 1
                    ' -1 means "no timeout byte"; it stays -1 for plain GPIOAction items, so their
                    ' group has only two bytes.
                    Dim iTimeout As Integer = -1
                    Dim oGPIOAction As GPIOAction = oGPIOActions(i)
                    Dim bPinNo As Byte, bAction As Byte
                    With oGPIOAction
                        bPinNo = .PinNo
                        bAction = .Action
                    End With
                    ' Only the low 5 bits carry the pin number, which leaves bits &H20 and &H40
                    ' free for the flags set below.
                    bPinNo = (bPinNo And &H1F)
                    If TypeOf (oGPIOAction) Is GPIOTimeoutAction Then
                        Dim oGPIOTimeoutAction As GPIOTimeoutAction = oGPIOAction
                        Dim iTimeoutMS As Integer = oGPIOTimeoutAction.Timeout
                        ' Timeouts are sent in units of 100 ms, so the millisecond value must be
                        ' an exact multiple: 250 ms fails here because 250 Mod 100 = 50.
                        If (iTimeoutMS Mod 100) <> 0 Then
                            bGPIOSetOutputAction = False
                            Exit For
                        End If
                        ' Example: 2500 ms becomes 25, so the pin byte gets flag &H40 and the
                        ' timeout byte 25 is appended. 12800 ms gives 128, which falls outside
                        ' 0..&H7F and rejects the batch.
                        iTimeout = Int(iTimeoutMS / 100)
                        Select Case iTimeout
                            Case 0 To &H7F
                                ' Bit &H40 on the pin byte tells the device that a timeout byte
                                ' follows the action byte.
                                bPinNo = bPinNo Or &H40

                            Case Else
                                iTimeout = -1
                                bGPIOSetOutputAction = False
                                Exit For

                        End Select
                        ' Bit &H20 marks that the pin's resting level after the timeout is High;
                        ' without it the level left unflagged is sent.
                        If oGPIOTimeoutAction.NormalLevel = GPIOStatusConstants.High Then
                            bPinNo = bPinNo Or &H20
                        End If
                    End If
                    With oGPIOActionList
                        .Add(bPinNo)
                        .Add(bAction)
                        If Not iTimeout = -1 Then
                            .Add(iTimeout And &HFF)
                        End If
                    End With
                Next
                ' The query runs only if every action passed validation; a rejected batch never
                ' reaches the device.
                If bGPIOSetOutputAction Then
                    bGPIOSetOutputAction = m_oGNetPlus.Query(&HDC, oGPIOActionList.ToArray(), -1, 0, 0, 0, -1)
                End If
            End If
        End If
        Return bGPIOSetOutputAction
    End Function

    ''' <summary>
    ''' Single untimed action; it goes through the ParamArray worker as a one-element array.
    ''' </summary>
    Public Function GPIOSetOutputAction(ByVal bPinNo As GPIOPinNoConstants, ByVal bAction As GPIOActionConstants) As Boolean
        Return GPIOSetOutputAction(New GPIOAction() {New GPIOAction(bPinNo, bAction)})
    End Function
    ''' <summary>
    ''' Same guard as the GPIOSetStatus list overload: Nothing or an empty list returns False and
    ''' sends nothing.
    ''' </summary>
    Public Function GPIOSetOutputAction(ByVal oGPIOActionList As List(Of GPIOAction)) As Boolean
        Dim bGPIOSetOutputAction As Boolean = False
        If Not oGPIOActionList Is Nothing AndAlso oGPIOActionList.Count > 0 Then
            bGPIOSetOutputAction = GPIOSetOutputAction(oGPIOActionList.ToArray())
        End If
        Return bGPIOSetOutputAction
    End Function
    ''' <summary>
    ''' iTimeout is in milliseconds and must pass the worker's multiple-of-100 and 0..12700 ms
    ''' checks, or the call returns False.
    ''' </summary>
    Public Function GPIOSetOutputAction(ByVal bPinNo As GPIOPinNoConstants, ByVal bAction As GPIOActionConstants, ByVal iTimeout As Integer) As Boolean
        Return GPIOSetOutputAction(New GPIOAction() {New GPIOTimeoutAction(bPinNo, bAction, iTimeout)})
    End Function
#End Region
#Region "Trigger"
    ''' <summary>
    ''' Loaded lazily. The first read triggers a GetFromRegister configuration query, which fills
    ''' the cache. If that query fails the flag stays False and the property returns 0, so the next
    ''' read tries again.
    ''' </summary>
    Public ReadOnly Property TriggerMaxSourceCount() As Integer
        Get
            Dim iTriggerMaxSourceCount As Integer = 0

            If Not m_bIsCheckTriggerMaxSourceCount Then
                TriggerSourceConfig(TriggerConfigModeConstants.GetFromRegister)
            End If
            If m_bIsCheckTriggerMaxSourceCount Then
                iTriggerMaxSourceCount = m_iTriggerMaxSourceCount
            End If
            Return iTriggerMaxSourceCount
        End Get

    End Property
    ''' <summary>
    ''' For set modes (values up to SetToFlash) this sends trigger ID / source mask pairs. For get
    ''' modes, or after a successful set, it reads back the full configuration. The return value is
    ''' the read-back array, or Nothing when any step fails or the mode is not a get mode.
    ''' </summary>
    Public Function TriggerSourceConfig(ByVal bConfigMode As TriggerConfigModeConstants, ByVal ParamArray oConfigs As TriggerSourceConfigInfo()) As TriggerSourceConfigInfo()
        Dim oTriggerSourceConfigs As TriggerSourceConfigInfo() = Nothing
        Dim bResult As Boolean = True
        If bConfigMode <= TriggerConfigModeConstants.SetToFlash Then
            bResult = False
            ' The count limit reads TriggerMaxSourceCount, which can itself issue a register read
            ' before the set is sent; if the count cannot be read it is 0 and every set is
            ' refused.
            If Not oConfigs Is Nothing AndAlso oConfigs.Length > 0 AndAlso oConfigs.Length <= TriggerMaxSourceCount Then
                ' The upper bound 2 + n*2 gives 3 + 2n elements: three header bytes (1, 0, mode)
                ' followed by n pairs.
                Dim bTriggerConfigs(2 + oConfigs.Length * 2) As Byte
                bTriggerConfigs(0) = 1
                bTriggerConfigs(1) = 0
                bTriggerConfigs(2) = bConfigMode
                Dim idx As Integer
                For i As Integer = 0 To oConfigs.Length - 1
                    ' Pair i starts at byte 3 + 2i, so for two configs the bytes are [3,4] and
                    ' [5,6].
                    idx = 3 + (i << 1)
                    With oConfigs(i)
                        bTriggerConfigs(idx) = (.TriggerID And &HFF)
                        bTriggerConfigs(idx + 1) = (.SourceMask And &HFF)
                    End With
                Next

                bResult = m_oGNetPlus.Query(&HDC, bTriggerConfigs, -1, 0, 0, 0, -1)
            End If
            ' Adding 2 turns the set mode into a value the Select below compares with the get
            ' modes. After a successful set, the configuration is then read back in the same call.
            bConfigMode += 2
        End If

        If bResult Then
            bResult = False
            Select Case bConfigMode
                Case TriggerConfigModeConstants.GetFromRegister, _
                     TriggerConfigModeConstants.GetFromFlash
                Dim bTriggerConfigs() As Byte
                bTriggerConfigs = {1, 0, bConfigMode}
                Dim byTriggerCfgs As Byte() = Nothing
                ' The cache is cleared before the read, so a failed query leaves
                ' TriggerMaxSourceCount reporting 0 instead of a stale value.
                m_iTriggerMaxSourceCount = 0
                m_bIsCheckTriggerMaxSourceCount = False
                If m_oGNetPlus.Query(&HDC, bTriggerConfigs, -1, 0, 0, 0, -1) Then

                    If Not m_oGNetPlus.GetReplyValue(byTriggerCfgs, -1, 0) Then
                    Else
                        m_bIsCheckTriggerMaxSourceCount = True
                        ' Once the device has replied, the count is marked known with a floor of
                        ' 2. A reply shorter than two bytes keeps that value but returns Nothing.
                        m_iTriggerMaxSourceCount = 2
                        If Not byTriggerCfgs Is Nothing Then
                            If byTriggerCfgs.Length >= 2 Then
                                ReDim oTriggerSourceConfigs(byTriggerCfgs.Length - 1)

                                For i As Integer = 0 To byTriggerCfgs.Length - 1
                                    ' Each reply byte is the source mask for the trigger whose
                                    ' index matches its position; a reply of 3 bytes yields
                                    ' triggers 0..2 and a max source count of 3.
                                    oTriggerSourceConfigs(i) = New TriggerSourceConfigInfo(i, byTriggerCfgs(i))
                                Next

                                m_iTriggerMaxSourceCount = byTriggerCfgs.Length
                                bResult = True
                            End If
                        End If
                    End If
                End If
            End Select
        End If

        Return oTriggerSourceConfigs
    End Function
    ''' <summary>
    ''' Fires trigger actions with an &amp;HDC payload of 1, 2 followed by trigger ID / action
    ''' pairs. Called with no actions, it sends a single Set on TriggerA.
    ''' </summary>
    Public Function Trigger(ByVal ParamArray oTriggerActionList As TriggerAction()) As Boolean
        Dim bTrigger As Boolean
        Dim oTriggerAction As TriggerAction
        Dim idx As Integer
        If oTriggerActionList Is Nothing OrElse oTriggerActionList.Length = 0 Then
            ReDim oTriggerActionList(0)
            oTriggerActionList(0) = New TriggerAction(TriggerIDConstants.TriggerA, TriggerActionConstants.Set)
        End If
        ' Two header bytes plus two bytes per action; for example, three actions give an 8-byte
        ' payload.
        Dim iCmdLen As Integer = 2 + oTriggerActionList.Length * 2
        Dim bTriggerActions(iCmdLen - 1) As Byte
        bTriggerActions(0) = 1
        bTriggerActions(1) = 2
        idx = 2
        For Each oTriggerAction In oTriggerActionList
            With oTriggerAction
                bTriggerActions(idx) = .TriggerID
                idx += 1
                bTriggerActions(idx) = .Action
                idx += 1
            End With
        Next
        bTrigger = m_oGNetPlus.Query(&HDC, bTriggerActions, -1, 0, 0, 0, -1)
        Return bTrigger
    End Function
    ''' <summary>
    ''' Byte-index overload; the index is passed straight through as the trigger ID.
    ''' </summary>
    Public Function Trigger(ByVal bTriggerIdx As Byte, ByVal bTriggerAction As TriggerActionConstants) As Boolean
        Return Trigger(New TriggerAction() {New TriggerAction(bTriggerIdx, bTriggerAction)})
    End Function
#End Region

#Region "BuzzerControl"

    ''' <summary>
    ''' Uses the DefaultBeeps control type for the common case.
    ''' </summary>
    Public Function BuzzerControl(ByVal bAction As DefaultBeepActionConstants) As Boolean
        Return BuzzerControl(BuzzerControlTypeConstants.DefaultBeeps, bAction)

    End Function
    Public Function BuzzerControl(ByVal iType As BuzzerControlTypeConstants, ByVal bAction As DefaultBeepActionConstants) As Boolean
        Dim bBuzzerControl As Boolean

        ' Payload is the low byte of the control type followed by the action byte, sent on command
        ' &HB0, the same command VoicePlay uses.
        bBuzzerControl = m_oGNetPlus.Query(&HB0, {iType And &HFF, bAction}, -1, 0, 0, 0, -1)
        Return bBuzzerControl
    End Function

#End Region

#Region "Voice Play"

    ''' <summary>
    ''' Sends &amp;HB0 with sub-bytes 1, 1 and the voice number as a big-endian 16-bit value. For
    ''' example, 300 is sent as &amp;H01, &amp;H2C; bits above 16 are dropped.
    ''' </summary>
    Public Function VoicePlay(ByVal iVoiceNumber As Integer) As Boolean
        Dim bVoicePlay As Boolean
        Dim bData(3) As Byte
        bData(0) = 1
        bData(1) = 1
        bData(2) = (iVoiceNumber >> 8) And &HFF
        bData(3) = iVoiceNumber And &HFF
        bVoicePlay = m_oGNetPlus.Query(&HB0, bData, -1, 0, 0, 0, -1)
        Return bVoicePlay
    End Function
#End Region
#Region "Select Antenna"
    ''' <summary>
    ''' Shared worker for all antenna-setting overloads. It sends &amp;H1E with the antenna and mode
    ''' and returns the first reply byte as the antenna now in use, or -1 if the query fails or the
    ''' reply is empty.
    ''' </summary>
    Private Function SetSelectAntennaMode(ByVal bMode As SelectAntennaModes, ByVal bAntenna As Byte) As Integer

        Dim bData(1) As Byte
        Dim iCurrentAntenna As Integer = -1
        ' Mode values above 4 are coerced to Auto, so out-of-range inputs still produce a valid
        ' request.
        If bMode > 4 Then
            bMode = SelectAntennaModes.Auto
        End If
        ' Modes 0..2 do not name a specific antenna, so the antenna byte is forced to 0; only
        ' modes 3 and 4 carry the caller's antenna number.
        If bMode < 3 Then
            bAntenna = 0
        End If
        bData(0) = bAntenna
        bData(1) = bMode
        If m_oGNetPlus.Query(&H1E, bData, -1, 0, 0, 0, -1) Then
            Dim bReplyData As Byte()
            bReplyData = Nothing

            If Not m_oGNetPlus.GetReplyValue(bReplyData, -1, 0) Then
            Else
                If Not bReplyData Is Nothing AndAlso bReplyData.Length >= 1 Then
                    iCurrentAntenna = bReplyData(0)
                End If
            End If
        End If
        Return iCurrentAntenna
    End Function

    ''' <summary>
    ''' Only modes 0..2 are passed through; any other value becomes Auto. Explicit antenna selection
    ''' therefore has to go through SetSelectAntenna.
    ''' </summary>
    Public Function SetSelectAntennaMode(ByVal iMode As SelectAntennaModeConstants) As Integer

        Dim bMode As SelectAntennaModes = SelectAntennaModes.Auto
        Select Case iMode
            Case 0 To 2

                bMode = iMode

        End Select
        Return SetSelectAntennaMode(bMode, 0)
    End Function
    Public Function SetSelectAntenna(ByVal bAntenna As Byte) As Integer
        ' Sends raw mode 3 with the given antenna.
        Return SetSelectAntennaMode(CType(3, SelectAntennaModes), bAntenna)
    End Function
    ''' <summary>
    ''' Picks SetAntenna or SetAntennaWithAuto depending on the flag, then passes the antenna
    ''' through unchanged.
    ''' </summary>
    Public Function SetSelectAntenna(ByVal bAntenna As Byte, ByVal bIsAutoAntenna As Boolean) As Integer
        Dim bMode As SelectAntennaModes = SelectAntennaModes.SetAntenna
        If bIsAutoAntenna Then
            bMode = SelectAntennaModes.SetAntennaWithAuto
        End If
        Return SetSelectAntennaMode(bMode, bAntenna)
    End Function

    ''' <summary>
    ''' Sends &amp;H1E with no data to read antenna state. Reply byte 0 is the current antenna, and
    ''' bytes 1-2 form a big-endian flag word. Returns Nothing on query failure or an empty reply.
    ''' </summary>
    Public Function GetAntennaInfo() As AntennaInfo
        Dim oAntennaInfo As AntennaInfo = Nothing
        Dim iCurAntenna, iAntennaFlag, iLen As Integer
        If m_oGNetPlus.Query(&H1E) Then
            Dim bReplyData As Byte()
            bReplyData = Nothing
            If Not m_oGNetPlus.GetReplyValue(bReplyData, -1, 0) Then
            Else
                If Not bReplyData Is Nothing Then
                    iCurAntenna = 0
                    ' The flag defaults to 1 when the reply is too short to contain it.
                    iAntennaFlag = 1
                    iLen = bReplyData.Length
                    If iLen >= 1 Then
                        iCurAntenna = bReplyData(0)
                        If iLen >= 3 Then
                            ' Example: reply {2, &H00, &H0F} gives current antenna 2 and flag 15.
                            iAntennaFlag = (CInt(bReplyData(1)) << 8) Or bReplyData(2)
                        End If
                        oAntennaInfo = New AntennaInfo(iCurAntenna, iAntennaFlag)
                    End If
                End If
            End If
        End If
        Return oAntennaInfo
    End Function
    ''' <summary>
    ''' Returns -1 when GetAntennaInfo yields Nothing, so callers can tell failure apart from
    ''' antenna 0.
    ''' </summary>
    Public Function GetCurrentAntenna() As Integer

        Dim oAntennaInfo As AntennaInfo = Nothing
        Dim iCurAntenna As Integer = -1

        oAntennaInfo = GetAntennaInfo()
        If Not oAntennaInfo Is Nothing Then
            iCurAntenna = oAntennaInfo.CurrentAntenna
        End If

        Return iCurAntenna
    End Function
#End Region

#Region "EPCID/Tag Data Read/Write"

    ''' <summary>
    ''' Result for one memory-bank operation: bank, address, words and data from MemBankData, plus
    ''' the device error code. Every constructor funnels into the MultiResultItemData constructor,
    ''' which normalizes flags and lengths before the base class receives them.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("MemBank: {MemBank}, Start: {StartWordAddress}, Words: {WordLength}, Result: {ErrorCode}")> _
    Public Class MultiResultItem
        Inherits MemBankData(Of ResultMemBank)

        ''' <summary>
        ''' Set once at construction; any value other than SUCCESS also forces IsValid to False
        ''' through MultiResultItemData.
        ''' </summary>
        Public ReadOnly ErrorCode As UM800LErrorCode

        Public ReadOnly Property ErrorCodeName() As String
            Get
                Return UM800LErrorCodeToName(ErrorCode)
            End Get
        End Property
        Public ReadOnly Property IsSuccess() As Boolean
            Get
                Return ErrorCode = UM800LErrorCode.SUCCESS
            End Get
        End Property

        Protected Sub New(ByVal oItemData As MultiResultItemData)
            MyBase.New(CType(oItemData.MemBank, ResultMemBank), oItemData.IsValid, oItemData.StartWordAddress, oItemData.WordLength, oItemData.BankDatas, oItemData.IsLocked, oItemData.IsEndOfMemBank)
            ErrorCode = oItemData.ErrorCode
        End Sub
        Protected Sub New(ByVal bMemBank As ResultMemBank, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer, ByVal bBankDatas As Byte(), ByVal iErrorCode As UM800LErrorCode)
            ' Builds an item that is valid unless the error code says otherwise, not locked and
            ' not at end of bank; these flags may still be turned on by bits in the bank value.
            Me.New(New MultiResultItemData(CType(bMemBank, Gen2.MemBank), True, iStartWordAddress, iWordLength, bBankDatas, False, False, iErrorCode))
        End Sub
        ''' <summary>
        ''' Length-only form without data, for requests whose content is not known yet.
        ''' </summary>
        Public Sub New(ByVal bMemBank As ResultMemBank, ByVal iStartWordAddress As Integer, ByVal WordLength As Integer)
            Me.New(bMemBank, iStartWordAddress, WordLength, Nothing, UM800LErrorCode.SUCCESS)
        End Sub
        ''' <summary>
        ''' The word length is passed as 0 because it is recomputed from the data length during
        ''' normalization.
        ''' </summary>
        Public Sub New(ByVal bMemBank As ResultMemBank, ByVal StartWordAddress As Integer, ByVal bBankDatas As Byte())
            Me.New(bMemBank, StartWordAddress, 0, bBankDatas, UM800LErrorCode.SUCCESS)
        End Sub
        Public Sub New(ByVal bMemBank As ResultMemBank, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer, ByVal iErrorCode As UM800LErrorCode)
            Me.New(bMemBank, iStartWordAddress, iWordLength, Nothing, iErrorCode)
        End Sub
        Public Sub New(ByVal bMemBank As ResultMemBank, ByVal iStartWordAddress As Integer, ByVal bBankDatas As Byte(), ByVal iErrorCode As UM800LErrorCode)
            Me.New(bMemBank, iStartWordAddress, 0, bBankDatas, iErrorCode)
        End Sub
        ''' <summary>
        ''' Error-only item. Bank &amp;HFF makes normalization set the start address to -1 and drop
        ''' the length and data.
        ''' </summary>
        Public Sub New(ByVal iErrorCode As UM800LErrorCode)
            Me.New(CType(&HFF, ResultMemBank), 0, 0, Nothing, iErrorCode)
        End Sub

        ''' <summary>
        ''' Immutable carrier that normalizes raw item fields before they reach the MemBankData base
        ''' constructor.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()> _
        Protected Class MultiResultItemData
            Public ReadOnly MemBank As Gen2.MemBank
            Public ReadOnly IsValid As Boolean
            Public ReadOnly StartWordAddress As Integer
            Public ReadOnly WordLength As Integer
            Public ReadOnly BankDatas As Byte()
            Public ReadOnly IsLocked As Boolean
            Public ReadOnly IsEndOfMemBank As Boolean
            Public ReadOnly ErrorCode As UM800LErrorCode

            Public Sub New(ByVal bMemBank As Gen2.MemBank, ByVal bIsValid As Boolean, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer, ByVal bBankDatas As Byte(), ByVal bIsLocked As Boolean, ByVal bIsEndOfMemBank As Boolean, ByVal iErrorCode As UM800LErrorCode)
                ' &HFF marks an item with no bank; address -1 and empty data stop it from being
                ' read as real bank content.
                If bMemBank = CType(&HFF, Gen2.MemBank) Then
                    iStartWordAddress = -1
                    iWordLength = 0
                    bBankDatas = Nothing
                    bIsLocked = False
                    bIsEndOfMemBank = False
                Else
                    ' Bit &H20 in the bank value is the locked flag; it is recorded and then
                    ' cleared so MemBank holds only the bank number.
                    If (bMemBank And CType(&H20, Gen2.MemBank)) <> 0 Then
                        bIsLocked = True
                        bMemBank = bMemBank And CType(&HDF, Gen2.MemBank)
                    End If
                    ' Bit &H40 is the end-of-bank flag and is stripped the same way. Example: &H63
                    ' becomes bank 3, locked, end of bank.
                    If (bMemBank And CType(&H40, Gen2.MemBank)) <> 0 Then
                        bIsEndOfMemBank = True
                        bMemBank = bMemBank And CType(&HBF, Gen2.MemBank)
                    End If
                    ' When data is present the caller's word length is ignored and recomputed. An
                    ' odd byte count is padded with a zero byte: 5 bytes become 6, which is 3
                    ' words.
                    If Not bBankDatas Is Nothing Then
                        iWordLength = 0
                        Dim iLen As Integer = bBankDatas.Length
                        If (iLen And 1) <> 0 Then
                            iLen += 1
                            ReDim Preserve bBankDatas(iLen - 1)
                        End If
                        iWordLength = iLen >> 1
                    End If
                    ' Negative addresses and lengths are clamped to 0 for real banks; only the
                    ' &HFF case keeps address -1.
                    If iStartWordAddress < 0 Then
                        iStartWordAddress = 0
                    End If
                    If iWordLength < 0 Then
                        iWordLength = 0
                    End If
                End If
                If iErrorCode <> UM800LErrorCode.SUCCESS Then
                    bIsValid = False
                End If
                MemBank = bMemBank
                IsValid = bIsValid
                StartWordAddress = iStartWordAddress
                WordLength = iWordLength
                BankDatas = bBankDatas
                IsLocked = bIsLocked
                IsEndOfMemBank = bIsEndOfMemBank
                ErrorCode = iErrorCode
            End Sub
        End Class
    End Class

    <System.Diagnostics.DebuggerNonUserCode()> _
    Partial Public Class MultiResultList
        Inherits List(Of MultiResultItem)

        ''' <summary>
        ''' Tag the results belong to; Nothing when the list was built with the parameterless
        ''' constructor.
        ''' </summary>
        Public ReadOnly TagInfo As TagInfo

        Public Sub New()
            Me.TagInfo = Nothing
        End Sub
        Public Sub New(ByVal oTagInfo As TagInfo)
            Me.TagInfo = oTagInfo
        End Sub
        Public Sub New(ByVal szEPC As String)
            Me.New(CYTEREN.UHF.TagInfo.Parse(szEPC))
        End Sub
        Public Sub New(ByVal bEPCs As Byte())
            Me.New(CYTEREN.UHF.TagInfo.Parse(bEPCs))
        End Sub

        Public ReadOnly Property Item() As MultiResultItem()
            Get
                Return ToArray()
            End Get
        End Property
        ''' <summary>
        ''' Returns Nothing when no TagInfo is set instead of throwing.
        ''' </summary>
        Public ReadOnly Property EPC() As EPCInfo
            Get
                Dim oEPC As EPCInfo = Nothing
                If Not TagInfo Is Nothing Then
                    oEPC = TagInfo.EPCInfo
                End If
                Return oEPC
            End Get
        End Property
        ''' <summary>
        ''' True only if the list has at least one item and every item's ErrorCode is SUCCESS; an
        ''' empty list reports False.
        ''' </summary>
        Public ReadOnly Property IsSuccess() As Boolean
            Get
                Dim bSuccess As Boolean
                If Count > 0 Then
                    bSuccess = True
                    For Each oMultiResult As MultiResultItem In Me
                        If oMultiResult.ErrorCode <> UM800LErrorCode.SUCCESS Then
                            bSuccess = False
                            Exit For
                        End If
                    Next
                End If
                Return bSuccess
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Worker for all write overloads. It sends &amp;H80 with the EPC length selector, data type
    ''' and data, then parses an optional length-prefixed TID from the reply. Only selectors 0 and
    ''' &amp;H7F are accepted; any other value, or empty data, returns a PARAMETER error without
    ''' sending.
    ''' </summary>
    Private Function WriteTagDataEx(ByVal bEPCLen As Integer _
                                   , ByVal bDataType As TagDataTypeConstants _
                                   , ByVal bTagDatas As Byte()) As TagDataResult
        Dim oTagDataResult As TagDataWithHeaderResult
        Dim bLen As Integer = 0
        Dim szTID As String = Nothing
        Dim iHeader As Integer = -1
        Dim bCmdData As Byte()

        Dim bOk As UM800LErrorCode

        If Not bTagDatas Is Nothing Then
            bLen = bTagDatas.Length
        End If
        ' PARAMETER is the default; it is replaced only when the Select case actually runs the
        ' query.
        bOk = UM800LErrorCode.PARAMETER

        If 0 < bLen Then
            Select Case bEPCLen
                Case 0, &H7F
                    ReDim bCmdData(bLen + 2 - 1)
                    bCmdData(0) = bEPCLen
                    bCmdData(1) = bDataType
                    Array.Copy(bTagDatas, 0, bCmdData, 2, bLen)
                    ' The type is masked with &H7F before comparing, so the high bit used for TID
                    ' requests does not hide the header case; the header is the first data byte.
                    If (bDataType And &H7F) = TagDataTypeConstants.DataWithHeader Then
                        iHeader = bTagDatas(0)
                    End If
                    If m_oGNetPlus.Query(&H80, bCmdData, -1, 0, 0, 0, -1) Then
                        Dim bReplyData As Byte()
                        bReplyData = Nothing
                        ' Success is set as soon as the query succeeds, so a missing or short
                        ' reply still counts as success, just with no TID.
                        bOk = UM800LErrorCode.SUCCESS
                        If Not m_oGNetPlus.GetReplyValue(bReplyData, -1, 0) Then
                        Else
                            If Not bReplyData Is Nothing Then
                                If 0 < bReplyData.Length Then
                                    bLen = bReplyData(0)
                                    If bLen > 0 Then
                                        If bLen + 1 <= bReplyData.Length Then
                                            ' Reply byte 0 is the TID length and the TID bytes
                                            ' follow. For example, {2, &HE2, &H00} becomes "E200";
                                            ' a length longer than the reply leaves the TID as
                                            ' Nothing.
                                            szTID = BitConverter.ToString(bReplyData, 1, bLen).Replace("-", "")
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' Maps the channel's last error into the device error enum so callers see
                        ' the device's reason for failure.
                        bOk = ToUM800LErrorCode(m_oGNetPlus.LastErrorCode, True)
                    End If
                    Exit Select

            End Select
        End If

        If bOk = UM800LErrorCode.SUCCESS Then
            oTagDataResult = New TagDataWithHeaderResult(bDataType, iHeader, Nothing, Nothing, szTID)
        Else
            oTagDataResult = New TagDataWithHeaderResult(bDataType, bOk)
        End If
        Return oTagDataResult
    End Function
    ''' <summary>
    ''' &amp;H7F selects the previously accessed tag and 0 the current one. The data type is passed
    ''' as given, so no TID check is made.
    ''' </summary>
    Public Function WriteTagDataEx(ByVal bIsPreviousTag As Boolean _
                                   , ByVal bTagDataType As TagDataTypeConstants _
                                   , ByVal bTagDatas As Byte()) As TagDataResult
        Dim oTagDataResult As TagDataResult
        Dim bEPCLen As Byte = 0

        If bIsPreviousTag Then
            bEPCLen = &H7F
        End If
        oTagDataResult = WriteTagDataEx(bEPCLen, bTagDataType, bTagDatas)
        Return oTagDataResult
    End Function
    Public Function WriteTagDataEx(ByVal bTagDataType As TagDataTypeConstants _
                                   , ByVal bTagDatas As Byte()) As TagDataResult
        Return WriteTagDataEx(False, bTagDataType, bTagDatas)
    End Function
    ''' <summary>
    ''' Sets or clears the type's high bits depending on whether a TID is required. In TID mode, a
    ''' write that succeeds without returning a TID is turned into an UNKNOWN error.
    ''' </summary>
    Private Function WriteTagData(ByVal bEPCLen As Integer _
                                   , ByVal bIsResultWithTID As Boolean _
                                   , ByVal bTagDataType As TagDataTypeConstants _
                                   , ByVal bTagDatas As Byte()) As TagDataResult
        Dim oTagDataResult As TagDataResult

        If bIsResultWithTID Then
            ' ORs in MAX_EEPROM_READ_WRITE_LEN to request a TID; the else branch clears bit 7 so
            ' no TID is requested.
            bTagDataType = MAX_EEPROM_READ_WRITE_LEN Or bTagDataType
        Else
            bTagDataType = bTagDataType And &H7F
        End If


        oTagDataResult = WriteTagDataEx(bEPCLen, bTagDataType, bTagDatas)
        If Not oTagDataResult Is Nothing Then
            With oTagDataResult
                If bIsResultWithTID Then
                    If .IsSuccess Then
                        If .TID Is Nothing Then
                            ' Replaces the header-aware result with a plain TagDataResult, so
                            ' callers lose header details on this error.
                            oTagDataResult = New TagDataResult(UM800LErrorCode.UNKNOWN)
                        End If
                    End If
                End If

            End With
        End If
        Return oTagDataResult
    End Function
    ''' <summary>
    ''' Public write always requires a TID; use WriteTagDataEx to skip that check.
    ''' </summary>
    Public Function WriteTagData(ByVal bIsPreviousTag As Boolean _
                                   , ByVal bTagDataType As TagDataTypeConstants _
                                   , ByVal bTagDatas As Byte()) As TagDataResult
        Dim oTagDataResult As TagDataResult
        Dim bEPCLen As Byte = 0

        If bIsPreviousTag Then
            bEPCLen = &H7F
        End If
        oTagDataResult = WriteTagData(bEPCLen, True, bTagDataType, bTagDatas)
        Return oTagDataResult
    End Function
    Public Function WriteTagData(ByVal bTagDataType As TagDataTypeConstants _
                                   , ByVal bTagDatas As Byte()) As TagDataResult
        Return WriteTagData(False, bTagDataType, bTagDatas)
    End Function
    ''' <summary>
    ''' The string goes through TextToBytes; a Nothing string becomes Nothing data and so yields a
    ''' PARAMETER error.
    ''' </summary>
    Public Function WriteTagData(ByVal bIsPreviousTag As Boolean _
                                   , ByVal bTagDataType As TagDataTypeConstants _
                                   , ByVal szTagData As String) As TagDataResult
        Dim oTagDataResult As TagDataResult
        Dim bEPCLen As Byte = 0

        If bIsPreviousTag Then
            bEPCLen = &H7F
        End If
        oTagDataResult = WriteTagData(bEPCLen, True, bTagDataType, TextToBytes(szTagData))
        Return oTagDataResult
    End Function
    Public Function WriteTagData(ByVal bTagDataType As TagDataTypeConstants _
                                   , ByVal szTagData As String) As TagDataResult
        Return WriteTagData(False, bTagDataType, szTagData)
    End Function

    ''' <summary>
    ''' Worker for all read overloads. It sends &amp;H81 with the EPC selector and data type, then
    ''' parses the reply in order: optional header, length-prefixed data, optional header block,
    ''' length-prefixed TID. The result is success only if a non-empty data block was found.
    ''' </summary>
    Private Function ReadTagDataEx(ByVal bEPCLen As Integer _
                               , ByVal bDataType As TagDataTypeConstants) As TagDataResult
        Dim oTagDataResult As TagDataWithHeaderResult
        Dim bTagDatas As Byte() = Nothing
        Dim bHeaderDatas As Byte() = Nothing
        Dim bAllData As Byte()
        Dim szTID As String = Nothing
        Dim iHeader As Integer = -1
        ReDim bAllData(1)
        bAllData(0) = bEPCLen
        bAllData(1) = bDataType
        Dim oErrorCode As UM800LErrorCode
        Dim i As Integer
        Dim iLen As Integer
        If m_oGNetPlus.Query(&H81, bAllData, -1, 0, 0, 0, -1) Then
            Dim bReplyData As Byte()
            bReplyData = Nothing
            ' Starts as UNKNOWN, so an empty reply or a data length of 0 is reported as an error
            ' rather than as empty data.
            oErrorCode = UM800LErrorCode.UNKNOWN
            If Not m_oGNetPlus.GetReplyValue(bReplyData, -1, 0) Then
            Else
                If Not bReplyData Is Nothing AndAlso 0 < bReplyData.Length Then
                    i = 0

                    ' With a header, the header value is at byte 2 and the data length byte at 3;
                    ' without one, the length byte is at 0.
                    If (bDataType And &H7F) = TagDataTypeConstants.DataWithHeader Then
                        iHeader = bReplyData(2)
                        i = 3
                    End If

                    iLen = bReplyData(i)
                    ' Example without a header: reply {4, a, b, c, d, 2, t1, t2} gives 4 data
                    ' bytes, moves i to 5 and then reads a 2-byte TID.
                    If iLen > 0 AndAlso i + iLen + 1 <= bReplyData.Length Then
                        ReDim bTagDatas(iLen - 1)
                        Array.Copy(bReplyData, i + 1, bTagDatas, 0, iLen)
                        i += iLen + 1
                        oErrorCode = UM800LErrorCode.SUCCESS
                    End If

                    If (bDataType And &H7F) = TagDataTypeConstants.DataWithHeader Then
                        ' Header &H30 adds a block after the data: 3 fixed bytes plus enough bytes
                        ' to hold the bit count found at offset i+2. For example, 96 bits give
                        ' (96+7)>>3 = 12, so the block is 15 bytes.
                        If iHeader = &H30 Then

                            Dim spc As Integer = 3
                            If i + spc < bReplyData.Length Then
                                Dim epclenbits As Integer = bReplyData(i + 2)
                                If epclenbits > 0 Then
                                    spc += (epclenbits + 7) >> 3
                                End If
                            End If

                            ' The strict < requires at least one more byte after the block; if it
                            ' is missing, the whole read becomes UNKNOWN even when the data
                            ' parsed.
                            If i + spc < bReplyData.Length Then
                                ReDim bHeaderDatas(spc - 1)
                                Array.Copy(bReplyData, i, bHeaderDatas, 0, spc)
                                i += spc
                            Else
                                oErrorCode = UM800LErrorCode.UNKNOWN
                            End If

                        End If
                    End If

                    ' The TID is optional: a missing or short TID field leaves the TID as Nothing
                    ' without failing the read.
                    If oErrorCode = UM800LErrorCode.SUCCESS Then
                        If i < bReplyData.Length Then
                            iLen = bReplyData(i)
                            If i + iLen + 1 <= bReplyData.Length Then
                                szTID = BitConverter.ToString(bReplyData, i + 1, iLen).Replace("-", "")
                            End If
                        End If

                    End If
                End If

            End If
        Else
            oErrorCode = ToUM800LErrorCode(m_oGNetPlus.LastErrorCode, True)
        End If

        If oErrorCode = UM800LErrorCode.SUCCESS Then
            oTagDataResult = New TagDataWithHeaderResult(bDataType, iHeader, bTagDatas, bHeaderDatas, szTID)
        Else
            oTagDataResult = New TagDataWithHeaderResult(bDataType, oErrorCode)
        End If

        Return oTagDataResult
    End Function

    ''' <summary>
    ''' &amp;H7F targets the previous tag and 0 the current one; no TID requirement is added.
    ''' </summary>
    Public Function ReadTagDataEx(ByVal bIsPreviousTag As Boolean _
                                   , ByVal bTagDataType As TagDataTypeConstants) As TagDataResult
        Dim oTagDataResult As TagDataResult
        Dim bEPCLen As Byte = 0

        If bIsPreviousTag Then
            bEPCLen = &H7F
        End If
        oTagDataResult = ReadTagDataEx(bEPCLen, bTagDataType)
        Return oTagDataResult
    End Function
    Public Function ReadTagDataEx(ByVal bTagDataType As TagDataTypeConstants) As TagDataResult
        Return ReadTagDataEx(False, bTagDataType)
    End Function
    ''' <summary>
    ''' Mirrors the private WriteTagData: with a TID required, a successful read that returns no TID
    ''' is turned into UNKNOWN.
    ''' </summary>
    Private Function ReadTagData(ByVal bEPCLen As Integer _
                           , ByVal bIsResultWithTID As Boolean _
                           , ByVal bTagDataType As TagDataTypeConstants) As TagDataResult
        Dim oTagDataResult As TagDataResult
        If bIsResultWithTID Then
            bTagDataType = MAX_EEPROM_READ_WRITE_LEN Or bTagDataType
        Else
            bTagDataType = bTagDataType And &H7F
        End If
        oTagDataResult = ReadTagDataEx(bEPCLen, bTagDataType)
        If Not oTagDataResult Is Nothing Then
            With oTagDataResult
                If bIsResultWithTID Then
                    If .IsSuccess Then
                        If .TID Is Nothing Then
                            oTagDataResult = New TagDataResult(UM800LErrorCode.UNKNOWN)
                        End If
                    End If
                End If

            End With
        End If
        Return oTagDataResult
    End Function
    Public Function ReadTagData(ByVal bIsPreviousTag As Boolean, ByVal bTagDataType As TagDataTypeConstants) As TagDataResult
        Dim oTagDataResult As TagDataResult
        Dim bEPCLen As Byte = 0

        If bIsPreviousTag Then
            bEPCLen = &H7F
        End If
        oTagDataResult = ReadTagData(bEPCLen, True, bTagDataType)
        Return oTagDataResult
    End Function
    ''' <summary>
    ''' Passes selector 0 directly (current tag) and requires a TID.
    ''' </summary>
    Public Function ReadTagData(ByVal bTagDataType As TagDataTypeConstants) As TagDataResult
        Dim oTagDataResult As TagDataResult
        oTagDataResult = ReadTagData(0, True, bTagDataType)
        Return oTagDataResult
    End Function
    ''' <summary>
    ''' Uses Encoding.Default, the platform's default code page, so non-ASCII text can encode
    ''' differently between systems. A Nothing string returns Nothing.
    ''' </summary>
    Private Shared Function TextToBytes(ByVal szText As String) As Byte()
        Dim bData As Byte() = Nothing

        If Not szText Is Nothing Then
            bData = System.Text.Encoding.Default.GetBytes(szText)
        End If
        Return bData
    End Function
    ''' <summary>
    ''' True only for values defined in DeviceDataIndexConstants.
    ''' </summary>
    Private Function IsDeviceDataIndexExist(ByVal iIndex As Integer) As Boolean
        Return [Enum].IsDefined(GetType(DeviceDataIndexConstants), iIndex)
    End Function
    ''' <summary>
    ''' Sends &amp;HDD with sub-byte 1 (set), the slot index, the encryption type and the data.
    ''' Nothing returns False without sending. An index outside 0..255 sends slot ProductName,
    ''' unencrypted, with no data.
    ''' </summary>
    Public Function SetDeviceData(ByVal oDeviceData As DeviceData) As Boolean

        Dim bSetDeviceData As Boolean = False
        Dim bData As Byte() = Nothing
        Dim bCmdData As Byte()
        Dim iDataLen As Integer
        Dim bDeviceDataIndex As DeviceDataIndexConstants = DeviceDataIndexConstants.ProductName
        Dim bDeviceDataEncryptionType As DeviceDataEncryptionTypeConstants = DeviceDataEncryptionTypeConstants.Unencrypted
        If Not oDeviceData Is Nothing Then
            With oDeviceData
                Select Case .DataIndex
                    Case 0 To 255
                        bData = .Datas
                        bDeviceDataIndex = .DataIndex And &HFF
                        bDeviceDataEncryptionType = .CryptoType
                End Select

            End With
            iDataLen = 0
            If Not bData Is Nothing Then
                iDataLen = bData.Length
            End If
            ' Three header bytes plus the data; empty data still sends a 3-byte request.
            ReDim bCmdData(3 + iDataLen - 1)
            bCmdData(0) = 1
            bCmdData(1) = bDeviceDataIndex And &HFF
            bCmdData(2) = bDeviceDataEncryptionType
            If 0 < iDataLen Then
                Array.Copy(bData, 0, bCmdData, 3, iDataLen)
            End If

            bSetDeviceData = m_oGNetPlus.Query(&HDD, bCmdData, -1, 0, 0, 0, -1)
        End If

        Return bSetDeviceData
    End Function
    Public Function SetDeviceData(ByVal bDeviceDataIndex As Byte, ByVal bDeviceData As Byte()) As Boolean
        ' Both convenience overloads pass encryption type 0.
        Return SetDeviceData(New DeviceData(bDeviceDataIndex, CType(0, DeviceDataEncryptionTypeConstants), bDeviceData))
    End Function
    Public Function SetDeviceData(ByVal bDeviceDataIndex As Byte, ByVal szDeviceData As String) As Boolean
        Return SetDeviceData(New DeviceData(bDeviceDataIndex, CType(0, DeviceDataEncryptionTypeConstants), szDeviceData))
    End Function

    ''' <summary>
    ''' Sends &amp;HDD with sub-byte 0 and the slot index. Reply byte 0 is the encryption type and
    ''' the rest is data. Returns Nothing only if the query fails or no reply buffer is returned.
    ''' </summary>
    Public Function GetDeviceData(ByVal bDataIndex As Byte) As DeviceData

        Dim bGetDeviceData As Boolean
        Dim bData(1) As Byte

        bData(0) = 0 'Get
        bData(1) = bDataIndex
        Dim oDeviceData As DeviceData = Nothing
        bGetDeviceData = m_oGNetPlus.Query(&HDD, bData, -1, 0, 0, 0, -1)
        If bGetDeviceData Then
            Dim oCmdReplyData As ByteBuffer
            oCmdReplyData = m_oGNetPlus.GetReplyValue()
            If Not oCmdReplyData Is Nothing Then
                Dim iLen As Integer
                Dim bResult As Byte()
                Dim bDatas As Byte()
                Dim bEncryption As DeviceDataEncryptionTypeConstants
                bResult = Nothing
                bDatas = Nothing
                bEncryption = DeviceDataEncryptionTypeConstants.Unencrypted
                iLen = oCmdReplyData.Take(bResult)
                If iLen > 0 Then
                    bEncryption = bResult(0)
                    ' A one-byte reply yields the encryption type with Nothing as data; with two
                    ' or more bytes, everything after byte 0 is the data.
                    If 2 <= iLen Then
                        iLen -= 1
                        ReDim bDatas(iLen - 1)
                        Array.Copy(bResult, 1, bDatas, 0, iLen)
                    End If
                End If
                oDeviceData = New DeviceData(bDataIndex, bEncryption, bDatas)

            End If
        End If

        Return oDeviceData
    End Function
    ''' <summary>
    ''' Sends &amp;HDD with sub-byte 2, the slot index and the key bytes. Nothing keys return False
    ''' without sending; an empty array sends just the two header bytes.
    ''' </summary>
    Public Function UnlockDeviceData(ByVal bDataIndex As Byte, ByVal bKeys As Byte()) As Boolean
        Dim bUnlockDeviceData As Boolean = False

        If Not bKeys Is Nothing Then
            Dim bData As Byte()
            Dim iKeysLen As Integer
            iKeysLen = bKeys.Length
            ReDim bData(2 + iKeysLen - 1)
            bData(0) = 2 'Unlock
            bData(1) = bDataIndex
            Array.Copy(bKeys, 0, bData, 2, iKeysLen)
            bUnlockDeviceData = m_oGNetPlus.Query(&HDD, bData, -1, 0, 0, 0, -1)
        End If
        Return bUnlockDeviceData
    End Function

    Public Function UnlockDeviceData(ByVal bDataIndex As Byte, ByVal szKey As String) As Boolean
        Return UnlockDeviceData(bDataIndex, TextToBytes(szKey))
    End Function
#End Region
#Region "Extra Command"

    ''' <summary>
    ''' Pass-through command sent on &amp;HEA to an explicit address. The payload is the extra ID,
    ''' the command type and any command bytes, and iMultiReplayTimeout is passed through to
    ''' QueryEx.
    ''' </summary>
    Public Function ExtraCommand(ByVal bAddress As Byte _
                                 , ByVal bExtraId As ExtraIdConstants _
                                 , ByVal bExtraCommandType As ExtraCommandType _
                                 , ByVal bCommands As Byte() _
                                 , ByVal iMultiReplayTimeout As Integer) As Boolean

        Dim bExtraCommand As Boolean

        Dim bCmd As Byte()
        Dim iLen As Integer = 0
        If Not bCommands Is Nothing Then
            iLen = bCommands.Length
        End If
        ' Two header bytes are always sent, even when there are no command bytes.
        ReDim bCmd(2 + iLen - 1)
        bCmd(0) = bExtraId
        bCmd(1) = bExtraCommandType
        If iLen > 0 Then
            Array.Copy(bCommands, 0, bCmd, 2, iLen)
        End If
        bExtraCommand = m_oGNetPlus.QueryEx(bAddress, &HEA, bCmd, bCmd.Length, 0, 0, 0, iMultiReplayTimeout)
        Return bExtraCommand
    End Function
    ''' <summary>
    ''' Uses the channel's current address, command type 0 and its default multiple-reply timeout.
    ''' </summary>
    Public Function ExtraCommand(ByVal bExtraId As ExtraIdConstants _
                                 , ByVal bCommands As Byte()) As Boolean
        Return ExtraCommand(m_oGNetPlus.CurrentAddress, bExtraId, 0, bCommands, m_oGNetPlus.WaitMultipleReplyTimeout)
    End Function

    Public Function ExtraCommand(ByVal bAddress As Byte _
                                 , ByVal bExtraId As ExtraIdConstants _
                                 , ByVal bExtraCommandType As ExtraCommandType _
                                 , ByVal szCommand As String _
                                 , ByVal iMultiReplayTimeout As Integer) As Boolean
        Dim bCommands As Byte() = Nothing

        If Not szCommand Is Nothing Then
            ' Encoded with Encoding.Default, as TextToBytes does; a Nothing string sends only the
            ' two header bytes.
            bCommands = Encoding.Default.GetBytes(szCommand)
        End If
        Return ExtraCommand(bAddress, bExtraId, bExtraCommandType, bCommands, iMultiReplayTimeout)
    End Function

    Public Function ExtraCommand(ByVal bExtraId As ExtraIdConstants _
                             , ByVal szCommand As String) As Boolean
        Return ExtraCommand(m_oGNetPlus.CurrentAddress, bExtraId, 0, szCommand, m_oGNetPlus.WaitMultipleReplyTimeout)
    End Function
#End Region
End Class
End Namespace
