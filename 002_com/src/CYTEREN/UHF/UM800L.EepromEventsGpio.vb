' Extends the UM800L reader with EEPROM writes and commits, parsing of unsolicited text and binary
' messages into tag, inventory, sensor and device events, radio test commands, and GPIO
' configuration and status calls. Commands go out through the shared m_oGNetPlus link as payloads
' whose leading bytes are built here. EEPROM writes reach the working registers only after
' UpdateEEPRomToRegister, which SetEEPROM(DeviceDataSource) issues itself once all its writes
' succeed. GetEEPROM(DeviceDataSource) records the snapshot that a changed-only SetEEPROM diffs
' against, so it must run before that call. The GPIO pin count is queried from the device and
' cached in m_iGPIOMaxPins, m_bGPIOMaxPinNo and m_bIsCheckGPIOMaxPins until a later query resets
' it.
Imports System.ComponentModel

Namespace CYTEREN.UHF
Partial Public Class UM800L

    Inherits Component


#Region "Variables"
    ''' <summary>
    ''' Inclusive kHz range that the radio test overloads treat as a real frequency; values from 0
    ''' to 255 are read as a channel index instead, and anything else sends nothing.
    ''' </summary>
    Public Const UHF_FREQUENCY_MIN_KHZ As Integer = 840000     '840 MHz
    Public Const UHF_FREQUENCY_MAX_KHZ As Integer = 960000     '960 MHz

#End Region



#Region "Device functions"
#Region "Settings"
    'Note: Must call UpdateEEPRomToRegister() to apply changes

    Public Function SetEEPROM(ByVal iAddress As Integer, ByVal iLength As Integer, ByVal iData As Integer, Optional ByVal bIsBigEndian As Boolean = False) As Boolean
        ' Writes the low iLength bytes of an integer. A length of zero or less sends nothing and
        ' returns False; a length above 4 is cut to 4.
        Dim bRet As Boolean

        If (iLength > 0) Then
            If (iLength > 4) Then iLength = 4

            ' GetBytes uses the host byte order, low byte first on little-endian hosts, so
            ' trimming the array keeps the least significant bytes: 0x1234 with length 2 gives 34
            ' 12.
            Dim bBuffer As Byte() = BitConverter.GetBytes(iData)
            If (iLength <> 4) Then
                ReDim Preserve bBuffer(iLength - 1)
            End If

            ' Big-endian mode reverses only the kept bytes, so the same example is written as 12
            ' 34.
            If bIsBigEndian Then Array.Reverse(bBuffer)

            bRet = SetEEPROM(iAddress, iLength, bBuffer, 0)
        End If

        Return bRet
    End Function

    Public Function SetEEPROM(ByVal iAddress As Integer, ByVal iLength As Integer, ByVal szData As String) As Boolean
        ' Null or empty text sends nothing and falls through to the function's default return of
        ' False.
        If (szData IsNot Nothing) AndAlso (szData.Length > 0) Then
            Dim bRet As Boolean
            Dim bBuffer As Byte() = System.Text.Encoding.Default.GetBytes(szData)
            Dim iDataLength As Integer = bBuffer.Length
            ' Text shorter than iLength is padded with 0xFF up to iLength bytes, so "AB" with
            ' length 4 becomes 41 42 FF FF.
            If (iDataLength < iLength) Then
                ReDim Preserve bBuffer(iLength - 1)
                For ndx As Integer = iDataLength To iLength - 1
                    bBuffer(ndx) = &HFF
                Next
            End If

            bRet = SetEEPROM(iAddress, iLength, bBuffer, 0)

            Return bRet
        End If

    End Function

    Public Function SetEEPROM(ByVal iAddress As Integer, ByVal bData As Byte) As Boolean
        Dim bRet As Boolean = False

        With m_oGNetPlus
            ' Three-byte payload: address high byte, address low byte, then the data byte.
            Dim bBuffer(1 + 1) As Byte

            bBuffer(0) = CByte((iAddress >> 8) And &HFF)
            bBuffer(1) = CByte(iAddress And &HFF)
            bBuffer(2) = bData
            bRet = .Query(TMSCMDs.SET_EEPROM, bBuffer)

        End With
        Return bRet
    End Function

    ''' <summary>
    ''' This function will clear all register setting and update EEPROM data to register.
    ''' </summary>
    ''' <returns>Return false if error</returns>
    ''' <remarks></remarks>
    Public Function UpdateEEPRomToRegister() As Boolean
        Dim bRet As Boolean

        ' Sends the address 0xFFFF with data 0 through the same SET_EEPROM command, which is the
        ' form this method uses to commit EEPROM contents to the registers.
        Dim bBuffer As Byte() = New Byte(2) {}
        bBuffer(0) = &HFF
        bBuffer(1) = &HFF
        bBuffer(2) = &H0
        With m_oGNetPlus
            bRet = .Query(TMSCMDs.SET_EEPROM, bBuffer)
        End With

        Return bRet
    End Function

    ''' <summary>
    ''' Commits EEPROM to registers when the commit may itself change the link's baud rate or device
    ''' address. A baud rate below 150 or an address outside 0 to 255 means that value is unchanged.
    ''' On success the link keeps the new settings; on failure the old ones are restored.
    ''' </summary>
    Private Function UpdateEEPRomToRegister(ByVal iNewAddress As Integer, ByVal iNewBaudrate As Integer) As Boolean
        Dim bRet As Boolean

        With Me.m_oGNetPlus
            'Backup Values---------------
            Dim iGNetTimeout As Integer = .GNetTimeout
            Dim iGNetRetry As Integer = .GNetRetry
            Dim iOldBaudrate As Integer = ToBaudrate(.Settings)
            Dim bOldAddress As Byte = .CurrentAddress

            ' The first attempt uses one retry and a short timeout, so a reply lost to the
            ' settings change fails fast.
            .GNetRetry = 1
            .GNetTimeout = 150
            Try
                bRet = Me.UpdateEEPRomToRegister()
                If (bRet = False) Then
                    ' With neither a new baud rate nor a new address there is nothing to switch
                    ' to, so the first failure stands.
                    If (iNewBaudrate < 150) AndAlso ((iNewAddress < 0) OrElse (iNewAddress > 255)) Then
                    Else
                        ' Otherwise the link switches to the new baud rate and address and retries
                        ' with a longer timeout, in case the device already answers under its new
                        ' settings.
                        .GNetTimeout = 1000
                        If (iNewBaudrate >= 150) Then .Settings = iNewBaudrate
                        If (iNewAddress >= 0) AndAlso (iNewAddress <= 255) Then .CurrentAddress = CByte(iNewAddress)

                        bRet = Me.UpdateEEPRomToRegister()
                    End If

                Else
                    ' After a successful first attempt the link still has to follow the device to
                    ' its new baud rate and address.
                    If (iNewBaudrate >= 150) Then .Settings = iNewBaudrate
                    If (iNewAddress >= 0) AndAlso (iNewAddress <= 255) Then .CurrentAddress = CByte(iNewAddress)
                End If

            Catch ex As Exception
                DisplayException("clsHUF860.UpdateEEPRomToRegister - ", ex)
            End Try

            'Restore Values---------------
            If (bRet = False) Then
                ' Only values that were actually switched are put back; the timeout and retry
                ' count are restored in every case.
                If (iNewBaudrate >= 150) Then .Settings = iOldBaudrate
                If (iNewAddress >= 0) AndAlso (iNewAddress <= 255) Then .CurrentAddress = CByte(bOldAddress)
            End If
            .GNetTimeout = iGNetTimeout
            .GNetRetry = iGNetRetry

        End With

        Return bRet
    End Function


    Public Function GetEEPROM(ByVal oDataSource As DeviceDataSource) As Boolean
        Dim bRet As Boolean = False

        If (oDataSource IsNot Nothing) Then
            With oDataSource
                ' The buffer size comes from the data source, and the read always starts at EEPROM
                ' address 0.
                Dim iBuffSize As Integer = .RegisterBufferSize
                Dim bBuff As Byte() = New Byte(iBuffSize - 1) {}
                For ndx As Integer = 0 To iBuffSize - 1
                    ' Every byte is preset to 0xFF, so bytes a failed or short read does not fill
                    ' keep that value.
                    bBuff(ndx) = &HFF
                Next

                bRet = Me.GetEEPROM(0, iBuffSize, bBuff, 0)
                ' The buffer and snapshot are stored even when the read fails, so the snapshot
                ' always matches RegisterBuffer right after this call.
                .RegisterBuffer = bBuff
                .TakeSnapshot()
            End With
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Writes the data source's register buffer to EEPROM as runs of consecutive bytes, then
    ''' commits them. In changed-only mode only bytes that differ from the snapshot are written.
    ''' Otherwise every byte is written. Returns True without a commit when nothing differs, and
    ''' False for a null source, an empty buffer or a snapshot whose length does not match.
    ''' </summary>
    Public Function SetEEPROM(ByVal oDataSource As DeviceDataSource, ByVal bIsChangedOnly As Boolean) As Boolean
        Dim bRet As Boolean = False
        Dim bIsNeedUpdateEEP As Boolean
        Dim iNewBaudrate As Integer = -1
        Dim iNewAddress As Integer = -1

        If (oDataSource IsNot Nothing) Then
            With oDataSource
                Dim bBuff As Byte() = .RegisterBuffer
                If (bBuff IsNot Nothing) Then
                    Dim iDataLen As Integer = bBuff.Length
                    Dim bOldBuff As Byte() = Nothing

                    If (iDataLen > 0) Then
                        If (bIsChangedOnly) Then
                            bOldBuff = .SnapshotBuffer

                        Else
                            ' Comparing against the bitwise complement makes every byte differ, so
                            ' the full buffer is written, normally as a single run.
                            bOldBuff = New Byte(iDataLen - 1) {}
                            For ndx As Integer = 0 To iDataLen - 1
                                bOldBuff(ndx) = CByte(Not bBuff(ndx))
                            Next
                        End If
                    End If

                    ' A missing or differently sized snapshot leaves bRet False, so nothing is
                    ' written.
                    If (bOldBuff IsNot Nothing) AndAlso (bOldBuff.Length = iDataLen) Then
                        bRet = True
                        Dim bIsWrite As Boolean
                        Dim iOldAddress As Integer = 0
                        Dim iLength As Integer = 0

                        ' The loop runs one step past the end so that a run still open at the last
                        ' byte is flushed. Example with old 00 00 00 00 00 and new 00 11 00 22 00:
                        ' index 1 opens a run at address 1, index 2 is bridged because index 3
                        ' differs, index 3 extends the run to 3, and index 4 writes address 1 with
                        ' length 3.
                        For ndx As Integer = 0 To iDataLen
                            bIsWrite = True
                            If (ndx < iDataLen) Then
                                If (bBuff(ndx) <> bOldBuff(ndx)) Then
                                    If (iLength = 0) Then iOldAddress = ndx
                                    iLength += 1
                                    bIsWrite = False

                                ElseIf (iLength > 0) AndAlso (ndx + 1 < iDataLen - 1) Then
                                    Dim iNextNdx As Integer = ndx + 1

                                    If (bBuff(iNextNdx) <> bOldBuff(iNextNdx)) Then
                                        iLength += 1
                                        bIsWrite = False
                                    End If
                                End If
                            End If

                            If (bIsWrite) Then
                                If (iLength > 0) Then
                                    ' The run is written from the same offset in bBuff that it
                                    ' occupies in EEPROM.
                                    bRet = SetEEPROM(iOldAddress, iLength, bBuff, iOldAddress)
                                    If (bRet) Then
                                        bIsNeedUpdateEEP = True
                                        Dim iExtAddress As UHF860DeviceSettings.UHF860SettingsConstants
                                        Dim iExtValue As Integer

                                        'Check if set baudrate
                                        iExtAddress = UHF860DeviceSettings.UHF860SettingsConstants.BAUDRATE
                                        ' When the written run covers the baud rate setting, the
                                        ' new value is taken from buffer offset 16 and converted.
                                        ' It is recorded only when it differs from the link's
                                        ' current rate, so the commit can switch the link to it.
                                        If (iOldAddress <= iExtAddress) AndAlso ((iOldAddress + iLength - 1) >= iExtAddress) Then
                                            iExtValue = ToUM800LBaudrate(bBuff(16))

                                            If (ToBaudrate(Me.m_oGNetPlus.Settings) <> iExtValue) Then iNewBaudrate = iExtValue
                                        End If

                                        'Check if set address
                                        iExtAddress = UHF860DeviceSettings.UHF860SettingsConstants.DEVICE_ADDRESS
                                        ' Likewise, an address setting covered by the run is read
                                        ' from offset 17 and recorded only when it differs from
                                        ' the link's current address.
                                        If (iOldAddress <= iExtAddress) AndAlso ((iOldAddress + iLength - 1) >= iExtAddress) Then
                                            iExtValue = bBuff(17)

                                            If (Me.m_oGNetPlus.CurrentAddress <> iExtValue) Then iNewAddress = iExtValue
                                        End If

                                    Else
                                        ' A failed write stops the scan with bRet False. Runs
                                        ' already written stay in EEPROM but are not committed.
                                        Exit For
                                    End If

                                    iOldAddress = 0
                                    iLength = 0
                                End If
                            End If
                        Next 'Next index byte
                    End If
                End If
            End With
        End If

        If (bRet) AndAlso (bIsNeedUpdateEEP) Then
            ' The private commit overload is used only when the baud rate or address changes,
            ' because the link must then follow the device.
            If (iNewBaudrate <> -1) OrElse (iNewAddress <> -1) Then
                bRet = UpdateEEPRomToRegister(iNewAddress, iNewBaudrate)

            Else
                bRet = Me.UpdateEEPRomToRegister()
            End If
        End If

        Return bRet
    End Function

    Public Function SetEEPROM(ByVal oDataSource As DeviceDataSource) As Boolean
        Return SetEEPROM(oDataSource, False)
    End Function
#End Region

#Region "Read tags"
    ''' <summary>
    ''' Parses a comma-separated text tag report and raises OnNewTag. The first field is hex EPC
    ''' bytes and the second is an integer count. ID stays -1, frequency stays Int32.MinValue and
    ''' RSSI stays 0, since this path never parses them.
    ''' </summary>
    Private Sub OnReceiveGNetEvent(ByVal szEvent As String)
        If (szEvent IsNot Nothing) Then
            Dim iLen As Integer = szEvent.Length
            Dim bIsFixedLen As Boolean = False
            Dim bIsChkSum As Boolean = False
            Dim bIsChkLenFirst As Boolean = False

            Dim iRSSI As Integer = 0
            Dim iFreq As Integer = Int32.MinValue
            Dim iCount As Integer = -1
            Dim iID As Integer = -1
            Dim bPC As Byte() = Nothing
            Dim bEPC As Byte() = Nothing

            bIsFixedLen = False
            bIsChkLenFirst = False

            '-------------------------------------------------------'
            Dim bRet As Boolean = True

            If (bIsChkSum) Then
                bRet = False
                If szEvent.Length >= 3 Then
                    iLen = iLen - 2

                    Dim szCheckSum As String = Mid(szEvent, iLen)
                    Dim bCheckSum As Integer

                    szEvent = Mid(szEvent, 1, iLen)
                    bIsChkSum = Int32.TryParse(szCheckSum, System.Globalization.NumberStyles.HexNumber, Nothing, bCheckSum)
                    If (bIsChkSum) Then
                        Dim bBuff As Byte() = System.Text.Encoding.Default.GetBytes(szEvent)
                        Dim iCheckSum As Integer = 0
                        iLen = bBuff.Length

                        Try
                            For ndx = 0 To iLen - 1
                                iCheckSum = (iCheckSum + bBuff(ndx)) And &HFF
                            Next

                        Catch ex As Exception
                            iCheckSum = -1
                        End Try

                        bRet = (iCheckSum <> bCheckSum)
                    End If
                End If
            End If

            If (bRet = True) Then
                Dim iIndex As Integer = 0
                Dim iPrev As Integer = 1
                Dim iPos As Integer
                Dim szValue As String
                iLen = szEvent.Length

                ' Splits on commas with 1-based Mid/InStr indexes. For "ABCD,3" the first pass
                ' takes "ABCD" (comma at 5), the next has no comma, so iPos becomes 7 and the
                ' value is "3". The loop ends when iPrev reaches 8.
                While (iPrev <= iLen)
                    iPos = InStr(iPrev, szEvent, ",")
                    If (iPos = 0) Then iPos = iLen + 1
                    szValue = Mid(szEvent, iPrev, iPos - iPrev)
                    Select Case iIndex
                        Case 0
                            ' Bad hex in the EPC field, or a count that does not parse, sets bRet
                            ' False and stops parsing, so no event is raised. Fields past the
                            ' third are skipped without being read.
                            bEPC = HexToBytes(szValue)
                            If (bEPC Is Nothing) Then bRet = False

                        Case 1
                            If bIsFixedLen AndAlso szValue.Length > 1 Then
                                bPC = HexToBytes(szValue)
                                If (bPC Is Nothing) Then bRet = False

                            Else
                                bRet = Int32.TryParse(szValue, iCount)
                            End If

                        Case 2
                            If (bIsChkLenFirst) Then
                                bRet = Int32.TryParse(szValue, iID)
                            Else
                                bRet = Int32.TryParse(szValue, iCount)
                            End If
                    End Select

                    iIndex = iIndex + 1
                    iPrev = iPos + 1
                    If (bRet = False) Then Exit While
                End While
                '-----------------------------------------------'

                If (bRet = True) Then
                    Dim oNewTagInfo As TagInfo = NewTagInfo(iID, -1, iFreq, iRSSI, False, bEPC, bPC, iCount)

                    ' Handler exceptions are caught and printed so a failing subscriber does not
                    ' propagate back into the link's event.
                    Try
                        RaiseEvent OnNewTag(Me, oNewTagInfo)

                    Catch ex As Exception
                        Debug.Print("UM800L.OnReceiveGNetEvent - " & ex.ToString)
                    End Try
                End If

            End If
        End If
    End Sub

    <DebuggerNonUserCode()>
    Private Sub m_oGNetPlus_OnGNetEvent(ByVal sender As Object, ByVal szEvent As String) Handles m_oGNetPlus.OnGNetEvent
        ' Messages that contain "EVENT" are skipped here; every other text message is parsed as a
        ' tag report.
        If InStr(szEvent, "EVENT") = 0 Then OnReceiveGNetEvent(szEvent)

    End Sub

    ''' <summary>
    ''' Decodes a binary tag record starting at iOffset: RFU byte, signed RSSI, a 3-byte big-endian
    ''' time, a PC+EPC length byte, the PC/EPC bytes, an optional user data block (length, type,
    ''' data) and an optional trailing antenna byte. Returns Nothing when the record is too short,
    ''' the length byte is zero, or any index runs past the buffer, since that exception is caught.
    ''' </summary>
    <DebuggerNonUserCode()>
    Private Function BytesToTagInfo(ByVal iAddress As Integer, ByVal bBuffer As Byte(), ByVal iOffset As Integer) As TagInfo

        Dim oTagInfo As TagInfo = Nothing
        Try
            If (bBuffer IsNot Nothing) Then
                Dim iLen As Integer = bBuffer.Length
                ' More than six bytes must follow the offset: the six header bytes plus at least
                ' one PC/EPC byte.
                If (iLen - iOffset > 6) Then


                    Dim iPCEPCLen As Integer = bBuffer(iOffset + 5)

                    If (iPCEPCLen > 0) Then
                        Dim bPC As Byte() = Nothing
                        Dim bEPC As Byte() = Nothing
                        Dim iLenTA As Integer = 0
                        Dim iUserLen As Integer = 0
                        Dim iLenPCEPC As Integer
                        Dim oTagData As TagData = Nothing

                        Dim iRFU As Integer
                        Dim iRSSI As Integer
                        Dim iTime As Integer
                        Dim bIsOverTime As Boolean

                        iRFU = bBuffer(iOffset)
                        iRSSI = SByteToInteger(bBuffer(iOffset + 1))
                        ' Time is 24 bits with the most significant byte first: bytes 01 02 03
                        ' give 0x010203 = 66051.
                        iTime = (CInt(bBuffer(iOffset + 4)) Or (CInt(bBuffer(iOffset + 3)) << 8) Or (CInt(bBuffer(iOffset + 2)) << 16))

                        bIsOverTime = False
                        iOffset = iOffset + 6

                        If (iPCEPCLen > 0) Then
                            ' The expected PC/EPC length is derived from the first PC byte and
                            ' then reconciled with the declared length below.
                            iLenPCEPC = Gen2.GetPCEPCByteLength(bBuffer(iOffset))

                            ' Whatever follows the declared PC/EPC bytes is treated as user data.
                            ' One byte or fewer is taken as the antenna byte alone.
                            iUserLen = bBuffer.Length - (iOffset + iPCEPCLen)
                            If (iUserLen <= 1) Then
                                iUserLen = 0

                            ElseIf (iUserLen >= 3) Then
                                ' When the embedded user length is not smaller than what remains,
                                ' the whole remainder is treated as PC/EPC, rounded down to an
                                ' even count, with the expected length set two bytes shorter.
                                Dim oldUserlen As Integer = bBuffer(iOffset + iPCEPCLen)
                                If oldUserlen < iUserLen Then
                                    iUserLen = oldUserlen
                                Else
                                    iPCEPCLen = bBuffer.Length - iOffset
                                    If (iPCEPCLen And 1) = 1 Then iPCEPCLen -= 1

                                    iLenPCEPC = iPCEPCLen - 2
                                End If
                            End If

                            ' A declared length longer than the derived one sets the over-time
                            ' flag, and the surplus is kept separately. For example, declared 16
                            ' and derived 14 gives 14 bytes in bPC and 2 in bEPC.
                            If (iPCEPCLen > iLenPCEPC) Then
                                bIsOverTime = True
                                iLenTA = iPCEPCLen - iLenPCEPC

                            ElseIf (iPCEPCLen < iLenPCEPC) Then
                                iLenPCEPC = iPCEPCLen
                            End If

                            ' bPC receives the first iLenPCEPC bytes of the PC/EPC area; bEPC
                            ' receives only the surplus counted above.
                            ReDim bPC(iLenPCEPC - 1)
                            Array.Copy(bBuffer, iOffset, bPC, 0, iLenPCEPC)
                            iOffset = iOffset + iLenPCEPC

                            If (iLenTA > 0) Then
                                ReDim bEPC(iLenTA - 1)
                                Array.Copy(bBuffer, iOffset, bEPC, 0, iLenTA)

                                iOffset = iOffset + iLenTA
                            End If

                            ' The user block skips its length byte, reads a type byte, and copies
                            ' the remaining iUserLen - 1 bytes as data. The offset then advances
                            ' past the data so that it lands on the antenna byte.
                            If (iUserLen > 1) Then
                                iOffset = iOffset + 1
                                Dim iDataType As TagData.DataTypeConstants = bBuffer(iOffset)

                                iOffset = iOffset + 1
                                iUserLen = iUserLen - 1
                                Dim bData As Byte() = New Byte(iUserLen - 1) {}
                                Array.Copy(bBuffer, iOffset, bData, 0, iUserLen)

                                oTagData = New TagData(iDataType, bData)

                            ElseIf (iUserLen > 0) Then
                                iUserLen += 1
                            End If

                            iOffset = iOffset + iUserLen
                        End If

                        Dim iAntenna As Integer = -1
                        ' The antenna is -1 when no byte remains after the user data.
                        If (iOffset < bBuffer.Length) Then iAntenna = bBuffer(iOffset)
                        oTagInfo = NewTagInfo(iAddress, iRFU, iRSSI, iTime, bIsOverTime, bPC, bEPC, oTagData, iAntenna)
                    End If

                End If

            End If

        Catch ex As Exception
            oTagInfo = Nothing
            Debug.Print("BytesToTagInfo: " & ex.ToString)
        End Try

        Return oTagInfo
    End Function

    <DebuggerNonUserCode()>
    Private Sub m_oGNetPlus_OnGNetPlus(ByVal sender As Object, ByVal iAddress As Integer, ByVal bBuffer As Byte()) Handles m_oGNetPlus.OnGNetPlus
        If (bBuffer IsNot Nothing) Then
            Dim iLen As Integer = bBuffer.Length

            If (iLen > 0) Then
                Dim b0 As Byte = bBuffer(0)
                Select Case b0
                    Case Asc("I"c), Asc("R"c)
                        ' Tag records start right after the type byte, so decoding begins at
                        ' offset 1.
                        Dim oTagInfo As TagInfo = BytesToTagInfo(iAddress, bBuffer, 1)
                        If (oTagInfo IsNot Nothing) Then
                            Try
                                If (bBuffer(0) = Asc("I"c)) Then
                                    RaiseEvent OnNewTag(Me, oTagInfo)

                                Else
                                    RaiseEvent OnRemoveTag(Me, oTagInfo)
                                End If

                            Catch ex As Exception
                                Debug.Print("UM800L.m_oGNetLus_OnGNetPlus - " & ex.ToString)
                            End Try

                            oTagInfo = Nothing

                        End If


                    Case Asc("C"c)
                        If (iLen = 6) Then
                            Dim iType As InventoryInfoTypeConstants = bBuffer(1)
                            ' Both counts are 16-bit with the high byte first: 00 0A 00 03 gives
                            ' 10 tags, 3 of them unique.
                            Dim iTagCount As Integer = (CInt(bBuffer(2)) << 8) Or bBuffer(3)
                            Dim iUniqueTagCount As Integer = (CInt(bBuffer(4)) << 8) Or bBuffer(5)

                            Dim oInventoryInfo As InventoryInfoBase = New InventoryTagCountInfo(iType, iTagCount, iUniqueTagCount)
                            Try
                                RaiseEvent OnInventoryInfo(Me, oInventoryInfo)

                            Catch ex As Exception
                                Debug.Print("UM800L.m_oGNetLus_OnGNetPlus - " & ex.ToString)
                            End Try

                        End If

                    Case Asc("S"c)
                        ' A 3-byte sensor message carries a single status byte; a 4-byte one
                        ' carries a 16-bit value with the high byte first.
                        If (iLen = 3) Then
                            Try
                                Dim _sensorType As Integer = bBuffer(1)
                                RaiseEvent OnSensorEvent(Me, New SersorStatusChangedArgs(iAddress, _sensorType, bBuffer(2)))

                            Catch ex As Exception
                                Debug.Print("UM800L.m_oGNetLus_OnGNetPlus - " & ex.ToString)
                            End Try

                        ElseIf (iLen = 4) Then
                            Try
                                Dim _sensorType As Integer = bBuffer(1)
                                Dim iValue As Integer = (CInt(bBuffer(2)) << 8) Or bBuffer(3)
                                RaiseEvent OnSensorEvent(Me, New SersorValueChangedArgs(iAddress, _sensorType, iValue))

                            Catch ex As Exception
                                Debug.Print("UM800L.m_oGNetLus_OnGNetPlus - " & ex.ToString)
                            End Try

                        End If

                    Case Asc("D"c)
                        If (iLen > 1) Then
                            Dim iID As DeviceEventArgsBase.DeviceSourceIDConstants = bBuffer(1)

                            Select Case iID
                                Case DeviceEventArgsBase.DeviceSourceIDConstants.GPIO
                                    If (iLen = 8) Then
                                        ' A GPIO event needs bytes 2 and 3 to be 06 00. Its two
                                        ' status words are low byte first, unlike the C and S
                                        ' messages: 01 00 03 00 gives old 1 and new 3.
                                        If (bBuffer(2) = &H6) AndAlso (bBuffer(3) = &H0) Then
                                            Dim iOldStatus As Integer = (CInt(bBuffer(5)) << 8) Or bBuffer(4)
                                            Dim iNewStatus As Integer = (CInt(bBuffer(7)) << 8) Or bBuffer(6)

                                            Try
                                                RaiseEvent OnDeviceEvent(Me, New GPIOStatusChangedArgs(iAddress, iID, iOldStatus, iNewStatus))

                                            Catch ex As Exception
                                                Debug.Print("UM800L.m_oGNetLus_OnGNetPlus - " & ex.ToString)
                                            End Try

                                        End If
                                    End If

                                Case DeviceEventArgsBase.DeviceSourceIDConstants.Status 'D[STATUS_ID(1≤ )] [0xTT] [0xNN],
                                    ' A status event is exactly four bytes: type, source ID,
                                    ' status ID and one new-value byte.
                                    If (iLen = 4) Then
                                        Try
                                            Dim iStatusID As DeviceStatusChangedArgs.StatusIDConstants = bBuffer(2)
                                            Dim iNewStatus As Integer = bBuffer(3)

                                            RaiseEvent OnDeviceEvent(Me, New DeviceStatusChangedArgs(iAddress, iID, iStatusID, iNewStatus))

                                        Catch ex As Exception
                                            Debug.Print("UM800L.m_oGNetLus_OnGNetPlus - " & ex.ToString)
                                        End Try
                                    End If

                            End Select

                        End If
                End Select

            End If
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Reads and writes the link's retry count directly; the private commit overload changes it
    ''' temporarily and then restores it.
    ''' </summary>
    Public Property GNetRetry() As Integer
        Get
            Return m_oGNetPlus.GNetRetry
        End Get
        Set(ByVal value As Integer)
            m_oGNetPlus.GNetRetry = value
        End Set
    End Property

    Public Function GetScanTagMode(ByRef bScanTagMode As Byte) As Boolean
        ' Reads the single byte at EEPROM address 25 into bScanTagMode.
        Return GetEEPROM(25, bScanTagMode)
    End Function

    Public Function MultiPolling(ByVal bAddress As Byte, ByVal iMode As ActiveMode) As Integer
        Dim iRet As Integer = -1

        With m_oGNetPlus
            ' Sends command 22 with the low byte of the mode to the given address. The result
            ' stays -1 when the query fails; otherwise it is the reply value.
            If (.QueryEx(bAddress, 22, CByte(iMode And &HFF))) Then .GetReplyValue(iRet)
        End With

        Return iRet
    End Function

#Region "Radio Test"
    Public Function RadioTestStop() As Boolean
        Dim bRet As Boolean
        ' Radio test payloads start with 1 followed by a sub-mode byte: 0 stop, 1 continuous wave,
        ' 2 modulation, 3 hopping.
        Dim bBuffer As Byte() = {1, 0}

        bRet = m_oGNetPlus.Query(TMSCMDs.SET_RADIO_TEST_CONFIG, bBuffer)

        Return bRet
    End Function

    ''' <summary>
    ''' RF_ON with frequency
    ''' </summary>
    ''' <param name="dblFrequencyMHz"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RadioTestContinuousWave(ByVal dblFrequencyMHz As Double) As Boolean
        Dim iFrequencyKHz As Integer

        ' MHz is converted to kHz by implicit rounding to Integer, so 915.25 becomes 915250 before
        ' the range check in the integer overload.
        iFrequencyKHz = dblFrequencyMHz * 1000
        Return RadioTestContinuousWave(iFrequencyKHz)
    End Function

    ''' <summary>
    ''' RF_ON with frequency index or frequency KHz
    ''' </summary>
    ''' <param name="iFrequencyKHzOrIndex">if &lt;=255 is index else is frequency KHz</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RadioTestContinuousWave(ByVal iFrequencyKHzOrIndex As Integer) As Boolean
        Dim bRet As Boolean = False
        Dim bBuffer As Byte()

        ' Values outside both cases send nothing and return False.
        Select Case iFrequencyKHzOrIndex
            Case 0 To 255 'Write index
                bBuffer = New Byte(2) {}
                bBuffer(0) = 1
                bBuffer(1) = 1
                ' An index is sent as one byte after the two header bytes.
                bBuffer(2) = iFrequencyKHzOrIndex And &HFF

                bRet = m_oGNetPlus.Query(TMSCMDs.SET_RADIO_TEST_CONFIG, bBuffer)

            Case UHF_FREQUENCY_MIN_KHZ To UHF_FREQUENCY_MAX_KHZ 'write frequency
                Dim iFrequency As Integer = iFrequencyKHzOrIndex
                bBuffer = New Byte(4) {}
                bBuffer(0) = 1
                bBuffer(1) = 1
                ' The frequency is sent as 24 bits with the high byte first: 915250 = 0x0DF732 is
                ' sent as 0D F7 32.
                bBuffer(2) = (iFrequency And &HFF0000) >> 16
                bBuffer(3) = (iFrequency And &HFF00) >> 8
                bBuffer(4) = iFrequency And &HFF

                bRet = m_oGNetPlus.Query(TMSCMDs.SET_RADIO_TEST_CONFIG, bBuffer)
        End Select

        Return bRet
    End Function

    ''' <summary>
    ''' Modulation with frequency
    ''' </summary>
    ''' <param name="dblFrequencyMHz"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RadioTestModulation(ByVal dblFrequencyMHz As Double) As Boolean
        Dim bRet As Boolean
        Dim bBuffer As Byte() = New Byte(4) {}
        Dim iFrequnecy As Integer

        ' This overload does no range check. Unlike continuous wave, the 24-bit kHz value is sent
        ' low byte first, so 915250 is sent as 32 F7 0D.
        iFrequnecy = dblFrequencyMHz * 1000
        bBuffer(0) = 1
        bBuffer(1) = 2
        bBuffer(2) = iFrequnecy And &HFF
        bBuffer(3) = (iFrequnecy And &HFF00) >> 8
        bBuffer(4) = (iFrequnecy And &HFF0000) >> 16
        bRet = m_oGNetPlus.Query(TMSCMDs.SET_RADIO_TEST_CONFIG, bBuffer)

        Return bRet
    End Function

    ''' <summary>
    ''' Modulation with frequency index or frequency KHz
    ''' </summary>
    ''' <param name="iFrequencyIndex">if &lt;=255 is index else is frequency KHz</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RadioTestModulation(ByVal iFrequencyIndex As Integer) As Boolean
        Dim bRet As Boolean
        Dim bBuffer As Byte() = New Byte(2) {}

        bRet = False
        Select Case iFrequencyIndex
            Case 0 To 255 'Write index

                bBuffer(0) = 1
                bBuffer(1) = 2
                bBuffer(2) = iFrequencyIndex And &HFF
                bRet = m_oGNetPlus.Query(TMSCMDs.SET_RADIO_TEST_CONFIG, bBuffer)

            Case UHF_FREQUENCY_MIN_KHZ To UHF_FREQUENCY_MAX_KHZ 'write frequency
                ' A kHz value is divided back to MHz so that the Double overload builds the 5-byte
                ' payload.
                bRet = RadioTestModulation(iFrequencyIndex / 1000.0)
        End Select

        Return bRet
    End Function

    ''' <summary>
    '''  Hopping test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RadioTestHopping() As Boolean
        Dim bRet As Boolean
        ' Hopping needs only the header and the sub-mode byte, with no frequency.
        Dim bBuffer As Byte() = {1, 3}

        bRet = m_oGNetPlus.Query(TMSCMDs.SET_RADIO_TEST_CONFIG, bBuffer)

        Return bRet
    End Function

#End Region

#Region "IO functions"
    Public ReadOnly Property GPIOMaxPinNo() As GPIOPinNoConstants
        Get
            ' Uses the cached value. When no successful GET_MAX_PINS query has been cached, the
            ' device is queried first; if that fails the result is GPIO0 and the next access
            ' queries again.
            GPIOMaxPinNo = GPIOPinNoConstants.GPIO0
            If (m_bIsCheckGPIOMaxPins = False) Then GPIOConfig(GPIOConfigModeConstants.GET_MAX_PINS)
            If (m_bIsCheckGPIOMaxPins) Then GPIOMaxPinNo = m_bGPIOMaxPinNo

        End Get
    End Property

    Public ReadOnly Property GPIOMaxPins() As Integer
        Get
            GPIOMaxPins = 0
            ' Same lazy query as GPIOMaxPinNo; the result is 0 until the device has reported its
            ' pin count.
            If (m_bIsCheckGPIOMaxPins = False) Then GPIOConfig(GPIOConfigModeConstants.GET_MAX_PINS)
            If (m_bIsCheckGPIOMaxPins) Then GPIOMaxPins = m_iGPIOMaxPins
        End Get
    End Property

    ''' <summary>
    ''' GPIO config function
    ''' </summary>
    ''' <param name="bConfigMode"></param>
    ''' <param name="oConfigs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GPIOConfig(ByVal bConfigMode As GPIOConfigModeConstants, ByVal ParamArray oConfigs() As GPIOConfigItem) As GPIOConfigItem()
        ' Handles both write and read modes. A write mode sends pin/config pairs, then on success
        ' shifts the mode by 2 to its read counterpart and reads the configuration back. Returns
        ' Nothing for a failed query, an invalid item count, a short reply, or any mode outside
        ' both ranges.
        Dim oRetItems As GPIOConfigItem() = Nothing
        Dim bIsAddress As Boolean = True
        Dim bBuffer As Byte()
        Dim iPos As Integer
        Dim iNdx As Integer

        '_________________________________________________'
        Select Case bConfigMode
            Case GPIOConfigModeConstants.BATCH_COMMANDS To GPIOConfigModeConstants.CONFIGURATION 'Write config---------
                bIsAddress = False
                ' A write needs between 1 and GPIOMaxPins items. Reading GPIOMaxPins may itself
                ' query the device and reset the cached pin count.
                If (oConfigs IsNot Nothing) AndAlso (oConfigs.Length > 0) AndAlso (oConfigs.Length <= GPIOMaxPins) Then
                    Dim oItem As GPIOConfigItem

                    ' Payload is 0, 0, mode, then one pin number and config byte per item: two
                    ' items give 3 + 4 = 7 bytes.
                    ReDim bBuffer(2 + oConfigs.Length * 2)
                    bBuffer(0) = 0
                    bBuffer(1) = 0
                    bBuffer(2) = bConfigMode
                    For iNdx = 0 To oConfigs.Length - 1
                        iPos = 3 + (iNdx << 1)
                        oItem = CType(oConfigs(iNdx), GPIOConfigItem)
                        bBuffer(iPos) = oItem.PinNo
                        bBuffer(iPos + 1) = oItem.Config
                    Next

                    ' bIsAddress serves as the success flag; a failed write skips the read and
                    ' returns Nothing.
                    bIsAddress = m_oGNetPlus.Query(TMSCMDs.SET_GPIO_CONFIGt, bBuffer)
                End If

                ' Each write mode is mapped to its read mode by adding 2, so the enum must keep
                ' that spacing.
                bConfigMode = bConfigMode + 2
        End Select
        '---------------------------------------------------------------------------------'

        If (bIsAddress) Then    'Write config successful---------------
            bIsAddress = False

            Select Case bConfigMode
                Case GPIOConfigModeConstants.GET_MAX_PINS To GPIOConfigModeConstants.GET_CONFIGURATION 'Get config 
                    ReDim bBuffer(2)
                    bBuffer(0) = 0
                    bBuffer(1) = 0
                    bBuffer(2) = bConfigMode

                    Dim bRetBuffer As Byte() = Nothing
                    ' The cache is cleared before every read, so a failed read leaves GPIOMaxPins
                    ' and GPIOMaxPinNo to query again on next use.
                    m_iGPIOMaxPins = 0
                    m_bGPIOMaxPinNo = 0
                    m_bIsCheckGPIOMaxPins = False
                    If (m_oGNetPlus.Query(TMSCMDs.SET_GPIO_CONFIGt, bBuffer)) Then
                        If (m_oGNetPlus.GetReplyValue(bRetBuffer)) Then
                            If (bRetBuffer IsNot Nothing) Then
                                ' A reply shorter than GPIO_DEFAULT_MAX_PINS is rejected. Each
                                ' reply byte becomes one item whose pin number is its index.
                                If (bRetBuffer.Length >= GPIO_DEFAULT_MAX_PINS) Then
                                    Dim iIndex As Integer

                                    ReDim oRetItems(bRetBuffer.Length - 1)
                                    For iNdx = 0 To bRetBuffer.Length - 1
                                        oRetItems(iNdx) = New GPIOConfigItem(CType(iNdx, GPIOPinNoConstants), bRetBuffer(iNdx))
                                    Next

                                    m_iGPIOMaxPins = GPIO_DEFAULT_MAX_PINS
                                    m_bGPIOMaxPinNo = GPIOPinNoConstants.GPIO13
                                    iIndex = bRetBuffer.Length()
                                    ' Only a reply of at most 256 bytes sets the cached count to
                                    ' the reply length and marks the cache valid. The highest pin
                                    ' number is taken from the length minus one when the enum
                                    ' defines it, and stays GPIO13 otherwise.
                                    If (iIndex >= GPIO_DEFAULT_MAX_PINS) AndAlso (iIndex <= 256) Then
                                        m_iGPIOMaxPins = bRetBuffer.Length
                                        m_bIsCheckGPIOMaxPins = True
                                        Dim bNo As Byte = m_iGPIOMaxPins - 1
                                        If ([Enum].IsDefined(GetType(GPIOPinNoConstants), bNo)) Then m_bGPIOMaxPinNo = CType(bNo, GPIOPinNoConstants)
                                    End If

                                    bIsAddress = True
                                End If
                            End If
                        End If
                    End If
            End Select
        End If
        '-----------------------------------------------------------------

        Return oRetItems
    End Function

    ''' <summary>
    ''' GPIO config function
    ''' </summary>
    ''' <param name="bConfigMode"></param>
    ''' <param name="oConfigList">A list of GPIO configuration items</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GPIOConfig(ByVal bConfigMode As GPIOConfigModeConstants, ByVal oConfigList As List(Of GPIOConfigItem)) As List(Of GPIOConfigItem)
        Dim aryConfigs As GPIOConfigItem()
        Dim oList As List(Of GPIOConfigItem) = Nothing

        ' A null list returns Nothing without querying the device; an empty list is passed on and
        ' fails the item count check for write modes.
        If (oConfigList IsNot Nothing) Then
            aryConfigs = GPIOConfig(bConfigMode, oConfigList.ToArray)
            If (aryConfigs IsNot Nothing) Then
                oList = New List(Of GPIOConfigItem)
                oList.AddRange(aryConfigs)
            End If
        End If

        Return oList
    End Function

    Public Function GPIOConfig(ByVal bConfigMode As GPIOConfigModeConstants, ByVal oConfigList As GPIOConfigList) As GPIOConfigList
        Dim aryConfigs As GPIOConfigItem()
        Dim oList As GPIOConfigList = Nothing

        If (oConfigList IsNot Nothing) Then
            aryConfigs = GPIOConfig(bConfigMode, oConfigList.ToArray)
            If (aryConfigs IsNot Nothing) Then
                oList = New GPIOConfigList
                oList.AddRange(aryConfigs)
            End If
        End If

        Return oList
    End Function

    Public Function GPIOGetStatus(ByVal ParamArray bGPIONos() As GPIOPinNoConstants) As GPIOStatusList
        Dim oRetList As GPIOStatusList = Nothing
        Dim bBuffer As Byte() = Nothing
        Dim iLen As Integer = 0
        Dim iNdx As Integer
        Dim iStatus As Integer

        If (bGPIONos IsNot Nothing) Then iLen = bGPIONos.Length

        ' Payload is 0, GET_STATUS, then one byte per requested pin; with no pins it is just the
        ' two header bytes.
        ReDim bBuffer(1 + iLen)
        bBuffer(0) = 0
        bBuffer(1) = GPIOConfigModeConstants.GET_STATUS
        If (iLen > 0) Then
            Array.Copy(bGPIONos, 0, bBuffer, 2, iLen)
        End If

        If (m_oGNetPlus.Query(TMSCMDs.SET_GPIO_CONFIGt, bBuffer)) Then
            Dim bRetBuffer As Byte() = Nothing
            If (m_oGNetPlus.GetReplyValue(bRetBuffer)) Then
                ' The reply needs at least six bytes, and its first byte, the total pin count,
                ' must be at least 6. The status word is bytes 4 and 5, low byte first, with bit n
                ' giving pin n.
                If (bRetBuffer IsNot Nothing) AndAlso (bRetBuffer.Length >= 6) Then
                    Dim iTotalPins As Integer = bRetBuffer(0)

                    If (iTotalPins >= 6) Then
                        oRetList = New GPIOStatusList
                        iStatus = (CInt(bRetBuffer(5)) << 8) Or bRetBuffer(4)

                        ' With no pins requested, GPIO0 through GPIO15 are all reported. Status
                        ' 0x0005 gives 1 for GPIO0 and GPIO2 and 0 for the rest.
                        If (iLen <= 0) Then
                            For iNdx = GPIOPinNoConstants.GPIO0 To GPIOPinNoConstants.GPIO15
                                oRetList.Add(New GPIOStatus(iNdx, CType((iStatus >> iNdx) And 1, GPIOStatusConstants)))
                            Next
                        Else
                            For iNdx = 0 To iLen - 1
                                ' Requested pins are reported in the caller's order, with
                                ' duplicates kept.
                                oRetList.Add(New GPIOStatus(bGPIONos(iNdx), CType((iStatus >> bGPIONos(iNdx)) And 1, GPIOStatusConstants)))
                            Next
                        End If
                    End If

                End If
            End If
        End If

        Return oRetList
    End Function

    Public Function GPIOGetStatus(ByVal oGPIONoList As List(Of GPIOPinNoConstants)) As GPIOStatusList
        Dim aryNos As GPIOPinNoConstants()

        aryNos = Nothing
        If (oGPIONoList IsNot Nothing) Then
            aryNos = oGPIONoList.ToArray
        End If
        Return GPIOGetStatus(aryNos)
    End Function

    Public Function GPIOSetStatus(ByVal ParamArray oGPIOStatuses() As GPIOStatus) As Boolean
        Dim bRet As Boolean = False
        Dim bBuffer As Byte()
        Dim iTotalItems As Integer = 0
        Dim iPos As Integer
        Dim iNdx As Integer

        If (oGPIOStatuses IsNot Nothing) Then
            iTotalItems = oGPIOStatuses.Length
            If (iTotalItems > 0) Then
                Dim oItem As GPIOStatus

                ' Payload is 0, SET_OUTPUTS, then pin and state pairs: two items give 2 + 4 = 6
                ' bytes. A null or empty argument sends nothing and returns False.
                ReDim bBuffer(1 + (iTotalItems << 1))
                bBuffer(0) = 0
                bBuffer(1) = GPIOConfigModeConstants.SET_OUTPUTS
                For iNdx = 0 To iTotalItems - 1
                    iPos = 2 + (iNdx << 1)
                    oItem = CType(oGPIOStatuses(iNdx), GPIOStatus)
                    bBuffer(iPos) = oItem.PinNo
                    ' Only bit 0 of each status value is sent.
                    bBuffer(iPos + 1) = CByte(oItem.Status And 1)

                Next

                bRet = m_oGNetPlus.Query(TMSCMDs.SET_GPIO_CONFIGt, bBuffer)
            End If

        End If

        Return bRet
    End Function

#End Region

#End Region

End Class

End Namespace
