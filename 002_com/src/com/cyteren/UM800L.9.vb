Namespace com.cyteren
Partial Class UM800L
    Inherits System.ComponentModel.Component


#Region "Multi-Result Respone Command Classes"

    Partial Friend Class MultiResultList
        Inherits List(Of UM800L.MultiResultItem)

        ''' <summary>
        ''' Builds one memory-bank picture from reply items, keeping only those whose MemBank
        ''' matches bMemBank. Successful items feed the uncovered-gap list, the merged locked and
        ''' unlocked ranges and one byte image. The first failed item supplies the error word
        ''' address and code. Items are expected in ascending word order, because gaps and merges
        ''' only compare each item with the one before it. Example: unlocked items (0,2) and (2,6)
        ''' merge into one unlocked range (0,8). If the second item were (4,6) instead, the gap
        ''' (2,2) is recorded and (0,2) and (4,6) stay separate.
        ''' </summary>
        Public Shared Function ToMemBankRange(ByVal bMemBank As Gen2.MemBank, ByVal oResultList As List(Of UM800L.MultiResultItem)) As Gen2.MemBankRange
            ' Despite its name, this list only receives the stretches of words lying between the
            ' end of the previous successful item and the start of the next one, beginning from
            ' word 0.
            Dim oFullRangeSuccessInfos As New List(Of Gen2.MemBankDataInfo)
            Dim oFullRangeUnlockInfos As New List(Of Gen2.MemBankDataInfo)
            Dim oFullRangeLockInfos As New List(Of Gen2.MemBankDataInfo)

            ' oLastLockInfo and oLastUnlockInfo hold the range still being grown. Each is pushed
            ' into its final list only when a non-adjacent item of the same lock state arrives, or
            ' at the end of the loop.
            Dim oNewInfo As Gen2.MemBankDataInfo = Nothing
            Dim oLastUnlockInfo As Gen2.MemBankDataInfo = Nothing
            Dim oLastLockInfo As Gen2.MemBankDataInfo = Nothing

            Dim oLastInfo As Gen2.MemBankDataInfo
            Dim eErrorCode As UM800L.UM800LErrorCode

            Dim iErrorWordAddress As Integer
            Dim iLastSuccessPos As Integer
            Dim iFullStartWordAddress As Integer
            Dim iStartWordAddress As Integer
            Dim iWordLength As Integer

            Dim iFullStartByteAddress As Integer
            Dim iByteLength As Integer

            Dim iSuccessStartWordAddress As Integer
            Dim iSuccessWordLength As Integer

            Dim oResult As UM800L.MultiResultItem

            Dim iLowStartWordAddress As Integer
            Dim iLowWordLength As Integer

            Dim bIsSuccess As Boolean
            Dim bHasData As Boolean = False
            Dim bBuffer As Byte() = Nothing

            ' With a Nothing list every list stays empty and the error address stays -1 with code
            ' SUCCESS, so the result reports no data rather than failing.
            If (Not oResultList Is Nothing) Then
                iLastSuccessPos = 0
                ' -1 means no failed item was seen; the first failure replaces it.
                iErrorWordAddress = -1
                eErrorCode = UM800LErrorCode.SUCCESS
                ' Integer.MaxValue is a sentinel, so the first successful start address always
                ' wins the minimum test; it becomes -1 after the loop if nothing succeeded.
                iFullStartWordAddress = Integer.MaxValue
                For Each oResult In oResultList

                    With oResult

                        ' Both sides are compared as bytes, so items from the other three banks
                        ' are skipped without affecting any state.
                        If (CByte(.MemBank) = CByte(bMemBank)) Then

                            If (.IsSuccess = True) Then
                                iSuccessStartWordAddress = .StartWordAddress
                                iSuccessWordLength = .WordLength

                                If (iFullStartWordAddress > iSuccessStartWordAddress) Then
                                    iFullStartWordAddress = iSuccessStartWordAddress
                                End If
                                ' Only a forward jump records a gap. An item that starts at or
                                ' before the previous end (overlap or exact adjacency) adds
                                ' nothing. Example: previous end 2, next start 5 gives gap (2,3).
                                If (iLastSuccessPos < iSuccessStartWordAddress) Then
                                    oFullRangeSuccessInfos.Add(New Gen2.MemBankDataInfo(iLastSuccessPos, (iSuccessStartWordAddress - iLastSuccessPos)))
                                End If
                                ' The next gap is measured from here, so an item that ends before
                                ' an earlier one pulls this position backwards.
                                iLastSuccessPos = iSuccessStartWordAddress + iSuccessWordLength

                                'BlockWrite command always has [IsLock == False]
                                If (.IsLocked = True) Then
                                    ' Locked and unlocked items are merged separately, so a locked
                                    ' item never joins an unlocked neighbour even when their
                                    ' addresses touch.
                                    oLastInfo = oLastLockInfo
                                Else
                                    oLastInfo = oLastUnlockInfo
                                End If

                                If (Not oLastInfo Is Nothing) Then
                                    With oLastInfo
                                        iLowStartWordAddress = .WordAddress
                                        iLowWordLength = .WordLength
                                    End With

                                    ' Adjacent means the pending range ends exactly where this
                                    ' item starts. The pending range is then absorbed into the
                                    ' local start and length, and replaced below by the widened
                                    ' range. Example: pending (0,2) plus item (2,6) becomes (0,8).
                                    If (iLowStartWordAddress + iLowWordLength = iSuccessStartWordAddress) Then
                                        iSuccessStartWordAddress = iLowStartWordAddress
                                        iSuccessWordLength += iLowWordLength
                                    Else
                                        ' A non-adjacent item closes the pending range of its own
                                        ' lock state by moving it into the final list before the
                                        ' new range takes its place.
                                        If (.IsLocked = True) Then
                                            oFullRangeLockInfos.Add(oLastInfo)
                                        Else
                                            oFullRangeUnlockInfos.Add(oLastInfo)
                                        End If
                                        oLastInfo = Nothing
                                    End If
                                End If

                                ' The new range, merged or not, becomes the pending one for its
                                ' lock state; it is only flushed later.
                                oNewInfo = New Gen2.MemBankDataInfo(iSuccessStartWordAddress, iSuccessWordLength)
                                If (.IsLocked = True) Then
                                    oLastLockInfo = oNewInfo
                                Else
                                    'BlockWrite command always has [IsLock == False]
                                    oLastUnlockInfo = oNewInfo
                                End If

                                ' Byte positions come from the item's own byte fields, not from
                                ' the word fields used above.
                                iFullStartByteAddress = .StartByteAddress
                                iByteLength = .ByteLength

                                ' ReDim Preserve sizes the image so it ends exactly at this item's
                                ' last byte. Earlier contents are kept up to that size, and newly
                                ' added bytes start as zero.
                                ReDim Preserve bBuffer(0 To iFullStartByteAddress + iByteLength - 1)
                                ' An item with no BankDatas still widens the image, leaving its
                                ' bytes zero, and still counts as data for the success flag.
                                If (Not .BankDatas Is Nothing) Then
                                    Array.Copy(.BankDatas, 0, bBuffer, iFullStartByteAddress, iByteLength)
                                End If

                                bHasData = True
                            ElseIf (eErrorCode = UM800LErrorCode.SUCCESS) Then
                                'This is the first error address
                                iErrorWordAddress = .StartWordAddress
                                eErrorCode = .ErrorCode
                            End If

                        End If

                    End With
                Next


                ' Flush the ranges still pending when the loop ends; without this the last locked
                ' and last unlocked ranges would be lost.
                If (Not oLastLockInfo Is Nothing) Then
                    oFullRangeLockInfos.Add(oLastLockInfo)
                End If
                If (Not oLastUnlockInfo Is Nothing) Then
                    oFullRangeUnlockInfos.Add(oLastUnlockInfo)
                End If
            End If


            ' Success here means at least one matching item succeeded. It is independent of
            ' whether some other item failed, which is reported through the error fields instead.
            bIsSuccess = bHasData
            If (iFullStartWordAddress = Integer.MaxValue) Then
                iFullStartWordAddress = -1
            End If
            If (Not bBuffer Is Nothing) Then
                ' iLowWordLength is reused to hold the index of the last whole word in the byte
                ' image. Example: a 10-byte image gives (10 >> 1) - 1 = 4; with no image it is -1.
                iLowWordLength = (bBuffer.Length >> 1) - 1
            Else
                iLowWordLength = -1
            End If
            ' The result is built as the subtype that also carries the first error address and
            ' code, but it is returned as a plain MemBankRange.
            Return New Gen2.MemBankRangeWithError(bMemBank, bIsSuccess, iFullStartWordAddress, iLowWordLength, oFullRangeUnlockInfos, oFullRangeLockInfos, oFullRangeSuccessInfos, bBuffer, iErrorWordAddress, eErrorCode)
        End Function

        ''' <summary>
        ''' Runs the single-bank conversion once for each of the four banks. Each call scans the
        ''' whole list and keeps only its own bank's items, so items for one bank never affect
        ''' another.
        ''' </summary>
        Public Shared Function ToMemBankRanges(ByVal oResultList As List(Of UM800L.MultiResultItem)) As Gen2.MemBankRanges
            Dim oRsvWordRange As Gen2.MemBankRange = UM800L.MultiResultList.ToMemBankRange(Gen2.MemBank.Reserved, oResultList)
            Dim oEPCMBRange As Gen2.MemBankRange = UM800L.MultiResultList.ToMemBankRange(Gen2.MemBank.EPC, oResultList)
            Dim oTIDMBRange As Gen2.MemBankRange = UM800L.MultiResultList.ToMemBankRange(Gen2.MemBank.TID, oResultList)
            Dim oUserMBRange As Gen2.MemBankRange = UM800L.MultiResultList.ToMemBankRange(Gen2.MemBank.User, oResultList)

            Return New Gen2.MemBankRanges(oRsvWordRange, oEPCMBRange, oTIDMBRange, oUserMBRange)
        End Function

        ''' <summary>
        ''' A Nothing list yields a tag with Nothing ranges but still carries the given EPC.
        ''' </summary>
        Public Shared Function ToGen2Tag(ByVal oEPC As Gen2.EPCInfo, ByVal oResultList As List(Of UM800L.MultiResultItem)) As Gen2.Gen2Tag
            Dim oRanges As Gen2.MemBankRanges = Nothing

            If (Not oResultList Is Nothing) Then
                oRanges = UM800L.MultiResultList.ToMemBankRanges(oResultList)
            End If
            Return New Gen2.Gen2Tag(oEPC, oRanges)
        End Function

        ''' <summary>
        ''' Convenience overload that wraps the EPC text in an EPCInfo before delegating.
        ''' </summary>
        Public Shared Function ToGen2Tag(ByVal szEPC As String, ByVal oResultList As List(Of UM800L.MultiResultItem)) As Gen2.Gen2Tag
            Return UM800L.MultiResultList.ToGen2Tag(New Gen2.EPCInfo(szEPC), oResultList)
        End Function

        ''' <summary>
        ''' Convenience overload that wraps the EPC bytes in an EPCInfo before delegating.
        ''' </summary>
        Public Shared Function ToGen2Tag(ByVal bEPCs As Byte(), ByVal oResultList As List(Of UM800L.MultiResultItem)) As Gen2.Gen2Tag
            Return UM800L.MultiResultList.ToGen2Tag(New Gen2.EPCInfo(bEPCs), oResultList)
        End Function

        ''' <summary>
        ''' Takes the EPC from the list's own EPC member and hands the list itself over as the item
        ''' list. A Nothing list gives a tag whose EPC and ranges are both Nothing.
        ''' </summary>
        Public Shared Function ToGen2Tag(ByVal oResultList As UM800L.MultiResultList) As Gen2.Gen2Tag
            Dim oEPC As Gen2.EPCInfo = Nothing

            If (Not oResultList Is Nothing) Then
                oEPC = oResultList.EPC
            End If

            Return UM800L.MultiResultList.ToGen2Tag(oEPC, CType(oResultList, List(Of UM800L.MultiResultItem)))
        End Function

        ''' <summary>
        ''' Instance shortcut that converts this list, with its own EPC, into a tag.
        ''' </summary>
        Public Function ToGen2Tag() As Gen2.Gen2Tag
            Return ToGen2Tag(Me)
        End Function

    End Class

#End Region

#Region "Inventory Information Command Classes"

    ''' <summary>
    ''' Common base for inventory information replies; InfoType records which kind of information
    ''' the derived object holds.
    ''' </summary>
    Friend MustInherit Class InventoryInfoBase
        Public ReadOnly InfoType As UM800L.InventoryInfoTypeConstants

        Public Sub New(ByVal bInfoType As UM800L.InventoryInfoTypeConstants)
            Me.InfoType = bInfoType
        End Sub
    End Class

    ''' <summary>
    ''' Inventory information carrying a tag count together with the antenna count reported
    ''' alongside it.
    ''' </summary>
    Friend Class InventoryTagCountInfo
        Inherits UM800L.InventoryInfoBase

        Public ReadOnly TagCount As Integer
        Public ReadOnly MaxAntennas As Integer

        Public Sub New(ByVal bInfoType As UM800L.InventoryInfoTypeConstants, ByVal iTagCount As Integer, ByVal iMaxAntennas As Integer)
            MyBase.New(bInfoType)

            Me.TagCount = iTagCount
            Me.MaxAntennas = iMaxAntennas
        End Sub
    End Class

#End Region

#Region "Command respone with tag command classes"

    ''' <summary>
    ''' Holds the bytes that follow the tag field of a reply, together with the parsed tag, the
    ''' reply error code and how the data length was expressed. Parse is the only way to build one.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Class ReplyWithTagInfoBuffer
        Inherits ByteBuffer

        Public ReadOnly Tag As TagInfo
        Public ReadOnly ErrorCode As UM800L.UM800LErrorCode
        Public ReadOnly LengthType As UM800L.ReplyLengthTypeConstants

        Protected Sub New(ByVal iErrorCode As UM800L.UM800LErrorCode, ByVal oTag As TagInfo, ByVal iLengthType As UM800L.ReplyLengthTypeConstants)
            Me.Tag = oTag
            Me.ErrorCode = iErrorCode
            Me.LengthType = iLengthType
        End Sub

        ''' <summary>
        ''' Used for replies that carry no usable data: no tag, no appended bytes, and ByteLength as
        ''' the length type.
        ''' </summary>
        Protected Sub New(ByVal iErrorCode As UM800L.UM800LErrorCode)
            Me.New(iErrorCode, Nothing, UM800L.ReplyLengthTypeConstants.ByteLength)
        End Sub

        ''' <summary>
        ''' Reads a reply frame in this order: command byte at index 1, optional error byte for
        ''' command 21, tag length byte, tag bytes, then the data. The data is preceded either by a
        ''' length byte equal to the remaining byte count or by a 16-bit big-endian bit count. A
        ''' Nothing buffer returns PARAMETER. Any layout that does not check out returns an
        ''' error-only object rather than throwing.
        ''' </summary>
        Public Shared Function Parse(ByVal oBuffer As ByteBuffer, ByVal oNewTagType As System.Type) As UM800L.ReplyWithTagInfoBuffer
            Dim oMemBuffer As UM800L.ReplyWithTagInfoBuffer = Nothing
            Dim eErrorCode As UM800L.UM800LErrorCode = UM800L.UM800LErrorCode.PARAMETER
            Dim oTag As TagInfo = Nothing

            Dim bBuffer As Byte()
            Dim iSize As Integer
            Dim iPayloadSize As Integer
            Dim iDataOffset As Integer
            Dim bCMD4 As Byte
            Dim bTagSize As Byte
            Dim eLengthType As ReplyLengthTypeConstants

            Dim bTagDatas As Byte()

            Dim iBitLength As Integer
            Dim iBitCount As Integer


            If Not oBuffer Is Nothing Then
                bBuffer = oBuffer.Buffer
                iSize = oBuffer.GetSize()
                ' The last two bytes of a frame longer than two bytes are excluded from every
                ' payload bound below. Shorter frames use their full size.
                If 2 < iSize Then
                    iPayloadSize = iSize - 2
                Else
                    iPayloadSize = iSize
                End If

                eErrorCode = UM800LErrorCode.SUCCESS

                bCMD4 = bBuffer(1)
                ' Data fields begin at index 3 whatever the command byte is.
                iDataOffset = 3

                ' Only for command byte 21 is the byte at index 3 read as an error code. Parsing
                ' then carries on with the tag, so an error reply can still return a tag and data.
                If (bCMD4 = 21) Then
                    'The response of [T], [TS], [ST], [N] has an error port at CMD5 
                    If (iDataOffset < iPayloadSize) Then
                        eErrorCode = CType(bBuffer(iDataOffset), UM800LErrorCode)
                        iDataOffset += 1
                    Else
                        eErrorCode = UM800LErrorCode.GNETPLUS_LOSTBYTE
                    End If

                End If

                If (iDataOffset < iPayloadSize) Then

                    bTagSize = bBuffer(iDataOffset)
                    iDataOffset += 1
                    ' A zero tag length means no tag and no tag bytes. A tag that would run past
                    ' the payload is not parsed, but the offset still moves past it, so the data
                    ' check below goes negative and the data is dropped.
                    If (bTagSize > 0) Then
                        If (iDataOffset + bTagSize <= iPayloadSize) Then
                            ReDim bTagDatas(0 To bTagSize - 1)
                            Array.Copy(bBuffer, iDataOffset, bTagDatas, 0, bTagSize)
                            ' TagInfo.Parse receives a private copy of just the tag bytes along
                            ' with the caller's requested tag type.
                            oTag = TagInfo.Parse(bTagDatas, oNewTagType)
                        End If
                        iDataOffset += bTagSize
                    End If

                    iBitLength = iPayloadSize - iDataOffset
                    If 0 < iBitLength Then
                        ' A first data byte equal to the number of bytes left, that byte included,
                        ' is taken as a byte-length prefix. Example: 4 bytes left starting with
                        ' 04h leaves 3 data bytes typed ByteLength.
                        If bBuffer(iDataOffset) = iBitLength Then
                            iDataOffset += 1
                            iBitLength -= 1

                            ' When the prefix is the only byte left, the length type is not set
                            ' and keeps its default value.
                            If 0 < iBitLength Then eLengthType = ReplyLengthTypeConstants.ByteLength

                        ElseIf (2 <= iBitLength) Then
                            ' Otherwise the first two bytes are a big-endian bit count, and the
                            ' rest must hold exactly the number of bytes that count rounds up to.
                            ' Example: 00h 0Ch means 12 bits, so (12 + 7) >> 3 = 2 bytes must
                            ' follow.
                            iBitCount = (CInt(bBuffer(iDataOffset)) << 8) Or bBuffer(iDataOffset + 1)
                            iDataOffset += 2

                            iBitLength = iPayloadSize - iDataOffset
                            If iBitLength <> ((iBitCount + 7) >> 3) Then
                                ' -1 marks a size mismatch, so the data is discarded and only the
                                ' error code is kept.
                                iBitLength = -1
                            Else
                                eLengthType = ReplyLengthTypeConstants.BitLength
                            End If
                        End If
                    End If

                    ' Reached with zero or more data bytes. Zero bytes still produces a result
                    ' carrying the tag and error code, just with nothing appended.
                    If Not 0 > iBitLength Then
                        oMemBuffer = New UM800L.ReplyWithTagInfoBuffer(eErrorCode, oTag, eLengthType)
                        If 0 < iBitLength Then oMemBuffer.Append(bBuffer, iDataOffset, iBitLength)
                    ElseIf (eErrorCode = UM800LErrorCode.SUCCESS) Then
                        eErrorCode = UM800LErrorCode.GNETPLUS_LOSTBYTE
                    End If

                ElseIf (iDataOffset > iPayloadSize) Then
                    'The command {[N]} always has at least CMD5 or [TagSize] parameters
                    eErrorCode = UM800LErrorCode.GNETPLUS_LOSTBYTE
                End If
            End If

            ' Every failure path falls back to the error-only object. Its code is PARAMETER for a
            ' Nothing buffer, LOSTBYTE when the offset ran past the payload or the data layout did
            ' not check out without an error code already read, and otherwise whatever code was
            ' read so far.
            If (oMemBuffer Is Nothing) Then
                oMemBuffer = New UM800L.ReplyWithTagInfoBuffer(eErrorCode)
            End If

            Return oMemBuffer
        End Function

    End Class


#End Region

#Region "Device Information Command Classes"

    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("Mode: {Mode}, TagEventType: {TagEventType}")> _
    Friend Class ActiveModeSettings
        ''' <summary>
        ''' Always Command or Auto after construction, because any other value passed in is turned
        ''' into Auto.
        ''' </summary>
        Public ReadOnly Mode As UM800L.ActiveMode
        Public ReadOnly TagEventType As UM800L.TagEventTypeConstants

        '[02h] + TagEventType
        Public Sub New(ByVal iMode As UM800L.ActiveMode, ByVal iTagEventType As UM800L.TagEventTypeConstants)
            ' Normalises the mode so that only Command and Auto can be stored.
            If (iMode <> UM800L.ActiveMode.Command) Then
                iMode = UM800L.ActiveMode.Auto
            End If

            Dim iTagEventTypeValue As Integer = CInt(iTagEventType)
            ' An event type that cannot fit in one byte is stored as Unsupported, which later also
            ' drops the second byte from ToBytes.
            If (iTagEventTypeValue < &H0 OrElse iTagEventTypeValue > &HFF) Then
                iTagEventType = UM800L.TagEventTypeConstants.Unsupported
            End If

            Me.Mode = iMode
            Me.TagEventType = iTagEventType
        End Sub

        '[01h]
        Public Sub New(ByVal iMode As UM800L.ActiveMode)
            Me.New(iMode, UM800L.TagEventTypeConstants.Unsupported)
        End Sub

        Public ReadOnly Property IsTagEventTypeSupported() As Boolean
            Get
                Return (Me.TagEventType <> UM800L.TagEventTypeConstants.Unsupported)
            End Get
        End Property

        ''' <summary>
        ''' Encodes the settings as the mode byte, followed by the event type byte only when the
        ''' event type is supported. Example: Auto with Unsupported gives one byte; with a supported
        ''' type it gives two.
        ''' </summary>
        Public Function ToBytes() As Byte()
            Dim bDatas As Byte()
            Dim iByteSize As Integer = 1

            If (Me.TagEventType <> UM800L.TagEventTypeConstants.Unsupported) Then
                iByteSize = 2
            End If

            ReDim bDatas(0 To iByteSize - 1)
            bDatas(0) = CByte(Me.Mode)
            If (iByteSize >= 2) Then
                bDatas(1) = CByte(Me.TagEventType)
            End If

            Return bDatas
        End Function

    End Class

    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("FrequencyKHz: {FrequencyKHz}, ReflectPower: {ReflectPower}, I: {Inphase}, Q: {Quadrature}, G: {GValue}, Angle: {Angle}")> _
    Friend Class ReflectPowerInfo
        ''' <summary>
        ''' Raw measurement as given; FrequencyMHz derives the megahertz value from it.
        ''' </summary>
        Public ReadOnly FrequencyKHz As Integer
        Public ReadOnly Inphase As Integer
        Public ReadOnly Quadrature As Integer
        Public ReadOnly GValue As Integer

        ''' <summary>
        ''' Reflected power in the 20·log10 scale computed in the constructor, relative to GValue.
        ''' </summary>
        Public ReadOnly ReflectPower As Double
        ''' <summary>
        ''' Phase angle in degrees, always in the range 0 up to but not including 360.
        ''' </summary>
        Public ReadOnly Angle As Double

        Private Const Math_PI2 As Double = Math.PI * 2.0

        ''' <summary>
        ''' The reflected-power band depends on GValue. GValue up to 17 uses -35..3, up to 71 uses
        ''' -28..13, and anything larger uses -45..21.
        ''' </summary>
        Private Const GVALUE_129_REFLECT_POWER_MINIMUM As Integer = -45
        Private Const GVALUE_129_REFLECT_POWER_MAXIMUM As Integer = 21

        Private Const GVALUE_71_REFLECT_POWER_MINIMUM As Integer = -28
        Private Const GVALUE_71_REFLECT_POWER_MAXIMUM As Integer = 13

        Private Const GVALUE_17_REFLECT_POWER_MINIMUM As Integer = -35
        Private Const GVALUE_17_REFLECT_POWER_MAXIMUM As Integer = 3

        Private Shared Function GetGValueReflectedPowerMinimum(ByVal iGValue As Integer) As Integer
            Dim iMinSquare As Integer

            iMinSquare = ReflectPowerInfo.GVALUE_129_REFLECT_POWER_MINIMUM
            If (iGValue <= 17) Then
                iMinSquare = ReflectPowerInfo.GVALUE_17_REFLECT_POWER_MINIMUM
            ElseIf (iGValue <= 71) Then
                iMinSquare = ReflectPowerInfo.GVALUE_71_REFLECT_POWER_MINIMUM
            End If
            Return iMinSquare
        End Function

        ''' <summary>
        ''' Picks the band's upper bound using the same GValue thresholds as the minimum.
        ''' </summary>
        Private Shared Function GetGValueReflectedPowerMaximum(ByVal iGValue As Integer) As Integer
            Dim iMinSquare As Integer

            iMinSquare = ReflectPowerInfo.GVALUE_129_REFLECT_POWER_MAXIMUM
            If (iGValue <= 17) Then
                iMinSquare = ReflectPowerInfo.GVALUE_17_REFLECT_POWER_MAXIMUM
            ElseIf (iGValue <= 71) Then
                iMinSquare = ReflectPowerInfo.GVALUE_71_REFLECT_POWER_MAXIMUM
            End If
            Return iMinSquare
        End Function

        Public Sub New(ByVal iFrequencyKHz As Integer, ByVal iInphase As Integer, ByVal iQuadrature As Integer, ByVal iGValue As Integer)
            Dim dblPower As Double
            Dim dbAngle As Double

            Me.FrequencyKHz = iFrequencyKHz
            Me.Inphase = iInphase
            Me.Quadrature = iQuadrature
            Me.GValue = iGValue

            ' The squared magnitude is computed in Integer arithmetic before the conversion to
            ' Double.
            dblPower = CDbl(iInphase * iInphase + iQuadrature * iQuadrature)
            ' Example: I = 30, Q = 40, G = 5 gives sqrt(2500) = 50, 50 / 5 = 10, and 20 × 1 = 20.
            ' With I = 3, Q = 4, G = 5 the ratio is 1, giving 0.
            If (dblPower <> 0.0) Then
                '20 * log10( sqrt( [I*I + Q*Q] ) / G )
                dblPower = CDbl(20 * Math.Log10(Math.Sqrt(dblPower) / iGValue))
            Else
                'log10(+O) = -Inf
                dblPower = CDbl(GetGValueReflectedPowerMinimum(iGValue))
            End If
            ' A zero magnitude stores the band minimum instead, so ReflectPower is never negative
            ' infinity from a zero signal.
            Me.ReflectPower = dblPower

            '(Atan2( I & Q ) < 0) ? [Atan2( I & Q ) + [PI * 2]] : [Atan2( I & Q )]
            dbAngle = Math.Atan2(iInphase, iQuadrature)
            ' Atan2 returns -π..π; negative results are shifted up by 2π so the angle is never
            ' negative. Example: I = -1, Q = 0 gives -π/2, then 3π/2, which is 270 degrees. I = 1,
            ' Q = 0 gives 90.
            If (dbAngle < 0.0) Then
                dbAngle += ReflectPowerInfo.Math_PI2
            End If

            '([Radian] / [PI * 2]) * 360
            Me.Angle = (dbAngle / ReflectPowerInfo.Math_PI2 * 360.0)
        End Sub

        ''' <summary>
        ''' Example: 915250 kHz reads as 915.25.
        ''' </summary>
        Public ReadOnly Property FrequencyMHz() As Double
            Get
                Return (Me.FrequencyKHz / 1000.0)
            End Get
        End Property

        ''' <summary>
        ''' Bounds of the band selected by this reading's GValue, for scaling ReflectPower.
        ''' </summary>
        Public ReadOnly Property ReflectedPowerMinimum() As Integer
            Get
                Return ReflectPowerInfo.GetGValueReflectedPowerMinimum(Me.GValue)
            End Get
        End Property

        Public ReadOnly Property ReflectedPowerMaximum() As Integer
            Get
                Return ReflectPowerInfo.GetGValueReflectedPowerMaximum(Me.GValue)
            End Get
        End Property

    End Class

#End Region

#Region "GPIO Command classes"

    ''' <summary>
    ''' One pin's configuration, kept both as separate fields and as the packed Config byte: bit 7
    ''' is the circuit option, bits 1 to 6 the feature and bit 0 the normal level.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("PinNo: {PinNo}, {CircuitOption}, {Level}, {Feature}")> _
    Friend Class GPIOConfigItem
        Public Const DISABLE_CONFIG As Byte = &HFF

        Public ReadOnly PinNo As UM800L.GPIOPinNoConstants
        Public ReadOnly NormalLevel As UM800L.GPIOStatusConstants
        Public ReadOnly Feature As UM800L.GPIOFeatureConstants

        Public ReadOnly CircuitOption As UM800L.GPIOCircuitOptionConstants
        Public ReadOnly Config As Byte

        Public Sub New(ByVal bPinNo As UM800L.GPIOPinNoConstants, ByVal bNormalLevel As UM800L.GPIOStatusConstants, ByVal bFeature As UM800L.GPIOFeatureConstants, ByVal bCircuitOption As UM800L.GPIOCircuitOptionConstants)
            Me.PinNo = bPinNo
            Me.NormalLevel = bNormalLevel
            Me.Feature = bFeature
            Me.CircuitOption = bCircuitOption
            ' Each part is masked before shifting, so an oversized value cannot spill into its
            ' neighbours. Example: circuit 1, feature 5, level 1 gives 80h | 0Ah | 01h = 8Bh.
            Me.Config = CByte(((CByte(bCircuitOption) And &H1) << 7) Or ((CByte(bFeature) And &H3F) << 1) Or (CByte(bNormalLevel) And &H1))
        End Sub

        Public Sub New(ByVal bPinNo As UM800L.GPIOPinNoConstants, ByVal bDirection As UM800L.GPIODirectionConstants)
            ' Builds a plain input or output pin through the packing constructor. The normal level
            ' is 1 and the feature is 3Dh plus the direction's low bit. An Input direction gets
            ' InputPullUp and any other direction gets InputFloating.
            Me.New(bPinNo, CByte(1), CByte((&H3D + (CByte(bDirection) And &H1))), CByte(IIf(bDirection = UM800L.GPIODirectionConstants.Input, UM800L.GPIOCircuitOptionConstants.InputPullUp, UM800L.GPIOCircuitOptionConstants.InputFloating)))
        End Sub

        ''' <summary>
        ''' Inverse of the packing constructor. Config keeps the byte exactly as given, and since
        ''' all eight bits are split into fields, re-packing them yields the same byte.
        ''' </summary>
        Public Sub New(ByVal bPinNo As UM800L.GPIOPinNoConstants, ByVal bConfig As Byte)
            Me.PinNo = bPinNo
            '[Bit0]
            Me.NormalLevel = CByte((bConfig And &H1))
            '[Bit 1 ~ 6]
            Me.Feature = CByte(((bConfig >> 1) And &H3F))
            '[Bit7]
            Me.CircuitOption = CByte(((bConfig >> 7) And &H1))

            Me.Config = bConfig
        End Sub

    End Class

    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("Count: {Count}, Config: {Description}")> _
    Friend Class GPIOConfigList
        Inherits List(Of UM800L.GPIOConfigItem)

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Returns a copy of the items as an array, or Nothing when the list is empty.
        ''' </summary>
        Public ReadOnly Property Item() As UM800L.GPIOConfigItem()
            Get
                Dim oResult As UM800L.GPIOConfigItem() = Nothing

                Dim iCount As Integer = Me.Count
                If (iCount > 0) Then
                    ReDim oResult(0 To iCount - 1)
                    Me.CopyTo(oResult)
                End If
                Return oResult
            End Get
        End Property

        Public ReadOnly Property Description() As Object
            Get
                Dim szResult As String = Nothing

                Dim eGPIODirection As UM800L.GPIODirectionConstants

                Dim szFeatureType As String
                Dim szDirection As String

                Dim iCount As Integer
                Dim i As Integer

                iCount = Me.Count - 1
                For i = 0 To iCount
                    With MyBase.Item(i)
                        eGPIODirection = UM800L.GPIODirectionConstants.Output
                        ' An entry counts as input when its feature is GPIOInput, IRSensor or a
                        ' numeric value from 19 to 23. Every other feature is treated as output.
                        Select Case .Feature
                            Case UM800L.GPIOFeatureConstants.GPIOInput, UM800L.GPIOFeatureConstants.IRSensor
                                eGPIODirection = UM800L.GPIODirectionConstants.Input
                            Case Else
                                If (CByte(.Feature) >= 19 AndAlso CByte(.Feature) <= 23) Then
                                    eGPIODirection = UM800L.GPIODirectionConstants.Input
                                End If
                        End Select

                        If (eGPIODirection = UM800L.GPIODirectionConstants.Input) Then
                            szDirection = "I"
                            ' For inputs the circuit option is tested numerically: 0 gives FL and
                            ' any other value gives PU. Outputs instead give OD for InputPullUp
                            ' and PP otherwise.
                            Select Case CByte(.CircuitOption)
                                Case 0
                                    szFeatureType = "FL"
                                Case Else
                                    szFeatureType = "PU"
                            End Select
                        Else
                            szDirection = "O"
                            Select Case .CircuitOption
                                Case UM800L.GPIOCircuitOptionConstants.InputPullUp
                                    szFeatureType = "OD"
                                Case Else
                                    szFeatureType = "PP"
                            End Select
                        End If

                        szDirection &= Format(i, "00")

                        If (.NormalLevel = UM800L.GPIOStatusConstants.High) Then
                            szDirection &= "H"
                        Else
                            szDirection &= "L"
                        End If
                        szDirection &= Format(CInt(CByte(.Feature)), "00")

                        szResult &= ("," & szDirection & szFeatureType)

                    End With
                Next i

                ' Every token was added with a leading comma, so the first character is cut to
                ' remove the extra one.
                szResult = Mid(szResult, 2)

                Return szResult
            End Get
        End Property

    End Class


    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("PinNo: {PinNo}, {Status}")> _
    Friend Class GPIOStatus
        Public ReadOnly PinNo As UM800L.GPIOPinNoConstants
        Public ReadOnly Status As UM800L.GPIOStatusConstants

        Public Sub New(ByVal bPinNo As UM800L.GPIOPinNoConstants, ByVal bLevel As UM800L.GPIOStatusConstants)
            Me.PinNo = bPinNo
            Me.Status = bLevel
        End Sub
    End Class


    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("Count: {Count}, Status: {AllStatus}({AllStatusBits}b)")> _
    Friend Class GPIOStatusList
        Inherits List(Of UM800L.GPIOStatus)

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Expands a bit mask into exactly 16 entries, where pin i gets bit i. Example: 9 makes
        ''' pins 0 and 3 High-bit and the rest 0.
        ''' </summary>
        Public Sub New(ByVal iAllStatus As Integer)
            Dim i As Integer

            For i = 0 To &H10 - 1
                Me.Add(New UM800L.GPIOStatus(CByte(i), CByte(((iAllStatus >> i) And &H1))))
            Next i
        End Sub

        Public ReadOnly Property Item() As UM800L.GPIOStatus()
            Get
                Dim oResult As UM800L.GPIOStatus()

                ' On an empty list the bounds 0 To -1 give a zero-length array, not Nothing.
                ReDim oResult(0 To Me.Count - 1)
                Me.CopyTo(oResult, 0)

                Return oResult
            End Get
        End Property

        ''' <summary>
        ''' Packs the statuses back into a mask by shifting each Status value by its PinNo. Status
        ''' values are assumed to be 0 or 1, since larger values would set neighbouring bits.
        ''' </summary>
        Public ReadOnly Property AllStatus() As Integer
            Get
                Dim iAllStatus As Integer = Nothing
                Dim iCount As Integer
                Dim i As Integer

                iCount = Me.Count - 1
                For i = 0 To iCount
                    With MyBase.Item(i)
                        iAllStatus = (iAllStatus Or (CInt(.Status) << CInt(.PinNo)))
                    End With
                Next i
                Return iAllStatus
            End Get
        End Property

        ''' <summary>
        ''' Renders the low 16 bits of AllStatus with bit 15 first. Example: 9 gives
        ''' "0000000000001001"; higher pins are not shown.
        ''' </summary>
        Public ReadOnly Property AllStatusBits() As String
            Get
                Dim iAllStatus As Integer
                Dim szStatus As String
                Dim i As Integer

                iAllStatus = Me.AllStatus
                szStatus = ""

                For i = 0 To &H10 - 1
                    szStatus = CStr((iAllStatus And &H1)) & szStatus
                    iAllStatus = iAllStatus >> 1
                Next i

                Return szStatus
            End Get
        End Property

        ''' <summary>
        ''' Statuses in list order, one per entry, which matches pin order only when the list was
        ''' built from a mask.
        ''' </summary>
        Public ReadOnly Property Status() As UM800L.GPIOStatusConstants()
            Get
                Dim eAllStatus(0 To Me.Count - 1) As UM800L.GPIOStatusConstants
                Dim iCount As Integer
                Dim i As Integer

                iCount = Me.Count - 1
                For i = 0 To iCount
                    eAllStatus(i) = MyBase.Item(i).Status
                Next i

                Return eAllStatus
            End Get
        End Property

        ''' <summary>
        ''' Scans every entry, so if a pin appears twice the last match wins. A pin with no entry
        ''' reads as High.
        ''' </summary>
        Public ReadOnly Property Status(ByVal bPinNo As UM800L.GPIOPinNoConstants) As UM800L.GPIOStatusConstants
            Get
                Dim eAllStatus As UM800L.GPIOStatusConstants = UM800L.GPIOStatusConstants.High
                Dim iCount As Integer
                Dim i As Integer

                iCount = Me.Count - 1
                For i = 0 To iCount
                    With MyBase.Item(i)
                        If (.PinNo = bPinNo) Then
                            eAllStatus = .Status
                        End If
                    End With
                Next i
                Return eAllStatus
            End Get
        End Property

    End Class


    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("PinNo: {PinNo}, {Action}")> _
    Friend Class GPIOAction
        Public ReadOnly PinNo As UM800L.GPIOPinNoConstants
        Public ReadOnly Action As UM800L.GPIOActionConstants

        Public Sub New(ByVal bPinNo As UM800L.GPIOPinNoConstants, ByVal bAction As UM800L.GPIOActionConstants)
            Me.PinNo = bPinNo
            Me.Action = bAction
        End Sub

    End Class

    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("PinNo: {PinNo}, {NormalLevel}, {Action}, {Timeout}")> _
    Friend Class GPIOTimeoutAction
        Inherits UM800L.GPIOAction

        ''' <summary>
        ''' Timeout and NormalLevel are stored as given; the shorter constructors use 0 for both.
        ''' </summary>
        Public ReadOnly Timeout As Integer
        Public ReadOnly NormalLevel As UM800L.GPIOStatusConstants

        Public Sub New(ByVal bPinNo As UM800L.GPIOPinNoConstants, ByVal bNormalLevel As UM800L.GPIOStatusConstants, ByVal bAction As UM800L.GPIOActionConstants, ByVal iTimeout As Integer)
            MyBase.New(bPinNo, bAction)
            Me.NormalLevel = bNormalLevel
            Me.Timeout = iTimeout
        End Sub

        Public Sub New(ByVal bPinNo As UM800L.GPIOPinNoConstants, ByVal bAction As UM800L.GPIOActionConstants, ByVal iTimeout As Integer)
            ' Uses 0 as the normal level, as does the overload without a timeout.
            Me.New(bPinNo, CByte(0), bAction, iTimeout)
        End Sub

        Public Sub New(ByVal bPinNo As UM800L.GPIOPinNoConstants, ByVal bAction As UM800L.GPIOActionConstants)
            Me.New(bPinNo, CByte(0), bAction, 0)
        End Sub

    End Class

#End Region

#Region "Trigger Command classes"

    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("Trigger: {TriggerID}, Mask: {SourceMask}")> _
    Friend Class TriggerSourceConfigInfo
        Public ReadOnly TriggerID As UM800L.TriggerIDConstants
        Public ReadOnly SourceMask As Integer

        ''' <summary>
        ''' SourceMask holds one bit per trigger source, at the position given by that source's
        ''' numeric ID.
        ''' </summary>
        Public Sub New(ByVal bTriggerID As UM800L.TriggerIDConstants, ByVal iSourceMask As Integer)
            Me.TriggerID = bTriggerID
            Me.SourceMask = iSourceMask
        End Sub

        ''' <summary>
        ''' Example: a source ID of 2 tests mask bit 4; any mask with that bit set reports the
        ''' source as able to trigger.
        ''' </summary>
        Private ReadOnly Property IsTrigger(ByVal bTriggerSource As UM800L.TriggerSourceIDConstants) As Boolean
            Get
                Return ((Me.SourceMask And (1 << CByte(bTriggerSource))) <> 0)
            End Get
        End Property

        Public ReadOnly Property IsCommandToTrigger() As Boolean
            Get
                Return Me.IsTrigger(UM800L.TriggerSourceIDConstants.Command)
            End Get
        End Property

        Public ReadOnly Property IsTriggerPinToTrigger() As Boolean
            Get
                Return Me.IsTrigger(UM800L.TriggerSourceIDConstants.TriggerPin)
            End Get
        End Property

        Public ReadOnly Property IsCoverSensorToTrigger() As Boolean
            Get
                Return Me.IsTrigger(UM800L.TriggerSourceIDConstants.CoverSensor)
            End Get
        End Property

    End Class

    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("Trigger: {TriggerID}, Action: {Action}")> _
    Friend Class TriggerAction
        Public ReadOnly TriggerID As UM800L.TriggerIDConstants
        Public ReadOnly Action As UM800L.TriggerActionConstants

        Public Sub New(ByVal bTriggerID As UM800L.TriggerIDConstants, ByVal bTriggerAction As UM800L.TriggerActionConstants)
            Me.TriggerID = bTriggerID
            Me.Action = bTriggerAction
        End Sub
    End Class

    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("Status: {Status}, TriggerA: {TriggerA}, TriggerB: {TriggerB}")> _
    Friend Class TriggerStatus
        ''' <summary>
        ''' Bit n of Status holds the state of trigger n, for n from 0 to 15.
        ''' </summary>
        Public ReadOnly Status As Integer

        Public Sub New(ByVal iStatus As Integer)
            Me.Status = iStatus
        End Sub

        ''' <summary>
        ''' The selected bit, 0 or 1, is used directly as the action value. IDs outside 0 to 15 read
        ''' as Clear without touching Status.
        ''' </summary>
        Public ReadOnly Property Triggers(ByVal iTriggerID As UM800L.TriggerIDConstants) As UM800L.TriggerActionConstants
            Get
                Dim eTriggerAction As UM800L.TriggerActionConstants
                Dim iTriggerNo As Integer

                iTriggerNo = CInt(iTriggerID)

                eTriggerAction = UM800L.TriggerActionConstants.Clear
                Select Case iTriggerNo
                    Case 0 To 15
                        eTriggerAction = CByte(((Me.Status >> iTriggerNo) And &H1))
                End Select

                Return eTriggerAction
            End Get
        End Property

        Public ReadOnly Property TriggerA() As UM800L.TriggerActionConstants
            Get
                Return Me.Triggers(UM800L.TriggerIDConstants.TriggerA)
            End Get
        End Property

        Public ReadOnly Property TriggerB() As UM800L.TriggerActionConstants
            Get
                Return Me.Triggers(UM800L.TriggerIDConstants.TriggerB)
            End Get
        End Property

    End Class

#End Region

#Region "Tag Data Command Classes"

    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("Current: {CurrentAntenna}, MaxAntennas: {MaxAntennas}")> _
    Friend Class AntennaInfo
        ''' <summary>
        ''' Both values are stored as given, with no range check between them.
        ''' </summary>
        Public ReadOnly CurrentAntenna As Integer
        Public ReadOnly MaxAntennas As Integer

        Public Sub New(ByVal iCurrentAntenna As Integer, ByVal iMaxAntennas As Integer)
            Me.CurrentAntenna = iCurrentAntenna
            Me.MaxAntennas = iMaxAntennas
        End Sub
    End Class

    ''' <summary>
    ''' Either a failure carrying only an error code, or a success carrying the data and TID; the
    ''' success constructor always sets SUCCESS.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("ErrorCode: {ErrorCode}, TID: {TID}, Data: {Datas}")> _
    Friend Class TagDataResult
        Public ReadOnly ErrorCode As UM800L.UM800LErrorCode
        Public ReadOnly Datas As Byte()
        Public ReadOnly TID As String

        Public Sub New(ByVal iErrorCode As UM800L.UM800LErrorCode)
            Me.ErrorCode = iErrorCode
            Me.Datas = Nothing
            Me.TID = Nothing
        End Sub

        Public Sub New(ByVal bDatas As Byte(), ByVal szTID As String)
            Me.ErrorCode = UM800L.UM800LErrorCode.SUCCESS
            Me.Datas = bDatas
            Me.TID = szTID
        End Sub

        ''' <summary>
        ''' Decodes with the system's default ANSI code page, so the same bytes can read differently
        ''' on machines with different settings. Returns Nothing when there is no data.
        ''' </summary>
        Public ReadOnly Property DataText() As String
            Get
                Dim szResult As String = Nothing

                If Not (Me.Datas Is Nothing) Then
                    szResult = System.Text.Encoding.Default.GetString(Me.Datas)
                End If

                Return szResult
            End Get
        End Property

        ''' <summary>
        ''' Uppercase hex with the dashes removed. Example: 0Ah, FFh gives "0AFF"; returns Nothing
        ''' when there is no data.
        ''' </summary>
        Public ReadOnly Property DataHex() As String
            Get
                Dim szResult As String = Nothing

                If Not (Me.Datas Is Nothing) Then
                    szResult = System.BitConverter.ToString(Me.Datas).Replace("-", "")
                End If

                Return szResult
            End Get
        End Property

        Public ReadOnly Property IsSuccess() As Boolean
            Get
                Return (Me.ErrorCode = UM800L.UM800LErrorCode.SUCCESS)
            End Get
        End Property

    End Class

    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("ErrorCode: {ErrorCode}, Type: {DataType}, Header: {Header}, TID: {TID}, Data: {Datas}")> _
    Friend Class TagDataWithHeaderResult
        Inherits UM800L.TagDataResult
        ''' <summary>
        ''' Header value meaning no header; IsWithHeader treats any value of 0 or more as a real
        ''' header.
        ''' </summary>
        Public Const WithoutHeader As Integer = -1

        Public ReadOnly DataType As UM800L.TagDataTypeConstants
        Public ReadOnly Header As Integer
        Public ReadOnly ExpandedDatas As Byte()

        ''' <summary>
        ''' Failure form: no data or TID, and the header set to WithoutHeader.
        ''' </summary>
        Public Sub New(ByVal bDataType As UM800L.TagDataTypeConstants, ByVal iErrorCode As UM800L.UM800LErrorCode)
            MyBase.New(iErrorCode)
            Me.DataType = bDataType
            Me.Header = UM800L.TagDataWithHeaderResult.WithoutHeader
            Me.ExpandedDatas = Nothing
        End Sub

        ''' <summary>
        ''' Success form; ErrorCode is fixed to SUCCESS by the base constructor.
        ''' </summary>
        Public Sub New(ByVal bDataType As UM800L.TagDataTypeConstants, ByVal iHeader As Integer, ByVal bDatas As Byte(), ByVal bExpandedDatas As Byte(), ByVal szTID As String)
            MyBase.New(bDatas, szTID)

            Me.DataType = bDataType
            Me.Header = iHeader
            Me.ExpandedDatas = bExpandedDatas
        End Sub

        Public ReadOnly Property IsWithHeader() As Boolean
            Get
                Return (Me.Header >= 0)
            End Get
        End Property

    End Class

    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("DataIndex: {DataIndex}, Crypto:{CryptoType}")> _
    Friend Class DeviceData
        ''' <summary>
        ''' Stored from a Byte parameter, so it is always between 0 and 255.
        ''' </summary>
        Public ReadOnly DataIndex As Integer
        Public ReadOnly CryptoType As UM800L.DeviceDataEncryptionTypeConstants
        Public ReadOnly Datas As Byte()

        Public Sub New(ByVal bDataIndex As Byte, ByVal bCryptoType As UM800L.DeviceDataEncryptionTypeConstants)
            Me.DataIndex = bDataIndex
            Me.CryptoType = bCryptoType
            Me.Datas = Nothing
        End Sub

        Public Sub New(ByVal bDataIndex As Byte, ByVal bCryptoType As UM800L.DeviceDataEncryptionTypeConstants, ByVal bDatas As Byte())
            Me.DataIndex = bDataIndex
            Me.CryptoType = bCryptoType
            Me.Datas = bDatas
        End Sub

        ''' <summary>
        ''' Converts the text with the class's TextToBytes before storing it.
        ''' </summary>
        Public Sub New(ByVal bDataIndex As Byte, ByVal bCryptoType As UM800L.DeviceDataEncryptionTypeConstants, ByVal szData As String)
            Me.New(bDataIndex, bCryptoType, UM800L.TextToBytes(szData))
        End Sub
    End Class

    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("Maximum: {Maximum}, Length: {Length}, CRC16: {CRC16}")> _
    Friend Class BlockBufferInfo
        ''' <summary>
        ''' Maximum and Length are counted in 16-bit words; the byte properties double them.
        ''' </summary>
        Public ReadOnly Maximum As Integer
        Public ReadOnly Length As Integer
        Public ReadOnly CRC16 As Integer

        Public Sub New(ByVal iMaximum As Integer, ByVal iLength As Integer, ByVal iCRC16 As Integer)
            Me.Maximum = iMaximum
            Me.Length = iLength
            Me.CRC16 = iCRC16
        End Sub

        ''' <summary>
        ''' Example: Maximum 32 means 32 words, or 64 bytes.
        ''' </summary>
        Public ReadOnly Property MaximumByteSize() As Integer
            Get
                Return (Me.Maximum << 1)
            End Get
        End Property

        Public ReadOnly Property MaximumWordSize() As Integer
            Get
                Return Me.Maximum
            End Get
        End Property

        Public ReadOnly Property ByteLength() As Integer
            Get
                Return (Me.Length << 1)
            End Get
        End Property

        Public ReadOnly Property WordLength() As Integer
            Get
                Return Me.Length
            End Get
        End Property

    End Class

    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("Error: {ErrorCode}, Maximum: {Maximum}, Length: {Length}, CRC16: {CRC16}")> _
    Friend Class BlockBufferResult
        Inherits UM800L.BlockBufferInfo
        Public ReadOnly ErrorCode As UM800L.UM800LErrorCode

        Public Sub New(ByVal iErrorCode As UM800L.UM800LErrorCode, ByVal iMaximum As Integer, ByVal iLength As Integer, ByVal iCRC16 As Integer)
            MyBase.New(iMaximum, iLength, iCRC16)
            Me.ErrorCode = iErrorCode
        End Sub

        Public Sub New(ByVal iErrorCode As UM800L.UM800LErrorCode)
            ' Failure form: every size and the CRC16 are -1, so the byte properties then read -2.
            Me.New(iErrorCode, -1, -1, -1)
        End Sub

        ''' <summary>
        ''' True only when ErrorCode is SUCCESS; the sizes are meaningful only in that case.
        ''' </summary>
        Public ReadOnly Property IsSuccess() As Boolean
            Get
                Dim bSuccess As Boolean = False

                If (Me.ErrorCode = UM800LErrorCode.SUCCESS) Then
                    bSuccess = True
                End If

                Return bSuccess
            End Get
        End Property

    End Class


    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("MemBank: {MemBank}, Start: {StartWordAddress}, Words: {WordLength}")> _
    Partial Friend Class BlockWriteBufferData
        Inherits Gen2.MemBankData

        Public ReadOnly BufferWordOffset As Integer

    End Class


#End Region

End Class
End Namespace
