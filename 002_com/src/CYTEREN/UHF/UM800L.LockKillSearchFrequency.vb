Imports System.ComponentModel

Namespace CYTEREN.UHF
    Partial Public Class UM800L
        Inherits Component

#Region "GNetPlus 模組"

#Region "Read Value"

        ''' <summary>
        ''' Get 1 byte return command value<br/>
        ''' 取得回傳值的第一個 Byte 資料<br/>
        ''' </summary>
        ''' <param name="Value">return value (1 byte)<br/>回傳值(1個byte)</param>
        ''' <returns>get successfully or not<br/>是否有成功</returns>
        <EditorBrowsable(EditorBrowsableState.Never)> _
        Public Function GetReplyValue(ByRef Value As String) As Boolean
            Return m_oGNetPlus.GetReplyValue(Value)
        End Function

        ''' <summary>
        ''' get return value size<br/>
        ''' 取得回傳值的 Byte 個數<br/>
        ''' </summary>
        ''' <returns>return value count<br/>Byte 個數</returns>
        <EditorBrowsable(EditorBrowsableState.Never)> _
        Public Function GetReplyValueSize() As Integer
            Return m_oGNetPlus.GetReplyValueSize
        End Function

#End Region

#End Region

#Region "Private member"

#End Region

#Region "Private Member"


#End Region

#Region "Mulit Tag Reply"

        ''' <summary>
        ''' Sends one command and walks every reply item the device returns within
        ''' iMultiReplayTimeout milliseconds. It sets m_oCurrentTag from the first tag reply when
        ''' one is expected.
        ''' </summary>
        Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Params() As Byte, _
                                           Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, _
                                           Optional ByVal iMultiReplayTimeout As Integer = 1000) As Boolean

            Dim bRet As Boolean

            Dim i As Integer
            Dim Value() As Byte
            Dim Status As Byte
            Dim iLen As Integer

            'flag to ensure this function can receive a tag info
            Dim bTagInfoStage As Boolean

            bTagInfoStage = False
            ' A first parameter byte whose low seven bits are not all set means a reply carrying
            ' tag information is expected. The previous tag is dropped before sending. Params must
            ' hold at least one byte when it is not Nothing, because Params(0) is read.
            If Not Params Is Nothing AndAlso (Params(0) And &H7F) <> &H7F Then
                'if first byte is not all checked inventory
                m_oCurrentTag = Nothing
                bTagInfoStage = True
            End If
            With m_oGNetPlus
                bRet = .QueryEx(bAddress, bFunction, Params, iLength, iOffset, 0, 0, iMultiReplayTimeout)

                If bRet Then
                    Dim count As Integer

                    count = .GetReplyValuesCount()
                    For i = 0 To count - 1
                        Value = Nothing
                        If .GetReplyValues(i, Status, Value) Then
                            ' Any 0x15 status in the reply list ends the scan with False, even if
                            ' a tag was already parsed from an earlier item.
                            If Status = &H15 Then
                                'if no tag in field
                                bRet = False
                                Exit For
                            ElseIf bTagInfoStage AndAlso Status = &H6 AndAlso Not Value Is Nothing AndAlso _
                                   Value.Length >= 4 AndAlso Value(0) = &H81 Then
                                Dim Data() As Byte
                                ' The tag data starts at index 3. For example, a 10-byte value
                                ' yields a 7-byte array (indexes 3..9) for TagInfo.Parse.
                                iLen = Value.Length - 3
                                ReDim Data(iLen - 1)
                                Array.Copy(Value, 3, Data, 0, iLen)
                                m_oCurrentTag = TagInfo.Parse(Data, m_oNewTagType)
                                Data = Nothing
                                bTagInfoStage = False
                            End If
                        End If
                    Next i

                End If
            End With
            'when get a tag ,function need get "get tag or no tag" return code

            If bTagInfoStage Then
                bRet = False
            End If

            Return bRet
        End Function

        Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte) As Boolean
            Return QueryExMultiReply(bAddress, bFunction, Nothing, -1, 0, 1000)
        End Function

        Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, _
                                           ByVal Param As Byte) As Boolean
            Dim Params(0) As Byte

            Params(0) = Param
            Return QueryExMultiReply(bAddress, bFunction, Params, -1, 0, 1000)
        End Function

        Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, _
                                           ByVal Param As Short) As Boolean
            ' BitConverter emits bytes in the machine's byte order. On little-endian Windows,
            ' Short &H0102 is sent as 02 01, so the &H7F check in the main overload tests the low
            ' byte.
            Return QueryExMultiReply(bAddress, bFunction, BitConverter.GetBytes(Param), -1, 0, 1000)
        End Function

        Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, _
                                           ByVal Param As Integer) As Boolean
            Return QueryExMultiReply(bAddress, bFunction, BitConverter.GetBytes(Param), -1, 0, 1000)
        End Function

        Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, _
                                           ByVal Param As Long) As Boolean
            Return QueryExMultiReply(bAddress, bFunction, BitConverter.GetBytes(Param), -1, 0, 1000)
        End Function

        Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, _
                                            ByVal Param As String) As Boolean
            ' Encoding.Default uses the system ANSI code page, so the bytes sent depend on the
            ' machine's locale. An empty string gives an empty array, which fails the Params(0)
            ' read.
            Return QueryExMultiReply(bAddress, bFunction, System.Text.Encoding.Default.GetBytes(Param), -1, 0, 1000)
        End Function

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

        Private Function QueryMultiReply(ByVal bFunction As Byte, _
                                         ByVal Param As String) As Boolean
            Return QueryExMultiReply(m_oGNetPlus.CurrentAddress, bFunction, Param)
        End Function

        Private Function QueryMultiReply(ByVal bFunction As Byte, ByVal Params() As Byte, _
                             Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, _
             Optional ByVal iMultiReplayTimeout As Integer = 1000) As Boolean
            Return QueryExMultiReply(m_oGNetPlus.CurrentAddress, bFunction, Params, iLength, iOffset, iMultiReplayTimeout)
        End Function
#End Region

#Region "Query with first return item is EPC"

        ''' <summary>
        ''' query function with first item is EPC<br/>
        ''' 查詢指令(所有read並帶有EPC回傳包含的命令 0x03, 0x08, 0x0B, 0x11, 0x12, 0x13, 0x14, 0x16)<br/>
        ''' </summary>
        ''' <param name="bAddress">query device address <br/>查詢的裝置位置</param>
        ''' <param name="bFunction">query function address<br/>查詢的命令</param>
        ''' <param name="Params">command parameters<br/>命令的參數</param>
        ''' <param name="iLength">params length, when &lt; 0, full data length<br/>
        ''' 參數的長度, &lt; 0 表示擺滿資料長度</param>
        ''' <param name="iOffset">params offset<br/>參數的偏移個數</param>
        ''' <returns>query successfully or not<br/>
        ''' 查詢是否成功
        ''' </returns>
        Public Function QueryExWithReplyEPC(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Params() As Byte, _
                                            Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, _
                              Optional ByVal iTimeout As Integer = 0, Optional ByVal iReSendCmdTimeout As Integer = 0) As Boolean

            Dim GNetPlus As GNetPlus
            Dim bRet As Boolean

            ' Both the buffer and the current tag are cleared before sending, so a failed or short
            ' reply never leaves data from an earlier command behind.
            m_oGNetPlusReplyWithoutEPC.Clear()
            m_oCurrentTag = Nothing
            GNetPlus = m_oGNetPlus
            bRet = GNetPlus.QueryEx(bAddress, bFunction, Params, iLength, iOffset, iTimeout, iReSendCmdTimeout)

            ' From here on, iOffset is reused as the read cursor into the reply, not the parameter
            ' offset. When the query fails, the reply carries one extra leading byte, so the EPC
            ' length is read from index 1 instead of 0.
            iOffset = 0
            If Not bRet Then
                iOffset = 1
            End If
            Dim Datas() As Byte
            Dim iRLength, iEPCLength As Integer
            Dim Data() As Byte
            Dim EPCInfo As TagInfo

            Datas = Nothing
            Data = Nothing
            EPCInfo = Nothing
            'if bRet is ok, use this code for reply no EPC bit data save to current address
            If GNetPlus.GetReplyValueSize > iOffset AndAlso GNetPlus.GetReplyValue(Datas) Then
                ' Reply layout: [optional leading byte] [EPC length] [EPC bytes] [2-byte bit
                ' count] [data bytes]. The EPC length byte counts bytes, not words.
                iEPCLength = Datas(iOffset)
                iOffset += 1

                If iEPCLength > 0 Then
                    ' An EPC length that runs past the end of the reply leaves EPCInfo as Nothing.
                    ' The cursor still advances, so iRLength goes negative and nothing is stored.
                    If iOffset + iEPCLength <= Datas.Length Then
                        ReDim Data(iEPCLength - 1)
                        Array.Copy(Datas, iOffset, Data, 0, iEPCLength)
                        EPCInfo = TagInfo.Parse(Data, m_oNewTagType)
                    End If
                    iOffset += iEPCLength
                End If

                iRLength = Datas.Length - iOffset
                If iRLength >= 2 Then
                    Dim bits As Integer

                    ' The bit count after the EPC is a 16-bit big-endian value, high byte first.
                    bits = CInt(Datas(iOffset)) << 8 Or CInt(Datas(iOffset + 1))
                    iOffset += 2

                    iRLength = Datas.Length - iOffset
                    'protect last byte is invaild with EPC value
                    If iRLength <> (bits + 7) >> 3 Then
                        iRLength = -1
                    End If
                End If

                ' With fewer than two bytes left after the EPC, the bit-count check is skipped.
                ' The remaining zero or one byte is kept as is, and the tag is accepted.
                If iRLength >= 0 Then
                    If iRLength > 0 Then
                        m_oGNetPlusReplyWithoutEPC.Append(Datas, iOffset, iRLength)
                    End If
                    m_oCurrentTag = EPCInfo
                End If

            End If
            GNetPlus = Nothing

            ' The result is the query outcome only. A reply that fails the layout checks still
            ' returns True, but with no current tag and an empty buffer.
            Return bRet

        End Function


        ''' <summary>
        ''' query function with first item is EPC ( use current address )<br/>
        ''' 查詢指令(所有read並帶有EPC回傳包含的命令 0x03, 0x08, 0x0B, 0x11, 0x12, 0x13, 0x14, 0x16)<br/>
        ''' ，使用目前位置
        ''' </summary>
        ''' <param name="bFunction">query function address<br/>查詢的命令</param>
        ''' <param name="Params">command parameters<br/>命令的參數</param>
        ''' <param name="iLength">params length, when &lt; 0, full data length<br/>
        ''' 參數的長度, &lt; 0 表示擺滿資料長度</param>
        ''' <param name="iOffset">params offset<br/>參數的偏移個數</param>
        ''' <returns>query successfully or not<br/>
        ''' 查詢是否成功
        ''' </returns>
        Public Function QueryWithReplyEPC(ByVal bFunction As Byte, ByVal Params() As Byte, _
                                    Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, _
                                     Optional ByVal iTimeout As Integer = 0, Optional ByVal iReSendCmdTimeout As Integer = 0) As Boolean
            Return QueryExWithReplyEPC(m_oGNetPlus.CurrentAddress, bFunction, Params, iLength, iOffset, iTimeout, iReSendCmdTimeout)
        End Function

        ''' <summary>
        ''' get reply without EPC information object<br/>
        ''' 取得回傳值但無 EPC 資訊的資料物件
        ''' </summary>
        ''' <returns>ByteBuffer buffer object<br/>ByteBuffer 資料物件</returns>
        Friend Function GetReplyWithoutEPCValue() As ByteBuffer
            ' This returns the live buffer itself, so its contents change on the next EPC-reply
            ' query.
            Return m_oGNetPlusReplyWithoutEPC
        End Function

        ''' <summary>
        ''' get reply without EPC information at first Byte<br/>
        ''' 取得回傳值但無 EPC 資訊的第一個 Byte 資料
        ''' </summary>
        ''' <param name="Value">return value<br/>回傳的資料</param>
        ''' <returns>Get value success or not<br/>是否有取得資料成功</returns>
        Public Function GetReplyWithoutEPCValue(ByRef Value As Byte) As Boolean
            Return m_oGNetPlusReplyWithoutEPC.CopyTo(Value)
        End Function

        ''' <summary>
        ''' get Byte(s) return command value without EPC information<br/>
        ''' 取得回傳值但無 EPC 資訊的 byte(s) 資料
        ''' </summary>
        ''' <param name="Value">return value<br/>回傳的資料</param>
        ''' <param name="iLength">return value byte count<br/>要取得 byte 資料數</param>
        ''' <param name="iOffset">return value offset<br/>資料偏移的個數</param>
        ''' <returns>get value is successful or not<br/>是否有取得資料成功</returns>
        Public Function GetReplyWithoutEPCValue(ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, _
                                          Optional ByVal iOffset As Integer = 0) As Boolean
            Return m_oGNetPlusReplyWithoutEPC.CopyTo(Value, iOffset, iLength)
        End Function

        ''' <summary>
        ''' get Interger value without EPC information<br/>
        ''' 取得回傳值但無 EPC 資訊的整數資料<br/>
        ''' </summary>
        ''' <param name="Value">return value<br/> 回傳的資料</param>
        ''' <returns>Is value get successful or not<br/>是否有取得資料</returns>
        Public Function GetReplyWithoutEPCValue(ByRef Value As Short) As Boolean
            Return m_oGNetPlusReplyWithoutEPC.CopyTo(Value)
        End Function

        ''' <summary>
        ''' get Interger value without EPC information<br/>
        ''' 取得回傳值但無 EPC 資訊的整數資料<br/>
        ''' </summary>
        ''' <param name="Value">return value<br/> 回傳的資料</param>
        ''' <returns>Is value get successful or not<br/>是否有取得資料</returns>
        Public Function GetReplyWithoutEPCValue(ByRef Value As Integer) As Boolean
            Return m_oGNetPlusReplyWithoutEPC.CopyTo(Value)
        End Function

        ''' <summary>
        ''' get ASCII String value without EPC information<br/>
        ''' 取得回傳值但無 EPC 資訊的 ASCII 字串資料<br/>
        ''' </summary>
        ''' <param name="Value">return value<br/> 回傳的資料</param>
        ''' <returns>Is value get successful or not<br/>是否有取得資料</returns>
        Public Function GetReplyWithoutEPCValue(ByRef Value As String) As Boolean
            Return m_oGNetPlusReplyWithoutEPC.CopyTo(Value)
        End Function

        ''' <summary>
        ''' get reply value without EPC information size<br/>
        ''' 取得回傳值但無 EPC 資訊的數值個數
        ''' </summary>
        ''' <returns>value count<br/>資料個數</returns>
        Public Function GetReplyWithoutEPCValueSize() As Integer
            Return m_oGNetPlusReplyWithoutEPC.GetSize
        End Function

        ''' <summary>
        ''' get Current EPC Information<br/>
        ''' 取得目前的 EPC 資訊
        ''' </summary>
        ''' <value>Current EPC Information object<br/>目前的 EPC 資訊物件</value>
        ''' <returns>Current EPC Information object<br/>目前的 EPC 資訊物件</returns>
        Public ReadOnly Property CurrentEPC() As Gen2.EPCInfo
            Get
                ' Nothing when no current tag is held.
                Dim oEPCInfo As Gen2.EPCInfo
                oEPCInfo = Nothing
                If Not m_oCurrentTag Is Nothing Then
                    oEPCInfo = m_oCurrentTag.EPCInfo
                End If
                Return oEPCInfo
            End Get
        End Property


        ''' <summary>
        ''' get Current Tag information<br/>
        ''' 取得目前的 Tag 資訊
        ''' </summary>
        ''' <value>Current TagInfo object<br/>目前的 Tag 資訊物件</value>
        ''' <returns>Current TagInfo object<br/>目前的 Tag 資訊物件</returns>
        Public ReadOnly Property CurrentTag() As TagInfo
            Get
                Return m_oCurrentTag
            End Get
        End Property

#End Region

#Region "Lock Tag"

        ''' <summary>
        ''' Lock Tag<br/>
        ''' 鎖定標籤
        ''' </summary>
        ''' <param name="szAccessPassword">Access Password (0x00000000 ~ 0xffffffff)<br/>存取密碼 (0x00000000 ~ 0xffffffff)</param>
        ''' <param name="szEPC">EPC for Gen2 select (send select command), null or empty, don't send select command<br/>
        ''' Gen2 選擇 EPC (先送選擇命令), null 或者空字串, 不送選擇命令</param>
        ''' <param name="LockInfos">Lock informations<br/>鎖定資訊</param>
        ''' <returns>Lock tag is successful<br/>是否鎖定標籤成功</returns>
        Public Function LockTag(ByVal szAccessPassword As String, ByVal szEPC As String, _
                                    ByVal ParamArray LockInfos() As Gen2.LockTagInfo) As Boolean

            Dim bRet As Boolean
            Dim Params() As Byte
            Dim iOffset As Integer

            Params = Nothing
            iOffset = 0
            ' An empty or Nothing lock list returns False without building the header or sending.
            If Not LockInfos Is Nothing AndAlso LockInfos.Length > 0 Then
                bRet = MakePasswordWithEPCHeader(Params, iOffset, szAccessPassword, szEPC)
            Else
                bRet = False
            End If

            If bRet Then
                Dim i As Integer
                Dim iNewMaskPower As Integer
                Dim iMaskPower As Integer

                iMaskPower = 0
                ' The array is resized to keep the header and add two bytes (bank, action) per
                ' lock entry.
                ReDim Preserve Params(LockInfos.Length * 2 + iOffset - 1)

                For i = 0 To LockInfos.Length - 1
                    With LockInfos(i)
                        ' An undefined bank or action rejects the whole call before anything is
                        ' sent.
                        bRet = [Enum].IsDefined(GetType(Gen2.LockMemBank), .MemBank) AndAlso _
                               [Enum].IsDefined(GetType(Gen2.LockAction), .LockAction)

                        If Not bRet Then
                            Exit For
                        End If

                        ' Each bank gets its own bit, for example bank 2 uses bit value 4. A bank
                        ' that appears twice rejects the whole call before anything is sent.
                        iNewMaskPower = 1 << .MemBank
                        If (iMaskPower And iNewMaskPower) <> 0 Then
                            bRet = False
                            Exit For
                        End If

                        Params(iOffset) = CType(.MemBank, Byte)
                        Params(iOffset + 1) = CType(.LockAction, Byte)
                        iOffset += 2
                        iMaskPower = iMaskPower Or iNewMaskPower
                    End With
                Next i
                If bRet Then
                    If Params.Length <> iOffset Then
                        ReDim Preserve Params(iOffset - 1)
                    End If
                    ' Command 0x61 is sent through the EPC-reply path, so the current tag and
                    ' trailing data are refreshed from its reply.
                    bRet = QueryWithReplyEPC(&H61, Params)
                End If
            End If
            Return bRet
        End Function

        ''' <summary>
        ''' Lock Tag<br/>
        ''' 鎖定標籤
        ''' </summary>
        ''' <param name="szAccessPassword">Access Password (0x00000000 ~ 0xffffffff)<br/>存取密碼 (0x00000000 ~ 0xffffffff)</param>
        ''' <param name="oTag">TagInfo object for Gen2 select (send select command), null, don't send select command<br/>
        ''' 需要 Gen2 選擇的 Tag 資訊物件 (先送選擇命令), null, 不送選擇命令</param>
        ''' <param name="LockInfos">Lock informations<br/>鎖定資訊</param>
        ''' <returns>Lock tag is successful<br/>是否鎖定標籤成功</returns>
        Public Function LockTag(ByVal szAccessPassword As String, ByVal oTag As TagInfo, _
                                ByVal ParamArray LockInfos() As Gen2.LockTagInfo) As Boolean
            Return LockTag(szAccessPassword, GetTagXEPC(oTag), LockInfos)
        End Function

        ''' <summary>
        ''' lock Tag<br/>
        ''' 鎖定標籤
        ''' </summary>
        ''' <param name="szAccessPassword">Access Password (0x00000000 ~ 0xffffffff)<br/>存取密碼 (0x00000000 ~ 0xffffffff)</param>
        ''' <param name="szEPC">EPC for Gen2 select (send select command), null or empty, don't send select command<br/>
        ''' Gen2 選擇 EPC (先送選擇命令), null 或者空字串, 不送選擇命令</param>
        ''' <param name="LockInfoList">LockTagInfo object list<br/>LockTagInfo 資料物件列表</param>
        ''' <returns>Lock tag is successful<br/>是否鎖定標籤成功</returns>
        Public Function LockTag(ByVal szAccessPassword As String, ByVal szEPC As String, _
                          ByVal LockInfoList As List(Of Gen2.LockTagInfo)) As Boolean
            ' LockInfoList must not be Nothing here, because ToArray is called on it directly.
            Return LockTag(szAccessPassword, szEPC, LockInfoList.ToArray)
        End Function

        ''' <summary>
        ''' lock Tag<br/>
        ''' 鎖定標籤
        ''' </summary>
        ''' <param name="szAccessPassword">Access Password (0x00000000 ~ 0xffffffff)<br/>存取密碼 (0x00000000 ~ 0xffffffff)</param>
        ''' <param name="oTag">TagInfo object for Gen2 select (send select command), null, don't send select command<br/>
        ''' 需要 Gen2 選擇的 Tag 資訊物件 (先送選擇命令), null, 不送選擇命令</param>
        ''' <param name="LockInfoList">LockTagInfo object list<br/>LockTagInfo 資料物件列表</param>
        ''' <returns>Lock tag is successful<br/>是否鎖定標籤成功</returns>
        Public Function LockTag(ByVal szAccessPassword As String, ByVal oTag As TagInfo, _
                  ByVal LockInfoList As List(Of Gen2.LockTagInfo)) As Boolean
            Return LockTag(szAccessPassword, GetTagXEPC(oTag), LockInfoList.ToArray)
        End Function

        ''' <summary>
        ''' lock Tag (not select tag)<br/>
        ''' 鎖定標籤 (不作選擇標籤)
        ''' </summary>
        ''' <param name="AccessPassword">Access Password (0x00000000 ~ 0xffffffff)<br/>存取密碼 (0x00000000 ~ 0xffffffff)</param>
        ''' <param name="LockInfoList">LockTagInfo object list<br/>LockTagInfo 資料物件列表</param>
        ''' <returns>Lock tag is successful<br/>是否鎖定標籤成功</returns>
        Public Function LockTag(ByVal AccessPassword As String, ByVal LockInfoList As List(Of Gen2.LockTagInfo)) As Boolean
            ' With a Nothing list the function returns the Boolean default, False, without
            ' sending.
            If Not LockInfoList Is Nothing Then
                Return LockTag(AccessPassword, CStr(Nothing), LockInfoList.ToArray)
            End If
        End Function

        ''' <summary>
        ''' lock Tag (not select tag)<br/>
        ''' 鎖定標籤 (不作選擇標籤)
        ''' </summary>
        ''' <param name="LockInfos">Lock informations<br/>鎖定資訊</param>
        ''' <returns>Lock tag is successful<br/>是否鎖定標籤成功</returns>
        Public Function LockTag(ByVal ParamArray LockInfos() As Gen2.LockTagInfo) As Boolean
            ' A call with no arguments passes an empty array, which returns False.
            Return LockTag(CStr(Nothing), CStr(Nothing), LockInfos)
        End Function

        ''' <summary>
        ''' lock Tag (not select tag)<br/>
        ''' 鎖定標籤 (不作選擇標籤)
        ''' </summary>
        ''' <param name="LockInfoList">LockTagInfo object list<br/>LockTagInfo 資料物件列表</param>
        ''' <returns>Lock tag is successful<br/>是否鎖定標籤成功</returns>
        Public Function LockTag(ByVal LockInfoList As List(Of Gen2.LockTagInfo)) As Boolean
            ' With a Nothing list the function returns the Boolean default, False, without
            ' sending.
            If Not LockInfoList Is Nothing Then
                Return LockTag(CStr(Nothing), CStr(Nothing), LockInfoList.ToArray)
            End If
        End Function

        ''' <summary>
        ''' lock Tag (not select tag)<br/>
        ''' 鎖定標籤 (不作選擇標籤)
        ''' </summary>
        ''' <param name="AccessPassword">Access Password (0x00000000 ~ 0xffffffff)<br/>存取密碼 (0x00000000 ~ 0xffffffff)</param>
        ''' <param name="MemBank">lock memory bank<br/>鎖定的記憶庫</param>
        ''' <param name="LockAction">lock action<br/>鎖定動作</param>
        ''' <returns>Lock tag is successful<br/>是否鎖定標籤成功</returns>
        Public Function LockTag(ByVal AccessPassword As String, ByVal MemBank As Gen2.LockMemBank, _
                                ByVal LockAction As Gen2.LockAction) As Boolean
            Return LockTag(AccessPassword, CStr(Nothing), New Gen2.LockTagInfo(MemBank, LockAction))
        End Function

#End Region

#Region "Kill Tag"

        ''' <summary>
        ''' Kill Tag (do not select tag, use current tag information)<br/>
        ''' 關閉標籤 (不作選擇標籤，使用目前 Module 的標籤資訊)
        ''' </summary>
        ''' <param name="KillPassword">Kill Password (0x00000000 ~ 0xffffffff)<br/>關閉密碼  (0x00000000 ~ 0xffffffff)</param>
        ''' <returns>Kill Tag is successful<br/>是否關閉標籤成功</returns>
        Public Function KillTag(ByVal KillPassword As String) As Boolean
            ' This overload always sends the fixed access password string "00000000" and no EPC
            ' select.
            Return KillTag("00000000", CStr(Nothing), KillPassword)
        End Function

        ''' <summary>
        ''' Kill Tag (do not select tag)<br/>
        ''' 關閉標籤 (不作選擇標籤)
        ''' </summary>
        ''' <param name="AccessPassword">Access Password (0x00000000 ~ 0xffffffff)<br/>存取密碼 (0x00000000 ~ 0xffffffff)</param>
        ''' <param name="KillPassword">Kill Password (0x00000000 ~ 0xffffffff)<br/>關閉密碼  (0x00000000 ~ 0xffffffff)</param>
        ''' <returns>Kill Tag is successful<br/>是否關閉標籤成功</returns>
        Public Function KillTag(ByVal AccessPassword As String, ByVal KillPassword As String) As Boolean
            Return KillTag(AccessPassword, CStr(Nothing), KillPassword)
        End Function

        ''' <summary>
        ''' Kill Tag<br/>
        ''' 關閉標籤
        ''' </summary>
        ''' <param name="AccessPassword">Access Password (0x00000000 ~ 0xffffffff)<br/>存取密碼 (0x00000000 ~ 0xffffffff)</param>
        ''' <param name="oTag">need Gen2 select tag object, can be null<br/>需要 Gen2 選擇的標籤物件，可以為 null</param>
        ''' <param name="KillPassword">Kill Password (0x00000000 ~ 0xffffffff)<br/>關閉密碼  (0x00000000 ~ 0xffffffff)</param>
        ''' <returns>Kill Tag is successful<br/>是否關閉標籤成功</returns>
        Public Function KillTag(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal KillPassword As String) As Boolean
            Return KillTag(AccessPassword, GetTagXEPC(oTag), KillPassword)
        End Function

        ''' <summary>
        ''' Kill Tag<br/>
        ''' 關閉標籤
        ''' </summary>
        ''' <param name="AccessPassword">Access Password (0x00000000 ~ 0xffffffff)<br/>存取密碼 (0x00000000 ~ 0xffffffff)</param>
        ''' <param name="EPC">EPC for Gen2 select (send select command), null or empty, don't send select command<br/>
        ''' Gen2 選擇 EPC (先送選擇命令), null 或者空字串, 不送選擇命令</param>
        ''' <param name="KillPassword">Kill Password (0x00000000 ~ 0xffffffff)<br/>關閉密碼  (0x00000000 ~ 0xffffffff)</param>
        ''' <returns>Kill Tag is successful<br/>是否關閉標籤成功</returns>
        Public Function KillTag(ByVal AccessPassword As String, ByVal [EPC] As String, ByVal KillPassword As String) As Boolean
            Dim bRet As Boolean
            Dim Params() As Byte
            Dim iOffset As Integer
            Dim iPasswordLen As Integer

            Params = Nothing
            iOffset = 0
            bRet = False

            ' A Nothing kill password returns False without sending.
            If KillPassword IsNot Nothing Then
                Dim PasswordBytes As Byte()

                ' Any kill password that does not decode to exactly four bytes (when not Nothing)
                ' makes the call return False without sending.
                PasswordBytes = modByte.HexToBytes(KillPassword) 'Nothing or 4 bytes
                iPasswordLen = 4
                If PasswordBytes IsNot Nothing AndAlso PasswordBytes.Length = iPasswordLen Then
                    bRet = MakePasswordWithEPCHeader(Params, iOffset, AccessPassword, [EPC])
                    If bRet Then
                        ' Five bytes are added after the header. The four password bytes go first,
                        ' and the last byte stays zero.
                        ReDim Preserve Params(iOffset + iPasswordLen)
                        Array.Copy(PasswordBytes, 0, Params, iOffset, PasswordBytes.Length)
                        iOffset += 5

                        bRet = QueryWithReplyEPC(&H63, Params)
                    End If
                End If
            End If
            Return bRet
        End Function

#End Region

#Region "Untraceable Tag"

        ''' <summary>
        ''' Untraceable Tag<br/>
        ''' Untraceable 標籤
        ''' </summary>
        ''' <param name="AccessPassword">Access Password (0x00000000 ~ 0xffffffff)<br/>存取密碼 (0x00000000 ~ 0xffffffff)</param>
        ''' <param name="EPC">EPC for Gen2 select (send select command), null or empty, don't send select command<br/>
        ''' Gen2 選擇 EPC (先送選擇命令), null 或者空字串, 不送選擇命令</param>
        ''' <param name="oUntraceableInfo">Untraceable Information object<br/>Untraceable 資訊物件</param>
        ''' <returns>Untraceable Tag is successful<br/>是否 Untraceable 標籤成功</returns>
        ''' <remarks><para>please reference EPC C1G2 specification version 1.2.0 file (page 103)</para>
        ''' <para>請參考 EPC C1G2 specification version 1.2.0 file (page 103)</para></remarks>
        Public Function UntraceableTag(ByVal AccessPassword As String, ByVal [EPC] As String, _
                                      ByVal oUntraceableInfo As UntraceableInfo) As Boolean
            Dim bRet As Boolean
            Dim Params() As Byte
            Dim iOffset As Integer

            Params = Nothing
            bRet = MakePasswordWithEPCHeader(Params, iOffset, AccessPassword, [EPC])
            If bRet Then
                ' Nine bytes follow the header: two fixed bytes, then RFU, the XPC U flag, hide
                ' EPC, the new EPC word length, hide TID, hide user bank and range. Each Boolean
                ' is sent as 1 or 0. oUntraceableInfo must not be Nothing, because its members are
                ' read directly.
                ReDim Preserve Params(iOffset + 9 - 1)
                Params(iOffset + 0) = &HE2
                Params(iOffset + 1) = 0

                With oUntraceableInfo

                    Params(iOffset + 2) = .RFU
                    Params(iOffset + 3) = CByte(IIf(.IsAssertXPCFlagU, 1, 0))
                    Params(iOffset + 4) = CByte(IIf(.IsHideEPC, 1, 0))
                    Params(iOffset + 5) = .NewEPCWordLength
                    Params(iOffset + 6) = .HideTID
                    Params(iOffset + 7) = CByte(IIf(.IsHideUserBank, 1, 0))
                    Params(iOffset + 8) = .Range

                End With

                ' Command 0x69 is sent through the EPC-reply path.
                bRet = QueryWithReplyEPC(&H69, Params)
            End If
            Return bRet
        End Function

        ''' <summary>
        ''' Untraceable Tag (not select tag)<br/>
        ''' Untraceable 標籤 (不作選擇標籤)
        ''' </summary>
        ''' <param name="AccessPassword">Access Password (0x00000000 ~ 0xffffffff)<br/>存取密碼 (0x00000000 ~ 0xffffffff)</param>
        ''' <param name="oUntraceableInfo">Untraceable Information object<br/>Untraceable 資訊物件</param>
        ''' <returns>Untraceable Tag is successful<br/>是否 Untraceable 標籤成功</returns>
        ''' <remarks><para>please reference EPC C1G2 specification version 1.2.0 file (page 103)</para>
        ''' <para>請參考 EPC C1G2 specification version 1.2.0 file (page 103)</para></remarks>
        Public Function UntraceableTag(ByVal AccessPassword As String, _
                                      ByVal oUntraceableInfo As UntraceableInfo) As Boolean
            Return UntraceableTag(AccessPassword, Nothing, oUntraceableInfo)
        End Function

        ''' <summary>
        ''' Untraceable Tag (not select tag, not password)<br/>
        ''' Untraceable 標籤 (不作選擇標籤，不用密碼)
        ''' </summary>
        ''' <param name="oUntraceableInfo">Untraceable Information object<br/>Untraceable 資訊物件</param>
        ''' <returns>Untraceable Tag is successful<br/>是否 Untraceable 標籤成功</returns>
        ''' <remarks><para>please reference EPC C1G2 specification version 1.2.0 file (page 103)</para>
        ''' <para>請參考 EPC C1G2 specification version 1.2.0 file (page 103)</para></remarks>
        Public Function UntraceableTag(ByVal oUntraceableInfo As UntraceableInfo) As Boolean
            Return UntraceableTag(Nothing, Nothing, oUntraceableInfo)
        End Function


        ''' <summary>
        ''' Untraceable Tag<br/>
        ''' Untraceable 標籤
        ''' </summary>
        ''' <param name="AccessPassword">Access Password (0x00000000 ~ 0xffffffff)<br/>存取密碼 (0x00000000 ~ 0xffffffff)</param>
        ''' <param name="EPC">EPC for Gen2 select (send select command), null or empty, don't send select command<br/>
        ''' Gen2 選擇 EPC (先送選擇命令), null 或者空字串, 不送選擇命令</param>
        ''' <param name="bRFU">bit 175-176 of the EPC Memory bank (by default these shall be 00b)<br/>
        ''' EPC 記憶庫的 bit 175-176 (預設為 00b))</param>
        ''' <param name="bIsAssertXPCFlagU">TID memory logically writable: if true then TID memory is logically read-only<br/>
        ''' TID 記憶體可邏輯寫入: if true 時，TID 記憶庫是邏輯唯讀</param>
        ''' <param name="bIsHideEPC">EPC hiding option: if true then set the EPC length to 0 and hide bits 176-271</param>
        ''' <param name="bNewEPCWordLength">Length in 16-bit words of the displayed EPC memory. when Hide_EPC is asserted, this must always be 0</param>
        ''' <param name="bHideTID">TID hiding option: when 01b, then Hide_TID memory  is logically inaccessible. When 10b then TID memory is logically inaccessible above E2hex.</param>
        ''' <param name="bIsHideUserBank">User memory banks hiding option: if true then User memory is logically inaccessible.</param>
        ''' <param name="bRange">bitmask applied to FASI value: when 00b then the behavior of Untraceable is not affected. When 01b, 10b, or 11b, then Untraceable will respond only if the FASI value masked by Range_Flag results in match the address space to which the EPC tag belongs, as described in Table 2-3</param>
        ''' <returns>Untraceable Tag is successful<br/>是否 Untraceable 標籤成功</returns>
        Public Function UntraceableTag(ByVal AccessPassword As String, ByVal [EPC] As String, _
                                       ByVal bRFU As Byte, ByVal bIsAssertXPCFlagU As Boolean, _
                                       ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, _
                                       ByVal bHideTID As UntraceableHideTIDConstants, _
                                       ByVal bIsHideUserBank As Boolean, ByVal bRange As UntraceableRangeConstants) As Boolean

            Return UntraceableTag(AccessPassword, [EPC], New UntraceableInfo(bRFU, bIsAssertXPCFlagU, bIsHideEPC,
                                                   bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))

        End Function


        ''' <summary>
        ''' Untraceable Tag (not select tag)<br/>
        ''' Untraceable 標籤 (不作選擇標籤)
        ''' </summary>
        ''' <param name="AccessPassword">Access Password (0x00000000 ~ 0xffffffff)<br/>存取密碼 (0x00000000 ~ 0xffffffff)</param>
        ''' <param name="bRFU">bit 175-176 of the EPC Memory bank (by default these shall be 00b)<br/>
        ''' EPC 記憶庫的 bit 175-176 (預設為 00b)</param>
        ''' <param name="bIsAssertXPCFlagU">TID memory logically writable: if true then TID memory is logically read-only<br/>
        ''' TID 記憶體可邏輯寫入: if true 時，TID 記憶庫是邏輯唯讀</param>
        ''' <param name="bIsHideEPC">EPC hiding option: if true then set the EPC length to 0 and hide bits 176-271</param>
        ''' <param name="bNewEPCWordLength">Length in 16-bit words of the displayed EPC memory. when Hide_EPC is asserted, this must always be 0</param>
        ''' <param name="bHideTID">TID hiding option: when 01b, then Hide_TID memory  is logically inaccessible. When 10b then TID memory is logically inaccessible above E2hex.</param>
        ''' <param name="bIsHideUserBank">User memory banks hiding option: if true then User memory is logically inaccessible.</param>
        ''' <param name="bRange">bitmask applied to FASI value: when 00b then the behavior of Untraceable is not affected. When 01b, 10b, or 11b, then Untraceable will respond only if the FASI value masked by Range_Flag results in match the address space to which the EPC tag belongs, as described in Table 2-3</param>
        ''' <returns>Untraceable Tag is successful<br/>是否 Untraceable 標籤成功</returns>
        Public Function UntraceableTag(ByVal AccessPassword As String, _
                                       ByVal bRFU As Byte, ByVal bIsAssertXPCFlagU As Boolean, _
                                       ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, _
                                       ByVal bHideTID As UntraceableHideTIDConstants, _
                                       ByVal bIsHideUserBank As Boolean, ByVal bRange As UntraceableRangeConstants) As Boolean

            Return UntraceableTag(AccessPassword, Nothing, New UntraceableInfo(bRFU, bIsAssertXPCFlagU, bIsHideEPC,
                                                   bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))

        End Function

        ''' <summary>
        ''' Untraceable Tag (not select tag, not password)<br/>
        ''' Untraceable 標籤 (不作選擇標籤，不用密碼)
        ''' </summary>
        ''' <param name="bRFU">bit 175-176 of the EPC Memory bank (by default these shall be 00b)<br/>
        ''' EPC 記憶庫的 bit 175-176 (預設為 00b)</param>
        ''' <param name="bIsAssertXPCFlagU">TID memory logically writable: if true then TID memory is logically read-only<br/>
        ''' TID 記憶體可邏輯寫入: if true 時，TID 記憶庫是邏輯唯讀</param>
        ''' <param name="bIsHideEPC">EPC hiding option: if true then set the EPC length to 0 and hide bits 176-271</param>
        ''' <param name="bNewEPCWordLength">Length in 16-bit words of the displayed EPC memory. when Hide_EPC is asserted, this must always be 0</param>
        ''' <param name="bHideTID">TID hiding option: when 01b, then Hide_TID memory  is logically inaccessible. When 10b then TID memory is logically inaccessible above E2hex.</param>
        ''' <param name="bIsHideUserBank">User memory banks hiding option: if true then User memory is logically inaccessible.</param>
        ''' <param name="bRange">bitmask applied to FASI value: when 00b then the behavior of Untraceable is not affected. When 01b, 10b, or 11b, then Untraceable will respond only if the FASI value masked by Range_Flag results in match the address space to which the EPC tag belongs, as described in Table 2-3</param>
        ''' <returns>Untraceable Tag is successful<br/>是否 Untraceable 標籤成功</returns>
        Public Function UntraceableTag(ByVal bRFU As Byte, ByVal bIsAssertXPCFlagU As Boolean, _
                                       ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, _
                                       ByVal bHideTID As UntraceableHideTIDConstants, _
                                       ByVal bIsHideUserBank As Boolean, ByVal bRange As UntraceableRangeConstants) As Boolean

            Return UntraceableTag(Nothing, Nothing, New UntraceableInfo(bRFU, bIsAssertXPCFlagU, bIsHideEPC,
                                                   bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))

        End Function

        ''' <summary>
        ''' Untraceable Tag<br/>
        ''' Untraceable 標籤
        ''' </summary>
        ''' <param name="AccessPassword">Access Password (0x00000000 ~ 0xffffffff)<br/>存取密碼 (0x00000000 ~ 0xffffffff)</param>
        ''' <param name="EPC">EPC for Gen2 select (send select command), null or empty, don't send select command<br/>
        ''' Gen2 選擇 EPC (先送選擇命令), null 或者空字串, 不送選擇命令</param>
        ''' <param name="bIsAssertXPCFlagU">TID memory logically writable: if true then TID memory is logically read-only<br/>
        ''' TID 記憶體可邏輯寫入: if true 時，TID 記憶庫是邏輯唯讀</param>
        ''' <param name="bIsHideEPC">EPC hiding option: if true then set the EPC length to 0 and hide bits 176-271</param>
        ''' <param name="bNewEPCWordLength">Length in 16-bit words of the displayed EPC memory. when Hide_EPC is asserted, this must always be 0</param>
        ''' <param name="bHideTID">TID hiding option: when 01b, then Hide_TID memory  is logically inaccessible. When 10b then TID memory is logically inaccessible above E2hex.</param>
        ''' <param name="bIsHideUserBank">User memory banks hiding option: if true then User memory is logically inaccessible.</param>
        ''' <param name="bRange">bitmask applied to FASI value: when 00b then the behavior of Untraceable is not affected. When 01b, 10b, or 11b, then Untraceable will respond only if the FASI value masked by Range_Flag results in match the address space to which the EPC tag belongs, as described in Table 2-3</param>
        ''' <returns>Untraceable Tag is successful<br/>是否 Untraceable 標籤成功</returns>
        Public Function UntraceableTag(ByVal AccessPassword As String, ByVal [EPC] As String, _
                                       ByVal bIsAssertXPCFlagU As Boolean, _
                                       ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, _
                                       ByVal bHideTID As UntraceableHideTIDConstants, _
                                       ByVal bIsHideUserBank As Boolean, ByVal bRange As UntraceableRangeConstants) As Boolean

            Return UntraceableTag(AccessPassword, [EPC], New UntraceableInfo(bIsAssertXPCFlagU, bIsHideEPC,
                                                   bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))

        End Function


        ''' <summary>
        ''' Untraceable Tag (not select tag)<br/>
        ''' Untraceable 標籤 (不作選擇標籤)
        ''' </summary>
        ''' <param name="AccessPassword">Access Password (0x00000000 ~ 0xffffffff)<br/>存取密碼 (0x00000000 ~ 0xffffffff)</param>
        ''' <param name="bIsAssertXPCFlagU">TID memory logically writable: if true then TID memory is logically read-only<br/>
        ''' TID 記憶體可邏輯寫入: if true 時，TID 記憶庫是邏輯唯讀</param>
        ''' <param name="bIsHideEPC">EPC hiding option: if true then set the EPC length to 0 and hide bits 176-271</param>
        ''' <param name="bNewEPCWordLength">Length in 16-bit words of the displayed EPC memory. when Hide_EPC is asserted, this must always be 0</param>
        ''' <param name="bHideTID">TID hiding option: when 01b, then Hide_TID memory  is logically inaccessible. When 10b then TID memory is logically inaccessible above E2hex.</param>
        ''' <param name="bIsHideUserBank">User memory banks hiding option: if true then User memory is logically inaccessible.</param>
        ''' <param name="bRange">bitmask applied to FASI value: when 00b then the behavior of Untraceable is not affected. When 01b, 10b, or 11b, then Untraceable will respond only if the FASI value masked by Range_Flag results in match the address space to which the EPC tag belongs, as described in Table 2-3</param>
        ''' <returns>Untraceable Tag is successful<br/>是否 Untraceable 標籤成功</returns>
        Public Function UntraceableTag(ByVal AccessPassword As String, _
                                       ByVal bIsAssertXPCFlagU As Boolean, _
                                       ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, _
                                       ByVal bHideTID As UntraceableHideTIDConstants, _
                                       ByVal bIsHideUserBank As Boolean, ByVal bRange As UntraceableRangeConstants) As Boolean

            Return UntraceableTag(AccessPassword, Nothing, New UntraceableInfo(bIsAssertXPCFlagU, bIsHideEPC,
                                                   bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))

        End Function

        ''' <summary>
        ''' Untraceable Tag (not select tag, not password)<br/>
        ''' Untraceable 標籤 (不作選擇標籤，不用密碼)
        ''' </summary>
        ''' <param name="bIsAssertXPCFlagU">TID memory logically writable: if true then TID memory is logically read-only<br/>
        ''' TID 記憶體可邏輯寫入: if true 時，TID 記憶庫是邏輯唯讀</param>
        ''' <param name="bIsHideEPC">EPC hiding option: if true then set the EPC length to 0 and hide bits 176-271</param>
        ''' <param name="bNewEPCWordLength">Length in 16-bit words of the displayed EPC memory. when Hide_EPC is asserted, this must always be 0</param>
        ''' <param name="bHideTID">TID hiding option: when 01b, then Hide_TID memory  is logically inaccessible. When 10b then TID memory is logically inaccessible above E2hex.</param>
        ''' <param name="bIsHideUserBank">User memory banks hiding option: if true then User memory is logically inaccessible.</param>
        ''' <param name="bRange">bitmask applied to FASI value: when 00b then the behavior of Untraceable is not affected. When 01b, 10b, or 11b, then Untraceable will respond only if the FASI value masked by Range_Flag results in match the address space to which the EPC tag belongs, as described in Table 2-3</param>
        ''' <returns>Untraceable Tag is successful<br/>是否 Untraceable 標籤成功</returns>
        Public Function UntraceableTag(ByVal bIsAssertXPCFlagU As Boolean, _
                                       ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, _
                                       ByVal bHideTID As UntraceableHideTIDConstants, _
                                       ByVal bIsHideUserBank As Boolean, ByVal bRange As UntraceableRangeConstants) As Boolean

            Return UntraceableTag(Nothing, Nothing, New UntraceableInfo(bIsAssertXPCFlagU, bIsHideEPC,
                                                   bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))

        End Function

#End Region

#Region "Set/Get Search Tag Mode"


        ''' <summary>
        ''' get Search Tag Mode<br/>
        ''' 取得搜尋標籤的模式
        ''' </summary>
        ''' <param name="iSearchTagMode">Search Tag Mode<br/>搜尋標籤的模式</param>
        ''' <returns>Is get Search Tag Mode success or not<br/>是否有取得搜尋標籤的模式成功</returns>
        Public Function GetSearchTagMode(ByRef iSearchTagMode As SearchTagMode) As Boolean

            Dim bRet As Boolean
            Dim Value() As Byte

            bRet = False
            ' StopSearch is the value left in place when the status query or the reply fails.
            iSearchTagMode = SearchTagMode.StopSearch
            If SearchTag(SearchTagCommand.SearchStatus, Nothing) Then
                If m_oGNetPlus.GetReplyValue(Value) Then
                    If Not Value Is Nothing AndAlso Value.Length > 0 Then
                        ' The reply byte is converted to SearchTagMode without a range check, so
                        ' an undefined byte value still comes through.
                        iSearchTagMode = Value(0)
                        bRet = True
                    End If
                End If

            End If
            Return bRet
        End Function


        ''' <summary>
        ''' help function, send commend to module<br/>
        ''' help function, 下命令給 module
        ''' </summary>
        ''' <param name="bSearchTagCommand">search tag command<br/>搜尋標籤命令</param>
        ''' <param name="oSelectTagInfo">nothing or select tag informations<br/>無或者有的選擇標籤資訊</param>
        ''' <returns>is query successful or not<br/>是否查詢成功</returns>
        Protected Function SearchTag(ByVal bSearchTagCommand As SearchTagCommand, _
                                     ByVal oSelectTagInfo As Gen2.SelectTagInfo) As Boolean

            ' Stop, pause, resume and status send a single command byte with command 0x3D.
            ' NewSearch and AddSearch need oSelectTagInfo with MemBanks, otherwise they return
            ' False without sending. Any other command also returns False.
            Dim bRet As Boolean
            Dim Params() As Byte

            bRet = False
            Select Case bSearchTagCommand
                Case SearchTagCommand.StopSearch, SearchTagCommand.PauseSearch, _
                     SearchTagCommand.ResumeSearch, SearchTagCommand.SearchStatus
                    Params = New Byte(0) {}
                    Params(0) = bSearchTagCommand
                    bRet = m_oGNetPlus.Query(&H3D, Params)
                Case SearchTagCommand.NewSearch, SearchTagCommand.AddSearch
                    If Not oSelectTagInfo Is Nothing AndAlso _
                        Not oSelectTagInfo.MemBanks Is Nothing Then
                        Params = New Byte(256 - 1) {}
                        Dim iPosition As Integer
                        Dim i, iBitLen, iByteLen As Integer

                        iPosition = 0

                        For i = 0 To oSelectTagInfo.MemBanks.Length - 1
                            With oSelectTagInfo.MemBanks(i)
                                iBitLen = .MaskBitLength
                                iByteLen = (iBitLen + 7) >> 3
                            End With
                            ' A mask of zero bits stops the whole call with False. Frames already
                            ' flushed at the check below have been sent and stay in effect.
                            If iByteLen = 0 Then
                                iPosition = 0
                                bRet = False
                                Exit For
                            End If

                            ' A single frame must stay below 0xFF bytes. When the next entry (7
                            ' header bytes plus mask bytes) would not fit, the frame built so far
                            ' is sent first and a new frame is started.
                            If Not (iPosition + iByteLen + 7 < &HFF) Then
                                ReDim Preserve Params(iPosition - 1)
                                bRet = m_oGNetPlus.Query(&H3D, Params)
                                iPosition = 0
                                If Not bRet Then
                                    Exit For
                                End If
                                ReDim Params(256 - 1)
                            End If

                            If iPosition = 0 Then
                                Params(0) = bSearchTagCommand
                                iPosition = 1

                                If bSearchTagCommand = SearchTagCommand.NewSearch Then
                                    With oSelectTagInfo
                                        Params(1) = .Sesstion
                                        Params(2) = .Target
                                    End With
                                    iPosition = 3

                                    ' Only the first frame of a new search carries the session and
                                    ' target. Any later frame is sent as AddSearch, so the device
                                    ' appends to the search instead of restarting it.
                                    bSearchTagCommand = SearchTagCommand.AddSearch
                                End If
                            End If

                            With oSelectTagInfo.MemBanks(i)
                                ' Each mask entry is: action, memory bank, 4-byte big-endian start
                                ' bit, 1-byte bit length, then the mask bytes. For example, a
                                ' 96-bit mask takes 7 + 12 = 19 bytes.
                                Params(iPosition + 0) = .Action
                                Params(iPosition + 1) = .MemBank
                                Dim iStartBit As Integer

                                iStartBit = .MaskStartBit
                                Params(iPosition + 2) = (iStartBit >> 24) And &HFF
                                Params(iPosition + 3) = (iStartBit >> 16) And &HFF
                                Params(iPosition + 4) = (iStartBit >> 8) And &HFF
                                Params(iPosition + 5) = (iStartBit) And &HFF

                                ' Only the low eight bits of the bit length are written into the
                                ' frame.
                                Params(iPosition + 6) = iBitLen And &HFF

                                iPosition += 7
                                ' Exactly iByteLen bytes are copied from MaskDatas, so MaskDatas
                                ' must hold at least that many.
                                Array.Copy(.MaskDatas, 0, Params, iPosition, iByteLen)
                                iPosition += iByteLen
                            End With

                        Next i
                        ' With an empty MemBanks array nothing is sent and the result stays False.
                        If iPosition > 0 Then
                            ReDim Preserve Params(iPosition - 1)
                            bRet = m_oGNetPlus.Query(&H3D, Params)
                        End If

                    End If
            End Select

            Return bRet
        End Function

        ''' <summary>
        ''' search Tags without select Tag<br/>
        ''' 搜尋標籤，不需要標籤選擇方式
        ''' </summary>
        ''' <param name="bNewMode">New Search mode, no select tag<br/>新搜尋的模式，無須選擇標籤方式</param>
        ''' <returns>start search successfully or not<br/>開始搜尋是否成功</returns>
        Public Function SearchTag(ByVal bNewMode As SearchTagMode) As Boolean
            Return SearchTag(CType(bNewMode, SearchTagCommand), CType(Nothing, Gen2.SelectTagInfo))
        End Function

        ''' <summary>
        ''' search Tags by select Tag<br/>
        ''' 搜尋需要標籤選擇方式的標籤
        ''' </summary>
        ''' <param name="bIsNewSearch">is new search or add search to existed search<br/>
        ''' 是否為新搜尋，或加入至現有的搜尋項目</param>
        ''' <param name="oSelectTagInfo">select Tag information object, nothing or [not add search, not have old search]<br/>
        ''' 選擇標籤資訊物件，或者為空的話,[不是加入搜尋的話或者沒有先前搜尋項目]</param>
        ''' <returns>start search successfully or not<br/>開始搜尋是否成功</returns>
        Public Function SearchTag(ByVal bIsNewSearch As Boolean, ByVal oSelectTagInfo As Gen2.SelectTagInfo) As Boolean
            Dim bNewMode As SearchTagCommand

            bNewMode = SearchTagCommand.NewSearch
            If Not bIsNewSearch Then
                bNewMode = SearchTagCommand.AddSearch
            End If
            Return SearchTag(bNewMode, oSelectTagInfo)

        End Function


        ''' <summary>
        ''' search Tags by In Fast-Mode Select Tag<br/>
        ''' 搜尋需要標籤選擇方式的標籤(in Fast-Mode Select Tag)
        ''' </summary>
        ''' <param name="oSelectTagInfo">select Tag information object<br/>選擇標籤資訊物件</param>
        ''' <returns>start search successfully or not<br/>開始搜尋是否成功</returns>
        Public Function SearchTag(ByVal oSelectTagInfo As Gen2.SelectTagInfo) As Boolean
            Return SearchTag(True, oSelectTagInfo)
        End Function

        ''' <summary>
        ''' search Tags by In Fast-Mode Select Tag<br/>
        ''' 搜尋需要標籤選擇方式的標籤(in Fast-Mode Select Tag)
        ''' </summary>
        ''' <param name="oTagInfo">select Tag information object<br/>選擇標籤資訊物件</param>
        ''' <returns>start search successfully or not<br/>開始搜尋是否成功</returns>
        Public Function SearchTag(ByVal oTagInfo As TagInfo) As Boolean
            Return SearchTag(True, GetSelectTagInfo(oTagInfo))
        End Function

        ''' <summary>
        ''' search Tags by select Tag<br/>
        ''' 搜尋需要標籤選擇方式的標籤
        ''' </summary>
        ''' <param name="bIsNewSearch">is new search or add search to existed search<br/>
        ''' 是否為新搜尋，或加入至現有的搜尋項目</param>
        ''' <param name="bMemBank">select memory bank<br/>選擇的記憶庫</param>
        ''' <param name="iMaskStartBit">select memory bank data start bit address, -1 equal 0<br/>
        ''' 選擇的記憶庫資料開始 Bit 位址, -1 same 0</param>
        ''' <param name="bMaskDatas">select memory bank mask data bits, can be less than maskbits length, low bit first, can be nothing.<br/>
        ''' 選擇的記憶庫 mask 資料, 填入的資料長度可以比 Mask 資料長度小, 為低位優先, 可以為空</param>
        ''' <returns>start search successfully or not<br/>開始搜尋是否成功</returns>
        Public Function SearchTag(ByVal bIsNewSearch As Boolean, ByVal bMemBank As Gen2.MemBank, ByVal iMaskStartBit As Integer, _
                           ByVal bMaskDatas() As Byte) As Boolean

            Dim bAction As Gen2.SelectTagAction

            ' A new search selects with Match_To_SL_A_Else_To_NSL_B, and an added search with
            ' Not_Match_To_NSL_B. Both use the SL query flag.
            If bIsNewSearch Then
                bAction = Gen2.SelectTagAction.Match_To_SL_A_Else_To_NSL_B
            Else
                bAction = Gen2.SelectTagAction.Not_Match_To_NSL_B
            End If

            Return SearchTag(bIsNewSearch, New Gen2.SelectTagInfo(Gen2.QuerySelectFlag.SL, _
                                                                  New Gen2.SelectMemBankInfo() {
                                                                    New Gen2.SelectMemBankInfo(bAction, bMemBank, iMaskStartBit, bMaskDatas)
                                                                  }))
        End Function

        ''' <summary>
        ''' search Tags by select Tag<br/>
        ''' 搜尋需要標籤選擇方式的標籤
        ''' </summary>
        ''' <param name="bIsNewSearch">is new search or add search to existed search<br/>
        ''' 是否為新搜尋，或加入至現有的搜尋項目</param>
        ''' <param name="bMemBank">select memory bank<br/>選擇的記憶庫</param>
        ''' <param name="bMaskDatas">select memory bank mask data bits, can be less than maskbits length, low bit first, can be nothing.<br/>
        ''' 選擇的記憶庫 mask 資料, 填入的資料長度可以比 Mask 資料長度小, 為低位優先, 可以為空</param>
        ''' <returns>start search successfully or not<br/>開始搜尋是否成功</returns>
        Public Function SearchTag(ByVal bIsNewSearch As Boolean, ByVal bMemBank As Gen2.MemBank, _
                           ByVal bMaskDatas() As Byte) As Boolean
            Return SearchTag(bIsNewSearch, bMemBank, -1, bMaskDatas)
        End Function

        ''' <summary>
        ''' new search Tags by select Tag<br/>
        ''' 新搜尋需要標籤選擇方式的標籤
        ''' </summary>
        ''' <param name="bMemBank">select memory bank<br/>選擇的記憶庫</param>
        ''' <param name="iMaskStartBit">select memory bank data start bit address, -1 equal 0<br/>
        ''' 選擇的記憶庫資料開始 Bit 位址, -1 same 0</param>
        ''' <param name="bMaskDatas">select memory bank mask data bits, can be less than maskbits length, low bit first, can be nothing.<br/>
        ''' 選擇的記憶庫 mask 資料, 填入的資料長度可以比 Mask 資料長度小, 為低位優先, 可以為空</param>
        ''' <returns>start search successfully or not<br/>開始搜尋是否成功</returns>
        Public Function SearchTag(ByVal bMemBank As Gen2.MemBank, ByVal iMaskStartBit As Integer, _
                           ByVal bMaskDatas() As Byte) As Boolean
            Return SearchTag(True, bMemBank, iMaskStartBit, bMaskDatas)
        End Function

        ''' <summary>
        ''' new search Tags by select Tag<br/>
        ''' 新搜尋需要標籤選擇方式的標籤
        ''' </summary>
        ''' <param name="bMemBank">select memory bank<br/>選擇的記憶庫</param>
        ''' <param name="bMaskDatas">select memory bank mask data bits, can be less than maskbits length, low bit first, can be nothing.<br/>
        ''' 選擇的記憶庫 mask 資料, 填入的資料長度可以比 Mask 資料長度小, 為低位優先, 可以為空</param>
        ''' <returns>start search successfully or not<br/>開始搜尋是否成功</returns>
        Public Function SearchTag(ByVal bMemBank As Gen2.MemBank, _
                           ByVal bMaskDatas() As Byte) As Boolean
            Return SearchTag(True, bMemBank, -1, bMaskDatas)
        End Function


#End Region

#Region "Set Active Mode Settings"

        ''' <summary>
        ''' use special firmware to support new SetActiveMode function<br/>
        ''' 使用特別 firmware 來支援新的 SetActiveMode 功能
        ''' </summary>
        ''' <param name="ActiveMode">active mode setting<br/>主動模式設定</param>
        ''' <returns>set successfully or not<br/>是否設定成功</returns>
        Public Function SetActiveMode(ByVal ActiveMode As ActiveMode) As Boolean
            Dim bRet As Boolean

            bRet = False
            ' A call made while another call of this overload is still running returns False
            ' without sending. The flag is reset after the Try block, because every exception is
            ' caught there.
            If Not m_bIsWaitForActiveMode Then
                Dim GNetPlus As GNetPlus

                m_bIsWaitForActiveMode = True
                Try
                    GNetPlus = m_oGNetPlus
                    bRet = GNetPlus.Query(&H12, CType(ActiveMode, Byte))
                    If bRet Then
                        Dim Value() As Byte

                        bRet = False
                        Value = Nothing
                        ' Any reply value that is not Nothing counts as success. Its contents are
                        ' not checked against the requested mode.
                        If GNetPlus.GetReplyValue(Value) Then
                            If Not Value Is Nothing Then
                                bRet = True
                            End If
                        End If
                    End If
                    GNetPlus = Nothing
                Catch ex As System.Exception
                    modDebug.DisplayException("UM800L.SetActiveMode - ", ex)
                End Try
                m_bIsWaitForActiveMode = False
            End If
            Return bRet
        End Function

        ''' <summary>
        ''' use special firmware to support new SetActiveMode function<br/>
        ''' 使用特別 firmware 來支援新的 SetActiveMode 功能
        ''' </summary>
        ''' <param name="oSettings">active mode setting<br/>主動模式設定</param>
        ''' <returns>active mode setting (first byte value must same as command value, one command return value can have more than one byte datas.<br/>
        ''' null is error, can use GetResultString to get detail value.)<br/>
        ''' 主動設定模式(第一個 byte 必須相同命令的值, 一個命令回傳的值可以含有多於一個 byte 資料, 為 null 表示錯誤, 可使用 GetResultString 取得詳細值)</returns>
        Public Function SetActiveMode(ByVal oSettings As ActiveModeSettings) As ActiveModeSettings
            Dim oRet As ActiveModeSettings
            oRet = Nothing
            ' This guard is separate from m_bIsWaitForActiveMode, so this overload and the
            ' single-byte overload do not block each other. A re-entrant call returns Nothing
            ' without sending.
            If Not m_bIsSetActiveMode Then
                Dim bTagEventTypeSupported As Boolean
                Dim GNetPlus As GNetPlus

                m_bIsSetActiveMode = True
                bTagEventTypeSupported = False
                Try
                    Dim iLen As Integer
                    Dim bRet As Boolean

                    GNetPlus = m_oGNetPlus
                    iLen = 0
                    If Not oSettings Is Nothing Then
                        Dim Params() As Byte

                        Params = oSettings.ToBytes()
                        iLen = Params.Length
                        bRet = GNetPlus.Query(&H12, Params)
                    Else
                        ' With no settings, command 0x12 is sent without parameters to read the
                        ' current mode. GetActiveMode relies on this.
                        bRet = GNetPlus.Query(&H12)
                    End If
                    If bRet Then
                        Dim Value() As Byte

                        Value = Nothing
                        ' Sending only the mode byte (one byte) does not count as a tag-event
                        ' check. Reading with no parameters, or sending mode plus event type,
                        ' marks the check as done once the query succeeds, even if the reply later
                        ' turns out empty.
                        If iLen <> 1 Then
                            m_bIsTagEventTypeChecked = True
                        End If

                        bRet = GNetPlus.GetReplyValue(Value)
                        If bRet Then
                            If Not Value Is Nothing AndAlso Value.Length > 0 Then
                                Dim ActiveMode As ActiveMode
                                Dim TagEventType As TagEventTypeConstants

                                ActiveMode = Value(0)
                                TagEventType = TagEventTypeConstants.Unsupported

                                ' A second reply byte is the only sign that the firmware supports
                                ' tag event types. Without it, the event type stays Unsupported.
                                If Not (Value.Length < 2) Then
                                    bTagEventTypeSupported = True
                                    TagEventType = Value(1)
                                End If
                                oRet = New ActiveModeSettings(ActiveMode,
                                                              TagEventType)
                            Else
                                bRet = False
                            End If
                        End If
                    End If
                    GNetPlus = Nothing
                Catch ex As System.Exception
                    modDebug.DisplayException("UM800L.SetActiveMode - ", ex)
                End Try
                ' This flag is overwritten on every call, including failures, which leave it
                ' False.
                m_bIsTagEventTypeSupported = bTagEventTypeSupported

                m_bIsSetActiveMode = False
            End If

            ' Nothing means the query failed, the reply was empty, or an exception was caught and
            ' logged.
            Return oRet
        End Function

        ''' <summary>
        ''' use special firmware to support new SetActiveMode function<br/>
        ''' 使用特別 firmware 來支援新的 SetActiveMode 功能
        ''' </summary>
        ''' <param name="iActiveMode">new active mode<br/>新的主動模式</param>
        ''' <param name="iTagEventType">active tag event type<br/>主動標籤事件類型</param>
        ''' <returns>active mode setting (first byte value must same as command value, one command return value can have more than one byte datas.<br/>
        ''' null is error, can use GetResultString to get detail value.)<br/>
        ''' 主動設定模式(第一個 byte 必須相同命令的值, 一個命令回傳的值可以含有多於一個 byte 資料, 為 null 表示錯誤, 可使用 GetResultString 取得詳細值)</returns>
        Public Function SetActiveMode(ByVal iActiveMode As ActiveMode, _
                                      ByVal iTagEventType As TagEventTypeConstants) As ActiveModeSettings
            Dim Settings As New ActiveModeSettings(iActiveMode,
                                                   iTagEventType)

            Return SetActiveMode(Settings)
        End Function

        ''' <summary>
        ''' use special firmware to support new SetActiveMode function<br/>
        ''' 使用特別 firmware 來支援新的 SetActiveMode 功能
        ''' </summary>
        ''' <returns>active mode setting (first byte value must same as command value, one command return value can have more than one byte datas.<br/>
        ''' null is error, can use GetResultString to get detail value.)<br/>
        ''' 主動設定模式(第一個 byte 必須相同命令的值, 一個命令回傳的值可以含有多於一個 byte 資料, 為 null 表示錯誤, 可使用 GetResultString 取得詳細值)</returns>
        Public Function GetActiveMode() As ActiveModeSettings
            Dim Settings As ActiveModeSettings

            Settings = Nothing
            Return SetActiveMode(Settings)
        End Function
#End Region

#Region "Check SetActiveMode and GetActiveMode function have Tag Event function"
        ''' <summary>
        ''' get is Tag Event Type commands support ( after get/set ActiveMode is called )<br/>
        ''' 取得是否支援標籤事件類型命令( 在 get/set ActiveMode 步驟時成功執行過 )
        ''' </summary>
        Public ReadOnly Property IsTagEventTypeSupported() As Boolean
            Get
                ' The device is queried lazily. If the query itself fails, the checked flag stays
                ' False and the next read queries again.
                If Not m_bIsTagEventTypeChecked Then
                    GetActiveMode()
                End If
                Return m_bIsTagEventTypeSupported
            End Get
        End Property

        ''' <summary>
        ''' get/set setFrequency commands is new firmware(special edition) support or not<br/>
        ''' 取得/設定 setFrequency 命令為(特別版) new firmware 支援或不不支援
        ''' </summary>
        Public Property IsNewSetFrequencySupported() As Boolean
            Get
                Return m_bIsNewSetFrequencySupported
            End Get
            Set(ByVal bValue As Boolean)
                m_bIsNewSetFrequencySupported = bValue
            End Set
        End Property

#End Region

#Region "Normal or special firmware to set/get Frequency List"
        ''' <summary>
        ''' get frequency List<br/>
        ''' 取得頻率清單
        ''' </summary>
        ''' <returns>frequency List object<br/>頻率清單物件</returns>
        Public Function GetFrequency() As UHFFrequencyList
            Return GetFrequency(False)
        End Function

        ''' <summary>
        ''' get frequency List<br/>
        ''' 取得頻率清單
        ''' </summary>
        ''' <param name="bIsRSSIThreshHoldOnHead">is RSSI Threshhold value on head (the standard firmware is config value on tail,
        ''' china's firmware (clean) is config value on head)</param>
        ''' <returns>frequency List object<br/>頻率清單物件</returns>
        Public Function GetFrequency(ByVal bIsRSSIThreshHoldOnHead As Boolean) As UHFFrequencyList
            Dim oFrequencyList As UHFFrequencyList

            oFrequencyList = Nothing
            Dim Data(7) As Byte
            Dim bRet As Boolean

            ' The 8-byte header holds the profile ID, the entry count, and three big-endian 16-bit
            ' values: start frequency, step and tuner cycle.
            bRet = GetEEPROM(&H1E, Data.Length, Data, 0)

            If bRet Then
                Dim iProfileID As UHFFrequencyList.FrequencyProfileIDConstants
                Dim iProfileCount, iStartFrequency, iFrequencyStep, iTunerCycle As Integer

                ' A profile byte of 0xFF is read as the Europe profile.
                If Data(0) = &HFF Then
                    iProfileID = UHFFrequencyList.FrequencyProfileIDConstants.Europe
                Else
                    iProfileID = Data(0)
                End If
                iProfileCount = Data(1)
                iStartFrequency = (CInt(Data(2)) << 8) Or Data(3)
                iFrequencyStep = (CInt(Data(4)) << 8) Or Data(5)
                iTunerCycle = (CInt(Data(6)) << 8) Or Data(7)

                Data = Nothing

                If iStartFrequency = &HFFFF Then
                    iStartFrequency = 1
                End If
                If iFrequencyStep = &HFFFF Then
                    iFrequencyStep = 10000
                End If
                If iTunerCycle = &HFFFF Then
                    iTunerCycle = 0
                End If

                oFrequencyList = New UHFFrequencyList(iProfileID, iStartFrequency, iFrequencyStep, iTunerCycle)

                Dim iStep, iLen As Integer
                If bIsRSSIThreshHoldOnHead Then
                    iStep = 3
                    iLen = 65
                Else
                    iStep = 4
                    iLen = 53
                End If
                ' Tail layout: four bytes per entry at EEPROM 0x26. Head layout: one RSSI
                ' threshold byte, then three bytes per entry, at EEPROM 0x27. For example, 5
                ' entries need 20 bytes in the tail layout and 1 + 15 = 16 bytes in the head
                ' layout.
                iLen = iProfileCount * iStep
                If bIsRSSIThreshHoldOnHead Then
                    iLen += 1
                End If

                ' With a zero entry count, the list is returned with its header values and no
                ' entries.
                If iLen > 0 Then
                    Dim oFreq As UHFFrequency

                    ReDim Data(iLen - 1)
                    If bIsRSSIThreshHoldOnHead Then
                        bRet = GetEEPROM(&H27, Data.Length, Data, 0)
                    Else
                        bRet = GetEEPROM(&H26, Data.Length, Data, 0)
                    End If
                    If bRet Then
                        Dim iRSSIThreshHold As Integer?
                        Dim iStartIndex, iIndex As Integer

                        iStartIndex = 0
                        iRSSIThreshHold = Nothing
                        If bIsRSSIThreshHoldOnHead Then
                            iRSSIThreshHold = CInt(Data(0))
                            iStartIndex = 1
                        End If

                        For iIndex = iStartIndex To iLen - 1 Step iStep
                            ' Without a head threshold byte, 0 is passed as the RSSI threshold.
                            ' The loop stops at the first entry that CreateFromBytes rejects,
                            ' keeping the entries before it.
                            oFreq = UHFFrequency.CreateFromBytes(False, iRSSIThreshHold.GetValueOrDefault(), Data, iIndex)
                            If oFreq Is Nothing Then
                                Exit For
                            End If
                            oFrequencyList.Add(oFreq)
                        Next
                    End If

                End If
            End If

            ' Nothing is returned only when the header read fails.
            Return oFrequencyList
        End Function

        ''' <summary>
        ''' set Frequency
        ''' 設定頻率
        ''' </summary>
        ''' <param name="iStoreInMemory">store List to memory type<br/>
        ''' 儲存清單至記憶庫類型</param>
        ''' <param name="bProfileID">frequency profile ID (0x00 ~ 0xFF, 0xFF is Europe default value)<br/>
        ''' 頻率設定檔 ID (0x00 ~ 0xFF, 0xFF 為歐洲的預設值)</param>
        ''' <param name="oUHFFrequencyList">UHFFrequency List (max count is 16)<br/>UHFFrequency 清單 (最大量為16個)</param>
        ''' <returns>set Frequency successfully or not<br/>設定頻率是否成功</returns>
        Public Function SetFrequency(ByVal iStoreInMemory As StoreInMemoryConstants, _
                                              ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants, _
                                              ByVal oUHFFrequencyList As List(Of UHFFrequency)) As Boolean
            Dim bRet As Boolean

            bRet = False
            Dim oData() As Byte
            Dim freq As UHFFrequency
            Dim iCount As Byte
            Dim iMaxFreqCount As Integer

            iMaxFreqCount = UHFFrequencyList.GetProfileMaxFrequencyCount(bProfileID)
            ' The list must hold between 1 and the profile's maximum entry count. Outside that
            ' range nothing is sent and False is returned.
            If Not oUHFFrequencyList Is Nothing AndAlso oUHFFrequencyList.Count > 0 AndAlso _
               oUHFFrequencyList.Count <= iMaxFreqCount Then
                If iStoreInMemory = StoreInMemoryConstants.InRegister Then
                    Dim oList As List(Of UHFFrequency)
                    Dim bIsNewCommand As Boolean

                    oList = New List(Of UHFFrequency)
                    bIsNewCommand = True

                    oList.AddRange(oUHFFrequencyList)

                    Do While oList.Count > 0
                        ' Picks a random remaining entry. Rnd returns a value below 1, so
                        ' Int(Count * Rnd) always falls in 0..Count-1. The entries therefore reach
                        ' the register in shuffled order.
                        freq = oList(CInt(Int(oList.Count * Rnd(Timer))))
                        oList.Remove(freq)
                        ' With the new firmware, only the first entry carries the profile ID and
                        ' later entries use the alternate encoding. Otherwise, every entry is
                        ' encoded with the profile ID.
                        If m_bIsNewSetFrequencySupported Then
                            If bIsNewCommand Then
                                oData = freq.ToBytes(bProfileID)
                            Else
                                oData = freq.ToBytes(True)
                            End If
                        Else
                            oData = freq.ToBytes(bProfileID)
                        End If

                        If bIsNewCommand Then
                            bIsNewCommand = False
                            bRet = doFrequencyOperation(FrequencyOperationContstants.CreateFrequencyList, oData)

                            ' Without the new firmware, a one-entry list is sent twice: once to
                            ' create the list and once to add to it.
                            If Not m_bIsNewSetFrequencySupported Then
                                If bRet AndAlso oList.Count = 0 Then
                                    bRet = doFrequencyOperation(FrequencyOperationContstants.AddToFrequencyList, oData)
                                End If

                            End If
                        Else
                            ' bRet is overwritten by each operation, so the loop's result reflects
                            ' the last command sent.
                            bRet = doFrequencyOperation(FrequencyOperationContstants.AddToFrequencyList, oData)
                        End If
                        oData = Nothing
                    Loop


                    Return bRet
                Else
                    iCount = CByte(oUHFFrequencyList.Count)
                    ' This writes the same tail layout (four bytes per entry at EEPROM 0x26) that
                    ' GetFrequency(False) reads back.
                    oData = UHFFrequencyList.UHFFrequenciesToBytes(False, oUHFFrequencyList)

                    bRet = SetEEPROM(&H26, oData.Length, oData, 0)

                    ' EEPROM-only stops after the write. Other modes also set the profile and
                    ' count, and InEEPROMAndRegister then copies EEPROM into the register. Each
                    ' step runs only if the previous one succeeded.
                    If bRet AndAlso iStoreInMemory <> StoreInMemoryConstants.InEEPROM Then
                        bRet = SetFrequencyProfile(bProfileID, iCount)

                        If bRet AndAlso iStoreInMemory = StoreInMemoryConstants.InEEPROMAndRegister Then
                            bRet = UpdateEEPRomToRegister()
                        End If
                    End If
                End If
            End If


            Return bRet
        End Function

#End Region


    End Class

End Namespace
