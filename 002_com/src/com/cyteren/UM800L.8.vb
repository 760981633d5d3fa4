Imports System.ComponentModel
Imports System.Text

Namespace com.cyteren

    Partial Class UM800L
        Inherits Component


#Region "Common Definition"

#End Region

        ''' <summary>
        ''' Turns the text command into bytes with Encoding.Default, which is the system ANSI code
        ''' page. A Nothing command stays Nothing and is passed on as is, so the byte-array overload
        ''' decides what an empty command means.
        ''' </summary>
        Public Function ExtraCommand(bAddress As Byte, bExtraId As ExtraIdConstants, bExtraCommandType As ExtraCommandType,
                               szCommand As String, iMultiReplayTimeout As Integer) As Boolean
            Dim bCommand As Byte() = Nothing
            If Nothing IsNot szCommand Then
                bCommand = System.Text.Encoding.Default.GetBytes(szCommand)
            End If
            Return ExtraCommand(bAddress, bExtraId, bExtraCommandType, bCommand, iMultiReplayTimeout)
        End Function

        ''' <summary>
        ''' Uses the reader's current address, the return-terminated command type and the reader's
        ''' multiple-reply timeout, so the caller supplies only the extra id and the text.
        ''' </summary>
        Public Function ExtraCommand(bExtraId As ExtraIdConstants, szCommand As String) As Boolean
            Return ExtraCommand(m_oGNetPlus.CurrentAddress, bExtraId, ExtraCommandType.EndWithReturnTeminator,
                                szCommand, m_oGNetPlus.WaitMultipleReplyTimeout)
        End Function



        ''' <summary>
        ''' Sends command 113 with the prepared header and options, then decodes the reply. Bytes
        ''' 0–1 form a big-endian protect method. Only the three known methods give a result; any
        ''' other value, a short reply or an empty copy gives Nothing. For Impinj_QT with at least 4
        ''' bytes, bytes 2–3 become the QT config. For example, reply 00 xx 12 34 with the QT method
        ''' yields config 0x1234.
        ''' </summary>
        Public Function ProtectTagPrivacy(bParams As Byte()) As ProtectTagPrivacy.ProtectTagResult
            Dim oResult As ProtectTagPrivacy.ProtectTagResult = Nothing
            Dim bResult As Boolean = Me.QueryWithReplyEPC(113, bParams, -1, 0, 0, 0)

            If bResult Then
                ' Reset so that only a recognised method in the Select below turns the result back
                ' into success.
                bResult = False

                Dim bReply As Byte() = Nothing
                ' The reply is parsed only when CopyTo returns nonzero. The array is also checked
                ' for at least two bytes, because the method code spans two bytes.
                If 0 <> m_oGNetPlusBytesReplyWithoutEPC.CopyTo(bReply) Then
                    If (Nothing IsNot bReply) AndAlso (2 <= bReply.Length) Then
                        Dim oImpinjQTConfig As ProtectTagPrivacy.ImpinjQTConfig = Nothing
                        Dim bProtectMethod As ProtectTagPrivacy.ProtectMethodConstants =
                                             CType((CInt(bReply(0)) << 8) Or bReply(1),
                                                        ProtectTagPrivacy.ProtectMethodConstants)
                        Select Case bProtectMethod
                            Case com.cyteren.ProtectTagPrivacy.ProtectMethodConstants.Gen2_Untraceable
                                bResult = True
                            Case com.cyteren.ProtectTagPrivacy.ProtectMethodConstants.Impinj_QT
                                ' A QT reply without the two config bytes still succeeds, but it
                                ' yields a plain ProtectTagResult instead of the QT-config
                                ' subtype.
                                If (4 <= bReply.Length) Then
                                    oImpinjQTConfig = New ProtectTagPrivacy.ImpinjQTConfig((CInt(bReply(2)) << 8) Or bReply(3))
                                End If
                                bResult = True
                            Case com.cyteren.ProtectTagPrivacy.ProtectMethodConstants.Impinj_ShortRange
                                bResult = True
                            Case Else
                                '#Donothing
                        End Select
                        If bResult Then
                            If Nothing IsNot oImpinjQTConfig Then
                                oResult = New ProtectTagPrivacy.ProtectTagWithQTConfigResult(m_oCurrentTag, bProtectMethod, oImpinjQTConfig)
                            Else
                                oResult = New ProtectTagPrivacy.ProtectTagResult(m_oCurrentTag, bProtectMethod)
                            End If
                        End If
                    End If
                End If
            End If
            Return oResult
        End Function

        ''' <summary>
        ''' Appends two bytes to the password/EPC header: a constant 2 and the option value. A
        ''' header of N bytes becomes N+2. Returns Nothing without sending anything when the header
        ''' cannot be built.
        ''' </summary>
        Public Function ProtectTagPrivacy(szAccessPassword As String, szEPC As String,
                                          bProtectOption As ProtectTagPrivacy.ProtectTagOptionConstants) _
                  As ProtectTagPrivacy.ProtectTagResult
            Dim oResult As ProtectTagPrivacy.ProtectTagResult = Nothing


            Dim bParams As Byte() = Nothing
            Dim iParamLength As Integer = 0
            Dim bResult As Boolean = MakePasswordWithXEPCHeader(bParams, iParamLength, szAccessPassword, szEPC, m_bXEPCExternFlag)
            If bResult Then
                ' ReDim Preserve grows the header array by exactly two slots and keeps the header
                ' bytes already written in positions 0 to N-1.
                ReDim Preserve bParams(iParamLength + 2 - 1)
                bParams(iParamLength) = 2
                bParams(iParamLength + 1) = CByte(bProtectOption)
                oResult = ProtectTagPrivacy(bParams)
            End If
            Return oResult
        End Function

        Public Function ProtectTagPrivacy(bProtectOption As ProtectTagPrivacy.ProtectTagOptionConstants) _
                  As ProtectTagPrivacy.ProtectTagResult
            ' Uses the all-zero access password string and the PREVIOUS_EPC marker, so no tag
            ' identity has to be given here.
            Return ProtectTagPrivacy("00000000", PREVIOUS_EPC, bProtectOption)
        End Function


        Public Function ProtectTagPrivacy(szAccessPassword As String, bProtectOption As ProtectTagPrivacy.ProtectTagOptionConstants) _
                  As ProtectTagPrivacy.ProtectTagResult
            ' The DirectCast gives Nothing a String type, so the call binds to the EPC-string
            ' overload and not the TagInfo one.
            Return ProtectTagPrivacy(szAccessPassword, DirectCast(Nothing, String), bProtectOption)
        End Function

        Public Function ProtectTagPrivacy(szAccessPassword As String, oTag As TagInfo, bProtectOption As ProtectTagPrivacy.ProtectTagOptionConstants) _
             As ProtectTagPrivacy.ProtectTagResult
            ' Converts the tag to its XEPC string through GetTagXEPC and then follows the same
            ' path as the EPC-string overload.
            Return ProtectTagPrivacy(szAccessPassword, GetTagXEPC(oTag), bProtectOption)
        End Function


        Public Function ProtectTagPrivacy(szAccessPassword As String, oProtectMethodList As System.Collections.Generic.List(Of ProtectTagPrivacy.IProtectCommandArgs)) _
                              As ProtectTagPrivacy.ProtectTagResult
            Return ProtectTagPrivacy(szAccessPassword, DirectCast(Nothing, String), oProtectMethodList)
        End Function

        Public Function ProtectTagPrivacy(szAccessPassword As String, oTag As TagInfo, oProtectMethodList As System.Collections.Generic.List(Of ProtectTagPrivacy.IProtectCommandArgs)) _
                             As ProtectTagPrivacy.ProtectTagResult
            Return ProtectTagPrivacy(szAccessPassword, GetTagXEPC(oTag), oProtectMethodList)
        End Function

        ''' <summary>
        ''' A Nothing or empty list returns Nothing before any command is sent. Otherwise the list
        ''' is copied to an array for the ParamArray overload.
        ''' </summary>
        Public Function ProtectTagPrivacy(szAccessPassword As String, szEPC As String, oProtectMethodList As System.Collections.Generic.List(Of ProtectTagPrivacy.IProtectCommandArgs)) _
                  As ProtectTagPrivacy.ProtectTagResult
            Dim oResult As ProtectTagPrivacy.ProtectTagResult = Nothing
            If (Nothing IsNot oProtectMethodList) AndAlso (0 < oProtectMethodList.Count) Then
                oResult = ProtectTagPrivacy(szAccessPassword, szEPC, oProtectMethodList.ToArray)
            End If
            Return oResult
        End Function

        Public Function ProtectTagPrivacy(szAccessPassword As String, ParamArray oProtectMethods As ProtectTagPrivacy.IProtectCommandArgs()) _
                              As ProtectTagPrivacy.ProtectTagResult
            Return ProtectTagPrivacy(szAccessPassword, DirectCast(Nothing, String), oProtectMethods)
        End Function

        Public Function ProtectTagPrivacy(szAccessPassword As String, oTag As TagInfo, ParamArray oProtectMethods As ProtectTagPrivacy.IProtectCommandArgs()) _
                              As ProtectTagPrivacy.ProtectTagResult
            Return ProtectTagPrivacy(szAccessPassword, GetTagXEPC(oTag), oProtectMethods)
        End Function

        ''' <summary>
        ''' Builds the password/EPC header and then appends each method's argument bytes in the
        ''' order given. A call with no methods passes an empty array, not Nothing, so the header
        ''' alone is still sent; only an explicit Nothing skips the send.
        ''' </summary>
        Public Function ProtectTagPrivacy(szAccessPassword As String, szEPC As String, ParamArray oProtectMethods As ProtectTagPrivacy.IProtectCommandArgs()) _
                  As ProtectTagPrivacy.ProtectTagResult
            Dim oResult As ProtectTagPrivacy.ProtectTagResult = Nothing
            If Nothing IsNot oProtectMethods Then
                Dim bParams As Byte() = Nothing
                Dim iParamLength As Integer = 0
                oResult = Nothing
                Dim bResult As Boolean = MakePasswordWithXEPCHeader(bParams, iParamLength, szAccessPassword, szEPC, m_bXEPCExternFlag)
                If bResult Then
                    Dim oProtectMethodParams As New List(Of Byte)
                    oProtectMethodParams.AddRange(bParams)

                    Dim oProtectMethod As ProtectTagPrivacy.IProtectCommandArgs
                    For Each oProtectMethod In oProtectMethods
                        ' Each argument object supplies its own encoded bytes; nothing here checks
                        ' their length or content.
                        oProtectMethodParams.AddRange(oProtectMethod.GetArgumentBytes)
                    Next

                    bParams = Nothing
                    bParams = oProtectMethodParams.ToArray
                    oResult = ProtectTagPrivacy(bParams)
                End If
            End If
            Return oResult
        End Function


#Region "Hopping Mode Setting"
        ''' <summary>
        ''' Sends command 240 with three parameter bytes: 2, 0, and the low byte of the mode. Any
        ''' mode bits above 0xFF are dropped; for example, 0x103 sends 0x03.
        ''' </summary>
        Public Function SetHoppingMode(iMode As HoppingModeConstaints) As Boolean
            Dim bParams(0 To 2) As Byte
            bParams(0) = 2
            bParams(1) = 0
            bParams(2) = CByte(iMode And &HFF)
            Return m_oGNetPlus.Query(240, bParams, -1, 0, 0, 0, -1)
        End Function

#End Region

#Region "Block Buffer Command"

        ''' <summary>
        ''' Splits the buffer into chunks of at most 250 bytes and sends them together as
        ''' command-115 frames through QueryEx, then parses a single 6-byte reply. A 600-byte buffer
        ''' gives chunks at byte offsets 0, 250 and 500, with lengths 250, 250 and 100.
        ''' </summary>
        Public Function BlockBuffer(bBuffer As Byte()) As BlockBufferResult
            Dim oGNetPlusCommands As New System.Collections.Generic.List(Of GNetPlus.GNetPlusCommand)

            Dim iLength As Integer = 0
            If Nothing IsNot bBuffer Then
                iLength = bBuffer.Length
            End If
            ' An empty or Nothing buffer still sends one command-115 frame carrying only two zero
            ' bytes. Its reply is read the same way, but no checksum comparison can fail it.
            If 0 >= iLength Then
                Dim bParams As Byte() = New Byte(0 To 1) {}
                bParams(0) = 0
                bParams(1) = 0
                oGNetPlusCommands.Add(New GNetPlus.GNetPlusCommand(115, bParams))
            Else
                For i As Integer = 0 To iLength - 1 Step 250
                    Dim iDataLength As Integer = iLength - i
                    If 250 < iDataLength Then
                        iDataLength = 250
                    End If

                    ' Odd chunk lengths are rounded up to an even count, because the reader
                    ' addresses the buffer in 16-bit words. The extra byte stays zero from the
                    ' array allocation. A 101-byte chunk gives 102 data bytes and a 106-byte
                    ' parameter array.
                    Dim iParamLength As Integer = iDataLength + (iDataLength And 1)
                    Dim bParams As Byte() = New Byte(0 To 4 + iParamLength - 1) {}
                    bParams(0) = 0
                    bParams(1) = 0
                    If 250 = iDataLength Then
                        bParams(1) = MAX_EEPROM_READ_WRITE_LEN
                    End If
                    ' The word offset is the byte offset halved. Chunk starts are multiples of
                    ' 250, so they are always even: byte 250 becomes word 125 and byte 500 becomes
                    ' word 250.
                    Dim iOffset As Integer = i >> 1
                    ' The word offset is written big-endian into parameter bytes 2–3, after the
                    ' two leading bytes.
                    bParams(2) = ((iOffset >> 8) And &HFF)
                    bParams(3) = (iOffset And &HFF)
                    Array.Copy(bBuffer, i, bParams, 4, iDataLength)

                    oGNetPlusCommands.Add(New GNetPlus.GNetPlusCommand(115, bParams))

                Next
            End If

            Dim oResult As BlockBufferResult = Nothing
            Dim bReply As Byte() = Nothing
            Dim emResult As UM800LErrorCode = UM800LErrorCode.UNKNOWN
            ' All chunks go out in one QueryEx call; its Boolean result decides how the reply
            ' bytes below are laid out.
            Dim bResult As Boolean = m_oGNetPlus.QueryEx(oGNetPlusCommands.ToArray)
            If m_oGNetPlus.GetReplyValue(bReply, -1, 0) Then
                Dim bOffset As Integer = 0
                emResult = UM800LErrorCode.SUCCESS
                ' On failure the reply begins with an error-code byte, so the data fields start
                ' one byte later and the error code replaces SUCCESS.
                If Not bResult Then
                    bOffset = 1
                    emResult = bReply(0)
                End If

                ' Only a payload of exactly six bytes is parsed: reserved-memory word length,
                ' buffer offset and checksum, each big-endian. Any other size falls through to the
                ' -1 result.
                If 6 = bReply.Length - bOffset Then
                    Dim iChecksum As Integer = -1
                    If Nothing IsNot bBuffer Then
                        ' The expected CRC16 covers the whole caller buffer from seed 0xFFFF, not
                        ' the padded chunks. With no buffer, the value stays -1, which a 16-bit
                        ' reply field can never equal.
                        iChecksum = GNetPlus.GNetPlusCRC16(bBuffer, 0, bBuffer.Length, &HFFFF)
                    End If

                    Dim iReservedMemWordLength As Integer = (CInt(bReply(bOffset)) << 8) Or (bReply(bOffset + 1))
                    Dim iBufferOffset As Integer = (CInt(bReply(bOffset + 2)) << 8) Or (bReply(bOffset + 3))
                    Dim iReplyChecksum As Integer = (CInt(bReply(bOffset + 4)) << 8) Or (bReply(bOffset + 5))

                    If iReplyChecksum <> iChecksum Then
                        ' A mismatch is reported as a checksum error only when data was actually
                        ' sent. An empty fill keeps its earlier code even though the values
                        ' differ.
                        If 0 < iLength Then
                            emResult = UM800LErrorCode.GNETPLUS_GNETCHKERR
                        End If
                    End If
                    oResult = New BlockBufferResult(emResult, iReservedMemWordLength, iBufferOffset, iReplyChecksum)
                End If
            End If
            ' Any unparsed reply is recorded as the reader's last error, and a result with all
            ' three numeric fields set to -1 is returned instead of Nothing.
            If Nothing Is oResult Then
                m_oGNetPlus.SetLastErrorCode(emResult)
                oResult = New BlockBufferResult(emResult, -1, -1, -1)
            End If
            Return oResult
        End Function

        Public Function BlockBuffer() As BlockBufferResult
            ' Passes Nothing, so only the single two-zero-byte frame is sent; this queries the
            ' buffer state without writing data.
            Return Me.BlockBuffer(Nothing)
        End Function

#End Region

#Region "Block Write Command"

        ''' <summary>
        ''' Writes one bank without a password or EPC, with block-word count 0, by wrapping the data
        ''' in a BlockWriteBufferData. All the simpler overloads end up in the main builder further
        ''' down.
        ''' </summary>
        Public Function BlockWrite(bMemBank As Gen2.MemBank, iStartWordAddress As Integer,
                                    bBankDatas As Byte()) _
                        As BlockWriteResult
            Return BlockWrite(DirectCast(Nothing, String), DirectCast(Nothing, String), CByte(0),
                               {New BlockWriteBufferData(bMemBank, iStartWordAddress, bBankDatas)}
                             )
        End Function

        ''' <summary>
        ''' Same as the data overload, but the data comes from the reader's block buffer at
        ''' iBufferWordOffset instead of being sent inline.
        ''' </summary>
        Public Function BlockWrite(bMemBank As Gen2.MemBank, iStartWordAddress As Integer,
                                   iWordLength As Integer, iBufferWordOffset As Integer) _
                       As BlockWriteResult
            Return BlockWrite(DirectCast(Nothing, String), DirectCast(Nothing, String), CByte(0),
                               {New BlockWriteBufferData(bMemBank, iStartWordAddress, iWordLength, iBufferWordOffset)}
                             )
        End Function

        Public Function BlockWrite(bOneBlockWords As Byte, oBlockWriteDataList As System.Collections.Generic.List(Of Gen2.MemBankData)) As BlockWriteResult
            Return BlockWrite(bOneBlockWords, BlockWriteSpacingTimeConstants.Default, oBlockWriteDataList)
        End Function

        ''' <summary>
        ''' A Nothing list becomes a Nothing array, which the main builder reports as a PARAMETER
        ''' error without sending anything.
        ''' </summary>
        Public Function BlockWrite(bOneBlockWords As Byte, bWriteSpacingTime As BlockWriteSpacingTimeConstants,
                                   oBlockWriteDataList As System.Collections.Generic.List(Of Gen2.MemBankData)) _
                       As BlockWriteResult
            Dim oBlockWriteDatas As Gen2.MemBankData() = Nothing
            If Nothing IsNot oBlockWriteDataList Then
                oBlockWriteDatas = oBlockWriteDataList.ToArray
            End If
            Return BlockWrite(DirectCast(Nothing, String), DirectCast(Nothing, String), bOneBlockWords, bWriteSpacingTime, oBlockWriteDatas)
        End Function

        Public Function BlockWrite(AccessPassword As String, EPC As String, bMemBank As Gen2.MemBank, iStartWordAddress As Integer,
                                    bBankDatas As Byte()) As BlockWriteResult
            Return BlockWrite(AccessPassword, EPC, CByte(0),
                               {New BlockWriteBufferData(bMemBank, iStartWordAddress, bBankDatas)}
                             )
        End Function

        Public Function BlockWrite(AccessPassword As String, EPC As String, bMemBank As Gen2.MemBank, iStartWordAddress As Integer,
                                   iWordLength As Integer, iBufferWordOffset As Integer) As BlockWriteResult
            Return BlockWrite(AccessPassword, EPC, CByte(0),
                               {New BlockWriteBufferData(bMemBank, iStartWordAddress, iWordLength, iBufferWordOffset)}
                             )
        End Function

        Public Function BlockWrite(AccessPassword As String, oTag As TagInfo, bMemBank As Gen2.MemBank, iStartWordAddress As Integer,
                                   bBankDatas As Byte()) _
                       As BlockWriteResult
            Return BlockWrite(AccessPassword, GetTagXEPC(oTag), CByte(0),
                               {New BlockWriteBufferData(bMemBank, iStartWordAddress, bBankDatas)}
                             )
        End Function

        Public Function BlockWrite(AccessPassword As String, oTag As TagInfo, bMemBank As Gen2.MemBank, iStartWordAddress As Integer,
                                   iWordLength As Integer, iBufferWordOffset As Integer) _
                       As BlockWriteResult
            Return BlockWrite(AccessPassword, GetTagXEPC(oTag), CByte(0),
                               {New BlockWriteBufferData(bMemBank, iStartWordAddress, iWordLength, iBufferWordOffset)}
                             )
        End Function

        ''' <summary>
        ''' Explicit block-word count with inline data. The write spacing time falls back to its
        ''' Default value through the ParamArray overload.
        ''' </summary>
        Public Function BlockWrite(AccessPassword As String, EPC As String, bOneBlockWords As Byte,
                                   bMemBank As Gen2.MemBank, iStartWordAddress As Integer, bBankDatas As Byte()) _
            As BlockWriteResult
            Return BlockWrite(AccessPassword, EPC, bOneBlockWords, {New BlockWriteBufferData(bMemBank, iStartWordAddress, bBankDatas)})
        End Function

        Public Function BlockWrite(AccessPassword As String, EPC As String,
                                   bOneBlockWords As Byte, bMemBank As Gen2.MemBank,
                                   iStartWordAddress As Integer, iWordLength As Integer, iBufferWordOffset As Integer) _
            As BlockWriteResult
            Return BlockWrite(AccessPassword, EPC, bOneBlockWords, {New BlockWriteBufferData(bMemBank, iStartWordAddress, iWordLength, iBufferWordOffset)})
        End Function

        Public Function BlockWrite(AccessPassword As String, oTag As TagInfo,
                                   bOneBlockWords As Byte, bMemBank As Gen2.MemBank,
                                   iStartWordAddress As Integer, bBankDatas As Byte()) _
            As BlockWriteResult
            Return BlockWrite(AccessPassword, GetTagXEPC(oTag), bOneBlockWords, {New BlockWriteBufferData(bMemBank, iStartWordAddress, bBankDatas)})
        End Function

        Public Function BlockWrite(AccessPassword As String, oTag As TagInfo,
                                   bOneBlockWords As Byte, bMemBank As Gen2.MemBank,
                                   iStartWordAddress As Integer, iWordLength As Integer, iBufferWordOffset As Integer) _
            As BlockWriteResult
            Return BlockWrite(AccessPassword, GetTagXEPC(oTag), bOneBlockWords, {New BlockWriteBufferData(bMemBank, iStartWordAddress, iWordLength, iBufferWordOffset)})
        End Function

        Public Function BlockWrite(AccessPassword As String, oTag As TagInfo,
                                   bOneBlockWords As Byte,
                                   oBlockWriteDataList As System.Collections.Generic.List(Of Gen2.MemBankData)) _
            As BlockWriteResult
            Return BlockWrite(AccessPassword, GetTagXEPC(oTag), bOneBlockWords, oBlockWriteDataList)
        End Function

        Public Function BlockWrite(AccessPassword As String, oTag As TagInfo,
                                   bOneBlockWords As Byte, ParamArray oBlockWriteDatas As Gen2.MemBankData()) _
            As BlockWriteResult
            Return BlockWrite(AccessPassword, GetTagXEPC(oTag), bOneBlockWords, oBlockWriteDatas)
        End Function

        ''' <summary>
        ''' A Nothing list is passed on as a Nothing array and ends as a PARAMETER result, the same
        ''' as in the list overload without a password.
        ''' </summary>
        Public Function BlockWrite(AccessPassword As String, EPC As String,
                                   bOneBlockWords As Byte,
                                   oBlockWriteDataList As System.Collections.Generic.List(Of Gen2.MemBankData)) _
            As BlockWriteResult
            Dim oBlockWriteDatas As Gen2.MemBankData() = Nothing

            If Nothing IsNot oBlockWriteDataList Then
                oBlockWriteDatas = oBlockWriteDataList.ToArray
            End If
            Return BlockWrite(AccessPassword, EPC, bOneBlockWords, oBlockWriteDatas)
        End Function

        Public Function BlockWrite(AccessPassword As String, EPC As String,
                                   bOneBlockWords As Byte, ParamArray oBlockWriteDatas As Gen2.MemBankData()) _
            As BlockWriteResult
            Return BlockWrite(AccessPassword, EPC, bOneBlockWords, BlockWriteSpacingTimeConstants.Default, oBlockWriteDatas)
        End Function

        ''' <summary>
        ''' Builds one command-115 frame: the password/EPC header, a constant 1, the block-word
        ''' count, the spacing time, then the items. Only a six-byte reply produces a detailed
        ''' result. Every other outcome returns a BlockWriteResult with just an error code:
        ''' PARAMETER for bad input or an oversized frame, UNKNOWN for an unreadable reply, or the
        ''' reader's last error.
        ''' </summary>
        Public Function BlockWrite(AccessPassword As String, EPC As String,
                                   bOneBlockWords As Byte, bWriteSpacingTime As BlockWriteSpacingTimeConstants,
                                   ParamArray oBlockWriteDatas As Gen2.MemBankData()) _
            As BlockWriteResult
            Dim oResult As BlockWriteResult = Nothing

            ' PARAMETER stays the result unless a query is actually sent, so null input, a header
            ' failure, a bad custom item or an oversized frame all report it.
            Dim emResult As UM800LErrorCode = UM800LErrorCode.PARAMETER
            If Nothing IsNot oBlockWriteDatas Then
                Dim bParams As Byte() = Nothing
                Dim iParamLength As Integer = 0
                Dim bResult As Boolean = MakePasswordWithXEPCHeader(bParams, iParamLength, AccessPassword, EPC, m_bXEPCExternFlag)
                If bResult Then
                    Dim oBlockWriteParams As New List(Of Byte)
                    oBlockWriteParams.AddRange(bParams)

                    oBlockWriteParams.Add(1)

                    oBlockWriteParams.Add(bOneBlockWords)
                    oBlockWriteParams.Add(bWriteSpacingTime)

                    Dim oBlockWriteData As Gen2.MemBankData = Nothing
                    ' A custom item is recognised only when it is the sole entry. Its ToArray
                    ' bytes then replace the per-item encoding entirely.
                    If 1 = oBlockWriteDatas.Length Then
                        oBlockWriteData = oBlockWriteDatas(0)
                    End If

                    Dim oCustomizedBlockWrite As CustomizedBlockWriteData = Nothing

                    Dim bMemBank As Gen2.MemBank
                    Dim iStartWordAddress As Integer
                    Dim iWordLength As Integer
                    Dim bDatas As Byte()
                    If TypeOf oBlockWriteData Is CustomizedBlockWriteData Then
                        oCustomizedBlockWrite = DirectCast(oBlockWriteData, CustomizedBlockWriteData)
                        Dim bCustomize As Byte() = oCustomizedBlockWrite.ToArray
                        If Nothing IsNot bCustomize Then
                            oBlockWriteParams.AddRange(bCustomize)
                        Else
                            bResult = False
                        End If
                    Else
                        ' Each item takes nine bytes plus either its data bytes or a two-byte
                        ' buffer offset. With a header of H bytes, one inline 8-byte item gives
                        ' H+3+5+8, and one buffered item gives H+10.
                        For Each oBlockWriteData In oBlockWriteDatas
                            With oBlockWriteData
                                bMemBank = .MemBank
                                iStartWordAddress = .StartWordAddress
                                iWordLength = .WordLength
                                bDatas = .BankDatas
                            End With

                            Dim iBufferWordOffset As Integer = -1
                            If TypeOf oBlockWriteData Is BlockWriteBufferData Then
                                Dim oBufferData As BlockWriteBufferData = DirectCast(oBlockWriteData, BlockWriteBufferData)
                                ' Buffered items set bit 0x40 on the bank byte and carry their
                                ' buffer word offset instead of data. Items that are not buffered
                                ' keep the plain bank value.
                                If oBufferData.IsUseBlockBuffer Then
                                    iBufferWordOffset = oBufferData.BufferWordOffset
                                    bMemBank = UHF_PC_EPC_MAX_BYTE_LENGTH Or bMemBank
                                End If
                            ElseIf TypeOf oBlockWriteData Is CustomizedBlockWriteData Then
                                bResult = False
                                Exit For
                            End If

                            With oBlockWriteParams
                                .Add(bMemBank)
                                .Add((iStartWordAddress >> 8) And &HFF)
                                .Add(iStartWordAddress And &HFF)
                                .Add((iWordLength >> 8) And &HFF)
                                .Add(iWordLength And &HFF)
                                ' Inline data is appended as given, without padding. When an item
                                ' has no data, the buffer word offset is written, and for items
                                ' that are not buffered this is the default -1, sent as FF FF.
                                If Nothing IsNot bDatas Then
                                    .AddRange(bDatas)
                                Else
                                    .Add((iBufferWordOffset >> 8) And &HFF)
                                    .Add((iBufferWordOffset) And &HFF)
                                End If
                            End With
                        Next
                    End If

                    ' The whole parameter list has to fit in 255 bytes. A longer frame is not sent
                    ' and the result stays PARAMETER.
                    If (bResult) AndAlso (&HFF >= oBlockWriteParams.Count) Then
                        bResult = m_oGNetPlus.Query(115, oBlockWriteParams.ToArray, -1, 0, 0, 0, -1)
                        If bResult Then
                            ' Once the query succeeds, UNKNOWN covers a missing reply; the reply's
                            ' own error code replaces it when one arrives.
                            emResult = UM800LErrorCode.UNKNOWN
                            Dim oReply As UM800L.ReplyWithTagInfoBuffer = GetReplyWithTagInfo()
                            If Nothing IsNot oReply Then
                                emResult = oReply.ErrorCode

                                ' The six reply bytes are a leading byte, the bank, then
                                ' big-endian start word and word length. For example, 00 03 00 02
                                ' 00 04 gives bank 3, start 2, length 4.
                                If 6 = oReply.GetSize Then
                                    Dim iResult As Integer
                                    Dim bReplyBuffer As Byte() = oReply.Buffer
                                    iResult = bReplyBuffer(0)
                                    bMemBank = CType(bReplyBuffer(1), Gen2.MemBank)
                                    iStartWordAddress = (CInt(bReplyBuffer(2)) << 8) Or bReplyBuffer(3)
                                    iWordLength = (CInt(bReplyBuffer(4)) << 8) Or bReplyBuffer(5)
                                    oResult = New BlockWriteResult(emResult, bMemBank, iStartWordAddress, iWordLength)

                                End If
                            End If
                        Else
                            '#Failure
                            emResult = CType(m_oGNetPlus.LastErrorCode, UM800LErrorCode)
                        End If
                    End If
                End If
            End If
            If Nothing Is oResult Then
                oResult = New BlockWriteResult(emResult)
            End If



            Return oResult
        End Function
#End Region

#Region "Multi-Result Content"
        ''' <summary>
        ''' A per-bank outcome of a multi-bank operation: the bank, its word range or data, and the
        ''' error code that came back for that bank.
        ''' </summary>
        <DebuggerNonUserCode(), DebuggerDisplay("MemBank: {MemBank}, Start: {StartWordAddress}, Words: {WordLength}, Result: {ErrorCode}")>
        Friend Class MultiResultItem
            Inherits Gen2.MemBankData(Of ResultMemBank)
            <DebuggerNonUserCode()>
            Protected Shadows Class MultiResultItemData
                Public ReadOnly MemBank As Gen2.MemBank
                Public ReadOnly IsValid As Boolean
                Public ReadOnly StartWordAddress As Integer
                Public ReadOnly WordLength As Integer
                Public ReadOnly BankDatas As Byte()
                Public ReadOnly IsLocked As Boolean
                Public ReadOnly IsEndOfMemBank As Boolean
                Public ReadOnly ErrorCode As UM800LErrorCode

                Public Sub New(ByVal bMemBank As Gen2.MemBank, ByVal bIsValid As Boolean, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer,
                               ByVal bBankDatas As Byte(),
                               ByVal bIsLocked As Boolean,
                               ByVal bIsEndOfMemBank As Boolean,
                               ByVal iErrorCode As UM800LErrorCode)
                    ' Bank value 255 is the no-bank case used for errors only. Address -1, zero
                    ' length and no data are forced, whatever the caller passed.
                    If CType(255, Gen2.MemBank) = bMemBank Then
                        iStartWordAddress = -1
                        iWordLength = 0
                        bBankDatas = Nothing
                        bIsLocked = False
                        bIsEndOfMemBank = False
                    Else
                        ' Bank bytes carry flags: 0x20 means locked and 0x40 means end of bank.
                        ' Both are stripped, leaving the plain bank number. For example, 0x63
                        ' gives bank 3, locked and end-of-bank.
                        If &H20 And bMemBank Then
                            bIsLocked = True
                            bMemBank = (Not &H20) And bMemBank
                        End If

                        If UM800L.UHF_PC_EPC_MAX_BYTE_LENGTH And bMemBank Then
                            bIsEndOfMemBank = True
                            bMemBank = (Not UM800L.UHF_PC_EPC_MAX_BYTE_LENGTH) And bMemBank
                        End If

                        ' When data is supplied, the word length is always taken from the data and
                        ' any given length is ignored. Odd data is padded with one zero byte: 5
                        ' bytes become 6 bytes and 3 words.
                        If Nothing IsNot bBankDatas Then
                            iWordLength = 0

                            Dim iLen As Integer = bBankDatas.Length
                            If iLen And 1 Then
                                iLen += 1
                                ' ReDim Preserve allocates a new array, so the padding does not
                                ' change the caller's array.
                                ReDim Preserve bBankDatas(iLen - 1)
                            End If
                            iWordLength = iLen >> 1
                        End If

                        ' Negative start addresses and lengths are clamped to zero, so only the
                        ' 255 case can store an address of -1.
                        If 0 > iStartWordAddress Then
                            iStartWordAddress = 0
                        End If
                        If 0 > iWordLength Then
                            iWordLength = 0
                        End If
                    End If
                    ' Any nonzero error code marks the item as not valid, even if the caller
                    ' passed IsValid as True.
                    If CInt(iErrorCode) Then
                        bIsValid = False
                    End If

                    Me.MemBank = bMemBank
                    Me.IsValid = bIsValid
                    Me.StartWordAddress = iStartWordAddress
                    Me.WordLength = iWordLength
                    Me.BankDatas = bBankDatas
                    Me.IsLocked = bIsLocked
                    Me.IsEndOfMemBank = bIsEndOfMemBank
                    Me.ErrorCode = iErrorCode
                End Sub
            End Class

            ''' <summary>
            ''' The error code is stored in this class, while all the bank and range fields go to
            ''' the base MemBankData.
            ''' </summary>
            Protected Sub New(oItemData As MultiResultItemData)
                MyBase.New(CType(oItemData.MemBank, ResultMemBank),
                           oItemData.IsValid, oItemData.StartWordAddress, oItemData.WordLength, oItemData.BankDatas,
                           oItemData.IsLocked, oItemData.IsEndOfMemBank)
                Me.ErrorCode = oItemData.ErrorCode
            End Sub

            Protected Sub New(ByVal bMemBank As ResultMemBank,
                              ByVal iStartWordAddress As Integer,
                              ByVal iWordLength As Integer,
                              ByVal bBankDatas As Byte(),
                              ByVal iErrorCode As UM800LErrorCode)
                ' Always starts as valid, unlocked and not end-of-bank; those flags can change
                ' only through the bank bits or a nonzero error code.
                Me.New(New MultiResultItemData(bMemBank, True, iStartWordAddress, iWordLength, bBankDatas, False, False, iErrorCode))
            End Sub

            Public Sub New(ByVal bMemBank As ResultMemBank, ByVal iStartWordAddress As Integer, ByVal WordLength As Integer)
                Me.New(bMemBank, iStartWordAddress, WordLength, Nothing, UM800L.UM800LErrorCode.SUCCESS)
            End Sub

            Public Sub New(ByVal bMemBank As ResultMemBank, ByVal StartWordAddress As Integer, ByVal bBankDatas As Byte())
                Me.New(bMemBank, StartWordAddress, 0, bBankDatas, UM800L.UM800LErrorCode.SUCCESS)
            End Sub

            Public Sub New(ByVal bMemBank As ResultMemBank, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer, ByVal iErrorCode As UM800LErrorCode)
                Me.New(bMemBank, iStartWordAddress, iWordLength, Nothing, iErrorCode)
            End Sub

            Public Sub New(ByVal bMemBank As ResultMemBank, ByVal iStartWordAddress As Integer, ByVal bBankDatas As Byte(), ByVal iErrorCode As UM800LErrorCode)
                Me.New(bMemBank, iStartWordAddress, 0, bBankDatas, iErrorCode)
            End Sub

            Public Sub New(ByVal iErrorCode As UM800LErrorCode)
                ' Creates an error-only item on the 255 sentinel bank, which MultiResultItemData
                ' turns into an empty range.
                Me.New(CType(255, ResultMemBank), 0, 0, Nothing, iErrorCode)
            End Sub

            Public ReadOnly ErrorCode As UM800LErrorCode

            Public ReadOnly Property ErrorCodeName As String
                Get
                    Return UM800LErrorCodeToName(ErrorCode)
                End Get
            End Property

            Public ReadOnly Property IsSuccess As Boolean
                Get
                    Return (ErrorCode = UM800LErrorCode.SUCCESS)
                End Get
            End Property
        End Class

        <DebuggerNonUserCode()>
        Partial Friend Class MultiResultList
            Inherits System.Collections.Generic.List(Of MultiResultItem)
            Public Sub New()
                TagInfo = Nothing
            End Sub
            Public Sub New(oTagInfo As TagInfo)
                TagInfo = oTagInfo
            End Sub
            Public Sub New(szEPC As String)
                Me.New(com.cyteren.TagInfo.Parse(szEPC))
            End Sub

            Public Sub New(bEPCs As Byte())
                Me.New(com.cyteren.TagInfo.Parse(bEPCs))
            End Sub

            ''' <summary>
            ''' Returns a new array copy on each access, so changes to the array do not affect the
            ''' list.
            ''' </summary>
            Public ReadOnly Property Item As MultiResultItem()
                Get
                    Return Me.ToArray
                End Get
            End Property

            Public ReadOnly TagInfo As TagInfo
            Public ReadOnly Property EPC As Gen2.EPCInfo
                Get
                    Dim oInfo As Gen2.EPCInfo = Nothing
                    If Nothing IsNot Me.TagInfo Then
                        oInfo = Me.TagInfo.EPCInfo
                    End If
                    Return oInfo
                End Get
            End Property
            ''' <summary>
            ''' An empty list counts as failure; otherwise every item must be SUCCESS.
            ''' </summary>
            Public ReadOnly Property IsSuccess As Boolean
                Get
                    Dim bResult As Boolean = False
                    If Me.Count > 0 Then
                        bResult = True
                        For Each oResultItem As MultiResultItem In Me
                            If UM800LErrorCode.SUCCESS <> oResultItem.ErrorCode Then
                                bResult = False
                                Exit For
                            End If
                        Next
                    End If
                    Return bResult
                End Get
            End Property
            ''' <summary>
            ''' Matches the error code exactly. When no item matches, the list is empty, never
            ''' Nothing.
            ''' </summary>
            Public Function GetErrorList(ByVal ErrorCode As UM800LErrorCode) As Gen2.TagMemBankList
                Dim oErrorMemBanks As New Gen2.TagMemBankList
                If Me.Count > 0 Then
                    For Each oResultItem As MultiResultItem In Me
                        If oResultItem.ErrorCode = ErrorCode Then
                            oErrorMemBanks.Add(oResultItem)
                        End If
                    Next
                End If
                Return oErrorMemBanks
            End Function
            ''' <summary>
            ''' Joins failed items into one string. Items with the Invalid bank come first; then
            ''' each bank 0–5 that had failures follows as "&lt;bank&gt; Bank &lt;errors&gt;",
            ''' except banks 4 and 5, which omit "Bank". Overrun and lock errors add an inclusive
            ''' word range: start 2 with 4 words gives "(2~5)". Returns Nothing when nothing failed.
            ''' </summary>
            Public Function GetErrorDescriptions(ByVal szMemBankDelimiter As String, ByVal szErrorDelimiter As String) As String
                Dim oSb As New System.Text.StringBuilder
                If Me.Count > 0 Then
                    ' One builder per bank value 0 through 5, indexed directly by the bank number,
                    ' so bank values outside that range cannot be grouped here.
                    Dim aoSb(0 To 5) As StringBuilder
                    For iResultMemBank As ResultMemBank = ResultMemBank.Reserved To CType(5, ResultMemBank)
                        aoSb(iResultMemBank) = New System.Text.StringBuilder
                    Next


                    For Each oResultItem As MultiResultItem In Me
                        With oResultItem
                            If UM800LErrorCode.SUCCESS <> .ErrorCode Then
                                Dim oSbType As StringBuilder
                                If ResultMemBank.Invalid = .MemBank Then
                                    oSbType = oSb
                                Else
                                    oSbType = aoSb(.MemBank)
                                End If

                                If oSbType.Length > 0 Then
                                    oSbType.Append(szErrorDelimiter)
                                End If
                                ' Codes that are not members of the enumeration fall back to
                                ' "Error Code" followed by the name from UM800LErrorCodeToName.
                                If System.Enum.IsDefined(GetType(UM800LErrorCode), .ErrorCode) Then
                                    oSbType.Append(.ErrorCode.ToString)
                                    Select Case .ErrorCode
                                        Case UM800LErrorCode.GEN2_MEMOORY_OVERRUN,
                                             UM800LErrorCode.GEN2_MEMORY_LOCK
                                            oSbType.Append("(")
                                            oSbType.Append(.StartWordAddress.ToString())
                                            oSbType.Append("~")
                                            oSbType.Append((.StartWordAddress + .WordLength - 1).ToString())
                                            oSbType.Append(")")
                                    End Select
                                Else
                                    oSbType.Append("Error Code " + .ErrorCodeName)
                                End If
                            End If
                        End With
                    Next


                    ' Bank groups are appended after the general errors that already sit in oSb,
                    ' so the bank delimiter appears only between non-empty parts.
                    For iResultMemBank As ResultMemBank = ResultMemBank.Reserved To CType(5, ResultMemBank)
                        Dim oSbType As StringBuilder
                        oSbType = aoSb(iResultMemBank)
                        If oSbType.Length > 0 Then
                            If oSb.Length > 0 Then
                                oSb.Append(szMemBankDelimiter)
                            End If

                            Select Case iResultMemBank
                                Case CType(4, ResultMemBank), CType(5, ResultMemBank)
                                    oSb.Append(iResultMemBank.ToString & " " & oSbType.ToString)
                                Case Else
                                    oSb.Append(iResultMemBank.ToString & " Bank " & oSbType.ToString)
                            End Select
                        End If
                    Next
                End If

                Dim szResult As String = Nothing
                If (oSb.Length > 0) Then
                    szResult = oSb.ToString()
                End If
                Return szResult
            End Function

            Public Function GetErrorDescriptions() As String
                ' Default delimiters: "; " between bank groups and ", " between errors within a
                ' group.
                Return GetErrorDescriptions("; ", ", ")
            End Function


            Public ReadOnly Property SuccessMemBanks As Gen2.TagMemBankList
                Get
                    Return GetErrorList(UM800LErrorCode.SUCCESS)
                End Get
            End Property
            Public ReadOnly Property LockMemBanks As Gen2.TagMemBankList
                Get
                    Return GetErrorList(UM800LErrorCode.GEN2_MEMORY_LOCK)
                End Get
            End Property
            Public ReadOnly Property OverrunMemBanks As Gen2.TagMemBankList
                Get
                    Return GetErrorList(UM800LErrorCode.GEN2_MEMOORY_OVERRUN)
                End Get
            End Property
        End Class
#End Region

    End Class
End Namespace
