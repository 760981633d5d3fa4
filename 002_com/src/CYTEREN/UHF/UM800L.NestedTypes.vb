' Nested types of the UM800L reader component, centred on MultiResultList, which gathers the
' per-region results of a multi-tag lock, read or write. MultiResultList filters those results by
' error code and formats the failures as text. It also folds the successful results into a
' Gen2Tag: ToGen2Tag calls ToMemBankRanges, which makes one ToMemBankRange pass per memory bank
' over the same result list. The remaining classes are mostly read-only value holders built once
' in their constructors, some of which clamp or default their inputs, for inventory, untraceable
' settings, active mode, reflected power, GPIO, triggers, tag data and device data. The enums hold
' GPIO, buzzer and command codes.
Imports System.ComponentModel
Imports System.Text

Namespace CYTEREN.UHF
Partial Public Class UM800L
    Inherits Component

#Region "'Multi-Tag' Inventory / Access / CMD Result Classes"
    '經多標籤盤點與存取的標籤存取結果處理類別
    ''' <summary>
    ''' The class for handling tag multi-access. It's used for MultiLock, MultiRead and MultiWrite / Partial MultiWrite of tags.
    ''' </summary>
    ''' <remarks></remarks>
    Partial Public Class MultiResultList
        Inherits List(Of MultiResultItem)
        ''' <summary>
        ''' Scans the results in order and copies every item whose ErrorCode equals the argument
        ''' into a new TagMemBankList. No match, or an empty list, gives an empty list rather than
        ''' Nothing.
        ''' </summary>
        Public Function GetErrorList(ByVal ErrorCode As UM800LErrorCode) As Gen2.TagMemBankList
            Dim loList As New Gen2.TagMemBankList
            ' The Count test is only a shortcut, because For Each over an empty list adds nothing
            ' anyway.
            If Me.Count > 0 Then
                For Each oResult As MultiResultItem In Me
                    If oResult.ErrorCode = ErrorCode Then
                        loList.Add(oResult)
                    End If
                Next
            End If
            Return loList
        End Function

        ''' <summary>
        ''' Builds one error string in two passes. The first pass sorts each failed result either
        ''' into the main builder, when its bank is Invalid, or into one builder per bank. The
        ''' second pass appends the non-empty bank builders in bank order, each with a label. Errors
        ''' without a bank therefore come first. Entries are separated by szErrorDelimiter inside
        ''' one group and by szMemBankDelimiter between groups. The result is Nothing when the list
        ''' is empty or holds no failures.
        ''' </summary>
        Public Function GetErrorDescriptions(ByVal szMemBankDelimiter As String, ByVal szErrorDelimiter As String) As String
            Dim ErrorDescBuilder As New StringBuilder
            If Me.Count > 0 Then
                ' One builder per ResultMemBank value 0 to 5, indexed directly by .MemBank. Any
                ' bank value other than Invalid must therefore lie in that range.
                Dim oMemBankBuilders(0 To &H5I) As StringBuilder
                For iBank As ResultMemBank = 0 To &H5I
                    oMemBankBuilders(iBank) = New StringBuilder
                Next
                For Each oResult As MultiResultItem In Me
                    With oResult
                        ' An error code of zero is taken as success and adds nothing to the text.
                        If .ErrorCode = 0I Then
                            Continue For
                        End If
                        Dim oDescBuilder As StringBuilder
                        If .MemBank = ResultMemBank.Invalid Then
                            oDescBuilder = ErrorDescBuilder
                        Else
                            oDescBuilder = oMemBankBuilders(.MemBank)
                        End If
                        ' The delimiter goes in only before the second and later entries of the
                        ' same builder, so no group starts with a separator.
                        If oDescBuilder.Length > 0 Then
                            oDescBuilder.Append(szErrorDelimiter)
                        End If
                        ' Known codes print their enum name, and unknown codes fall back to the
                        ' item's ErrorCodeName text.
                        If [Enum].IsDefined(GetType(UM800LErrorCode), .ErrorCode) Then
                            oDescBuilder.Append(.ErrorCode.ToString())
                            Select Case .ErrorCode
                                ' For these two codes the failed word span is appended as
                                ' first~last word. For example, start word 2 with length 4 gives
                                ' "(2~5)", because the last word is 2 + 4 - 1.
                                Case -125I, -124I
                                    oDescBuilder.Append("(")
                                    oDescBuilder.Append(.StartWordAddress.ToString)
                                    oDescBuilder.Append("~")
                                    oDescBuilder.Append((.StartWordAddress + .WordLength - 1).ToString)
                                    oDescBuilder.Append(")")
                            End Select
                        Else
                            oDescBuilder.Append("Error Code " & .ErrorCodeName)
                        End If
                    End With
                Next
                ' Second pass over the six bank builders. Banks with no errors are skipped, so no
                ' empty label appears.
                For iBank As ResultMemBank = 0 To &H5I
                    With oMemBankBuilders(iBank)
                        If .Length <= 0 Then
                            Continue For
                        End If
                        ' A bank delimiter is needed here even for the first bank group when
                        ' bank-less errors were already written to ErrorDescBuilder.
                        If ErrorDescBuilder.Length > 0 Then
                            ErrorDescBuilder.Append(szMemBankDelimiter)
                        End If
                        ' Banks 4 and 5 get only their enum name before the errors, while banks 0
                        ' to 3 get the name followed by " Bank ". For example, the label and
                        ' errors for bank 1 read "<name> Bank GEN2_MEMORY_LOCK".
                        Select Case iBank
                            Case 4I, 5I
                                ErrorDescBuilder.Append(iBank.ToString & " " & .ToString)
                            Case Else
                                ErrorDescBuilder.Append(iBank.ToString & " Bank " & .ToString)
                        End Select
                    End With
                Next
            End If
            ' Returns Nothing instead of an empty string, so callers can test for Nothing to learn
            ' that no error occurred.
            Dim szErrorDescription As String = Nothing
            If ErrorDescBuilder.Length > 0 Then
                szErrorDescription = ErrorDescBuilder.ToString
            End If
            Return szErrorDescription
        End Function
        ''' <summary>
        ''' Default separators: "; " between bank groups and ", " between errors within a group.
        ''' </summary>
        Public Function GetErrorDescriptions() As String
            Return GetErrorDescriptions("; ", ", ")
        End Function
        ''' <summary>
        ''' Each of these three properties runs a fresh GetErrorList scan on every access, so the
        ''' lists they return are new and are not kept in sync with later changes.
        ''' </summary>
        Public ReadOnly Property SuccessMemBanks() As Gen2.TagMemBankList
            Get
                Return GetErrorList(UM800LErrorCode.SUCCESS)
            End Get
        End Property
        Public ReadOnly Property LockMemBanks() As Gen2.TagMemBankList
            Get
                Return GetErrorList(UM800LErrorCode.GEN2_MEMORY_LOCK)
            End Get
        End Property
        Public ReadOnly Property OverrunMemBanks() As Gen2.TagMemBankList
            Get
                Return GetErrorList(UM800LErrorCode.GEN2_MEMOORY_OVERRUN)
            End Get
        End Property

        ''' <summary>
        ''' Merges the successful results of one bank into a MemBankRange. Only results with
        ''' IsSuccess set and a matching MemBank count. Contiguous word runs are joined separately
        ''' for locked and unlocked results. Gaps between consecutive results are recorded, and all
        ''' result bytes are assembled into one buffer at their byte offsets. Results are expected
        ''' in ascending address order, because both the gap list and the run merging compare each
        ''' result only with the one before it.
        ''' </summary>
        Public Shared Function ToMemBankRange(ByVal bMemBank As Gen2.MemBank, _
                                              ByVal oResultList As List(Of MultiResultItem) _
                                              ) As Gen2.MemBankRange
            Dim loUnlockedInOrderList As New List(Of Gen2.MemBankDataInfo)
            Dim loLockedInOrderList As New List(Of Gen2.MemBankDataInfo)
            Dim loInOrderList As New List(Of Gen2.MemBankDataInfo)
            Dim iHighestWordAddress As Integer
            Dim iLowestWordAddress As Integer
            Dim bIsSuccess As Boolean
            Dim oResult As MultiResultItem
            Dim oUnlockedMemDataInfo As Gen2.MemBankDataInfo = Nothing
            Dim oLockedMemDataInfo As Gen2.MemBankDataInfo = Nothing
            Dim oMemDataInfo As Gen2.MemBankDataInfo
            Dim iNextWordAddress As Integer
            Dim iStartWordAddress As Integer
            Dim iWordLength As Integer
            Dim iNextStartWordAddress As Integer
            Dim iNextWordLength As Integer
            Dim bLockedDataExists As Boolean = False
            Dim bMemBankDatas As Byte() = Nothing
            If oResultList IsNot Nothing Then
                ' The expected next word starts at 0, so a first result starting at word 4 records
                ' a leading gap of words 0 to 3.
                iNextWordAddress = 0I
                ' Integer.MaxValue is a sentinel for no matching result, and it is turned into -1
                ' after the loop.
                iLowestWordAddress = Integer.MaxValue
                For Each oResult In oResultList
                    With oResult
                        If .IsSuccess AndAlso .MemBank = bMemBank Then
                            iStartWordAddress = .StartWordAddress
                            iWordLength = .WordLength
                            If iLowestWordAddress > iStartWordAddress Then
                                iLowestWordAddress = iStartWordAddress
                            End If
                            ' A gap is recorded only when the current result starts past the end
                            ' of the previous one. Overlapping or backward results add nothing.
                            If iNextWordAddress < iStartWordAddress Then
                                loInOrderList.Add(New Gen2.MemBankDataInfo(iNextWordAddress, iStartWordAddress - iNextWordAddress))
                            End If
                            iNextWordAddress = iStartWordAddress + iWordLength
                            ' Locked and unlocked results each keep their own pending run, so a
                            ' run of one kind is not broken by results of the other kind in
                            ' between.
                            If .IsLocked Then
                                oMemDataInfo = oLockedMemDataInfo
                            Else
                                oMemDataInfo = oUnlockedMemDataInfo
                            End If
                            If oMemDataInfo IsNot Nothing Then
                                With oMemDataInfo
                                    iNextStartWordAddress = .WordAddress
                                    iNextWordLength = .WordLength
                                End With
                                ' A pending run that ends exactly where this result starts is
                                ' absorbed into it. For example, pending (0,2) followed by (2,3)
                                ' becomes the run (0,5). If the next result is (8,1), the run
                                ' (0,5) is stored, a gap (5,3) is recorded, and (8,1) becomes the
                                ' new pending run.
                                If iNextStartWordAddress + iNextWordLength = iStartWordAddress Then
                                    iStartWordAddress = iNextStartWordAddress
                                    iWordLength += iNextWordLength
                                Else
                                    ' The .IsLocked here refers to the result, not the run,
                                    ' because the inner With block has already ended.
                                    If .IsLocked Then
                                        loLockedInOrderList.Add(oMemDataInfo)
                                    Else
                                        loUnlockedInOrderList.Add(oMemDataInfo)
                                    End If
                                    oMemDataInfo = Nothing
                                End If
                            End If
                            ' The current result, possibly widened by the merge above, becomes the
                            ' new pending run for its lock state.
                            oMemDataInfo = New Gen2.MemBankDataInfo(iStartWordAddress, iWordLength)
                            If .IsLocked Then
                                oLockedMemDataInfo = oMemDataInfo
                            Else
                                oUnlockedMemDataInfo = oMemDataInfo
                            End If
                            ' Segments are built from word addresses, but the byte buffer is
                            ' placed by the result's byte address and byte length. BankDatas must
                            ' supply at least ByteLength bytes from index 0.
                            iNextStartWordAddress = .StartByteAddress
                            iNextWordLength = .ByteLength
                            ' The byte buffer is grown, never shrunk, to reach the last byte of the
                            ' current result, and that result's bytes are copied at their own byte
                            ' offset. Bytes not covered by any result stay zero.
                            If bMemBankDatas Is Nothing OrElse bMemBankDatas.Length < iNextStartWordAddress + iNextWordLength Then
                                ReDim Preserve bMemBankDatas(iNextStartWordAddress + iNextWordLength - 1I)
                            End If
                            If oResult.BankDatas IsNot Nothing Then
                                Array.Copy(oResult.BankDatas, 0I, bMemBankDatas, iNextStartWordAddress, iNextWordLength)
                            End If
                            ' Set for every matching successful result, locked or not, so the
                            ' range reports success as soon as the bank has any successful result.
                            bLockedDataExists = True
                        End If
                    End With
                Next
                ' The last pending run of each kind is still held at this point and has to be
                ' flushed into its list.
                If oLockedMemDataInfo IsNot Nothing Then
                    loLockedInOrderList.Add(oLockedMemDataInfo)
                End If
                If oUnlockedMemDataInfo IsNot Nothing Then
                    loUnlockedInOrderList.Add(oUnlockedMemDataInfo)
                End If
            End If
            bIsSuccess = bLockedDataExists
            ' Reached with the sentinel still in place when no result matched, which yields -1 as
            ' the lowest word.
            If iLowestWordAddress = Integer.MaxValue Then
                iLowestWordAddress = -1I
            End If
            If bMemBankDatas IsNot Nothing Then
                ' The highest word comes from the buffer size in whole words. A 10-byte buffer
                ' gives word 4, and an 11-byte buffer also gives 4, because the odd byte is
                ' dropped by the shift.
                iHighestWordAddress = (bMemBankDatas.Length >> 1I) - 1I
            Else
                iHighestWordAddress = -1I
            End If
            Return New Gen2.MemBankRange(bMemBank, bIsSuccess, iLowestWordAddress, iHighestWordAddress, _
                                         loUnlockedInOrderList, loLockedInOrderList, _
                                         loInOrderList, bMemBankDatas)
        End Function
        ''' <summary>
        ''' Makes four separate ToMemBankRange passes over the same list, one each for Reserved,
        ''' EPC, TID and User. Results in any other bank are ignored.
        ''' </summary>
        Public Shared Function ToMemBankRanges(ByVal oResultList As List(Of MultiResultItem)) As Gen2.MemBankRanges
            Dim oReserved As Gen2.MemBankRange = ToMemBankRange(Gen2.MemBank.Reserved, oResultList)
            Dim oEPC As Gen2.MemBankRange = ToMemBankRange(Gen2.MemBank.EPC, oResultList)
            Dim oTID As Gen2.MemBankRange = ToMemBankRange(Gen2.MemBank.TID, oResultList)
            Dim oUser As Gen2.MemBankRange = ToMemBankRange(Gen2.MemBank.User, oResultList)
            Return New Gen2.MemBankRanges(oReserved, oEPC, oTID, oUser)
        End Function
        ''' <summary>
        ''' A Nothing result list yields a tag with Nothing for its bank ranges instead of empty
        ''' ranges.
        ''' </summary>
        Public Shared Function ToGen2Tag(ByVal oEPC As Gen2.EPCInfo, _
                                         ByVal oResultList As List(Of MultiResultItem) _
                                         ) As Gen2.Gen2Tag
            Dim oMemBankRanges As Gen2.MemBankRanges = Nothing
            If oResultList IsNot Nothing Then
                oMemBankRanges = ToMemBankRanges(oResultList)
            End If
            Return New Gen2.Gen2Tag(oEPC, oMemBankRanges)
        End Function
        ''' <summary>
        ''' The string and byte-array overloads only wrap the EPC in an EPCInfo before calling the
        ''' main overload.
        ''' </summary>
        Public Shared Function ToGen2Tag(ByVal szEPC As String, _
                                         ByVal oResultList As List(Of MultiResultItem) _
                                         ) As Gen2.Gen2Tag
            Return ToGen2Tag(New Gen2.EPCInfo(szEPC), oResultList)
        End Function
        Public Shared Function ToGen2Tag(ByVal bEPCs As Byte(), _
                                         ByVal oResultList As List(Of MultiResultItem) _
                                         ) As Gen2.Gen2Tag
            Return ToGen2Tag(New Gen2.EPCInfo(bEPCs), oResultList)
        End Function
        ''' <summary>
        ''' Takes the EPC from the list itself. A Nothing list gives a tag with both the EPC and the
        ''' ranges set to Nothing.
        ''' </summary>
        Public Shared Function ToGen2Tag(ByVal oResultList As MultiResultList) As Gen2.Gen2Tag
            Dim oEPC As Gen2.EPCInfo = Nothing
            If oResultList IsNot Nothing Then
                oEPC = oResultList.EPC
            End If
            Return ToGen2Tag(oEPC, oResultList)
        End Function
        Public Function ToGen2Tag() As Gen2.Gen2Tag
            Return ToGen2Tag(Me)
        End Function
    End Class
#End Region

    ''' <summary>
    ''' Base for inventory notifications. It carries only the info type, which is fixed at
    ''' construction, and subclasses add the payload.
    ''' </summary>
    Public MustInherit Class InventoryInfoBase
        Public ReadOnly InfoType As InventoryInfoTypeConstants
        Public Sub New(ByVal bInfoType As InventoryInfoTypeConstants)
            Me.InfoType = bInfoType
        End Sub
    End Class
    ''' <summary>
    ''' Inventory info holding the tag count and the maximum antenna count, both fixed at
    ''' construction.
    ''' </summary>
    Public Class InventoryTagCountInfo
        Inherits UM800L.InventoryInfoBase
        Public ReadOnly TagCount As Integer
        Public ReadOnly MaxAntennas As Integer
        Public Sub New(ByVal bInfoType As InventoryInfoTypeConstants, ByVal iTagCount As Integer, ByVal iMaxAntennas As Integer)
            MyBase.New(bInfoType)
            Me.TagCount = iTagCount
            Me.MaxAntennas = iMaxAntennas
        End Sub
    End Class

    ''' <summary>
    ''' Untraceable settings held as read-only fields, with the constructor forcing the values into
    ''' accepted ranges.
    ''' </summary>
    <DebuggerNonUserCode(), DebuggerDisplay("Assert U: {IsAssertXPCFlagU}, Hide EPC: {IsHideEPC}, New EPC Length: {NewEPCWordLength}, Hide TID: {HideTID}, Hide User Bank: {IsHideUserBank}, Range: {Range}")> _
    Public Class UntraceableInfo
        Public ReadOnly RFU As Byte
        Public ReadOnly IsAssertXPCFlagU As Boolean
        Public ReadOnly IsHideEPC As Boolean
        Public ReadOnly NewEPCWordLength As Byte
        Public ReadOnly HideTID As UntraceableHideTIDConstants
        Public ReadOnly IsHideUserBank As Boolean
        Public ReadOnly Range As UntraceableRangeConstants
        Public Sub New(ByVal bRFU As Byte, _
                       ByVal bIsAssertXPCFlagU As Boolean, _
                       ByVal bIsHideEPC As Boolean, _
                       ByVal bNewEPCWordLength As Byte, _
                       ByVal bHideTID As UntraceableHideTIDConstants, _
                       ByVal bIsHideUserBank As Boolean, _
                       ByVal bRange As UntraceableRangeConstants)
            Me.RFU = bRFU
            Me.IsAssertXPCFlagU = bIsAssertXPCFlagU
            Me.IsHideEPC = bIsHideEPC
            ' Any new EPC length above 31 words is stored as 31. For example, 40 becomes 31.
            If 31I < bNewEPCWordLength Then
                bNewEPCWordLength = 31
            ElseIf 0I > bNewEPCWordLength Then
                bNewEPCWordLength = 0
            End If
            Me.NewEPCWordLength = bNewEPCWordLength
            ' An undefined HideTID value falls back to All, and an undefined Range value falls
            ' back to Reduced below, so the fields always hold a defined member.
            If Not [Enum].IsDefined(GetType(UntraceableHideTIDConstants), bHideTID) Then
                bHideTID = UntraceableHideTIDConstants.All
            End If
            Me.HideTID = bHideTID
            Me.IsHideUserBank = bIsHideUserBank
            If Not [Enum].IsDefined(GetType(UntraceableRangeConstants), bRange) Then
                bRange = UntraceableRangeConstants.Reduced
            End If
            Me.Range = bRange
        End Sub
        ''' <summary>
        ''' Same as the full constructor, with RFU set to 0.
        ''' </summary>
        Public Sub New(ByVal bIsAssertXPCFlagU As Boolean, _
                       ByVal bIsHideEPC As Boolean, _
                       ByVal bNewEPCWordLength As Byte, _
                       ByVal bHideTID As UntraceableHideTIDConstants, _
                       ByVal bIsHideUserBank As Boolean, _
                       ByVal bRange As UntraceableRangeConstants)
            Me.New(0, bIsAssertXPCFlagU, bIsHideEPC, bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange)
        End Sub
    End Class

    Public Enum ActiveMode
        Auto
        Command
    End Enum
    <DebuggerNonUserCode(), System.Diagnostics.DebuggerDisplay("Mode: {Mode}, TagEventType: {TagEventType}")> _
    Public Class ActiveModeSettings
        Public ReadOnly Mode As ActiveMode
        Public ReadOnly TagEventType As TagEventTypeConstants
        Public Sub New(ByVal iMode As ActiveMode, ByVal iTagEventType As TagEventTypeConstants)
            ' Any mode value other than Command is normalised to Auto.
            If iMode <> ActiveMode.Command Then iMode = ActiveMode.Auto
            ' Event types outside 0 to 255 cannot fit the payload byte and become Unsupported,
            ' which also shortens ToBytes to one byte.
            If iTagEventType < 0I OrElse iTagEventType > 255I Then iTagEventType = TagEventTypeConstants.Unsupported
            Me.Mode = iMode
            Me.TagEventType = iTagEventType
        End Sub
        Public Sub New(ByVal iMode As ActiveMode)
            Me.New(iMode, TagEventTypeConstants.Unsupported)
        End Sub
        Public ReadOnly Property IsTagEventTypeSupported As Boolean
            Get
                Return TagEventType <> TagEventTypeConstants.Unsupported
            End Get
        End Property
        ''' <summary>
        ''' Byte 0 is the mode, and byte 1, present only when an event type is set, is that type.
        ''' For example, Command (1) with event type 3 gives {1, 3}, and Auto without an event type
        ''' gives {0}.
        ''' </summary>
        Public Function ToBytes() As Byte()
            Dim iLength As Integer = 1
            If TagEventType <> TagEventTypeConstants.Unsupported Then iLength = 2
            Dim bData(0I To iLength - 1) As Byte
            bData(0) = Mode
            If iLength >= 2 Then bData(1) = TagEventType
            Return bData
        End Function
    End Class

    ''' <summary>
    ''' One reflected-power sample at a frequency. Magnitude and phase are derived in the
    ''' constructor from the in-phase and quadrature readings and the G value.
    ''' </summary>
    Public Class ReflectPowerInfo
        Public ReadOnly FrequencyKHz As Integer
        Public ReadOnly Inphase As Integer
        Public ReadOnly Quadrature As Integer
        Public ReadOnly GValue As Integer
        Public ReadOnly ReflectPower As Double
        Public ReadOnly Angle As Double
        Public Sub New(ByVal iFrequencyKHz As Integer, ByVal iInphase As Integer, ByVal iQuadrature As Integer, ByVal iGValue As Integer)
            Me.FrequencyKHz = iFrequencyKHz
            Me.Inphase = iInphase
            Me.Quadrature = iQuadrature
            Me.GValue = iGValue

            ' The power is 20·log10(sqrt(I²+Q²)/G). For example, I=30, Q=40 and G=5 give 50/5 =
            ' 10, which is 20. A zero magnitude skips the logarithm and stores 0.
            Dim dSquares As Double = iInphase * iInphase + iQuadrature * iQuadrature
            Dim dReflectedPower As Double
            If 0.0# <> dSquares Then
                dReflectedPower = 20.0# * Math.Log10(Math.Sqrt(dSquares) / GValue)
            Else
                dReflectedPower = dSquares
            End If
            Me.ReflectPower = dReflectedPower

            Dim dTheta As Double
            ' Atan2 takes the in-phase value as y and the quadrature value as x. Negative results
            ' are shifted by 2π, and the result is converted to degrees in 0 to 360. For example,
            ' I=1, Q=0 gives 90, and I=-1, Q=0 gives 270.
            dTheta = Math.Atan2(iInphase, iQuadrature)
            If 0.0# > dTheta Then
                dTheta += Math.PI * 2.0#
            End If
            dTheta = dTheta / (Math.PI * 2.0#) * 360.0#
            Me.Angle = dTheta
        End Sub
        ''' <summary>
        ''' Converts kHz to MHz, so 915250 kHz gives 915.25.
        ''' </summary>
        Public ReadOnly Property FrequencyMHz() As Double
            Get
                Return Me.FrequencyKHz / 1000.0#
            End Get
        End Property
    End Class

    Public Enum GPIODirectionConstants As Byte
        Output
        Input
    End Enum
    ''' <summary>
    ''' The values overlap by design: 0 is floating for an input or push-pull for an output, and 1
    ''' is pull-up or open-drain. The meaning depends on the pin direction, as
    ''' GPIOConfigList.Description shows.
    ''' </summary>
    Public Enum GPIOCircuitOptionConstants As Byte
        InputFloating = 0
        InputPullUp = 1

        OutputPushPull = 0
        OutputOpenDrain = 1
    End Enum
    Public Enum GPIOActionConstants As Byte
        Low = 0
        High = 1
        ''' <summary>
        ''' Toggle is kept apart from the 0 and 1 level values.
        ''' </summary>
        Toggle = &H21I
    End Enum
    ''' <summary>
    ''' The four modes take the values 0 to 3. Because the aliases below share values, ToString on
    ''' one of these values may return either name.
    ''' </summary>
    Public Enum GPIOConfigModeConstants As Byte
        SetToRegister
        SetToRegisterAndEEPROM
        GetFromRegister
        GetFromEEPROM
        ''' <summary>
        ''' The older names of the four modes, and the sub-commands after group 0 of the 0xDC
        ''' command (0 configuration, 1 status, 2 outputs) that GPIOStatus and GPIOSetStatus send.
        ''' </summary>
        BATCH_COMMANDS = SetToRegister
        CONFIGURATION = SetToRegisterAndEEPROM
        GET_MAX_PINS = GetFromRegister
        GET_CONFIGURATION = GetFromEEPROM
        GET_STATUS = 1
        SET_OUTPUTS = 2
    End Enum

    ''' <summary>
    ''' One pin configuration packed into a single byte. Bit 7 is the circuit option, bits 1 to 6
    ''' are the feature code, and bit 0 is the normal level.
    ''' </summary>
    <DebuggerNonUserCode(), DebuggerDisplay("PinNo: {PinNo}, {CircuitOption}, {Level}, {Feature}")> _
    Public Class GPIOConfigItem
        Public Const DISABLE_CONFIG As Byte = &HFFI

        Public ReadOnly PinNo As GPIOPinNoConstants
        Public ReadOnly NormalLevel As GPIOStatusConstants
        Public ReadOnly Feature As GPIOFeatureConstants
        Public ReadOnly CircuitOption As GPIOCircuitOptionConstants
        Public ReadOnly Config As Byte

        Public Sub New(ByVal bPinNo As GPIOPinNoConstants, _
                       ByVal bNormalLevel As GPIOStatusConstants, _
                       ByVal bFeature As GPIOFeatureConstants, _
                       ByVal bCircuitOption As GPIOCircuitOptionConstants)
            Me.PinNo = bPinNo
            Me.NormalLevel = bNormalLevel
            Me.Feature = bFeature
            Me.CircuitOption = bCircuitOption
            ' Shifts bind before And, and And binds before Or, so the expression packs the three
            ' fields. For example, option 1, feature 5 and level 1 give 0x80 | 0x0A | 0x01 = 0x8B.
            Me.Config = (bCircuitOption And &H1I) << 7I Or (bFeature And &H3FI) << 1I Or bNormalLevel And &H1I
        End Sub
        ''' <summary>
        ''' Simplified constructor: the normal level is High, the feature code is 61 for Output or
        ''' 62 for Input, and the circuit option is pull-up for an input or 0 (push-pull) for an
        ''' output.
        ''' </summary>
        Public Sub New(ByVal bPinNo As GPIOPinNoConstants, ByVal bDirection As GPIODirectionConstants)
            Me.New(bPinNo, _
                    GPIOStatusConstants.High, _
                    61I + (bDirection And &H1I), _
                    CByte(IIf(bDirection = GPIODirectionConstants.Input, _
                              GPIOCircuitOptionConstants.InputPullUp, _
                              GPIOCircuitOptionConstants.InputFloating)))
        End Sub
        ''' <summary>
        ''' The reverse of the packing constructor. For example, 0x8B unpacks to level 1, feature
        ''' (0x8B &gt;&gt; 1) And 0x3F = 5 and option 1. The raw byte is kept unchanged in Config.
        ''' </summary>
        Public Sub New(ByVal bPinNo As GPIOPinNoConstants, ByVal bConfig As Byte)
            Me.PinNo = bPinNo
            Me.NormalLevel = CByte(bConfig And &H1I)
            Me.Feature = CByte((bConfig >> 1I) And &H3FI)
            Me.CircuitOption = CByte((bConfig >> 7I) And &H1I)
            Me.Config = bConfig
        End Sub
    End Class
    <DebuggerNonUserCode(), DebuggerDisplay("Count: {Count}, Config: {Description}")> _
    Public Class GPIOConfigList
        Inherits List(Of GPIOConfigItem)
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Returns a copy of the items as an array, or Nothing when the list is empty.
        ''' </summary>
        Public ReadOnly Property Item() As GPIOConfigItem()
            Get
                Dim oList As GPIOConfigItem() = Nothing
                If Me.Count > 0I Then
                    ReDim oList(Me.Count - 1I)
                    Me.CopyTo(oList)
                End If
                Return oList
            End Get
        End Property
        Public ReadOnly Property Description()
            Get
                Dim szList As String = Nothing
                For iIndex As Integer = 0I To Me.Count - 1I
                    With Me(iIndex)
                        Dim bDirection As GPIODirectionConstants = GPIODirectionConstants.Output
                        ' The direction is inferred from the feature: GPIOInput, IRSensor and
                        ' feature codes 19 to 23 count as inputs, and every other feature counts
                        ' as an output.
                        Select Case .Feature
                            Case GPIOFeatureConstants.GPIOInput, GPIOFeatureConstants.IRSensor
                                bDirection = GPIODirectionConstants.Input
                            Case 19I To 23I
                                bDirection = GPIODirectionConstants.Input
                        End Select
                        Dim szCircuitOption As String
                        Dim szConfig As String
                        If bDirection = GPIODirectionConstants.Input Then
                            szConfig = "I"
                            Select Case .CircuitOption
                                Case GPIOCircuitOptionConstants.InputFloating
                                    szCircuitOption = "FL"
                                Case Else
                                    szCircuitOption = "PU"
                            End Select
                        Else
                            szConfig = "O"
                            Select Case .CircuitOption
                                ' For outputs, the value 1 is written with the input-named member,
                                ' which shares its value with OutputOpenDrain, and is shown as OD.
                                Case GPIOCircuitOptionConstants.InputPullUp
                                    szCircuitOption = "OD"
                                Case Else
                                    szCircuitOption = "PP"
                            End Select
                        End If
                        szConfig &= Format(iIndex, "00")
                        If GPIOStatusConstants.High = .NormalLevel Then
                            szConfig &= "H"
                        Else
                            szConfig &= "L"
                        End If
                        szConfig &= Format(CInt(.Feature), "00")
                        szList &= "," & szConfig & szCircuitOption
                    End With
                Next
                ' Every code is prefixed with a comma, so the first character is cut off here.
                szList = Mid(szList, 2I)
                Return szList
            End Get
        End Property
    End Class
    <DebuggerNonUserCode(), DebuggerDisplay("PinNo: {PinNo}, {Status}")> _
    Public Class GPIOStatus
        Public ReadOnly PinNo As GPIOPinNoConstants
        Public ReadOnly Status As GPIOStatusConstants
        Public Sub New(ByVal bPinNo As GPIOPinNoConstants, ByVal bLevel As GPIOStatusConstants)
            Me.PinNo = bPinNo
            Me.Status = bLevel
        End Sub
    End Class
    <DebuggerNonUserCode(), DebuggerDisplay("PinNo: {PinNo}, {Action}")> _
    Public Class GPIOAction
        Public ReadOnly PinNo As GPIOPinNoConstants
        Public ReadOnly Action As GPIOActionConstants
        Public Sub New(ByVal bPinNo As GPIOPinNoConstants, ByVal bAction As GPIOActionConstants)
            Me.PinNo = bPinNo
            Me.Action = bAction
        End Sub
    End Class
    <DebuggerNonUserCode(), DebuggerDisplay("PinNo: {PinNo}, {NormalLevel}, {Action}, {Timeout}")> _
    Public Class GPIOTimeoutAction
        Inherits GPIOAction
        Public ReadOnly Timeout As Integer
        Public ReadOnly NormalLevel As GPIOStatusConstants
        Public Sub New(ByVal bPinNo As GPIOPinNoConstants, _
                       ByVal bNormalLevel As GPIOStatusConstants, _
                       ByVal bAction As GPIOActionConstants, _
                       ByVal iTimeout As Integer)
            MyBase.New(bPinNo, bAction)
            Me.NormalLevel = bNormalLevel
            Me.Timeout = iTimeout
        End Sub
        Public Sub New(ByVal bPinNo As GPIOPinNoConstants, _
                       ByVal bAction As GPIOActionConstants, _
                       ByVal iTimeout As Integer)
            Me.New(bPinNo, GPIOStatusConstants.Low, bAction, iTimeout)
        End Sub
        Public Sub New(ByVal bPinNo As GPIOPinNoConstants, _
                       ByVal bAction As GPIOActionConstants)
            Me.New(bPinNo, GPIOStatusConstants.Low, bAction, 0I)
        End Sub
    End Class
    <DebuggerNonUserCode(), DebuggerDisplay("Count: {Count}, Status: {AllStatus}({AllStatusBits}b)")> _
    Public Class GPIOStatusList
        Inherits List(Of GPIOStatus)

        Public Sub New()
        End Sub
        ''' <summary>
        ''' Expands a bit mask into 16 entries, pin 0 to pin 15, where bit n gives the status of pin
        ''' n. The status cast assumes the status enum's values line up with bits 0 and 1.
        ''' </summary>
        Public Sub New(ByVal iAllStatus As Integer)
            For iPin As Integer = 0I To &HFI
                Me.Add(New GPIOStatus(CType(iPin, GPIOPinNoConstants), CType((iAllStatus >> iPin) And &H1I, GPIOStatusConstants)))
            Next
        End Sub
        ''' <summary>
        ''' Unlike GPIOConfigList.Item, an empty list gives a zero-length array here, because the
        ''' bound 0 to -1 declares no elements.
        ''' </summary>
        Public ReadOnly Property Item() As GPIOStatus()
            Get
                Dim oList(0I To Me.Count - 1I) As GPIOStatus
                Me.CopyTo(oList, 0I)
                Return oList
            End Get
        End Property
        ''' <summary>
        ''' The reverse of the mask constructor: each status is shifted left by its pin number and
        ''' ORed in. For example, pins 0 and 3 with status 1 give 9. Duplicate pins simply OR
        ''' together.
        ''' </summary>
        Public ReadOnly Property AllStatus() As Integer
            Get
                Dim iAllStatus As Integer = 0I
                For iIndex As Integer = 0I To Me.Count - 1I
                    With Me(iIndex)
                        iAllStatus = iAllStatus Or (CInt(.Status) << .PinNo)
                    End With
                Next
                Return iAllStatus
            End Get
        End Property
        ''' <summary>
        ''' Renders the low 16 bits of AllStatus with the most significant bit first, so 9 becomes
        ''' "0000000000001001".
        ''' </summary>
        Public ReadOnly Property AllStatusBits() As String
            Get
                Dim iAllStatus As Integer = Me.AllStatus
                Dim szAllStatusBits As String = ""
                For iIndex As Integer = 0I To &HFI
                    szAllStatusBits = CStr(iAllStatus And &H1I) & szAllStatusBits
                    iAllStatus >>= 1I
                Next
                Return szAllStatusBits
            End Get
        End Property
        Public ReadOnly Property Status() As GPIOStatusConstants()
            Get
                Dim oStatus(0I To Me.Count - 1I) As GPIOStatusConstants
                For iIndex As Integer = 0I To Me.Count - 1I
                    oStatus(iIndex) = Me(iIndex).Status
                Next
                Return oStatus
            End Get
        End Property
        ''' <summary>
        ''' Looks up one pin's status. The last matching entry wins, and a pin not in the list reads
        ''' as High.
        ''' </summary>
        Public ReadOnly Property Status(ByVal bPinNo As GPIOPinNoConstants) As GPIOStatusConstants
            Get
                Dim bStatus As GPIOStatusConstants = GPIOStatusConstants.High
                For iIndex As Integer = 0I To Me.Count - 1I
                    With Me(iIndex)
                        If .PinNo = bPinNo Then bStatus = .Status
                    End With
                Next
                Return bStatus
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Which sources can fire a trigger, held as a bit mask in which bit n stands for source ID n.
    ''' </summary>
    <DebuggerNonUserCode(), DebuggerDisplay("Trigger: {TriggerID}, Mask: {SourceMask}")> _
    Public Class TriggerSourceConfigInfo
        Public ReadOnly TriggerID As TriggerIDConstants
        Public ReadOnly SourceMask As Integer
        Public Sub New(ByVal bTriggerID As TriggerIDConstants, ByVal iSourceMask As Integer)
            Me.TriggerID = bTriggerID
            Me.SourceMask = iSourceMask
        End Sub
        ''' <summary>
        ''' Tests the source's bit in SourceMask. For example, with a mask of 5, source IDs 0 and 2
        ''' count as triggering.
        ''' </summary>
        Private ReadOnly Property IsTrigger(ByVal bTriggerSource As TriggerSourceIDConstants) As Boolean
            Get
                Return (SourceMask And (1I << bTriggerSource)) <> 0I
            End Get
        End Property
        Public ReadOnly Property IsCommandToTrigger() As Boolean
            Get
                Return Me.IsTrigger(TriggerSourceIDConstants.Command)
            End Get
        End Property
        Public ReadOnly Property IsTriggerPinToTrigger() As Boolean
            Get
                Return Me.IsTrigger(TriggerSourceIDConstants.TriggerPin)
            End Get
        End Property
        Public ReadOnly Property IsCoverSensorToTrigger() As Boolean
            Get
                Return Me.IsTrigger(TriggerSourceIDConstants.CoverSensor)
            End Get
        End Property
    End Class
    <DebuggerNonUserCode(), DebuggerDisplay("Trigger: {TriggerID}, Action: {Action}")> _
    Public Class TriggerAction
        Public ReadOnly TriggerID As TriggerIDConstants
        Public ReadOnly Action As TriggerActionConstants
        Public Sub New(ByVal bTriggerID As TriggerIDConstants, ByVal bTriggerAction As TriggerActionConstants)
            Me.TriggerID = bTriggerID
            Me.Action = bTriggerAction
        End Sub
    End Class

    Public Enum BuzzerControlTypeConstants
        DefaultBeeps
    End Enum
    Public Enum DefaultBeepActionConstants As Byte
        Success
        Failure
        Disable = &HFEI
        Auto = &HFFI
    End Enum

    Public Enum DirectGen2CommandCode As Byte
        CommandWithCRC = &H90I
        CommandWithCRCExpectingHeaderBit = &H91I
        CommandWithoutCRC = &H92I
    End Enum

    ''' <summary>
    ''' The first four operation codes are single distinct bits, 1, 2, 4 and 8, while the
    ''' hopping-parameter set and get codes are 0x10 and 0x11.
    ''' </summary>
    Private Enum FrequencyOperationContstants As Byte
        RSSIScan = &H1I
        ReflectedPowerScan = &H2I
        AddToFrequencyList = &H4I
        CreateFrequencyList = &H8I
        SetFrequencyHoppingParameters = &H10I
        GetFrequencyHoppingParameters = &H11I
    End Enum

#Region "Antenna"
    <DebuggerNonUserCode(), DebuggerDisplay("Current: {CurrentAntenna}, MaxAntennas: {MaxAntennas}")> _
    Public Class AntennaInfo
        Public ReadOnly CurrentAntenna As Integer
        Public ReadOnly MaxAntennas As Integer
        Public Sub New(ByVal iCurrentAntenna As Integer, ByVal iMaxAntennas As Integer)
            Me.CurrentAntenna = iCurrentAntenna
            Me.MaxAntennas = iMaxAntennas
        End Sub
    End Class
#End Region

    ''' <summary>
    ''' Result of one tag data operation. The error-code constructor leaves Datas and TID as
    ''' Nothing, and the data constructor always records SUCCESS.
    ''' </summary>
    <DebuggerNonUserCode(), DebuggerDisplay("ErrorCode: {ErrorCode}, TID: {TID}, Data: {Datas}")> _
    Public Class TagDataResult
        Public ReadOnly ErrorCode As UM800LErrorCode
        Public ReadOnly Datas() As Byte
        Public ReadOnly TID As String
        Public Sub New(ByVal iErrorCode As UM800LErrorCode)
            Me.ErrorCode = iErrorCode
            Me.Datas = Nothing
            Me.TID = Nothing
        End Sub
        Public Sub New(ByVal bDatas As Byte(), ByVal szTID As String)
            Me.ErrorCode = UM800LErrorCode.SUCCESS
            Me.Datas = bDatas
            Me.TID = szTID
        End Sub
        Public ReadOnly Property DataText() As String
            Get
                Dim szData As String = Nothing
                If Me.Datas IsNot Nothing Then
                    ' Decodes with the platform's default encoding, so the same bytes can give
                    ' different text on machines with different settings.
                    szData = Encoding.Default.GetString(Me.Datas)
                End If
                Return szData
            End Get
        End Property
        Public ReadOnly Property DataHex() As String
            Get
                Dim szData As String = Nothing
                If Me.Datas IsNot Nothing Then
                    ' Gives uppercase hex with no separators, so {0x0A, 0xFF} becomes "0AFF". Like
                    ' DataText, it returns Nothing when there is no data.
                    szData = BitConverter.ToString(Me.Datas).Replace("-", "")
                End If
                Return szData
            End Get
        End Property
        Public ReadOnly Property IsSuccess() As Boolean
            Get
                Return (Me.ErrorCode = UM800LErrorCode.SUCCESS)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' A tag data result that also carries a data type, an optional header and expanded data. A
    ''' failure has no header and no expanded data.
    ''' </summary>
    <DebuggerNonUserCode(), DebuggerDisplay("ErrorCode: {ErrorCode}, Type: {DataType}, Header: {Header}, TID: {TID}, Data: {Datas}")> _
    Public Class TagDataWithHeaderResult
        Inherits UM800L.TagDataResult
        Public ReadOnly DataType As UM800L.TagDataTypeConstants
        Public ReadOnly Header As Integer
        Public ReadOnly ExpandedDatas() As Byte
        ''' <summary>
        ''' Sentinel stored in Header when there is no header. IsWithHeader treats any negative
        ''' value as having no header.
        ''' </summary>
        Public Const WithoutHeader As Integer = -1I
        Public Sub New(ByVal bDataType As UM800L.TagDataTypeConstants, ByVal iErrorCode As UM800L.UM800LErrorCode)
            MyBase.New(iErrorCode)
            Me.DataType = bDataType
            Me.Header = WithoutHeader
            Me.ExpandedDatas = Nothing
        End Sub
        Public Sub New(ByVal bDataType As UM800L.TagDataTypeConstants, ByVal iHeader As Integer, ByVal bDatas As Byte(), ByVal bExpandedDatas As Byte(), ByVal szTID As String)
            MyBase.New(bDatas, szTID)
            Me.DataType = bDataType
            Me.Header = iHeader
            Me.ExpandedDatas = bExpandedDatas
        End Sub
        Public ReadOnly Property IsWithHeader() As Boolean
            Get
                Return 0I <= Me.Header
            End Get
        End Property
    End Class
    ''' <summary>
    ''' One indexed block of device data, optionally marked as encrypted. The text constructor
    ''' converts its string with UM800L.TextToBytes, and the plain constructor leaves Datas as
    ''' Nothing.
    ''' </summary>
    <DebuggerNonUserCode(), DebuggerDisplay("DataIndex: {DataIndex}, Crypto:{CryptoType}")> _
    Public Class DeviceData
        Public ReadOnly DataIndex As Integer
        Public ReadOnly CryptoType As DeviceDataEncryptionTypeConstants
        Public ReadOnly Datas() As Byte
        Public Sub New(ByVal bDataIndex As Byte, ByVal bCryptoType As DeviceDataEncryptionTypeConstants)
            Me.DataIndex = bDataIndex
            Me.CryptoType = bCryptoType
            Me.Datas = Nothing
        End Sub
        Public Sub New(ByVal bDataIndex As Byte, ByVal bCryptoType As DeviceDataEncryptionTypeConstants, ByVal bDatas As Byte())
            Me.DataIndex = bDataIndex
            Me.CryptoType = bCryptoType
            Me.Datas = bDatas
        End Sub
        Public Sub New(ByVal bDataIndex As Byte, ByVal bCryptoType As DeviceDataEncryptionTypeConstants, ByVal szData As String)
            Me.New(bDataIndex, bCryptoType, UM800L.TextToBytes(szData))
        End Sub
    End Class
    ''' <summary>
    ''' Sub-command values 0 to 2 used to get, set and unlock device data.
    ''' </summary>
    Private Enum DeviceDataCmdSubCmdConstants As Byte
        GetData
        SetData
        Unlock
    End Enum
    ''' <summary>
    ''' Index values 0 to 3 that select which device data record is meant.
    ''' </summary>
    Private Enum DeviceDataIndexConstants As Byte
        ManufacturerName
        ProductName
        ProductSerialNumber
        Key
    End Enum
    Public Enum DeviceDataEncryptionTypeConstants As Byte
        Unencrypted
        ''' <summary>
        ''' DefaultEncryption uses 0xFF, leaving 0 for unencrypted data.
        ''' </summary>
        DefaultEncryption = &HFFI
    End Enum
    Private Enum DeviceVersionIndexConstants As Byte
        Firmware
        Hardware
    End Enum

    Public Enum EncryptTypeConstants As Byte
        AES
    End Enum
    Public Enum ExtraCommandType As Byte
        DirectCommand
    End Enum
#Region "WiFi Functions"
    Public Enum ExtraIdConstants As Byte
        WiFi
    End Enum
#End Region
End Class
End Namespace
