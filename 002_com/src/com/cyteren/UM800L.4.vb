Imports System.ComponentModel
Imports System.Text
Imports com.cyteren.Gen2
Namespace com.cyteren
Partial Friend Class UM800L
    Inherits Component

#Region "Query functions"

#Region "Get Reply Value"

    ''' <summary>
    ''' These pass-throughs read the reply left by the most recent m_oGNetPlus query, whichever
    ''' method here sent it, so call them before another query goes out.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function GetReplyValue(ByRef Value As Integer) As Boolean
        Return m_oGNetPlus.GetReplyValue(Value)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function GetReplyValue(ByRef Value As String) As Boolean
        Return m_oGNetPlus.GetReplyValue(Value)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function GetReplyValueSize() As Integer
        Return m_oGNetPlus.GetReplyValueSize
    End Function
#End Region

#Region "Query BitWise&Gen2-Tags"

    ''' <summary>
    ''' Sends a command whose reply may come as several values. When the first parameter byte does
    ''' not have all of its low seven bits set, the reply must deliver a tag. If none is parsed, the
    ''' call returns False even when the transport succeeded. A reply value with ID 21 also ends the
    ''' scan with False. The reply values are walked in order, and only the first matching tag
    ''' record is parsed.
    ''' </summary>
    Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Params() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, Optional ByVal iMultiReplayTimeout As Integer = 1000) As Boolean
        With m_oGNetPlus
            Dim bIsSuccess As Boolean
            Dim bIsReplyNewTag As Boolean
            Dim iNumOfReplyValues As Integer
            Dim bReplyValue() As Byte
            Dim iID As Byte
            Dim i As Integer

            ' Example: Params(0) = &H01 gives 1 And 127 = 1, so a tag is expected. &H7F or &HFF
            ' gives 127, so no tag is expected. With Params = Nothing no tag is expected either.
            bIsReplyNewTag = False
            If Params IsNot Nothing AndAlso (Params(0) And 127) <> 127 Then
                m_oCurrentTag = Nothing
                bIsReplyNewTag = True
            End If
            ' The two zeros go in the timeout and resend positions. iMultiReplayTimeout (1000 by
            ' default) is passed on as the last argument.
            bIsSuccess = .QueryEx(bAddress, bFunction, Params, iLength, iOffset, 0, 0, iMultiReplayTimeout)
            If bIsSuccess Then
                iNumOfReplyValues = .GetReplyValuesCount
                For i = 0 To iNumOfReplyValues - 1
                    bReplyValue = Nothing
                    If .GetReplyValues(i, iID, bReplyValue, -1, 0) Then
                        ' Stopping at the first ID 21 value means later values in the same reply,
                        ' including a tag record, are never looked at.
                        If iID = 21 Then
                            bIsSuccess = False
                            Exit For
                        End If
                        ' A tag record is an ID 6 value of at least four bytes whose first byte is
                        ' &H81. Once one is parsed, bIsReplyNewTag turns False, so later ID 6
                        ' values are skipped and the success check after the loop passes.
                        If bIsReplyNewTag AndAlso iID = 6 Then
                            If bReplyValue IsNot Nothing AndAlso bReplyValue.Length >= 4 AndAlso _
                              bReplyValue(0) = &H81 Then
                                Dim bTagData() As Byte
                                Dim iLen As Integer
                                ' Example: a 12-byte value gives iLen = 9, so bytes 3..11 are
                                ' copied into bTagData and handed to TagInfo.Parse.
                                iLen = bReplyValue.Length - 3 'Length = -Flag + -TagCRC  = -3
                                ReDim bTagData(iLen - 1)
                                Array.Copy(bReplyValue, 3, bTagData, 0, iLen)
                                m_oCurrentTag = TagInfo.Parse(bTagData, m_oNewTagType)
                                bTagData = Nothing
                                bIsReplyNewTag = False
                            End If
                        End If
                    End If
                Next
            End If
            ' Still True here means a tag was expected but none was found, either because the
            ' query failed or because no value matched.
            If bIsReplyNewTag Then
                bIsSuccess = False
            End If
            Return bIsSuccess
        End With
    End Function
    ''' <summary>
    ''' The overloads below only package one parameter as a byte array. Numeric types go through
    ''' BitConverter in the host's byte order, so on a little-endian PC a Short of 1 becomes 01 00.
    ''' That makes Params(0) = 1, so a tag is then expected. Strings are encoded with
    ''' Encoding.Default, the system ANSI code page.
    ''' </summary>
    Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte) As Boolean
        Dim Params() As Byte = Nothing
        Return QueryExMultiReply(bAddress, bFunction, Params)
    End Function
    Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Byte) As Boolean
        Dim Params(0) As Byte
        Params(0) = Param
        Return QueryExMultiReply(bAddress, bFunction, Params)
    End Function
    Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Short) As Boolean
        Return QueryExMultiReply(bAddress, bFunction, BitConverter.GetBytes(Param))
    End Function
    Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Integer) As Boolean
        Return QueryExMultiReply(bAddress, bFunction, BitConverter.GetBytes(Param))
    End Function
    Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Long) As Boolean
        Return QueryExMultiReply(bAddress, bFunction, BitConverter.GetBytes(Param))
    End Function
    Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As String) As Boolean
        Return QueryExMultiReply(bAddress, bFunction, Encoding.Default.GetBytes(Param))
    End Function


    ''' <summary>
    ''' Same as the QueryExMultiReply overloads, addressed to m_oGNetPlus.CurrentAddress.
    ''' </summary>
    Private Function QueryMultiReply(ByVal bFunction As Byte) As Boolean
        Return QueryExMultiReply(m_oGNetPlus.CurrentAddress, bFunction)
    End Function
    Private Function QueryMultiReply(ByVal bFunction As Byte, ByVal Param As Byte) As Boolean
        Return QueryExMultiReply(m_oGNetPlus.CurrentAddress, bFunction, Param)
    End Function
    Private Function QueryMultiReply(ByVal bFunction As Byte, ByVal Param As Short) As Boolean
        Return QueryExMultiReply(m_oGNetPlus.CurrentAddress, bFunction, Param)
    End Function
    Private Function QueryMultiReply(ByVal bFunction As Byte, ByVal Param As Integer) As Boolean
        Return QueryExMultiReply(m_oGNetPlus.CurrentAddress, bFunction, Param)
    End Function
    Private Function QueryMultiReply(ByVal bFunction As Byte, ByVal Param As Long) As Boolean
        Return QueryExMultiReply(m_oGNetPlus.CurrentAddress, bFunction, Param)
    End Function
    Private Function QueryMultiReply(ByVal bFunction As Byte, ByVal Param As String) As Boolean
        Return QueryExMultiReply(m_oGNetPlus.CurrentAddress, bFunction, Param)
    End Function
    Private Function QueryMultiReply(ByVal bFunction As Byte, ByVal Params() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, Optional ByVal iMultiReplayTimeout As Integer = 1000) As Boolean
        Return QueryExMultiReply(m_oGNetPlus.CurrentAddress, bFunction, Params, iLength, iOffset, iMultiReplayTimeout)
    End Function

    ''' <summary>
    ''' Sends a tag command and splits the single reply value into a tag record and trailing data.
    ''' Layout from iIndex: a length byte, that many tag bytes, then either [count byte][data] where
    ''' the count includes itself, or [bit count high][bit count low][data]. The returned value is
    ''' only the QueryEx result. Parsing never changes it, so CurrentTag can be set even when the
    ''' query reported failure.
    ''' </summary>
    Public Function QueryExWithReplyEPC(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Params() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, Optional ByVal iTimeout As Integer = 0, Optional ByVal iReSendCmdTimeout As Integer = 0) As Boolean
        Dim bIsSuccess As Boolean
        With Me.m_oGNetPlus
            Dim iBits As Integer = 0
            Dim iIndex As Integer
            Dim iRead As Integer
            Dim bReplyValue() As Byte
            Dim oTagInfo As TagInfo

            m_oGNetPlusBitsReplyWithoutEPC.Clear()
            m_oGNetPlusBytesReplyWithoutEPC.Clear()
            m_oCurrentTag = Nothing
            bIsSuccess = .QueryEx(bAddress, bFunction, Params, iLength, iOffset, iTimeout, iReSendCmdTimeout, -1)
            iIndex = 0
            ' A failed query's reply is read with one leading byte skipped, so its length byte is
            ' taken from offset 1.
            If Not bIsSuccess Then
                iIndex = 1
            End If
            bReplyValue = Nothing
            Dim bReplyValueLen As Byte = 0
            oTagInfo = Nothing
            If .GetReplyValueSize > iIndex Then
                If .GetReplyValue(bReplyValue, -1, 0) Then
                    bReplyValueLen = bReplyValue(iIndex) 'tag struct. length
                    iIndex += 1
                    ' A length of 0 leaves oTagInfo as Nothing. A length running past the end of
                    ' the reply also skips parsing, and then iRead below turns negative, so
                    ' CurrentTag stays Nothing.
                    If 0 < bReplyValueLen Then
                        If Not (iIndex + bReplyValueLen > bReplyValue.Length) Then
                            Dim bTagData() As Byte
                            ReDim bTagData(bReplyValueLen - 1)
                            Array.Copy(bReplyValue, iIndex, bTagData, 0, bReplyValueLen)
                            oTagInfo = TagInfo.Parse(bTagData, m_oNewTagType)
                        End If
                    End If
                    iIndex += bReplyValueLen  'MyFlag and tag EPC together

                    iRead = bReplyValue.Length - iIndex

                    If 0 < iRead Then
                        ' Byte-count framing. Example: five bytes remain and the first is 5, so
                        ' the four bytes after it go to the bytes buffer. If it reads 5 with only
                        ' one byte left, nothing is appended.
                        If bReplyValue(iIndex) = iRead Then
                            iIndex += 1
                            iRead -= 1
                            If 0 < iRead Then
                                m_oGNetPlusBytesReplyWithoutEPC.Append(bReplyValue, iIndex, iRead)
                            End If
                        Else
                            ' Bit-count framing, big-endian. Example: 00 0C means 12 bits, and (12
                            ' + 7) >> 3 = 2, so exactly two data bytes must follow. Any other
                            ' count sets iRead to -1 and the parsed tag is dropped.
                            If 2 <= iRead Then
                                iBits = (CInt(bReplyValue(iIndex)) << 8) Or bReplyValue(iIndex + 1)
                                iIndex += 2
                                iRead = bReplyValue.Length - iIndex
                                If iRead = (iBits + 7) >> 3 Then
                                    m_oGNetPlusBitsReplyWithoutEPC.Append(bReplyValue, iIndex, iRead)
                                Else
                                    iRead = -1
                                End If
                            End If
                        End If
                    End If

                    ' A well-framed trailer, or no trailer at all (iRead = 0), keeps the tag. A
                    ' mismatched bit count or an overrun tag length leaves CurrentTag as Nothing.
                    If Not (0 > iRead) Then
                        m_oCurrentTag = oTagInfo
                    End If
                End If
            End If
        End With
        Return bIsSuccess
    End Function
    ''' <summary>
    ''' Uses the reader's current address and passes Params, iLength and iOffset through unchanged.
    ''' </summary>
    Public Function QueryWithReplyEPC(ByVal bFunction As Byte, ByVal Params() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, Optional ByVal iTimeout As Integer = 0, Optional ByVal iReSendCmdTimeout As Integer = 0) As Boolean
        Return QueryExWithReplyEPC(m_oGNetPlus.CurrentAddress, bFunction, Params, iLength, iOffset, iTimeout, iReSendCmdTimeout)
    End Function

#End Region

#End Region

#Region "Current Tag"

    ''' <summary>
    ''' Parses the first reply value of the last query into a ReplyWithTagInfoBuffer. Only a parsed
    ''' tag replaces m_oCurrentTag, so a reply without one keeps the previous CurrentTag. The buffer
    ''' is returned even when it holds no tag.
    ''' </summary>
    Private Function GetReplyWithTagInfo() As ReplyWithTagInfoBuffer
        Dim oBuffer As GNetBuffer
        Dim oReplyWithTagInfoBuffer As ReplyWithTagInfoBuffer

        oBuffer = m_oGNetPlus.GetReplyValues(0)
        oReplyWithTagInfoBuffer = ReplyWithTagInfoBuffer.Parse(oBuffer, m_oNewTagType)
        If oReplyWithTagInfoBuffer IsNot Nothing AndAlso oReplyWithTagInfoBuffer.Tag IsNot Nothing Then
            m_oCurrentTag = oReplyWithTagInfoBuffer.Tag
        End If
        Return oReplyWithTagInfoBuffer
    End Function
#End Region

#Region "Tag Info"

    ''' <summary>
    ''' Returns the field itself rather than a copy, so its contents change when the next
    ''' QueryExWithReplyEPC clears and refills it.
    ''' </summary>
    Friend Function GetReplyWithoutEPCValue() As ByteBuffer
        Return m_oGNetPlusBitsReplyWithoutEPC
    End Function

    ''' <summary>
    ''' Each of these overloads reads the bit-count framed data only. A result of 0 from CopyTo is
    ''' reported as False.
    ''' </summary>
    Public Function GetReplyWithoutEPCValue(ByRef Value As Byte) As Boolean
        Return (m_oGNetPlusBitsReplyWithoutEPC.CopyTo(Value) <> 0)
    End Function

    Public Function GetReplyWithoutEPCValue(ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Return (m_oGNetPlusBitsReplyWithoutEPC.CopyTo(Value, iOffset, iLength) <> 0)
    End Function
    Public Function GetReplyWithoutEPCValue(ByRef Value As Short) As Boolean
        Return (m_oGNetPlusBitsReplyWithoutEPC.CopyTo(Value) <> 0)
    End Function


    Public Function GetReplyWithoutEPCValue(ByRef Value As Integer) As Boolean
        Return (m_oGNetPlusBitsReplyWithoutEPC.CopyTo(Value) <> 0)
    End Function

    Public Function GetReplyWithoutEPCValue(ByRef Value As String) As Boolean
        Return (m_oGNetPlusBitsReplyWithoutEPC.CopyTo(Value) <> 0)
    End Function
    Public Function GetReplyWithoutEPCValueSize() As Integer
        Return m_oGNetPlusBitsReplyWithoutEPC.GetSize
    End Function
    ''' <summary>
    ''' Nothing when no tag is current. Otherwise the EPC part of the tag kept by the last
    ''' tag-reporting query.
    ''' </summary>
    Public ReadOnly Property CurrentEPC() As EPCInfo
        Get
            Dim oEPCInfo As EPCInfo = Nothing
            If m_oCurrentTag IsNot Nothing Then
                oEPCInfo = m_oCurrentTag.EPCInfo
            End If
            Return oEPCInfo
        End Get
    End Property
    Public ReadOnly Property CurrentTag() As TagInfo
        Get
            Return m_oCurrentTag
        End Get
    End Property

#End Region

#Region "Gen 2 Tag Operation"

    ''' <summary>
    ''' Builds the lock command: the header from MakePasswordWithXEPCHeader (iLen bytes), then one
    ''' [MemBank][LockAction] pair per entry, and sends it as function 97 through QueryWithReplyEPC.
    ''' An empty or Nothing LockInfos returns False without sending, because bIsSuccess starts
    ''' False. Example: with an n-byte header and three entries the buffer is n + 6 bytes.
    ''' </summary>
    Public Function LockTag(ByVal szAccessPassword As String, ByVal szEPC As String, ByVal ParamArray LockInfos() As LockTagInfo) As Boolean
        Dim bIsSuccess As Boolean
        Dim bPassword() As Byte = Nothing
        Dim iLen As Integer = 0

        If LockInfos IsNot Nothing AndAlso LockInfos.Length > 0 Then
            bIsSuccess = MakePasswordWithXEPCHeader(bPassword, iLen, szAccessPassword, szEPC, m_bXEPCExternFlag)
        End If
        If bIsSuccess Then
            Dim i As Integer
            Dim iLockedMemBanks As Integer = 0
            Dim iMask As Integer

            ReDim Preserve bPassword((LockInfos.Length << 1) + iLen - 1)
            For i = 0 To LockInfos.Length - 1
                With LockInfos(i)
                    ' Both values must be defined members of their enums. One invalid entry stops
                    ' the loop, and nothing is sent.
                    bIsSuccess = [Enum].IsDefined(GetType(LockMemBank), .MemBank)
                    If bIsSuccess Then
                        bIsSuccess = bIsSuccess And [Enum].IsDefined(GetType(LockAction), .LockAction)
                    End If
                End With
                If Not bIsSuccess Then
                    Exit For
                End If

                ' Each memory bank may be locked only once per command. Example: two entries for
                ' bank 2 both map to mask 4, so the second one fails the whole call before
                ' anything is sent.
                iMask = 1 << LockInfos(i).MemBank

                If (iLockedMemBanks And iMask) = 0 Then
                    bPassword(iLen) = LockInfos(i).MemBank
                    bPassword(iLen + 1) = LockInfos(i).LockAction
                    iLen += 2
                    iLockedMemBanks = iLockedMemBanks Or iMask
                Else
                    bIsSuccess = False
                    Exit For
                End If
            Next
            If bIsSuccess AndAlso bPassword.Length <> iLen Then
                ReDim Preserve bPassword(iLen - 1)
            End If
            If bIsSuccess Then
                bIsSuccess = QueryWithReplyEPC(97, bPassword)
            End If
        End If
        Return bIsSuccess
    End Function

    ''' <summary>
    ''' Targets the given tag through the EPC string that GetTagXEPC makes from it.
    ''' </summary>
    Public Function LockTag(ByVal szAccessPassword As String, ByVal oTag As TagInfo, ByVal ParamArray LockInfos() As LockTagInfo) As Boolean
        Return LockTag(szAccessPassword, GetTagXEPC(oTag), LockInfos)
    End Function

    Public Function LockTag(ByVal szAccessPassword As String, ByVal szEPC As String, ByVal LockInfoList As List(Of LockTagInfo)) As Boolean
        Return LockTag(szAccessPassword, szEPC, LockInfoList.ToArray)
    End Function

    Public Function LockTag(ByVal szAccessPassword As String, ByVal oTag As TagInfo, ByVal LockInfoList As List(Of LockTagInfo)) As Boolean
        Return LockTag(szAccessPassword, GetTagXEPC(oTag), LockInfoList.ToArray)
    End Function

    ''' <summary>
    ''' A Nothing list reaches the end of the function and returns False without a query. The
    ''' overload at the next list parameter behaves the same.
    ''' </summary>
    Public Function LockTag(ByVal AccessPassword As String, ByVal LockInfoList As List(Of LockTagInfo)) As Boolean
        If LockInfoList IsNot Nothing Then
            Return LockTag(AccessPassword, CStr(Nothing), LockInfoList.ToArray)
        End If
    End Function

    ''' <summary>
    ''' Passes Nothing for both the access password and the EPC. MakePasswordWithXEPCHeader decides
    ''' the header bytes used then.
    ''' </summary>
    Public Function LockTag(ByVal ParamArray LockInfos() As LockTagInfo) As Boolean
        Return LockTag(CStr(Nothing), CStr(Nothing), LockInfos)
    End Function

    Public Function LockTag(ByVal LockInfoList As List(Of LockTagInfo)) As Boolean
        If LockInfoList IsNot Nothing Then
            Return LockTag(CStr(Nothing), CStr(Nothing), LockInfoList.ToArray)
        End If
    End Function

    Public Function LockTag(ByVal AccessPassword As String, ByVal MemBank As LockMemBank, ByVal LockAction As LockAction) As Boolean
        Return LockTag(AccessPassword, CStr(Nothing), New LockTagInfo(MemBank, LockAction))
    End Function

    ''' <summary>
    ''' Uses a fixed access password string and no EPC.
    ''' </summary>
    Public Function KillTag(ByVal KillPassword As String) As Boolean
        Return KillTag("00000000", CStr(Nothing), KillPassword)
    End Function

    Public Function KillTag(ByVal AccessPassword As String, ByVal KillPassword As String) As Boolean
        Return KillTag(AccessPassword, CStr(Nothing), KillPassword)
    End Function

    Public Function KillTag(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal KillPassword As String) As Boolean
        Return KillTag(AccessPassword, GetTagXEPC(oTag), KillPassword)
    End Function

    ''' <summary>
    ''' The kill password must decode from hex to exactly four bytes. A Nothing KillPassword returns
    ''' False without sending. The buffer grows by five: the four password bytes, then one byte that
    ''' ReDim Preserve leaves at 0. Example: an n-byte header gives n + 5 bytes, sent as function
    ''' 99.
    ''' </summary>
    Public Function KillTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal KillPassword As String) As Boolean
        Dim bIsSuccess As Boolean
        Dim bPassword() As Byte = Nothing
        Dim iLen As Integer = 0
        Dim bKillPassword() As Byte

        bIsSuccess = False
        If KillPassword IsNot Nothing Then
            bKillPassword = modByte.HexToBytes(KillPassword)
            If bKillPassword IsNot Nothing AndAlso bKillPassword.Length = 4 Then
                bIsSuccess = MakePasswordWithXEPCHeader(bPassword, iLen, AccessPassword, EPC, m_bXEPCExternFlag)
                If bIsSuccess Then
                    ReDim Preserve bPassword(iLen + 4 + 1 - 1)
                    Array.Copy(bKillPassword, 0, bPassword, iLen, bKillPassword.Length)
                    iLen += 5
                    bIsSuccess = QueryWithReplyEPC(99, bPassword)
                End If
            End If
        End If
        Return bIsSuccess
    End Function
    ''' <summary>
    ''' Writes seven bytes starting at iOffset in a fixed order, with each Boolean written as 1 or
    ''' 0. bBytes must already have room through iOffset + 6.
    ''' </summary>
    Protected Friend Shared Sub CopyUntraceableInfoToBytes(ByVal oUntraceableInfo As UntraceableInfo, ByVal bBytes() As Byte, ByVal iOffset As Integer)
        With oUntraceableInfo
            bBytes(iOffset + 0) = .RFU
            bBytes(iOffset + 1) = IIf(.IsAssertXPCFlagU, 1, 0)
            bBytes(iOffset + 2) = IIf(.IsHideEPC, 1, 0)
            bBytes(iOffset + 3) = .NewEPCWordLength
            bBytes(iOffset + 4) = .HideTID
            bBytes(iOffset + 5) = IIf(.IsHideUserBank, 1, 0)
            bBytes(iOffset + 6) = .Range
        End With
    End Sub

    ''' <summary>
    ''' Buffer layout: the iLen-byte header, then &amp;HE2 and 0, then the seven bytes from
    ''' CopyUntraceableInfoToBytes. That is iLen + 9 bytes in all, sent as function 105 through
    ''' QueryWithReplyEPC.
    ''' </summary>
    Public Function UntraceableTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal oUntraceableInfo As UntraceableInfo) As Boolean
        Dim bIsSuccess As Boolean
        Dim bPassword() As Byte = Nothing
        Dim iLen As Integer

        bIsSuccess = MakePasswordWithXEPCHeader(bPassword, iLen, AccessPassword, EPC, m_bXEPCExternFlag)
        If bIsSuccess Then
            ReDim Preserve bPassword(iLen + 9 - 1)
            bPassword(iLen + 0) = &HE2
            bPassword(iLen + 1) = 0
            CopyUntraceableInfoToBytes(oUntraceableInfo, bPassword, iLen + 2)
            bIsSuccess = QueryWithReplyEPC(105, bPassword)
        End If
        Return bIsSuccess
    End Function
    Public Function UntraceableTag(ByVal AccessPassword As String, ByVal oUntraceableInfo As UntraceableInfo) As Boolean
        Return UntraceableTag(AccessPassword, CStr(Nothing), oUntraceableInfo)
    End Function

    ''' <summary>
    ''' Passes Nothing for both the access password and the EPC. The overloads below only build an
    ''' UntraceableInfo from separate values, either with an explicit RFU byte or through the
    ''' constructor that takes none.
    ''' </summary>
    Public Function UntraceableTag(ByVal oUntraceableInfo As UntraceableInfo) As Boolean
        Return UntraceableTag(CStr(Nothing), CStr(Nothing), oUntraceableInfo)
    End Function

    Public Function UntraceableTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal bRFU As Byte, ByVal bIsAssertXPCFlagU As Boolean, ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, ByVal bHideTID As UntraceableHideTIDConstants, ByVal bIsHideUserBank As Boolean, ByVal bRange As UntraceableRangeConstants) As Boolean
        Return UntraceableTag(AccessPassword, EPC, New UntraceableInfo(bRFU, bIsAssertXPCFlagU, bIsHideEPC, bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))
    End Function

    Public Function UntraceableTag(ByVal AccessPassword As String, ByVal bRFU As Byte, ByVal bIsAssertXPCFlagU As Boolean, ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, ByVal bHideTID As UntraceableHideTIDConstants, ByVal bIsHideUserBank As Boolean, ByVal bRange As UntraceableRangeConstants) As Boolean
        Return UntraceableTag(AccessPassword, CStr(Nothing), New UntraceableInfo(bRFU, bIsAssertXPCFlagU, bIsHideEPC, bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))
    End Function

    Public Function UntraceableTag(ByVal bRFU As Byte, ByVal bIsAssertXPCFlagU As Boolean, ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, ByVal bHideTID As UntraceableHideTIDConstants, ByVal bIsHideUserBank As Boolean, ByVal bRange As UntraceableRangeConstants) As Boolean
        Return UntraceableTag(CStr(Nothing), CStr(Nothing), New UntraceableInfo(bRFU, bIsAssertXPCFlagU, bIsHideEPC, bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))
    End Function

    Public Function UntraceableTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal bIsAssertXPCFlagU As Boolean, ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, ByVal bHideTID As UntraceableHideTIDConstants, ByVal bIsHideUserBank As Boolean, ByVal bRange As UntraceableRangeConstants) As Boolean
        Return UntraceableTag(AccessPassword, EPC, New UntraceableInfo(bIsAssertXPCFlagU, bIsHideEPC, bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))
    End Function

    Public Function UntraceableTag(ByVal AccessPassword As String, ByVal bIsAssertXPCFlagU As Boolean, ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, ByVal bHideTID As UntraceableHideTIDConstants, ByVal bIsHideUserBank As Boolean, ByVal bRange As UntraceableRangeConstants) As Boolean
        Return UntraceableTag(AccessPassword, CStr(Nothing), New UntraceableInfo(bIsAssertXPCFlagU, bIsHideEPC, bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))
    End Function

    Public Function UntraceableTag(ByVal bIsAssertXPCFlagU As Boolean, ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, ByVal bHideTID As UntraceableHideTIDConstants, ByVal bIsHideUserBank As Boolean, ByVal bRange As UntraceableRangeConstants) As Boolean
        Return UntraceableTag(CStr(Nothing), CStr(Nothing), New UntraceableInfo(bIsAssertXPCFlagU, bIsHideEPC, bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))
    End Function

#End Region

#Region "Search Tag"
    ''' <summary>
    ''' iSearchTagMode is set to StopSearch first, so a failed query or an empty reply still leaves
    ''' it with a defined value. On success the first reply byte is cast to SearchTagMode.
    ''' </summary>
    Public Function GetSearchTagMode(ByRef iSearchTagMode As SearchTagMode) As Boolean
        Dim bIsSuccess As Boolean

        bIsSuccess = False

        iSearchTagMode = UM800L.SearchTagMode.StopSearch
        If SearchTag(CType(&HFF, SearchTagCommand), CType(Nothing, Gen2.SelectTagInfo)) Then
            Dim bReplyValue() As Byte = Nothing
            If m_oGNetPlus.GetReplyValue(bReplyValue, -1, 0) Then
                If bReplyValue IsNot Nothing AndAlso bReplyValue.Length > 0 Then
                    iSearchTagMode = CType(bReplyValue(0), UM800L.SearchTagMode)
                    bIsSuccess = True
                End If
            End If
        End If

        Return bIsSuccess
    End Function


    ''' <summary>
    ''' Sends search commands as function 61. New and add searches pack one record per memory bank
    ''' into packets of at most 256 bytes. Stop, fast and status commands send a single command
    ''' byte. Any other command value sends nothing and returns False, as does a missing
    ''' SelectTagInfo or MemBanks array, or an empty one.
    ''' </summary>
    Protected Function SearchTag(ByVal bSearchTagCommand As SearchTagCommand, ByVal oSelectTagInfo As Gen2.SelectTagInfo) As Boolean
        Dim bIsSuccess As Boolean = False
        Dim bParams() As Byte

        Select Case bSearchTagCommand
            Case UM800L.SearchTagCommand.NewSearch, UM800L.SearchTagCommand.AddSearch

                If oSelectTagInfo IsNot Nothing AndAlso oSelectTagInfo.MemBanks IsNot Nothing Then
                    Dim i As Integer
                    Dim iIndex As Integer
                    Dim iLength As Integer
                    Dim iBytes As Integer
                    ReDim bParams(255)
                    iIndex = 0
                    For i = 0 To oSelectTagInfo.MemBanks.Length - 1
                        With oSelectTagInfo.MemBanks(i)
                            iLength = .MaskBitLength
                            ' Mask bytes are the bit length rounded up. Example: 12 bits gives (12
                            ' + 7) >> 3 = 2 bytes, so the record is 7 + 2 = 9 bytes.
                            iBytes = (iLength + 7) >> 3
                        End With
                        ' A zero-length mask fails the call and discards the unsent packet.
                        ' Packets already flushed stay sent.
                        If iBytes = 0 Then
                            iIndex = 0
                            bIsSuccess = False
                            Exit For
                        ElseIf iIndex + iBytes + 7 >= 255 Then
                            ReDim Preserve bParams(iIndex - 1)
                            bIsSuccess = m_oGNetPlus.Query(61, bParams, -1, 0, 0, 0, -1)
                            iIndex = 0
                            If Not bIsSuccess Then
                                Exit For
                            End If
                            ReDim bParams(255)
                        End If
                        If iIndex = 0 Then
                            bParams(0) = bSearchTagCommand
                            iIndex = 1
                            ' Only the first packet of a new search carries Session and Target,
                            ' making a three-byte header. bSearchTagCommand is ByVal, so the
                            ' switch to AddSearch stays inside this call.
                            If bSearchTagCommand = SearchTagCommand.NewSearch Then
                                With oSelectTagInfo
                                    bParams(1) = .Sesstion
                                    bParams(2) = .Target
                                End With
                                iIndex = 3
                                bSearchTagCommand = SearchTagCommand.AddSearch
                            End If
                        End If
                        With oSelectTagInfo.MemBanks(i)
                            bParams(iIndex + 0) = .Action
                            bParams(iIndex + 1) = .MemBank
                            Dim iMaskStartBit As Integer = .MaskStartBit
                            ' The start bit is sent big-endian in four bytes. Example: 32 becomes
                            ' 00 00 00 20, followed by the bit-length byte and the mask bytes.
                            bParams(iIndex + 2) = (iMaskStartBit >> 24) And &HFF
                            bParams(iIndex + 3) = (iMaskStartBit >> 16) And &HFF
                            bParams(iIndex + 4) = (iMaskStartBit >> 8) And &HFF
                            bParams(iIndex + 5) = iMaskStartBit And &HFF
                            bParams(iIndex + 6) = iLength And &HFF
                            iIndex += 7
                            Array.Copy(.MaskDatas, 0, bParams, iIndex, iBytes)
                            iIndex += iBytes
                        End With
                    Next
                    ' Sends the last partly filled packet, trimmed to its used length.
                    If iIndex > 0 Then
                        ReDim Preserve bParams(iIndex - 1)
                        bIsSuccess = m_oGNetPlus.Query(61, bParams, -1, 0, 0, 0, -1)
                    End If
                End If
            Case UM800L.SearchTagCommand.FastSearch, UM800L.SearchTagCommand.StopSearch, UM800L.SearchTagCommand.SearchStatus
                ReDim bParams(0)
                bParams(0) = bSearchTagCommand
                bIsSuccess = m_oGNetPlus.Query(61, bParams, -1, 0, 0, 0, -1)
        End Select

        Return bIsSuccess
    End Function

    ''' <summary>
    ''' The mode value is sent as the command byte, so this overload depends on SearchTagMode and
    ''' SearchTagCommand sharing numbers.
    ''' </summary>
    Public Function SearchTag(ByVal bNewMode As SearchTagMode) As Boolean
        Return SearchTag(CType(bNewMode, SearchTagCommand), CType(Nothing, Gen2.SelectTagInfo))
    End Function


    Public Function SearchTag(ByVal bIsNewSearch As Boolean, ByVal oSelectTagInfo As Gen2.SelectTagInfo) As Boolean
        Dim iCommand As SearchTagCommand = UM800L.SearchTagCommand.NewSearch
        If Not bIsNewSearch Then
            iCommand = UM800L.SearchTagCommand.AddSearch
        End If
        Return SearchTag(iCommand, oSelectTagInfo)
    End Function


    Public Function SearchTag(ByVal oSelectTagInfo As Gen2.SelectTagInfo) As Boolean
        Return SearchTag(True, oSelectTagInfo)
    End Function


    ''' <summary>
    ''' Always starts a new search, using the selection that GetSelectTagInfo builds from the tag.
    ''' </summary>
    Public Function SearchTag(ByVal oTagInfo As TagInfo) As Boolean
        Return SearchTag(True, GetSelectTagInfo(oTagInfo))
    End Function

    ''' <summary>
    ''' Wraps a single memory-bank mask in a SelectTagInfo with QuerySelectFlag.NotCheck. A new
    ''' search uses the match-to-A action, and an added search uses the not-match-to-B action.
    ''' </summary>
    Public Function SearchTag(ByVal bIsNewSearch As Boolean, ByVal bMemBank As MemBank, ByVal iMaskStartBit As Integer, ByVal bMaskDatas() As Byte) As Boolean
        Dim iAction As SelectTagAction
        If bIsNewSearch Then
            iAction = SelectTagAction.Match_To_SL_A_Else_To_NSL_B
        Else
            iAction = SelectTagAction.Not_Match_To_NSL_B
        End If
        Dim oSelectTagInfo As SelectTagInfo = New SelectTagInfo(QuerySelectFlag.NotCheck, _
           New SelectMemBankInfo() {New SelectMemBankInfo(iAction, bMemBank, iMaskStartBit, bMaskDatas)})
        Return SearchTag(bIsNewSearch, oSelectTagInfo)
    End Function

    ''' <summary>
    ''' The start bit of -1 goes into SelectMemBankInfo unchanged. SearchTag then sends whatever
    ''' MaskStartBit that object reports.
    ''' </summary>
    Public Function SearchTag(ByVal bIsNewSearch As Boolean, ByVal bMemBank As MemBank, ByVal bMaskDatas() As Byte) As Boolean
        Return SearchTag(bIsNewSearch, bMemBank, -1, bMaskDatas)
    End Function

    Public Function SearchTag(ByVal bMemBank As MemBank, ByVal iMaskStartBit As Integer, ByVal bMaskDatas() As Byte) As Boolean
        Return SearchTag(True, bMemBank, iMaskStartBit, bMaskDatas)
    End Function

    Public Function SearchTag(ByVal bMemBank As MemBank, ByVal bMaskDatas() As Byte) As Boolean
        Return SearchTag(True, bMemBank, -1, bMaskDatas)
    End Function

#End Region

#Region "Active Mode"

    ''' <summary>
    ''' Sends function 18 with the mode as one byte. Success needs both a successful query and a
    ''' reply value. An exception is shown through modDebug and gives False. The busy flag is
    ''' cleared after the Try, so a thrown exception does not leave later calls blocked.
    ''' </summary>
    Public Function SetActiveMode(ByVal ActiveMode As ActiveMode) As Boolean
        Dim bRet As Boolean = False

        If Not m_bIsWaitForActiveMode Then
            m_bIsWaitForActiveMode = True
        Else
            Return False
        End If

        Try
            With m_oGNetPlus
                bRet = .Query(18, CByte(ActiveMode))
                If bRet Then
                    bRet = False
                    Dim bReplyValue As Byte() = Nothing
                    If .GetReplyValue(bReplyValue, -1, 0) Then
                        If bReplyValue IsNot Nothing Then
                            bRet = True
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            modDebug.DisplayException("UM800L.SetActiveMode - ", ex)
        End Try
        m_bIsWaitForActiveMode = False

        Return bRet
    End Function


    ''' <summary>
    ''' Sends function 18 with the settings bytes, or with no parameters when oSettings is Nothing,
    ''' which reads the current mode. The reply's first byte is the mode, and an optional second
    ''' byte is the tag event type. Returns Nothing when busy, on a failed query, on an empty reply
    ''' or on an exception.
    ''' </summary>
    Public Function SetActiveMode(ByVal oSettings As ActiveModeSettings) As ActiveModeSettings
        Dim oActiveModeSettings As ActiveModeSettings = Nothing
        If Not m_bIsSetActiveMode Then
            m_bIsSetActiveMode = True
        Else
            Return Nothing
        End If

        Dim bIsTagEventTypeSupported As Boolean = False
        Try
            With m_oGNetPlus
                Dim iLen As Integer = 0
                Dim bIsSuccess As Boolean
                If oSettings IsNot Nothing Then
                    Dim bParam() As Byte
                    bParam = oSettings.ToBytes
                    iLen = bParam.Length
                    bIsSuccess = .Query(18, bParam, -1, 0, 0, 0, -1)
                Else
                    bIsSuccess = .Query(18)
                End If
                If bIsSuccess Then
                    Dim bReplyValue() As Byte = Nothing
                    bIsSuccess = .GetReplyValue(bReplyValue, -1, 0)
                    If bIsSuccess Then
                        If bReplyValue IsNot Nothing AndAlso bReplyValue.Length > 0 Then
                            Dim iActiveMode As ActiveMode
                            Dim iTagEventType As TagEventTypeConstants

                            iActiveMode = CType(bReplyValue(0), UM800L.ActiveMode)
                            iTagEventType = TagEventTypeConstants.Unsupported
                            ' A one-byte reply yields TagEventTypeConstants.Unsupported, and
                            ' support is recorded as False.
                            If bReplyValue.Length >= 2 Then
                                bIsTagEventTypeSupported = True
                                iTagEventType = CType(bReplyValue(1), UM800L.TagEventTypeConstants)
                            End If

                            oActiveModeSettings = New ActiveModeSettings(iActiveMode, iTagEventType)
                            ' A one-byte payload sets only the mode and does not count as checking
                            ' event-type support. A read (iLen = 0) or a longer payload does.
                            If iLen <> 1 Then
                                m_bIsTagEventTypeSupported = bIsTagEventTypeSupported
                                m_bIsTagEventTypeChecked = True
                            End If
                        Else
                            bIsSuccess = False
                        End If
                    End If
                End If
            End With

        Catch ex As Exception
            modDebug.DisplayException("UM800L.SetActiveMode - ", ex)
        End Try
        m_bIsSetActiveMode = False

        Return oActiveModeSettings

    End Function

    Public Function SetActiveMode(ByVal iActiveMode As ActiveMode, ByVal iTagEventType As TagEventTypeConstants) As ActiveModeSettings
        Dim oActiveModeSettings As ActiveModeSettings

        oActiveModeSettings = New ActiveModeSettings(iActiveMode, iTagEventType)

        Return SetActiveMode(oActiveModeSettings)
    End Function

    ''' <summary>
    ''' Reads the settings by sending no parameters. This also refreshes the tag-event support
    ''' flags.
    ''' </summary>
    Public Function GetActiveMode() As ActiveModeSettings
        Dim oActiveModeSettings As ActiveModeSettings = Nothing

        Return SetActiveMode(oActiveModeSettings)
    End Function

    ''' <summary>
    ''' The first read queries the reader through GetActiveMode. The checked flag is set only after
    ''' a successful query, so a failed attempt is retried on the next read.
    ''' </summary>
    Public ReadOnly Property IsTagEventTypeSupported As Boolean
        Get
            If Not m_bIsTagEventTypeChecked Then
                GetActiveMode()
            End If
            Return m_bIsTagEventTypeSupported
        End Get
    End Property

#End Region

#Region "Get Frequency"
    Public Property IsNewSetFrequencySupported As Boolean
        Get
            Return m_bIsNewSetFrequencySupported
        End Get
        Set(value As Boolean)
            m_bIsNewSetFrequencySupported = value
        End Set
    End Property
    ''' <summary>
    ''' Uses the layout without the leading RSSI threshold byte.
    ''' </summary>
    Public Function GetFrequency() As UHFFrequencyList
        Return GetFrequency(False)
    End Function
    ''' <summary>
    ''' Reads an eight-byte header with GetEEPROM(30, ...). Byte 0 is the profile, where &amp;HFF is
    ''' taken as Europe. Byte 1 is the channel count. Bytes 2-3, 4-5 and 6-7 are big-endian 16-bit
    ''' fixed channel index, start frequency and step. The channel table follows. Returns Nothing
    ''' only if the header read fails. A failed table read returns the list without channels.
    ''' </summary>
    Public Function GetFrequency(ByVal bIsRSSIThreshHoldOnHead As Boolean) As UHFFrequencyList
        Dim oUHFFrequencyList As UHFFrequencyList = Nothing

        Dim bReplyValue() As Byte
        Dim bIsSuccess As Boolean
        Dim iProfileID As UHFFrequencyList.FrequencyProfileIDConstants
        Dim iChannelCounter As Integer
        Dim iFixedChannelIndex As Integer
        Dim iStartFrequency As Integer
        Dim iStepFrequency As Integer
        Dim iSRSI As Integer
        Dim iUHFFrequency As UHFFrequency

        ReDim bReplyValue(7)
        bIsSuccess = GetEEPROM(30, bReplyValue.Length, bReplyValue, 0)
        If bIsSuccess Then
            If bReplyValue(0) = &HFF Then
                iProfileID = UHFFrequencyList.FrequencyProfileIDConstants.Europe
            Else
                iProfileID = CType(bReplyValue(0), UHFFrequencyList.FrequencyProfileIDConstants)
            End If
            iChannelCounter = bReplyValue(1)
            iFixedChannelIndex = (CInt(bReplyValue(2)) << 8) Or bReplyValue(3)
            iStartFrequency = (CInt(bReplyValue(4)) << 8) Or bReplyValue(5)
            iStepFrequency = (CInt(bReplyValue(6)) << 8) Or bReplyValue(7)
            bReplyValue = Nothing
            If iFixedChannelIndex = &HFFFF Then
                iFixedChannelIndex = 1
            End If
            If iStartFrequency = &HFFFF Then
                iStartFrequency = 10000
            End If
            If iStepFrequency = &HFFFF Then
                iStepFrequency = 0
            End If
            oUHFFrequencyList = New UHFFrequencyList(iProfileID, iFixedChannelIndex, iStartFrequency, iStepFrequency)
            Dim iStep As Integer
            If bIsRSSIThreshHoldOnHead Then
                iStep = 3
                iSRSI = 65
            Else
                iStep = 4
                iSRSI = 53
            End If
            ' Table size is channels × step, plus one leading threshold byte in the head layout.
            ' Example: 10 channels with the head layout gives 31 bytes from address 39, with
            ' entries at 1, 4, ..., 28. Without it, 40 bytes come from address 38, with entries at
            ' 0, 4, ..., 36. Zero channels skips the second read.
            iSRSI = iChannelCounter * iStep
            If bIsRSSIThreshHoldOnHead Then
                iSRSI += 1
            End If
            If iSRSI > 0 Then
                ReDim bReplyValue(iSRSI - 1)
                If bIsRSSIThreshHoldOnHead Then
                    bIsSuccess = GetEEPROM(39, bReplyValue.Length, bReplyValue, 0)
                Else
                    bIsSuccess = GetEEPROM(38, bReplyValue.Length, bReplyValue, 0)
                End If
                If bIsSuccess Then
                    Dim i As Integer
                    Dim j As Integer
                    Dim rssiTheshold As System.Nullable(Of Integer)

                    j = 0
                    ' Without the head layout the Nullable has no value, so GetValueOrDefault
                    ' passes 0 as the threshold for every channel.
                    rssiTheshold = New System.Nullable(Of Integer)
                    If bIsRSSIThreshHoldOnHead Then
                        rssiTheshold = bReplyValue(0)
                        j = 1
                    End If
                    For i = j To iSRSI - 1 Step iStep
                        iUHFFrequency = UHFFrequency.CreateFromBytes(False, rssiTheshold.GetValueOrDefault(), bReplyValue, i)
                        ' The first entry CreateFromBytes cannot build ends the table. Channels
                        ' added before it stay in the list.
                        If iUHFFrequency Is Nothing Then
                            Exit For
                        End If
                        oUHFFrequencyList.Add(iUHFFrequency)
                    Next
                End If
            End If
        End If
        Return oUHFFrequencyList
    End Function
#End Region

End Class
End Namespace
