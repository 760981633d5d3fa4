Imports System.Threading
Imports com.cyteren.Logger
Imports com.cyteren.Parser
Imports com.cyteren.Tools
Imports System.Text
Imports System.ComponentModel

Namespace com.cyteren
    Partial Friend Class UM800L
        Inherits System.ComponentModel.Component

#Region "Form Method"

#Region "MultiReadTag"

        ''' <summary>
        ''' Resolves the tag to its XEPC string with GetTagXEPC and defers to the EPC overload,
        ''' which does all the building and parsing.
        ''' </summary>
        Public Function MultiReadTag(ByVal AccessPassword As String, ByVal oTag As TagInfo,
                                     ByVal ParamArray TagMemBankList As Gen2.MemBankData()) As UM800L.MultiResultList
            Return MultiReadTag(AccessPassword, GetTagXEPC(oTag), TagMemBankList)
        End Function

        ''' <summary>
        ''' Sends one read command that lists every requested bank and rebuilds the replies into a
        ''' MultiResultList. Data chunks for the same bank are joined, replies with bit 0x20 become
        ''' items that carry a length, and reply code 21 entries become error items. If building
        ''' fails, or the query fails with at most one reply, the list holds a single LastErrorCode
        ''' item.
        ''' </summary>
        Public Function MultiReadTag(ByVal AccessPassword As String, ByVal EPC As String,
                                     ByVal ParamArray TagMemBankList As Gen2.MemBankData()) As UM800L.MultiResultList
            Dim bCommand As Boolean = False
            Dim oResultList As UM800L.MultiResultList = Nothing

            Dim oGNetPlus As GNetPlus = m_oGNetPlus

            Dim iLen As Integer = 0
            Dim bCmd As Byte() = Nothing

            Dim oMemBank As Gen2.MemBankData
            Dim bReplyCode As Integer

            ' Writes the password/EPC prefix into bCmd and sets iLen to its length; a False result
            ' skips both the descriptors and the query.
            bCommand = MakePasswordWithXEPCHeader(bCmd, iLen, AccessPassword, EPC, m_bXEPCExternFlag)

            If bCommand Then
                If TagMemBankList IsNot Nothing Then
                    Dim iLenX As Integer = TagMemBankList.Length
                    If iLenX > 0 Then
                        ' Grows the buffer once for all descriptors at five bytes each; e.g. a
                        ' 10-byte prefix and 3 banks give a 25-byte buffer.
                        ReDim Preserve bCmd(iLen + (iLenX * 5) - 1)
                        For Each oMemBank In TagMemBankList
                            With oMemBank
                                ' Only banks 0 to 3 are accepted; one bad entry aborts the whole
                                ' batch by leaving bCommand False, so no query is sent.
                                If .MemBank < 0 OrElse .MemBank > &H3 Then
                                    bCommand = False
                                    Exit For
                                End If
                                ' Negative addresses or lengths also abort the batch; a zero word
                                ' length is still sent.
                                If .StartWordAddress < 0 OrElse .WordLength < 0 Then
                                    bCommand = False
                                    Exit For
                                End If

                                ' Values above 65535 lose their upper bits, because only two bytes
                                ' are kept for the address and for the length.
                                bCmd(iLen) = CByte(.MemBank)
                                bCmd(iLen + 1) = CByte(.StartWordAddress >> 8 And &HFF)
                                bCmd(iLen + 2) = CByte(.StartWordAddress And &HFF)
                                bCmd(iLen + 3) = CByte(.WordLength >> 8 And &HFF)
                                bCmd(iLen + 4) = CByte(.WordLength And &HFF)
                                iLen += 5
                            End With
                        Next
                    End If
                End If
            End If

            If bCommand Then
                If iLen <> bCmd.Length Then
                    ReDim Preserve bCmd(iLen - 1)
                End If

                ' Sends the read command; the replies held by m_oGNetPlus are walked below even
                ' when this reports failure, as long as more than one came back.
                bCommand = QueryMultiReply(
                    &H3B,
                    bCmd,
                    -1, 0, MULTI_READ_TAG_REPLY_TIMEOUT
                )
            End If

            ' m_oCurrentTag is attached to the list in every outcome, including the single-error
            ' case.
            oResultList = New UM800L.MultiResultList(m_oCurrentTag)

            ' One LastErrorCode item is used only when the command failed and at most one reply
            ' arrived; two or more replies are parsed even after a failure, so partial reads are
            ' kept.
            If (Not bCommand) AndAlso Not (1 < oGNetPlus.GetReplyValuesCount) Then
                oResultList.Add(New UM800L.MultiResultItem(LastErrorCode))
            Else
                ' State of the bank run being assembled: nCurrentMemBank is -1 when no run is
                ' open, and nCurrentWordLength counts bytes gathered, not words.
                Dim X2 As Integer
                Dim nCurrentMemBank As Integer = -1
                Dim nCurrentStartWordAddress As Integer = 0
                Dim nCurrentWordLength As Integer = 0
                Dim bCurrentBankData As Byte() = Nothing

                Dim iCount As Integer = oGNetPlus.GetReplyValuesCount
                Dim bReply As Byte
                Dim bReplys() As Byte
                For i As Integer = 0 To iCount - 1
                    bReplys = Nothing
                    ' Preset to 21 before each fetch; the branches below act on whatever code
                    ' GetReplyValues leaves in bReply.
                    bReply = 21
                    If (oGNetPlus.GetReplyValues(i, bReply, bReplys, -1, 0)) Then
                        If bReplys IsNot Nothing Then
                            If bReply = 6 Then
                                If Not (bReplys.Length < 5) Then
                                    ' A reply of at least five bytes starts with a bank/status
                                    ' byte followed by a big-endian word address.
                                    X2 = (CInt(bReplys(1)) << 8) Or bReplys(2)
                                    bReplyCode = bReplys(0)
                                    ' With bit 0x20 set, bytes 3-4 hold a length and the entry
                                    ' becomes an item carrying that value instead of data; any
                                    ' open run is closed first so items stay in reply order.
                                    If (bReplyCode And &H20) <> 0 Then

                                        Dim nReadLenErr As Integer = (CInt(bReplys(3)) << 8) Or bReplys(4)
                                        If nCurrentMemBank <> -1 Then
                                            If bCurrentBankData IsNot Nothing Then
                                                oResultList.Add(New UM800L.MultiResultItem(
                                                    CByte(nCurrentMemBank), nCurrentStartWordAddress, bCurrentBankData
                                                ))
                                                nCurrentMemBank = -1
                                                nCurrentStartWordAddress = 0
                                                nCurrentWordLength = 0
                                                bCurrentBankData = Nothing
                                            End If
                                        End If

                                        oResultList.Add(New UM800L.MultiResultItem(
                                            CByte(bReplyCode), X2, nReadLenErr
                                        ))
                                    Else
                                        ' Replies whose first byte is 0x81 are skipped and leave
                                        ' the open run unchanged.
                                        If bReplys(0) <> _
                                            &H81 Then

                                            ' Data bytes follow the three-byte bank and address
                                            ' prefix; iLen is reused here as the chunk size.
                                            iLen = bReplys.Length - 3
                                            ' The open run continues when the bank matches in its
                                            ' low five bits and the chunk starts right after the
                                            ' bytes gathered so far, with bytes turned into words
                                            ' by >>1; e.g. a run at word 2 holding 8 bytes accepts
                                            ' a chunk at word 6.
                                            If ((nCurrentMemBank And &H1F) = (bReplyCode And &H1F)) _
                                            AndAlso (X2 = (nCurrentStartWordAddress + (nCurrentWordLength >> 1))) Then

                                            Else
                                                ' Otherwise the previous run is closed as a result
                                                ' item and a new run opens at this chunk's bank and
                                                ' address.
                                                If nCurrentMemBank <> -1 Then
                                                    If bCurrentBankData IsNot Nothing Then
                                                        oResultList.Add(New UM800L.MultiResultItem(
                                                            CByte(nCurrentMemBank), nCurrentStartWordAddress, bCurrentBankData
                                                        ))
                                                    End If
                                                End If

                                                bCurrentBankData = Nothing

                                                nCurrentMemBank = bReplyCode
                                                nCurrentStartWordAddress = X2
                                                nCurrentWordLength = 0
                                            End If

                                            ' Grows the run buffer by this chunk and appends the
                                            ' chunk at the current byte count.
                                            ReDim Preserve bCurrentBankData(nCurrentWordLength + iLen - 1)

                                            Array.Copy(
                                                bReplys, 3, bCurrentBankData, nCurrentWordLength, iLen
                                            )

                                            nCurrentWordLength += iLen
                                        End If
                                    End If
                                End If
                            ElseIf bReply = 21 Then
                                ' An error reply ends any open data run, which is added first; a
                                ' run holding no bytes is not added.
                                If nCurrentWordLength > 0 Then
                                    oResultList.Add(New UM800L.MultiResultItem(
                                        CByte(nCurrentMemBank), nCurrentStartWordAddress, bCurrentBankData
                                    ))
                                    bCurrentBankData = Nothing
                                    nCurrentWordLength = 0
                                    nCurrentMemBank = -1
                                End If

                                ' Replies of six or more bytes carry a length at bytes 3-4 and the
                                ' error code at byte 5; four- and five-byte replies carry the code
                                ' at byte 3, and their length stays 0.
                                If Not (bReplys.Length < 4) Then
                                    Dim nReadLenErr As Integer = 0
                                    bReplyCode = bReplys(0)
                                    X2 = (CInt(bReplys(1)) << 8) Or bReplys(2)

                                    Dim eErrorCode As UM800L.UM800LErrorCode
                                    If Not (bReplys.Length < 6) Then
                                        nReadLenErr = (CInt(bReplys(3)) << 8) Or bReplys(4)
                                        eErrorCode = ToUM800LErrorCode(bReplys(5))
                                    Else
                                        eErrorCode = ToUM800LErrorCode(bReplys(3))
                                    End If

                                    ' An entry whose mapped code is 0 adds nothing, so only
                                    ' non-zero codes appear as items.
                                    If eErrorCode <> 0 Then
                                        oResultList.Add(New UM800L.MultiResultItem(
                                            CByte(bReplyCode), X2, nReadLenErr, eErrorCode
                                        ))
                                    End If
                                ElseIf bReplys.Length = 1 Then
                                    ' A lone byte is an error code for the whole command rather
                                    ' than for one bank.
                                    oResultList.Add(New UM800L.MultiResultItem(ToUM800LErrorCode(bReplys(0))))
                                End If
                            End If
                        End If
                    End If
                Next
                ' Adds the run that is still open after the last reply.
                If Not (bCurrentBankData Is Nothing) Then
                    oResultList.Add(New UM800L.MultiResultItem(
                        CByte(nCurrentMemBank), nCurrentStartWordAddress, bCurrentBankData
                    ))
                End If
            End If

            oGNetPlus = Nothing

            Return oResultList
        End Function

#End Region

#Region "MultiWriteTag"

        ''' <summary>
        ''' Convenience overloads wrap their arguments into a MemBankData array and call the core
        ''' overload at the end of this region. Where an argument is absent, IsWriteCheckMode
        ''' defaults to False and AccessPassword and EPC to Nothing.
        ''' </summary>
        Public Function MultiWriteTag(ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer,
                                      ByVal bBankDatas() As Byte) As UM800L.MultiResultList
            Return MultiWriteTag(False, Nothing, Nothing, New Gen2.MemBankData() {
                New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas)
            })
        End Function

        Public Function MultiWriteTag(ByVal ParamArray TagMemBankList As Gen2.MemBankData()) As UM800L.MultiResultList
            Return MultiWriteTag(False, Nothing, Nothing, TagMemBankList)
        End Function

        ''' <summary>
        ''' List overloads call ToArray, so a Nothing list throws here before the core method runs.
        ''' </summary>
        Public Function MultiWriteTag(ByVal TagMemBankList As List(Of Gen2.MemBankData)) As UM800L.MultiResultList
            Return MultiWriteTag(False, Nothing, Nothing, TagMemBankList.ToArray)
        End Function

        Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal bMemBank As Gen2.MemBank,
                                      ByVal iStartWordAdress As Integer, ByVal bBankDatas() As Byte) As UM800L.MultiResultList
            Return MultiWriteTag(False, AccessPassword, Nothing, New Gen2.MemBankData() {
                New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas)
            })
        End Function

        Public Function MultiWriteTag(ByVal AccessPassword As String,
                                      ByVal ParamArray TagMemBankList As Gen2.MemBankData()) As UM800L.MultiResultList
            Return MultiWriteTag(
                False, AccessPassword, Nothing, TagMemBankList
            )
        End Function

        Public Function MultiWriteTag(ByVal AccessPassword As String,
                                      ByVal TagMemBankList As List(Of Gen2.MemBankData)) As UM800L.MultiResultList
            Return MultiWriteTag(
                False, AccessPassword, Nothing, TagMemBankList.ToArray
            )
        End Function

        Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal bMemBank As Gen2.MemBank,
                                      ByVal iStartWordAdress As Integer, ByVal bBankDatas() As Byte) As UM800L.MultiResultList
            Return MultiWriteTag(
                False, AccessPassword, EPC, New Gen2.MemBankData() {
                    New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas)
                }
            )
        End Function

        Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal EPC As String,
                                      ByVal TagMemBankList As List(Of Gen2.MemBankData)) As UM800L.MultiResultList
            Return MultiWriteTag(
                False, AccessPassword, EPC, TagMemBankList.ToArray
            )
        End Function

        Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal EPC As String,
                                      ByVal ParamArray TagMemBankList As Gen2.MemBankData()) As UM800L.MultiResultList
            Return MultiWriteTag(
                False, AccessPassword, EPC, TagMemBankList
            )
        End Function

        ''' <summary>
        ''' TagInfo overloads resolve the tag through GetTagXEPC before they delegate, as
        ''' MultiReadTag does.
        ''' </summary>
        Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal bMemBank As Gen2.MemBank,
                                      ByVal iStartWordAdress As Integer, ByVal bBankDatas() As Byte) As UM800L.MultiResultList
            Return MultiWriteTag(
                False, AccessPassword, GetTagXEPC(oTag), New Gen2.MemBankData() {
                    New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas)
                }
            )
        End Function

        Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal oTag As TagInfo,
                                      ByVal TagMemBankList As List(Of Gen2.MemBankData)) As UM800L.MultiResultList
            Return MultiWriteTag(
                False, AccessPassword, GetTagXEPC(oTag), TagMemBankList.ToArray
            )
        End Function

        Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal oTag As TagInfo,
                                      ByVal ParamArray TagMemBankList As Gen2.MemBankData()) As UM800L.MultiResultList
            Return MultiWriteTag(
                False, AccessPassword, GetTagXEPC(oTag), TagMemBankList
            )
        End Function

        ''' <summary>
        ''' IsWriteCheckMode overloads differ only in the flag, which the core method turns into bit
        ''' 0x80 on each descriptor's bank byte.
        ''' </summary>
        Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal bMemBank As Gen2.MemBank,
                                      ByVal iStartWordAdress As Integer, ByVal bBankDatas() As Byte) As UM800L.MultiResultList
            Return MultiWriteTag(IsWriteCheckMode, Nothing, Nothing, New Gen2.MemBankData() {
                New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas)
            })
        End Function

        Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean,
                                      ByVal ParamArray TagMemBankList As Gen2.MemBankData()) As UM800L.MultiResultList
            Return MultiWriteTag(IsWriteCheckMode, Nothing, Nothing, TagMemBankList)
        End Function

        Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean,
                                      ByVal TagMemBankList As List(Of Gen2.MemBankData)) As UM800L.MultiResultList
            Return MultiWriteTag(IsWriteCheckMode, Nothing, Nothing, TagMemBankList.ToArray)
        End Function

        Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String,
                                      ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal bBankDatas() As Byte) As UM800L.MultiResultList
            Return MultiWriteTag(IsWriteCheckMode, AccessPassword, Nothing, New Gen2.MemBankData() {
                New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas)
            })
        End Function

        Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String,
                                      ByVal ParamArray TagMemBankList As Gen2.MemBankData()) As UM800L.MultiResultList
            Return MultiWriteTag(IsWriteCheckMode, AccessPassword, Nothing, TagMemBankList)
        End Function

        Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String,
                                      ByVal TagMemBankList As List(Of Gen2.MemBankData)) As UM800L.MultiResultList
            Return MultiWriteTag(IsWriteCheckMode, AccessPassword, Nothing, TagMemBankList.ToArray)
        End Function

        Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal EPC As String,
                                      ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer,
                                      ByVal bBankDatas() As Byte) As UM800L.MultiResultList
            Return MultiWriteTag(
                IsWriteCheckMode, AccessPassword, EPC, New Gen2.MemBankData() {
                    New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas)
                }
            )
        End Function

        Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal EPC As String,
                                      ByVal TagMemBankList As List(Of Gen2.MemBankData)) As UM800L.MultiResultList
            Return MultiWriteTag(
                IsWriteCheckMode, AccessPassword, EPC, TagMemBankList.ToArray
            )
        End Function

        Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal oTag As TagInfo,
                                      ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal bBankDatas() As Byte) As UM800L.MultiResultList
            Return MultiWriteTag(
                IsWriteCheckMode, AccessPassword, GetTagXEPC(oTag), New Gen2.MemBankData() {
                    New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas)
                }
            )
        End Function

        Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal oTag As TagInfo,
                                      ByVal TagMemBankList As List(Of Gen2.MemBankData)) As UM800L.MultiResultList
            Return MultiWriteTag(
                IsWriteCheckMode, AccessPassword, GetTagXEPC(oTag), TagMemBankList.ToArray
            )
        End Function

        Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal oTag As TagInfo,
                                      ByVal ParamArray TagMemBankList As Gen2.MemBankData()) As UM800L.MultiResultList
            Return MultiWriteTag(
                IsWriteCheckMode, AccessPassword, GetTagXEPC(oTag), TagMemBankList
            )
        End Function

        ''' <summary>
        ''' Splits each bank's data into descriptor-plus-data chunks and packs them into packets of
        ''' at most MaxPackageDataSize bytes. It sends each packet in turn and parses each
        ''' acknowledgement or error. It then merges adjacent successful chunks, so the caller sees
        ''' one item per contiguous written range. The first packet starts with the password/EPC
        ''' prefix and later packets start with the single byte 0x7F.
        ''' </summary>
        Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal EPC As String,
                                      ByVal ParamArray TagMemBankList As Gen2.MemBankData()) As UM800L.MultiResultList
            Dim aBank As New List(Of Byte())()

            Dim iLastErrorCode As Byte
            Dim bCommand As Boolean = False
            Dim iReplyValueCount As Integer

            Dim bReplys() As Byte
            Dim oResultList As UM800L.MultiResultList
            Dim oReplyList As UM800L.MultiResultList

            Dim oGNetPlus As GNetPlus = m_oGNetPlus

            Dim iLen As Integer = 0
            Dim bCmd As Byte() = Nothing
            Dim iTotalLen As Integer
            Dim i As Integer

            ' Uses the same prefix builder as MultiReadTag; the length it leaves in iLen is how
            ' full the first packet starts.
            bCommand = MakePasswordWithXEPCHeader(bCmd, iLen, AccessPassword, EPC, m_bXEPCExternFlag)

            If bCommand Then
                If TagMemBankList IsNot Nothing Then
                    ' Upper bound on each packet's length, prefix and descriptors included.
                    iTotalLen = oGNetPlus.MaxPackageDataSize

                    For j As Integer = 0 To TagMemBankList.Length - 1
                        With CType(TagMemBankList(j), Gen2.MemBankData)
                            ' Entries with a negative start, a WordLength of zero or less, or no
                            ' data are skipped silently; WordLength only gates the entry, while
                            ' the bytes sent and the word counts come from BankDatas.Length.
                            If .StartWordAddress >= 0 AndAlso .WordLength > 0 AndAlso .BankDatas IsNot Nothing Then
                                Dim iRemainLen As Integer = 0
                                Dim CurStartWordAddress As Integer = CInt(.StartWordAddress)
                                Dim nCurrentDataLen As Integer
                                Dim nCurrentWordLength As Integer

                                iRemainLen = 0
                                While (iRemainLen + 1 < .BankDatas.Length)
                                    ' Candidate chunk: five descriptor bytes plus all remaining
                                    ' data, cut down to the room left in the packet.
                                    nCurrentDataLen = 5 + (.BankDatas.Length - iRemainLen)
                                    If (iLen + nCurrentDataLen >= iTotalLen) Then
                                        nCurrentDataLen = iTotalLen - iLen
                                    End If
                                    ' Makes the chunk length odd, so the data part after the five
                                    ' descriptor bytes is a whole number of words.
                                    If (nCurrentDataLen And 1) = 0 Then
                                        nCurrentDataLen -= 1
                                    End If
                                    ' Below 7 there is no room for even one word, so the packet is
                                    ' queued and a new one starting with 0x7F is opened; the loop
                                    ' then retries the same data.
                                    If (nCurrentDataLen < 7) Then
                                        aBank.Add(bCmd)
                                        ReDim bCmd(0)
                                        iLen = 1
                                        bCmd(0) = &H7F
                                    Else
                                        ' E.g. MaxPackageDataSize 64, iLen 10 and 100 bytes: 105
                                        ' is cut to 54 and made odd as 53, giving 48 data bytes
                                        ' (24 words) and iLen 63. The next pass has room for 1, so
                                        ' a new packet opens and the remaining 52 bytes (26 words)
                                        ' fit at start+24.
                                        ReDim Preserve bCmd(iLen + nCurrentDataLen - 1)
                                        nCurrentDataLen -= 5

                                        nCurrentWordLength = nCurrentDataLen >> 1

                                        If (IsWriteCheckMode) Then
                                            ' Check mode sets bit 0x80 on the bank byte; the rest
                                            ' of the descriptor is unchanged.
                                            bCmd(iLen) = CByte(&H80 Or CInt(CByte(.MemBank)))
                                        Else
                                            bCmd(iLen) = CByte(.MemBank)
                                        End If

                                        ' The descriptor uses the running word address, so each
                                        ' chunk targets the word where the previous chunk ended.
                                        bCmd(iLen + 1) = CByte(CurStartWordAddress >> 8 And &HFF)
                                        bCmd(iLen + 2) = CByte(CurStartWordAddress And &HFF)
                                        bCmd(iLen + 3) = CByte(nCurrentWordLength >> 8 And &HFF)
                                        bCmd(iLen + 4) = CByte(nCurrentWordLength And &HFF)
                                        iLen += 5

                                        Array.Copy(
                                            .BankDatas, iRemainLen, _
                                            bCmd, iLen, _
                                            nCurrentDataLen
                                        )

                                        ' Packet fill, source offset and target word address
                                        ' advance together and must stay in step for the next
                                        ' chunk.
                                        iLen += nCurrentDataLen
                                        iRemainLen += nCurrentDataLen
                                        CurStartWordAddress += nCurrentWordLength
                                    End If
                                End While
                            End If
                        End With
                    Next

                    ' Queues the last, partly filled packet.
                    If iLen > 0 Then
                        aBank.Add(bCmd)
                    End If
                End If

                iLastErrorCode = CByte(aBank.Count > 0)
            End If

            If bCommand Then
                oReplyList = New UM800L.MultiResultList()

                ' Packets go out one at a time in build order; the replies of all packets build up
                ' in oReplyList before merging.
                For Each bCmd In aBank
                    bCommand = QueryMultiReply(
                        &H39,
                        bCmd,
                        -1, 0, MULTI_WRITE_TAG_REPLY_TIMEOUT
                    )

                    iReplyValueCount = oGNetPlus.GetReplyValuesCount
                    ' No replies and a failed query add one UNKNOWN item and stop, so later
                    ' packets are not sent; no replies after a successful query add nothing for
                    ' that packet.
                    If iReplyValueCount = 0 Then
                        If Not bCommand Then
                            oReplyList.Add(New UM800L.MultiResultItem(UM800L.UM800LErrorCode.UNKNOWN))
                            Exit For
                        End If
                    Else
                        ' iLastErrorCode is reused as the reply code output and preset to 21 once
                        ' before the loop, not per entry.
                        iLastErrorCode = 21

                        For i = 0 To iReplyValueCount - 1
                            bReplys = Nothing
                            If (oGNetPlus.GetReplyValues(i, iLastErrorCode, bReplys, -1, 0)) Then
                                If bReplys IsNot Nothing Then
                                    Try
                                        ' A single byte under code 21 is an error for the whole
                                        ' command; any other reply is read as bank byte, start
                                        ' word at bytes 1-2 and word count at bytes 3-4.
                                        If bReplys.Length = 1 AndAlso iLastErrorCode = 21 Then
                                            oReplyList.Add(New UM800L.MultiResultItem(ToUM800LErrorCode(bReplys(0))))
                                        Else
                                            ' A reply too short for the indexes used throws inside
                                            ' the Try and is recorded as an UNKNOWN item, so the
                                            ' rest of the batch is still parsed.
                                            Dim oMemBank As Gen2.LockMemBank = bReplys(0)

                                            Dim iStartWordAddress As Integer = (CInt(bReplys(1)) << 8) Or bReplys(2)
                                            Dim iWordLength As Integer = (CInt(bReplys(3)) << 8) Or bReplys(4)

                                            If iLastErrorCode = 6 Then
                                                ' Code 6 entries whose first byte is 0x81 are
                                                ' dropped.
                                                If bReplys(0) = &H81 Then
                                                    Continue For
                                                End If

                                                ' A bank byte with AccessTypePasswordOnly set and
                                                ' AccessTypeTagMemBankOnly clear is renamed by
                                                ' address: words 0-1 become KillPassword and words
                                                ' 2-3 become AccessPassword. Any other address keeps
                                                ' the raw value.
                                                If (oMemBank And Gen2.LockMemBank.AccessTypePasswordOnly) <> 0 Then
                                                    If (oMemBank And Gen2.LockMemBank.AccessTypeTagMemBankOnly) = 0 Then
                                                        Select Case iStartWordAddress
                                                            Case 0, 1
                                                                oMemBank = Gen2.LockMemBank.KillPassword
                                                            Case 2, 3
                                                                oMemBank = Gen2.LockMemBank.AccessPassword
                                                        End Select
                                                    End If
                                                End If

                                                oReplyList.Add(New UM800L.MultiResultItem(
                                                    CByte(oMemBank), iStartWordAddress, iWordLength
                                                ))
                                            Else
                                                ' Any other reply code carries its error at byte 5,
                                                ' so these replies need six bytes.
                                                oReplyList.Add(New UM800L.MultiResultItem(
                                                    CByte(oMemBank), iStartWordAddress, iWordLength, ToUM800LErrorCode(bReplys(5))
                                                ))
                                            End If
                                        End If
                                    Catch oEx As Exception
                                        oReplyList.Add(New UM800L.MultiResultItem(UM800L.UM800LErrorCode.UNKNOWN))
                                    End Try
                                End If
                            End If
                        Next
                    End If

                    bCmd = Nothing
                Next

                ' Merging pass: oTemp is the item being extended, and each following item either
                ' extends it or closes it.
                oResultList = New UM800L.MultiResultList(m_oCurrentTag)

                If oReplyList.Count > 0 Then
                    Dim bEnd As Boolean
                    Dim oCurrent As UM800L.MultiResultItem
                    Dim oTemp As UM800L.MultiResultItem = oReplyList.Item(0)
                    For i = 1 To oReplyList.Count - 1
                        oCurrent = oReplyList.Item(i)
                        bEnd = True
                        If oTemp.IsSuccess Then
                            With oCurrent
                                ' Two successes merge when they share a bank and the second starts
                                ' where the first ends; e.g. (bank 3, word 0, 24 words) and (bank
                                ' 3, word 24, 26 words) become (bank 3, word 0, 50 words).
                                If .IsSuccess AndAlso .MemBank = oTemp.MemBank Then
                                    If (oTemp.StartWordAddress + oTemp.WordLength) = .StartWordAddress Then
                                        oTemp = New UM800L.MultiResultItem(
                                            .MemBank, _
                                            oTemp.StartWordAddress, _
                                            oTemp.WordLength + .WordLength
                                        )
                                        bEnd = False
                                    End If
                                End If
                            End With
                        End If

                        ' An item that cannot merge, or any failure, closes oTemp and becomes the
                        ' next candidate, so errors keep their place between ranges.
                        If bEnd Then
                            oResultList.Add(oTemp)
                            oTemp = oCurrent
                        End If
                    Next

                    ' Adds the final candidate; with only one reply item the loop never runs, and
                    ' that item is added here.
                    If oTemp IsNot Nothing Then
                        oResultList.Add(oTemp)
                    End If
                End If
            Else
                ' If the prefix build fails, the result is a list without m_oCurrentTag that holds
                ' only LastErrorCode.
                oResultList = New UM800L.MultiResultList()
                oResultList.Add(New UM800L.MultiResultItem(LastErrorCode))
            End If

            oGNetPlus = Nothing

            Return oResultList
        End Function

#End Region

        ''' <summary>
        ''' Runs the challenge while no result is marked checked; after that it returns the cached
        ''' result without querying the reader.
        ''' </summary>
        Public ReadOnly Property IsCYTERENDevice() As Boolean
            Get
                Dim bIsCYTERENDevice As Boolean = False

                If Not m_bIsCYTERENDeviceChecked Then
                    bIsCYTERENDevice = CheckIsCYTERENDevice()
                Else
                    bIsCYTERENDevice = m_bIsCYTERENDevice
                End If
                Return bIsCYTERENDevice
            End Get
        End Property

        ''' <summary>
        ''' Reports whether a cached challenge result exists; IsCYTERENDevice reads the flag to
        ''' choose between cache and query.
        ''' </summary>
        Public ReadOnly Property IsCYTERENDeviceChecked() As Boolean
            Get
                Return m_bIsCYTERENDeviceChecked
            End Get
        End Property

        ''' <summary>
        ''' Sends 16 random bytes and expects them back encrypted under a key built from the
        ''' device's ROM number; the reply is decrypted with AES-ECB and compared byte by byte. It
        ''' runs only with the port open, and only while unchecked or after m_oGetDeviceInfoTimeout
        ''' has expired. Otherwise it returns the cached value if one is marked checked, or False.
        ''' </summary>
        Private Function CheckIsCYTERENDevice() As Boolean
            Dim bIsCYTERENDevice As Boolean = False

            If m_oGNetPlus.PortOpen AndAlso ((Not m_bIsCYTERENDeviceChecked) OrElse m_oGetDeviceInfoTimeout.IsTimeout) Then
                Dim bCmd(17) As Byte
                Dim sKeyString As String
                Dim Info As DeviceInfo
                Dim iCmdIndex As Integer
                Dim bReply() As Byte
                Dim bRealPlain() As Byte
                Dim oGNetPlus As GNetPlus = m_oGNetPlus

                sKeyString = Nothing

                ' If GetDeviceInfo returns Nothing or gives a Nothing ROMNumber, no challenge is
                ' sent and the stored result is False.
                Info = GetDeviceInfo()
                If Info IsNot Nothing Then
                    sKeyString = Info.ROMNumber
                End If

                If sKeyString IsNot Nothing Then
                    ' Doubles the ROM number and keeps the first 16 characters as the key; e.g. a
                    ' 10-character value ABCDEFGHIJ gives ABCDEFGHIJABCDEF, and a value under 8
                    ' characters gives a key shorter than 16.
                    sKeyString = Mid(sKeyString & sKeyString, 1, 16)
                    ' Command layout: two zero bytes, then the 16 challenge bytes at positions
                    ' 2-17.
                    bCmd(0) = 0
                    bCmd(1) = 0

                    Dim bChallenge(15) As Byte
                    ' New cryptographic random bytes on every run, so the expected reply differs
                    ' each time.
                    Using oRandom As New System.Security.Cryptography.RNGCryptoServiceProvider()
                        oRandom.GetBytes(bChallenge)
                    End Using

                    For iCmdIndex = 2 To 17
                        bCmd(iCmdIndex) = bChallenge(iCmdIndex - 2)
                    Next

                    bIsCYTERENDevice = m_oGNetPlus.Query(
                        &HF0,
                        bCmd,
                        -1, 0, 0, 0, -1
                    )

                    If bIsCYTERENDevice Then
                        bReply = Nothing
                        ' Reads the single reply payload; only exactly 16 bytes go on to
                        ' decryption.
                        bIsCYTERENDevice = oGNetPlus.GetReplyValue(bReply, -1, 0)

                        If bIsCYTERENDevice Then
                            If bReply IsNot Nothing AndAlso bReply.Length = 16 Then
                                bRealPlain = DecryptAES(bReply, sKeyString)

                                If (bRealPlain IsNot Nothing) Then
                                    ' Each decrypted byte must equal the challenge byte at the
                                    ' same offset; a plaintext shorter than 16 bytes fails.
                                    For iCmdIndex = 0 To 15
                                        If iCmdIndex >= bRealPlain.Length OrElse bRealPlain(iCmdIndex) <> bCmd(2 + iCmdIndex) Then
                                            bIsCYTERENDevice = False
                                            Exit For
                                        End If
                                    Next
                                Else
                                    bIsCYTERENDevice = False
                                End If
                            Else
                                bIsCYTERENDevice = False
                            End If
                        End If
                    End If
                End If

                oGNetPlus = Nothing

                ' Stores the outcome, False included, for IsCYTERENDevice to reuse.
                m_bIsCYTERENDevice = bIsCYTERENDevice

            ElseIf m_bIsCYTERENDeviceChecked Then
                ' When the challenge is skipped but a result is marked checked, that result is
                ' returned.
                bIsCYTERENDevice = m_bIsCYTERENDevice
            End If

            Return bIsCYTERENDevice
        End Function

        ''' <summary>
        ''' String form: converts the input through StringToBytes, encrypts it with the byte
        ''' overload, and turns the result back with BytesToString.
        ''' </summary>
        Private Function EncryptAES(ByVal Input As String, ByVal Key As String) As String
            Return (BytesToString(EncryptAES(StringToBytes(Input), Key)))
        End Function

        ''' <summary>
        ''' AES in ECB mode through CRijndael, using the key's ASCII bytes; any exception returns
        ''' the input unchanged instead of passing the exception on.
        ''' </summary>
        Private Function EncryptAES(ByVal Input() As Byte, ByVal Key As String) As Byte()
            Dim Output As Byte()

            Try
                Dim oCRijndael As CRijndael = New CRijndael()

                Output = oCRijndael.EncryptECBData(
                    Input,
                    System.Text.Encoding.ASCII.GetBytes(Key)
                )

                Return Output
            Catch oEx As Exception
                Return Input
            End Try
        End Function

        ''' <summary>
        ''' String counterpart of the byte decryptor, using the same conversions as EncryptAES.
        ''' </summary>
        Private Function DecryptAES(ByVal Input As String, ByVal Key As String) As String
            Return (BytesToString(DecryptAES(StringToBytes(Input), Key)))
        End Function

        ''' <summary>
        ''' Reverses EncryptAES with the same ASCII key; any exception also returns the input
        ''' unchanged.
        ''' </summary>
        Private Function DecryptAES(ByVal Input() As Byte, ByVal Key As String) As Byte()
            Dim Plain As Byte()

            Try
                Dim oCRijndael As CRijndael = New CRijndael()
                Plain = oCRijndael.DecryptECBData(
                    Input,
                    System.Text.Encoding.ASCII.GetBytes(Key)
                )
                Return Plain
            Catch oEx As Exception
                Return Input
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Maps the transport's last error through ToUM800LErrorCode; the batch methods use it for
        ''' their single-item failure lists.
        ''' </summary>
        Public ReadOnly Property LastErrorCode() As UM800L.UM800LErrorCode
            Get
                Return ToUM800LErrorCode(CInt(m_oGNetPlus.LastErrorCode), True)
            End Get
        End Property

        ''' <summary>
        ''' Name of the current LastErrorCode, worked out again on each read.
        ''' </summary>
        Public ReadOnly Property LastErrorCodeName() As String
            Get
                Return UM800LErrorCodeToName(LastErrorCode)
            End Get
        End Property

        ''' <summary>
        ''' Pass-through to the transport's setting, so a change here also applies to the batch
        ''' methods.
        ''' </summary>
        Public Property WaitMultipleReplyTimeout() As Integer
            Get
                Return m_oGNetPlus.WaitMultipleReplyTimeout
            End Get
            Set(ByVal value As Integer)
                m_oGNetPlus.WaitMultipleReplyTimeout = value
            End Set
        End Property

        ''' <summary>
        ''' Raw command helpers hidden from IntelliSense; each forwards its arguments unchanged to
        ''' m_oGNetPlus and returns the transport's success flag.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function Query(ByVal bFunction As Byte) As Boolean
            Return m_oGNetPlus.Query(bFunction)
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function Query(ByVal bFunction As Byte, ByVal Param As Byte) As Boolean
            Return m_oGNetPlus.Query(bFunction, Param)
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function Query(ByVal bFunction As Byte, ByVal Param As Short) As Boolean
            Return m_oGNetPlus.Query(bFunction, Param)
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function Query(ByVal bFunction As Byte, ByVal Param As Integer) As Boolean
            Return m_oGNetPlus.Query(bFunction, Param)
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function Query(ByVal bFunction As Byte, ByVal Param As Long) As Boolean
            Return m_oGNetPlus.Query(bFunction, Param)
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function Query(ByVal bFunction As Byte, ByVal Param As String) As Boolean
            Return m_oGNetPlus.Query(bFunction, Param)
        End Function

        ''' <summary>
        ''' The array form exposes the same length, offset and timeout arguments that
        ''' CheckIsCYTERENDevice passes to the transport directly.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function Query(ByVal bFunction As Byte, ByVal Params() As Byte, Optional ByVal iLength As Integer = -1,
                              Optional ByVal iOffset As Integer = 0, Optional ByVal iTimeout As Integer = 0,
                              Optional ByVal iReSendCmdTimeout As Integer = 0,
                              Optional ByVal iWaitMultipleReplyTimeout As Integer = -1) As Boolean
            Return m_oGNetPlus.Query(bFunction, Params, iLength, iOffset, iTimeout, iReSendCmdTimeout, iWaitMultipleReplyTimeout)
        End Function

        ''' <summary>
        ''' QueryEx variants take an address byte in addition to the function code; otherwise they
        ''' mirror Query.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte) As Boolean
            Return m_oGNetPlus.QueryEx(bAddress, bFunction)
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Byte) As Boolean
            Return m_oGNetPlus.QueryEx(bAddress, bFunction, Param)
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Short) As Boolean
            Return m_oGNetPlus.QueryEx(bAddress, bFunction, Param)
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Integer) As Boolean
            Return m_oGNetPlus.QueryEx(bAddress, bFunction, Param)
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Long) As Boolean
            Return m_oGNetPlus.QueryEx(bAddress, bFunction, Param)
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As String) As Boolean
            Return m_oGNetPlus.QueryEx(bAddress, bFunction, Param)
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Params() As Byte,
                                Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0,
                                Optional ByVal iTimeout As Integer = 0, Optional ByVal iReSendCmdTimeout As Integer = 0,
                                Optional ByVal iWaitMultipleReplyTimeout As Integer = -1) As Boolean
            Return m_oGNetPlus.QueryEx(bAddress, bFunction, Params, iLength, iOffset, iTimeout, iReSendCmdTimeout, iWaitMultipleReplyTimeout)
        End Function

        ''' <summary>
        ''' Reply accessors forward to m_oGNetPlus; MultiReadTag and MultiWriteTag use the same
        ''' count-then-index pattern internally.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function GetReplyValuesCount() As Integer
            Return m_oGNetPlus.GetReplyValuesCount()
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function GetReplyValuesSize(ByVal iIndex As Integer) As Integer
            Return m_oGNetPlus.GetReplyValuesSize(iIndex)
        End Function

        ''' <summary>
        ''' Friend access gives the raw reply buffer list only to code in this assembly.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Friend Function GetReplyValues() As List(Of GNetBuffer)
            Return m_oGNetPlus.GetReplyValues()
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Byte) As Boolean
            Return m_oGNetPlus.GetReplyValues(iIndex, bReplyCode, Value)
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Byte) As Boolean
            Return m_oGNetPlus.GetReplyValues(iIndex, Value)
        End Function

        ''' <summary>
        ''' Indexed read of a reply code and payload; the batch methods call this form with length
        ''' -1 and offset 0.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value() As Byte,
                                       Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
            Return m_oGNetPlus.GetReplyValues(iIndex, bReplyCode, Value, iLength, iOffset)
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value() As Byte,
                                       Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
            Return m_oGNetPlus.GetReplyValues(iIndex, Value, iLength, iOffset)
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Short) As Boolean
            Return m_oGNetPlus.GetReplyValues(iIndex, bReplyCode, Value)
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Short) As Boolean
            Return m_oGNetPlus.GetReplyValues(iIndex, Value)
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Integer) As Boolean
            Return m_oGNetPlus.GetReplyValues(iIndex, bReplyCode, Value)
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Integer) As Boolean
            Return m_oGNetPlus.GetReplyValues(iIndex, Value)
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As String) As Boolean
            Return m_oGNetPlus.GetReplyValues(iIndex, bReplyCode, Value)
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As String) As Boolean
            Return m_oGNetPlus.GetReplyValues(iIndex, Value)
        End Function

        ''' <summary>
        ''' Unindexed forms read a single reply, the way CheckIsCYTERENDevice reads the challenge
        ''' answer.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function GetReplyValue() As ByteBuffer
            Return m_oGNetPlus.GetReplyValue()
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function GetReplyValue(ByRef Value As Byte) As Boolean
            Return m_oGNetPlus.GetReplyValue(Value)
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function GetReplyValue(ByRef Value() As Byte, Optional ByVal iLength As Integer = -1,
                                      Optional ByVal iOffset As Integer = 0) As Boolean
            Return m_oGNetPlus.GetReplyValue(Value, iLength, iOffset)
        End Function

        ''' <summary>
        ''' Short-typed form of the single-reply read.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function GetReplyValue(ByRef Value As Short) As Boolean
            Return m_oGNetPlus.GetReplyValue(Value)
        End Function
    End Class
End Namespace
