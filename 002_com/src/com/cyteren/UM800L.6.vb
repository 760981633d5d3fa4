Imports System.Globalization
Imports System.Text

Namespace com.cyteren
	Partial Friend Class UM800L
		Inherits System.ComponentModel.Component

#Region "EEPRom"

		''' <summary>
		''' Setting True restores 128-byte chunks and setting False stores 0, so the getter reads
		''' back what was set. Either way the checked flag is cleared, so the next failing write
		''' probes again.
		''' </summary>
		Public Property IsEEPRomSupportLength() As Boolean
			Get
				Return (m_iMaxEEPRomReadWriteLen > 0)
			End Get
			Set(ByVal value As Boolean)
				If (value = True) Then
					m_iMaxEEPRomReadWriteLen = MAX_EEPROM_READ_WRITE_LEN
				Else
					m_iMaxEEPRomReadWriteLen = 0
				End If
				m_bIsSupportEEPRomReadLenChecked = False
			End Set
		End Property

		''' <summary>
		''' Writes iLength bytes starting at bDatas(iOffset) to iAddress using the current chunk
		''' size. If that fails before any size has been proven, it retries with half the size each
		''' time: 128, 64, 32 and so on down to 1, and finally one attempt with 0. The first size
		''' that succeeds is stored for later writes.
		''' </summary>
		Public Function SetEEPROM(ByVal iAddress As Int32, ByVal iLength As Int32, ByVal bDatas() As Byte, ByVal iOffset As Int32) As Boolean
			Dim iReadWriteLen As Integer = m_iMaxEEPRomReadWriteLen
			Dim bResult As Boolean = SetEEPROM(iReadWriteLen, iAddress, iLength, bDatas, iOffset)
			If (bResult = False) AndAlso (m_bIsSupportEEPRomReadLenChecked = False) Then
				Do While (iReadWriteLen > 0)
					' A timeout means the reader sent no reply at all, so a smaller chunk would
					' not help. Only an error reply keeps the search going.
					If (m_oGNetPlus.LastErrorCode = GNetPlus.GNetErrorConstants.IDS_GNET_ERR_TIMEOUT) Then
						'' No reply and tmeout
						Exit Do
					End If
					iReadWriteLen >>= 1
					bResult = SetEEPROM(iReadWriteLen, iAddress, iLength, bDatas, iOffset)
					If (bResult = True) Then
						m_iMaxEEPRomReadWriteLen = iReadWriteLen
						Exit Do
					End If
				Loop
			End If
			' After one success, later failures return at once without probing, until
			' IsEEPRomSupportLength is set again.
			If (bResult = True) Then
				m_bIsSupportEEPRomReadLenChecked = True
			End If
			Return bResult
		End Function

		''' <summary>
		''' Writes a whole array. A negative address or a Nothing array returns False without
		''' sending anything.
		''' </summary>
		Public Function SetEEPROM(ByVal iAddress As Int32, ByVal bDatas() As Byte) As Boolean
			Dim bResult As Boolean = False
			Dim iLength As Integer = 0
			If (0 <= iAddress) AndAlso (Not (bDatas Is Nothing)) Then
				iLength = bDatas.Length
				bResult = SetEEPROM(iAddress, iLength, bDatas, 0)
			End If
			Return bResult
		End Function

		''' <summary>
		''' Bit 15 of the address selects RAM instead of EEPROM. The address is first masked to 15
		''' bits so the caller cannot set that bit by accident. For example, address &amp;H10 with
		''' bIsSetToRAM gives &amp;H8010, and without it gives &amp;H0010.
		''' </summary>
		Public Function SetEEPROM(ByVal bIsSetToRAM As Boolean, ByVal iAddress As Int32, ByVal bDatas() As Byte) As Boolean
			iAddress = (iAddress And &H7FFF)
			If (bIsSetToRAM = True) Then
				iAddress = &H8000 Or iAddress
			End If
			Return SetEEPROM(iAddress, bDatas)
		End Function

		''' <summary>
		''' Same RAM/EEPROM selection through bit 15 as the array overload above, but for a single
		''' byte sent in one frame.
		''' </summary>
		Public Function SetEEPROM(ByVal bIsSetToRAM As Boolean, ByVal iAddress As Int32, ByVal bData As Byte) As Boolean
			iAddress = (iAddress And &H7FFF)
			If (bIsSetToRAM = True) Then
				iAddress = &H8000 Or iAddress
			End If
			Return SetEEPROM(iAddress, bData)
		End Function

		''' <summary>
		''' Writes the low iLength bytes of an integer, capped at 4. BitConverter gives machine byte
		''' order, which is little-endian on Windows x86/x64. For example, &amp;H1234 with length 2
		''' gives 34 12, and with bIsBigEndian it gives 12 34. Truncation happens before reversal,
		''' so big-endian output always comes from the low bytes. A length of 0 or less returns
		''' False.
		''' </summary>
		Public Function SetEEPROM(ByVal iAddress As Int32, ByVal iLength As Int32, ByVal iData As Int32, Optional ByVal bIsBigEndian As Boolean = False) As Boolean
			If (iLength > 0) Then
				Dim bDatas() As Byte
				If (iLength > 4) Then
					iLength = 4
				End If
				bDatas = BitConverter.GetBytes(iData)
				If (iLength <> 4) Then
					ReDim Preserve bDatas(iLength - 1)
				End If
				If (bIsBigEndian = True) Then
					Array.Reverse(bDatas)
				End If
				Return SetEEPROM(iAddress, iLength, bDatas, 0)
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' Encodes the text with the system ANSI code page (Encoding.Default) and pads it with
		''' &amp;HFF up to iLength. For example, "AB" with length 4 becomes 41 42 FF FF. Longer text
		''' is not trimmed, but iLength is still the length passed on. Nothing or empty text returns
		''' False.
		''' </summary>
		Public Function SetEEPROM(ByVal iAddress As Int32, ByVal iLength As Int32, ByVal szData As String) As Boolean
			If (Not (szData Is Nothing)) AndAlso (szData.Length > 0) Then
				Dim iDataenc() As Byte = Encoding.Default.GetBytes(szData)
				Dim iTextLen As Integer = iDataenc.Length
				Dim i As Integer
				If (iTextLen < iLength) Then
					ReDim Preserve iDataenc(iLength - 1)
					For i = iTextLen To iLength - 1
						iDataenc(i) = &HFF
					Next

				End If
				Return SetEEPROM(iAddress, iLength, iDataenc, 0)
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' Single-byte write in one frame: high address byte, low address byte, then data. A RAM
		''' flag in bit 15 travels in the high byte.
		''' </summary>
		Public Function SetEEPROM(ByVal iAddress As Int32, ByVal bData As Byte) As Boolean
			Dim bResult As Boolean = False

			'' Send:
			'' [Address16][Data8]
			'' Reply:
			'' None

			bResult = m_oGNetPlus.Query(UM800LCommands.SetEEPROM, {CByte((iAddress >> 8) And &HFFS), CByte(iAddress And &HFFS), bData})

			Return bResult
		End Function

		''' <summary>
		''' Sends the SetEEPROM command with address &amp;HFFFF and the option byte as data. This
		''' reserved address is the only thing that distinguishes it from an ordinary single-byte
		''' write.
		''' </summary>
		Public Function UpdateEEPRomToRegister(ByVal bUpdateOptions As UpdateEEPRomOptions) As Boolean
			Dim bResult As Boolean
			Dim bDatas(2) As Byte

			'' Send:
			'' [Address16][Data8]
			'' Reply:
			'' None

			bDatas(0) = 255
			bDatas(1) = 255
			bDatas(2) = CByte(bUpdateOptions)

			bResult = m_oGNetPlus.Query(UM800LCommands.SetEEPROM, bDatas)

			Return bResult
		End Function

		Public Function UpdateEEPRomToRegister() As Boolean
			Return UpdateEEPRomToRegister(UpdateEEPRomOptions.None)
		End Function

		''' <summary>
		''' Applies new settings after a write that changed the baud rate or device address. The
		''' link settings are switched only after the reader answers, because that answer still
		''' comes at the old settings. If the short first attempt fails, the link moves to the new
		''' baud rate and/or address with a 1000 ms timeout and tries once more. A value of -1, a
		''' baud rate below 150 or an address outside 0 to 255 leaves that setting alone.
		''' </summary>
		Private Function UpdateEEPRomToRegister(ByVal bUpdateOptions As UpdateEEPRomOptions, ByVal iNewAddress As Integer, ByVal iNewBaudrate As Integer) As Boolean
			Dim bResult As Boolean
			With m_oGNetPlus
				Dim iGNetTimeoutBackup As Integer = .GNetTimeout
				Dim iGNetRetryBackup As Integer = .GNetRetry
				Dim iBaudrateBackup As Integer = ToBaudrate(.Settings)
				Dim bAddressBackup As Byte = .CurrentAddress

				'' 先刷再改軟體設定值
				.GNetRetry = 1
				.GNetTimeout = 150
				Try
					bResult = UpdateEEPRomToRegister(bUpdateOptions)
					If (bResult = False) Then
						' AndAlso binds tighter than OrElse, so this reads as "valid baud rate, or
						' valid address".
						If (iNewBaudrate >= 150) OrElse (0 <= iNewAddress) AndAlso (iNewAddress <= (1 << 8) - 1) Then
							.GNetTimeout = 1000

							If (iNewBaudrate >= 150) Then
								'' 舊板子，改為新的Baudrate而再刷一次
								'' 可能已改鮑率，改鮑率再刷一次
								.Settings = iNewBaudrate
							End If

							If (0 <= iNewAddress) AndAlso (iNewAddress <= (1 << 8) - 1) Then
								'' 舊板子，改為Channel 0再刷一次
								'' 可能已改為Channel addr，改為Channel addr再刷一次
								.CurrentAddress = iNewAddress
							End If

							bResult = UpdateEEPRomToRegister(bUpdateOptions)

						End If
					Else
						If (iNewBaudrate >= 150) Then
							.Settings = iNewBaudrate
						End If

						If (0 <= iNewAddress) AndAlso (iNewAddress <= (1 << 8) - 1) Then
							.CurrentAddress = iNewAddress
						End If

					End If
				Catch oEx As Exception
					DisplayException("clsHUF860.UpdateEEPRomToRegister - ", oEx)
				End Try

				' On final failure, only the link settings this method may have changed are put
				' back. Timeout and retry are restored in every case.
				If (bResult = False) Then
					If (iNewBaudrate >= 150) Then
						.Settings = iBaudrateBackup
					End If

					If (0 <= iNewAddress) AndAlso (iNewAddress <= (1 << 8) - 1) Then
						.CurrentAddress = bAddressBackup
					End If
				End If
				.GNetTimeout = iGNetTimeoutBackup
				.GNetRetry = iGNetRetryBackup
			End With

			Return bResult
		End Function

		Private Function UpdateEEPRomToRegister(ByVal iNewAddress As Integer, ByVal iNewBaudrate As Integer) As Boolean
			Return UpdateEEPRomToRegister(UpdateEEPRomOptions.None, iNewAddress, iNewBaudrate)
		End Function

#Region "EEPRom File"

		''' <summary>
		''' Reads the whole register image starting at address 0. The buffer is prefilled with
		''' &amp;HFF so bytes that were not read stay &amp;HFF. The buffer is stored and a snapshot
		''' taken even when the read fails, so the data source always ends up holding this image.
		''' </summary>
		Public Function GetEEPROM(ByVal oDataSource As DeviceDataSource) As Boolean
			'' Get 0 to Length-1
			Const FILL_WITH As Byte = &HFF
			Dim bResult As Boolean = False
			If (Not (oDataSource Is Nothing)) Then
				'' We have something to get
				With oDataSource
					Dim iLength As Integer = .RegisterBufferSize
					Dim bData(iLength - 1) As Byte
					Dim iIdx As Integer

					For iIdx = 0 To iLength - 1
						bData(iIdx) = FILL_WITH
					Next

					bResult = GetEEPROM(0, iLength, bData, 0)
					.RegisterBuffer = bData
					.TakeSnapshot()
				End With
			End If
			Return bResult
		End Function

		''' <summary>
		''' Writes the register buffer back, grouping differing bytes into runs so each run is one
		''' chunked write. With bIsChangedOnly, bytes are compared with the snapshot from GetEEPROM.
		''' Otherwise they are compared with their own complement, so every byte differs and the
		''' whole buffer goes out as one run from address 0. A missing snapshot or one of another
		''' length returns False.
		''' </summary>
		Public Function SetEEPROM(ByVal oDataSource As DeviceDataSource, ByVal bIsChangedOnly As Boolean, ByVal bUpdateOptions As UpdateEEPRomOptions) As Boolean
			Dim bResult As Boolean = False
			Dim bIsUpdate As Boolean
			Dim iNewBaudrate As Integer = -1
			Dim iNewAddress As Integer = -1
			If (Not (oDataSource Is Nothing)) Then
				Dim bCurDatas() As Byte = oDataSource.RegisterBuffer
				If (Not (bCurDatas Is Nothing)) Then
					Dim iLength As Integer = bCurDatas.Length
					Dim bSnapshotDatas() As Byte = Nothing
					Dim i As Integer
					If (iLength > 0) Then
						If (bIsChangedOnly = True) Then
							'' Write only if changed
							bSnapshotDatas = oDataSource.SnapshotBuffer
						Else
							'' Write any place that is different from current value
							ReDim bSnapshotDatas(iLength - 1)
							For i = 0 To iLength - 1
								' The complement can never equal the original byte; for example,
								' &H00 is compared with &HFF.
								bSnapshotDatas(i) = CByte((Not bCurDatas(i)) And &HFFS)
							Next
						End If
					End If
					If (Not (bSnapshotDatas Is Nothing)) AndAlso (bSnapshotDatas.Length = iLength) Then
						Dim bIsCurrentEqual As Boolean
						Dim iAddress As Integer = 0
						Dim iWriteLen As Integer = 0

						bResult = True
						' The loop runs one step past the end (i = iLength) so that the last open
						' run is still flushed.
						For i = 0 To iLength
							bIsCurrentEqual = True
							If (i < iLength) Then
								If (bCurDatas(i) <> bSnapshotDatas(i)) Then
									'' Datas are different
									If (iWriteLen = 0) Then
										iAddress = i
									End If
									iWriteLen += 1
									bIsCurrentEqual = False
								Else
									'' Datas are same
									If (iWriteLen > 0) Then
										' A single equal byte between two changed bytes is
										' absorbed into the run. For example, with changes at 4
										' and 6 and byte 5 unchanged, byte 5 extends the run and
										' one write covers 4 to 6 instead of two separate writes.
										If ((i + 1) < (iLength - 1)) Then
											If (bCurDatas(i + 1) <> bSnapshotDatas(i + 1)) Then
												'' Use i + 1 instead of i, so continue
												iWriteLen += 1
												bIsCurrentEqual = False
											End If
										End If
									End If
								End If
							End If
							If (bIsCurrentEqual = True) Then
								If (iWriteLen > 0) Then
									'' Write from iAddress to (iAddress + iWriteLen - 1)
									bResult = SetEEPROM(iAddress, iWriteLen, bCurDatas, iAddress)
									If (bResult = True) Then
										'' Success write to EEPRom
										bIsUpdate = True
										'' Check whether changed baudrate or address
										Dim iCheckIndex As Integer
										Dim iNewValue As Integer
										' When a written run covers the baud-rate or
										' device-address position, the new value is compared with
										' the link's current settings. Any difference is
										' remembered so the apply step can follow the reader to
										' its new baud rate or address.
										iCheckIndex = UHF860DeviceSettings.UHF860SettingsConstants.BAUDRATE
										If (iCheckIndex >= iAddress) AndAlso (iCheckIndex <= iAddress + iWriteLen - 1) Then
											iNewValue = ToUM800LBaudrate(bCurDatas(16))
											If (ToBaudrate(m_oGNetPlus.Settings) <> iNewValue) Then
												iNewBaudrate = iNewValue
											End If
										End If
										iCheckIndex = UHF860DeviceSettings.UHF860SettingsConstants.DEVICE_ADDRESS
										If (iCheckIndex >= iAddress) AndAlso (iCheckIndex <= iAddress + iWriteLen - 1) Then
											iNewValue = bCurDatas(17)
											If (m_oGNetPlus.CurrentAddress <> iNewValue) Then
												iNewAddress = iNewValue
											End If
										End If
									Else
										'' Failed, and exit
										Exit For
									End If
									' Resets the run state so the next differing byte starts a new
									' run at its own address.
									iAddress = 0
									iWriteLen = 0
								End If

							End If
						Next
					End If
				End If
			End If
			' The apply step runs only if at least one run was written and every write succeeded.
			' With a baud-rate or address change it uses the switching overload; otherwise it uses
			' the plain one.
			If (bResult = True) AndAlso (bIsUpdate = True) Then
				If (iNewBaudrate <> -1) OrElse (iNewAddress <> -1) Then
					bResult = UpdateEEPRomToRegister(bUpdateOptions, iNewAddress, iNewBaudrate)
				Else
					bResult = UpdateEEPRomToRegister(bUpdateOptions)
				End If
			End If
			Return bResult
		End Function

		Public Function SetEEPROM(ByVal oDataSource As DeviceDataSource, ByVal bIsChangedOnly As Boolean) As Boolean
			Return SetEEPROM(oDataSource, bIsChangedOnly, UpdateEEPRomOptions.None)
		End Function

		Public Function SetEEPROM(ByVal oDataSource As DeviceDataSource) As Boolean
			Return SetEEPROM(oDataSource, False, UpdateEEPRomOptions.None)
		End Function

#End Region '' EEPRom File

#End Region '' EEPRom

#Region "Events"

		''' <summary>
		''' Parses a comma-separated text event. Field 0 is the EPC in hex, field 1 is the PC and
		''' field 2 is the Q count or PC. With bHasPc and bHasQCount left False here, fields 1 and 2
		''' are read as decimal into iPc. For example, "3000AB,12" gives bEpc = 30 00 AB and iPc =
		''' 12. A field that fails to parse drops the whole event, and RSSI stays Integer.MinValue.
		''' </summary>
		Private Sub OnReceiveGNetEvent(ByVal szEvent As String)
			If (Not (szEvent Is Nothing)) Then
				Dim iTotalCount As Integer = szEvent.Length
				Dim iIndexOfItem As Integer
				Dim iRssi As Integer = Integer.MinValue
				Dim iQCount As Integer = -1
				Dim iPc As Integer = -1
				Dim bHasPc As Boolean = False
				Dim bHasCheckSum As Boolean = False
				Dim bHasQCount As Boolean = False
				Dim iMinArgs As Integer = 0
				Dim bEpc() As Byte = Nothing
				Dim bPc() As Byte = Nothing

				bHasPc = False
				bHasQCount = False

				Debug.WriteLine("clsUM800L.OnReceiveGNetEvent - " & szEvent)

				'' 'EVENT,{EPCCode or Code},[PC],[RSSI(dBm)],[Qs]
				Dim bVerify As Boolean = True
				'' Verify the CheckSum
				If (bHasCheckSum = True) Then
					Dim iCheckSumString As String
					Dim iCheckSumValue As Integer
					bVerify = False
					If (szEvent.Length >= 3) Then
						'' [String][EOT][ChkSum]
						iTotalCount -= 2
						iCheckSumString = Mid(szEvent, iTotalCount)
						szEvent = Mid(szEvent, 1, iTotalCount)
						bHasCheckSum = Integer.TryParse(iCheckSumString, NumberStyles.HexNumber, Nothing, iCheckSumValue)
						If (bHasCheckSum = True) Then
							Dim bList() As Byte = Encoding.Default.GetBytes(szEvent)
							Dim iNewLen As Integer = bList.Length
							Dim iResultCheckSum As Integer = 0
							Dim i As Integer
							Try
								For i = 0 To iNewLen - 1
									iResultCheckSum = (iResultCheckSum + bList(i)) And &HFF
								Next
							Catch oEx As Exception
								iResultCheckSum = -1
							End Try
							bVerify = Not (iResultCheckSum = iCheckSumValue)
						End If
					End If
				End If
				If (bVerify = True) Then
					Dim iItemIndex As Integer = 0
					Dim iBeginIndexOfItem As Integer = 1
					Dim szTmp As String
					iTotalCount = szEvent.Length
					' Splits the text by hand with 1-based InStr and Mid. When no comma remains,
					' the end is set just past the text so the last field runs to the end. Fields
					' after index 2 are cut out but ignored.
					While (iBeginIndexOfItem <= iTotalCount)
						iIndexOfItem = InStr(iBeginIndexOfItem, szEvent, ",")
						If (iIndexOfItem = 0) Then
							iIndexOfItem = iTotalCount + 1
						End If
						szTmp = Mid(szEvent, iBeginIndexOfItem, iIndexOfItem - iBeginIndexOfItem)
						Select Case iItemIndex
							Case 0
								bEpc = HexToBytes(szTmp)
								If (bEpc Is Nothing) Then
									bVerify = False
								End If

							Case 1
								If (bHasPc) AndAlso (szTmp.Length > 1) Then
									bPc = HexToBytes(szTmp)
									If (bPc Is Nothing) Then
										bVerify = False
									End If
								Else
									bVerify = Integer.TryParse(szTmp, iPc)
								End If

							Case 2
								If (bHasQCount) Then
									bVerify = Integer.TryParse(szTmp, iQCount)
								Else
									bVerify = Integer.TryParse(szTmp, iPc)
								End If

						End Select
						iItemIndex += 1
						iBeginIndexOfItem = iIndexOfItem + 1

						If (bVerify = False) Then
							Exit While
						End If
					End While
					If (bVerify = True) Then
						Dim oTagInfo As TagInfo = NewTagInfo(iQCount, -1, iRssi, iMinArgs, False, bEpc, bPc, iPc)
						Try
							RaiseEvent OnNewTag(Me, oTagInfo)
						Catch oEx As Exception
							'' Ignore the exception
						End Try

					End If
				End If
			End If
		End Sub

		<DebuggerNonUserCode()>
		Private Sub m_oGNetPlus_OnGNetEvent(ByVal sender As Object, ByVal szEvent As String) Handles m_oGNetPlus.OnGNetEvent
			If (InStr(szEvent, "EVENT") = 0) Then
				OnReceiveGNetEvent(szEvent)
			End If
		End Sub

		''' <summary>
		''' Decodes a binary tag record starting at iOffset with this layout: QCount, signed RSSI, a
		''' 24-bit big-endian time, the PC/EPC/CRC length, the PC+EPC bytes, optional extra bytes,
		''' an optional [len][type][data] block and an optional trailing byte. More than 6 bytes
		''' after the offset and a nonzero length are required, otherwise the result is Nothing. Any
		''' index error is caught and also yields Nothing.
		''' </summary>
		<DebuggerNonUserCode()>
		Private Function BytesToTagInfo(ByVal iAddress As Int32, ByVal bBuffer() As Byte, ByVal iOffset As Integer) As TagInfo
			Dim oTagInfo As TagInfo = Nothing
			Try
				If (Not (bBuffer Is Nothing)) Then
					Dim iTotalBufferSize As Integer = bBuffer.Length
					If (iTotalBufferSize - iOffset) > 6 Then
						Const POS_PCLEN As Integer = 5
						Const POS_RSSI As Integer = 1
						Const POS_QCOUNT As Integer = 0

						Dim iPCEPCCRCLen As Integer = bBuffer(iOffset + POS_PCLEN)
						If (iPCEPCCRCLen > 0) Then
							Dim iQCount As Integer
							Dim iRssi As Integer
							Dim iTime As Integer

							Dim bEpc() As Byte = Nothing
							Dim bSubData() As Byte = Nothing
							Dim iTagData As Integer = -1
							Dim oTagData As TagData = Nothing

							Dim bOverPCEPC As Boolean = False
							Dim iMem As Integer = 0

							'' 1220:OK except invalid rssi
							iQCount = bBuffer(iOffset + POS_QCOUNT)
							iRssi = SByteToInteger(bBuffer(iOffset + POS_RSSI))

							'' 1220:OK
							iTime = CInt(bBuffer(iOffset + (POS_RSSI + 1))) << 16 _
								Or CInt(bBuffer(iOffset + (POS_RSSI + 2))) << 8 _
								Or bBuffer(iOffset + (POS_RSSI + 3))

							iOffset += 6


							If iPCEPCCRCLen > 0 Then
								Dim iSubDataLen As Integer = 0
								Dim iExpectReadLen As Integer
								' The expected PC+EPC length comes from the first PC byte through
								' Gen2.GetPCEPCByteLength. The declared length in the header may
								' be longer or shorter.
								iExpectReadLen = Gen2.GetPCEPCByteLength(bBuffer(iOffset))

								' iMem is the number of bytes left after the declared PC/EPC/CRC
								' block. Zero or one byte left means there is no memory block.
								iMem = iTotalBufferSize - (iOffset + iPCEPCCRCLen)
								If (iMem > 1) Then
									If (iMem >= 3) Then
										' If the byte after the block is smaller than what
										' remains, it is taken as the length of the memory block.
										Dim iSubDataLenTemp As Integer = bBuffer(iOffset + iPCEPCCRCLen)
										If (iSubDataLenTemp < iMem) Then
											'' OK, using the SUBDATA len
											iMem = iSubDataLenTemp
										Else
											iPCEPCCRCLen = iTotalBufferSize - iOffset
											If ((iPCEPCCRCLen And 1) <> 0) Then
												iPCEPCCRCLen -= 1
											End If
											iExpectReadLen = iPCEPCCRCLen - 2	'' PCEPC[CRC]
											iMem = 0
										End If
									End If
								Else
									iMem = 0
								End If

								' Bytes beyond the expected PC+EPC length are kept as sub-data and
								' flagged in bOverPCEPC. For example, declared 16 and expected 14
								' leaves 2 bytes of sub-data. A shorter declared length shrinks
								' the EPC copy instead.
								If (iPCEPCCRCLen > iExpectReadLen) Then
									bOverPCEPC = True
									iSubDataLen = iPCEPCCRCLen - iExpectReadLen
								Else
									If (iPCEPCCRCLen < iExpectReadLen) Then
										iExpectReadLen = iPCEPCCRCLen
									End If
								End If

								ReDim bEpc(iExpectReadLen - 1)
								System.Array.Copy(bBuffer, iOffset, bEpc, 0, iExpectReadLen)
								iOffset += iExpectReadLen

								If (iSubDataLen > 0) Then
									ReDim bSubData(iSubDataLen - 1)
									System.Array.Copy(bBuffer, iOffset, bSubData, 0, iSubDataLen)
									iOffset += iSubDataLen
								End If
								' The memory block is [len][type][data], where len counts the type
								' byte. So len 5 means one type byte followed by 4 data bytes.
								If (iMem > 1) Then
									'' has TagType and TagData
									iOffset += 1
									Dim iDataType As TagData.DataTypeConstants = CType(bBuffer(iOffset), TagData.DataTypeConstants)
									iOffset += 1
									iMem -= 1
									Dim bTagData(iMem - 1) As Byte
									System.Array.Copy(bBuffer, iOffset, bTagData, 0, iMem)
									oTagData = New TagData(iDataType, bTagData)
								Else
									If (iMem > 0) Then
										iMem += 1
									End If
								End If
								iOffset += iMem
							End If

							' A byte left over after all the blocks is passed on as iTagData. It
							' stays -1 when there is none.
							If (iOffset < bBuffer.Length) Then
								iTagData = bBuffer(iOffset)
							End If

							oTagInfo = NewTagInfo(iAddress, iQCount, iRssi, iTime, bOverPCEPC, bEpc, bSubData, oTagData, iTagData)

						End If
					End If
				End If
			Catch oEx As Exception
				oTagInfo = Nothing
			End Try
			Return oTagInfo
		End Function

		''' <summary>
		''' Dispatches binary frames on their first byte. Each branch checks the exact length before
		''' indexing and silently ignores frames of any other size. The two tag formats are decoded
		''' differently: the "0" variants through BytesToTagInfo, the others through
		''' TagDecodeInfo.Parse.
		''' </summary>
		<DebuggerNonUserCode()>
		Private Sub m_oGNetPlus_OnGNetPlus(ByVal sender As Object, ByVal iAddress As Int32, ByVal bBuffer() As Byte) Handles m_oGNetPlus.OnGNetPlus
			If (Not (bBuffer Is Nothing)) Then
				Dim bTotalLen As Integer = bBuffer.Length
				If (bTotalLen <= 0) Then
					Return
				End If
				Select Case bBuffer(0)
					Case GPCommandsConstants.INVENTORY_NEW_TAG0, GPCommandsConstants.INVENTORY_REMOVE_TAG0

						'' Flow: [Event][PCEXIST][RSSI][PCEPCLEN][PCEPC][CRCEXIST][CRC(16 Bits)][QCOUNT][TIME(2Bytes)]
						'' Send back: New
						'' P INA 30,FFFF,299A57CF49BC3B16367001
						'' Right: P INA 00,1210,BB03FFFFFFFFFFFFFFFFFFFFFFFF2F5A
						'' Left: P INA 00,1210,DB03FFFFFFFFFFFFFFFFFFFFFFFFFF4E60

						'' Send back: remove
						'' P REM PC,data


						Dim oTagInfo As TagInfo
						oTagInfo = BytesToTagInfo(iAddress, bBuffer, 1)
						If (Not (oTagInfo Is Nothing)) Then
							Try
								If (bBuffer(0) = GPCommandsConstants.INVENTORY_NEW_TAG0) Then
									RaiseEvent OnNewTag(Me, oTagInfo)
								Else
									RaiseEvent OnRemoveTag(Me, oTagInfo)
								End If
							Catch oEx As Exception
								'' Ignore exception
							End Try
							oTagInfo = Nothing
						End If

					Case GPCommandsConstants.INVENTORY_NEW_TAG, GPCommandsConstants.INVENTORY_REMOVE_TAG
						'' Send back: New
						'' P INA 30,FFFF,299A57CF49BC3B16367001
						'' Right: P INA 00,1210,BB03FFFFFFFFFFFFFFFFFFFFFFFF2F5A

						'' Flow: [Event][Target][RSSI][PCEPCLEN][PCEPC][CRCEXIST][CRC(16 Bits)][QCOUNT][TIME(2Bytes)]
						Dim oTagRecord As TagDecodeInfo

						oTagRecord = TagDecodeInfo.Parse(iAddress, bBuffer, 1, m_oNewTagType)
						If (Not (oTagRecord Is Nothing)) Then
							Try
								If (bBuffer(0) = GPCommandsConstants.INVENTORY_NEW_TAG) Then
									RaiseEvent OnNewTag(Me, oTagRecord)
								Else
									RaiseEvent OnRemoveTag(Me, oTagRecord)
								End If
							Catch oEx As Exception
								'' Ignore
							End Try
						End If


					Case GPCommandsConstants.INVENTORY_RESPONSE
						' The inventory count frame is [kind][type][current16][total16], both
						' counts big-endian. For example, 00 05 01 00 gives current 5 and total
						' 256.
						If (bTotalLen = 6) Then
							Dim eIDType As InventoryInfoTypeConstants = CType(bBuffer(1), InventoryInfoTypeConstants)
							Dim iCurrentCount As Integer = (CInt(bBuffer(2)) << 8) Or CInt(bBuffer(3))
							Dim iTotalCount As Integer = (CInt(bBuffer(4)) << 8) Or CInt(bBuffer(5))
							Dim oInvInfo As InventoryInfoBase
							oInvInfo = New InventoryTagCountInfo(eIDType, iCurrentCount, iTotalCount)

							Try
								RaiseEvent OnInventoryInfo(Me, oInvInfo)
							Catch oEx As Exception
								'' Ignore any user exception
							End Try
						End If

					Case GPCommandsConstants.SENSOR_EVENT
						'S,Status,SensorID,Enable00001 Disable = 0
						'S,Value,SensorID,Value,Value
						'S,1,0,0
						If (bTotalLen = 3) Then
							Try
								Dim eSensorID As SersorEventArgsBase.SensorIDConstants = CType(bBuffer(1), SersorEventArgsBase.SensorIDConstants)
								Dim bIRStatus As SersorEventArgsBase.SersorIRStatus = CType(bBuffer(2), SersorEventArgsBase.SersorIRStatus)
								RaiseEvent OnSensorEvent(Me, New SersorStatusChangedArgs(iAddress, eSensorID, bIRStatus))
							Catch oEx As Exception
								'' Ignore any user exception
							End Try
						ElseIf (bTotalLen = 4) Then
							Try
								Dim eSensorID As SersorEventArgsBase.SensorIDConstants = CType(bBuffer(1), SersorEventArgsBase.SensorIDConstants)
								Dim iValue As Integer = CInt(bBuffer(2)) << 8 Or bBuffer(3)
								RaiseEvent OnSensorEvent(Me, New SersorValueChangedArgs(iAddress, eSensorID, iValue))
							Catch oEx As Exception
								'' Ignore any user exception
							End Try
						End If

					Case GPCommandsConstants.DEVICE_EVENT
						'' D,GPIO,Mask16,Status16
						'' D,Status,StatusID,Enable00001 Disable = 0
						If (bTotalLen <> 1) Then
							Select Case CType(bBuffer(1), DeviceEventArgsBase.DeviceSourceIDConstants)
								Case DeviceEventArgsBase.DeviceSourceIDConstants.GPIO
									' The GPIO frame is 8 bytes: [kind][source][6][0][mask
									' lo][mask hi][status lo][status hi]. Bytes 2 and 3 must be 6
									' and 0, otherwise the frame is dropped. Mask and status are
									' read low byte first, so bytes 04 05 give &H0504.
									If (bTotalLen = 8) Then
										If (bBuffer(2) = 6 AndAlso bBuffer(3) = 0) Then
											Dim iGpioMask As Integer = CInt(bBuffer(5)) << 8 Or bBuffer(4)
											Dim iGpioStatus As Integer = CInt(bBuffer(7)) << 8 Or bBuffer(6)
											Try
												RaiseEvent OnDeviceEvent(Me, New GPIOStatusChangedArgs(iAddress, DeviceEventArgsBase.DeviceSourceIDConstants.GPIO, iGpioMask, iGpioStatus))
											Catch oEx As Exception
												'' Ignore any user exception
											End Try
										End If
									End If

								Case DeviceEventArgsBase.DeviceSourceIDConstants.Status
									' The device status frame is [kind][source][statusID][value],
									' exactly 4 bytes.
									If (bTotalLen = 4) Then
										Try
											Dim eStatusID As DeviceStatusChangedArgs.StatusIDConstants = CType(bBuffer(2), DeviceStatusChangedArgs.StatusIDConstants)
											Dim bStatusValue As Integer = bBuffer(3)
											RaiseEvent OnDeviceEvent(Me, New DeviceStatusChangedArgs(iAddress, DeviceEventArgsBase.DeviceSourceIDConstants.Status, eStatusID, bStatusValue))
										Catch oEx As Exception
											'' Ignore any user exception
										End Try
									End If
							End Select
						End If

				End Select

			End If
		End Sub

		''' <summary>
		''' Passes straight through to the transport. UpdateEEPRomToRegister overrides this value
		''' temporarily while switching settings and then restores it.
		''' </summary>
		Public Property GNetRetry() As Integer
			Get
				Return m_oGNetPlus.GNetRetry
			End Get
			Set(ByVal value As Integer)
				m_oGNetPlus.GNetRetry = value
			End Set
		End Property

		''' <summary>
		''' Reads one byte at the ScanTagMode EEPROM offset into the ByRef argument. The return
		''' value is GetEEPROM's success flag.
		''' </summary>
		Public Function GetScanTagMode(ByRef bScanTagMode As Byte) As Boolean
			Return GetEEPROM(UM800LEEPRomOffsets.ScanTagMode, bScanTagMode)
		End Function

		''' <summary>
		''' Returns the tag count from the reply, or -1 when the query fails. Only the low byte of
		''' the mode is sent.
		''' </summary>
		Public Function MultiPolling(ByVal bAddress As Byte, ByVal iMode As ActiveMode) As Integer
			Dim iTotalTagCount As Integer = -1
			With m_oGNetPlus
				If (.QueryEx(bAddress, UM800LCommands.MultiPolling, iMode And &HFFS)) Then
					.GetReplyValue(iTotalTagCount)
				End If
			End With
			Return iTotalTagCount
		End Function

#End Region '' Events

#Region "Radio test"

		''' <summary>
		''' Every RadioTest payload starts with 1 followed by a sub-function byte: 0 stops, 1 is
		''' continuous wave, 2 is modulation and 3 is hopping.
		''' </summary>
		Public Function RadioTestStop() As Boolean
			Dim bDatas(1) As Byte

			'' Send:
			'' [FuncUM800Byte008]
			'' Reply:
			'' None

			bDatas(0) = 1
			bDatas(1) = 0

			Return m_oGNetPlus.Query(UM800LCommands.RadioTest, bDatas)
		End Function

		Public Function RadioTestContinuousWave(ByVal dblFrequencyMHz As Double) As Boolean
			' Converts MHz to kHz with CInt rounding, so 915.25 becomes 915250, then passes it to
			' the integer overload.
			Return RadioTestContinuousWave(CInt(dblFrequencyMHz * CDbl(1000)))
		End Function

		Public Function RadioTestContinuousWave(ByVal iFrequencyKHzOrIndex As Integer) As Boolean
			Dim bResult As Boolean = False
			Dim bDatas() As Byte

			' Values from 0 to 255 are channel indexes sent as one byte. Values from 840000 to
			' 960000 kHz are sent as 24 bits, high byte first; for example, 915250 is &H0DF732 and
			' is sent as 0D F7 32. Anything else sends nothing and returns False.
			Select Case iFrequencyKHzOrIndex
				Case 0 To (1 << 8) - 1
					'' Send:
					'' [FuncUM800Byte008][FrequencyIndex8]
					'' Reply:
					'' None
					ReDim bDatas(2)
					bDatas(0) = 1
					bDatas(1) = 1
					bDatas(2) = CByte(iFrequencyKHzOrIndex And &HFF)

					bResult = m_oGNetPlus.Query(UM800LCommands.RadioTest, bDatas)

				Case UHF_FREQUENCY_MIN_KHZ To UHF_FREQUENCY_MAX_KHZ
					'' Send:
					'' [FuncUM800Byte008][FreqencyInKHz24]
					'' Reply:
					'' None
					ReDim bDatas(4)
					Dim iFreq As Integer = iFrequencyKHzOrIndex
					bDatas(0) = 1
					bDatas(1) = 1
					bDatas(2) = CByte((iFreq And &HFF0000) >> 16)
					bDatas(3) = CByte((iFreq And &HFF00) >> 8)
					bDatas(4) = CByte(iFreq And &HFF)

					bResult = m_oGNetPlus.Query(UM800LCommands.RadioTest, bDatas)

			End Select


			Return bResult

		End Function

		''' <summary>
		''' Converts MHz to kHz and sends the 24-bit value low byte first, so 915250 goes out as 32
		''' F7 0D. No range check is made here.
		''' </summary>
		Public Function RadioTestModulation(ByVal dblFrequencyMHz As Double) As Boolean
			Dim bDatas(4) As Byte

			Dim iFrequencyInKHz24 As Integer = CInt(dblFrequencyMHz * CDbl(1000))

			'' Send:
			'' [FuncUM800Byte008][Frequency in 24 bits]
			'' Reply:
			'' None

			bDatas(0) = 1
			bDatas(1) = 2
			bDatas(2) = CByte(iFrequencyInKHz24 And &HFFS)
			bDatas(3) = CByte((iFrequencyInKHz24 And &HFF00) >> 8)
			bDatas(4) = CByte((iFrequencyInKHz24 And &HFF0000) >> 16)

			Return m_oGNetPlus.Query(UM800LCommands.RadioTest, bDatas)
		End Function

		Public Function RadioTestModulation(ByVal iFrequencyIndex As Integer) As Boolean
			Dim bResult As Boolean
			Dim bDatas(2) As Byte

			bResult = False
			Select Case iFrequencyIndex
				Case 0 To (1 << 8) - 1
					'' Send:
					'' [FuncUM800Byte008][FrequencyIndex8]
					'' Reply:
					'' None

					bDatas(0) = 1
					bDatas(1) = 2
					bDatas(2) = CByte(iFrequencyIndex And &HFFS)

					bResult = m_oGNetPlus.Query(UM800LCommands.RadioTest, bDatas)

				Case UHF_FREQUENCY_MIN_KHZ To UHF_FREQUENCY_MAX_KHZ
					' Dividing an Integer with / gives a Double, so this call goes to the MHz
					' overload. For example, 915250 / 1000 is 915.25, which that overload turns
					' back into 915250.
					bResult = RadioTestModulation(iFrequencyIndex / 1000)
			End Select

			Return bResult
		End Function

		Public Function RadioTestHopping() As Boolean
			Dim bDatas(1) As Byte

			'' Send:
			'' [FuncUM800Byte008]
			'' Reply:
			'' None

			bDatas(0) = 1
			bDatas(1) = 3

			Return m_oGNetPlus.Query(UM800LCommands.RadioTest, bDatas)
		End Function

#End Region '' Radio test


#Region "GPIO"

		''' <summary>
		''' Queries the reader lazily. While no read has succeeded it returns GPIO0, and the next
		''' call tries again.
		''' </summary>
		Public ReadOnly Property GPIOMaxPinNo() As GPIOPinNoConstants
			Get
				Dim bResult As GPIOPinNoConstants = GPIOPinNoConstants.GPIO0
				If (m_bIsCheckGPIOMaxPins = False) Then
					GPIOConfig(GPIOConfigModeConstants.RegisterBitMask, New GPIOConfigItem() {})
				End If
				If (m_bIsCheckGPIOMaxPins = True) Then
					bResult = m_bGPIOMaxPinNo
				End If
				Return bResult
			End Get
		End Property

		''' <summary>
		''' Uses the same lazy query as GPIOMaxPinNo and returns 0 until a read succeeds. Its use
		''' inside GPIOConfig can itself cause a register read.
		''' </summary>
		Public ReadOnly Property GPIOMaxPins() As Integer
			Get
				Dim iResult As Integer = 0
				If (m_bIsCheckGPIOMaxPins = False) Then
					GPIOConfig(GPIOConfigModeConstants.RegisterBitMask, New GPIOConfigItem() {})
				End If
				If (m_bIsCheckGPIOMaxPins = True) Then
					iResult = m_iGPIOMaxPins
				End If
				Return iResult
			End Get
		End Property

		''' <summary>
		''' Works in two phases. Direction modes first send pin/action pairs, at most GPIOMaxPins of
		''' them, and stop with Nothing if that fails. Register modes then read one byte per pin and
		''' wrap each byte in a GPIOConfigItem numbered by its position. Any failure, or a mode
		''' outside these four, returns Nothing.
		''' </summary>
		Public Function GPIOConfig(ByVal bConfigMode As GPIOConfigModeConstants, ByVal ParamArray oConfigs() As GPIOConfigItem) As GPIOConfigItem()
			Dim oResult() As GPIOConfigItem = Nothing
			Dim bOK As Boolean = True
			Dim bDatas() As Byte

			Select Case bConfigMode
				Case GPIOConfigModeConstants.DirectionMask, GPIOConfigModeConstants.DirectionStatus
					bOK = False
					If (Not (oConfigs Is Nothing)) AndAlso (oConfigs.Length > 0) Then
						If (oConfigs.Length <= GPIOMaxPins) Then
							'' Send:
							'' [0x10][0][GPIO_MODE][[GPIONo][Action]][[GPIONo][Action]]...
							'' Reply:
							'' [0x10][0][DATALEN][[DATA]]...
							'' Where GPIO_MODE and DATA:
							'' 0x00: DirectionMask (16 bits)
							'' 0x01: DirectionStatus (16 bits)
							'' 0x02: RegisterBitMask (16 bits)
							'' 0x03: RegisterBitStatus (16 bits)
							'' Where GPIONo   [  0]:GPIO0
							'' .....................
							'' Where GPIONo   [ 15]:GPIO15
							'' Where Action
							''		[0x00]: GPIO is Disable or input
							''		[0x80]: GPIO is Enable or output
							ReDim bDatas(2 + oConfigs.Length * 2)
							bDatas(0) = 0
							bDatas(1) = 0
							bDatas(2) = CByte(bConfigMode)
							Dim iOffset As Integer
							Dim i As Integer
							For i = 0 To oConfigs.Length - 1
								iOffset = 3 + (i << 1)
								With oConfigs(i)
									bDatas(iOffset) = CByte(.PinNo)
									bDatas(iOffset + 1) = CByte(.Config)
								End With
							Next
							bOK = m_oGNetPlus.Query(UM800LCommands.GPIOConfig, bDatas)
						End If
					End If
					bConfigMode += (GPIOConfigModeConstants.DirectionStatus + 1)
			End Select

			If (bOK = True) Then

				Dim oInternalResult() As Byte = Nothing
				Dim iInternalLen As Integer

				bOK = False
				Select Case bConfigMode
					Case GPIOConfigModeConstants.RegisterBitMask, GPIOConfigModeConstants.RegisterBitStatus
						'' Send:
						'' [0x10][0][GPIO_MODE]
						'' Reply:
						'' [0x10][0][DATALEN][[DATA]]...
						'' Where GPIO_MODE and DATA:
						'' 0x02: RegisterBitMask (16 bits)
						'' 0x03: RegisterBitStatus (16 bits)

						ReDim bDatas(2)
						bDatas(0) = 0
						bDatas(1) = 0
						bDatas(2) = CByte(bConfigMode)

						oInternalResult = Nothing
						' The cached pin counts are cleared before the read, so a failed read
						' leaves 0 pins and GPIO0.
						m_iGPIOMaxPins = 0
						m_bGPIOMaxPinNo = GPIOPinNoConstants.GPIO0

						If (m_oGNetPlus.Query(UM800LCommands.GPIOConfig, bDatas)) Then
							If (m_oGNetPlus.GetReplyValue(oInternalResult)) Then
								If (Not (oInternalResult Is Nothing)) Then
									If (oInternalResult.Length >= GPIO_DEFAULT_MAX_PINS) Then
										ReDim oResult(oInternalResult.Length - 1)
										For iInternalLen = 0 To oInternalResult.Length - 1
											oResult(iInternalLen) = New GPIOConfigItem(CType(iInternalLen, GPIOPinNoConstants), oInternalResult(iInternalLen))
										Next

										m_iGPIOMaxPins = GPIO_DEFAULT_MAX_PINS
										m_bGPIOMaxPinNo = GPIOPinNoConstants.GPIO13

										' A reply of 14 to 256 bytes sets the pin count to the
										' reply length and marks the count as checked. The highest
										' pin number is count-1 when the enum defines it,
										' otherwise GPIO13 is kept. For example, 16 bytes give 16
										' pins and GPIO15 if that value exists.
										Select Case oInternalResult.Length
											Case GPIO_DEFAULT_MAX_PINS To (1 << &H8S)
												m_iGPIOMaxPins = oInternalResult.Length
												m_bIsCheckGPIOMaxPins = True

												Dim iGPIOMaxPinNo As Byte = CByte(m_iGPIOMaxPins - 1)
												If (System.Enum.IsDefined(GetType(GPIOPinNoConstants), iGPIOMaxPinNo)) Then
													m_bGPIOMaxPinNo = CType(iGPIOMaxPinNo, GPIOPinNoConstants)
												End If
										End Select

										bOK = True
									End If
								End If
							End If
						End If

				End Select
			End If

			Return oResult
		End Function

		''' <summary>
		''' List wrapper around the array overload. A Nothing list or a failed call returns Nothing,
		''' never an empty list.
		''' </summary>
		Public Function GPIOConfig(ByVal bConfigMode As GPIOConfigModeConstants, ByVal oConfigList As List(Of GPIOConfigItem)) As List(Of GPIOConfigItem)
			Dim oList As List(Of GPIOConfigItem) = Nothing
			Dim oResult() As GPIOConfigItem = Nothing
			If (Not (oConfigList Is Nothing)) Then
				oResult = GPIOConfig(bConfigMode, oConfigList.ToArray())
				If (Not (oResult Is Nothing)) Then
					oList = New List(Of GPIOConfigItem)()
					oList.AddRange(oResult)
				End If
			End If
			Return oList
		End Function

#End Region


	End Class
End Namespace
