Imports System.Text.RegularExpressions
Imports com.cyteren.Extensions

Namespace com.cyteren
    ''' <summary>
    ''' Wraps the UM800L tag commands for callers: each method converts its Parameters types to the
    ''' device's Gen2 or ProtectTagPrivacy types, calls the device once, and reduces the reply to a
    ''' value. Most failures raise OnUM800LError, and an over-long barcode raises OnError with
    ''' ERR_PARAM.
    ''' </summary>
    Friend Class TagAccess
        Inherits AgentBase


        Friend Sub New(ByVal um800l As UM800L)
            MyBase.New(um800l)

        End Sub

#Region "Enums"
        ''' <summary>
        ''' Header bytes for the extended-write payload; only BSE is used here, as the first byte of
        ''' the barcode buffer built by the UDCTagData overload of WriteTagEx.
        ''' </summary>
        Private Enum EEPCHeader As Byte
            BSE = &HBA
            SGTIN96 = &H30
            SGTIN = &H31
        End Enum
#End Region

#Region "Overrides"
        Friend Overrides Sub ClearMemory()

        End Sub

        ''' <summary>
        ''' Device failures in this class are reported through here, which raises the argument-less
        ''' OnUM800LError event.
        ''' </summary>
        Private Sub RaiseUM800LError(Optional ByVal um800lErrorCode As Integer = 0)
            RaiseOnUM800LError()
        End Sub
#End Region

#Region "Public methods"
        ''' <summary>
        ''' Writes the low five bytes of the number in big-endian order and drops any higher bytes,
        ''' e.g. &amp;H0102030405 gives {01, 02, 03, 04, 05}; used for the SGTIN-96 serial number.
        ''' </summary>
        Private Function LongToByteArray5(ByVal number As Long) As Byte()
            Dim byteArray(4) As Byte
            For i As Integer = 0 To 4
                byteArray(4 - i) = CByte(number And &HFF)
                number >>= 8
            Next
            Return byteArray
        End Function


        ''' <summary>
        ''' Reads without a selection string, so the device is given Nothing in place of a PC+EPC
        ''' filter.
        ''' </summary>
        Friend Function ReadTag(ByVal hexAccessPassword As String, ByVal memoryBank As [Parameters].MemoryBank, ByVal startWordAddress As Integer, ByVal readLength As Integer) As Byte()
            Return ReadTag(Nothing, hexAccessPassword, memoryBank, startWordAddress, readLength)
        End Function

        ''' <summary>
        ''' Reads readLength words from startWordAddress of one bank and returns only that bank's
        ''' RangeBankData, or Nothing after raising OnUM800LError when there is no result or the
        ''' bank range is not valid.
        ''' </summary>
        Friend Function ReadTag(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal memoryBank As [Parameters].MemoryBank, ByVal startWordAddress As Integer, ByVal readLength As Integer) As Byte()
            Dim tagInfo As Gen2.Gen2Tag
            ' Converts by numeric value, so Parameters.MemoryBank and Gen2.MemBank must keep
            ' matching values.
            Dim targetBank = CType(memoryBank, Gen2.MemBank)
            Dim multiResultList = _um800l.MultiReadTag(hexAccessPassword, hexSelectedPcEpc,
                                                       targetBank, startWordAddress, readLength)
            If multiResultList.Count > 0 Then
                tagInfo = multiResultList.ToGen2Tag()

                Dim rng = tagInfo.MemBanks(targetBank)
                If rng.IsValid Then
                    Return rng.RangeBankData
                End If
            End If
            RaiseUM800LError()
            Return Nothing
        End Function

        Friend Function ReadTagWithResult(ByVal hexAccessPassword As String, ByVal memoryBank As [Parameters].MemoryBank, ByVal startWordAddress As Integer, ByVal readLength As Integer) As [Parameters].ReadTagData

            Return ReadTagWithResult(Nothing, hexAccessPassword, memoryBank, startWordAddress, readLength)
        End Function

        ''' <summary>
        ''' Same read as ReadTag, but it also reports which words of the requested span came back
        ''' without data, so a partly readable bank still yields Success.
        ''' </summary>
        Friend Function ReadTagWithResult(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal memoryBank As [Parameters].MemoryBank, ByVal startWordAddress As Integer, ByVal readLength As Integer) As [Parameters].ReadTagData
            Dim ret As New [Parameters].ReadTagData()

            Dim tagInfo As Gen2.Gen2Tag
            Dim targetBank = CType(memoryBank, Gen2.MemBank)
            Dim multiResultList = _um800l.MultiReadTag(hexAccessPassword, hexSelectedPcEpc,
                                                       targetBank, startWordAddress, readLength)
            If multiResultList.Count > 0 Then
                tagInfo = multiResultList.ToGen2Tag()

                Dim rng = tagInfo.MemBanks(targetBank)
                If rng.IsValid Then
                    ' Word-based view of the request, used as the universe for the complement
                    ' below.
                    Dim originalRange As New [Parameters].WordRange(startWordAddress, readLength)
                    Dim vaildList As New List(Of [Parameters].WordRange)
                    For Each vaildInfo In rng.VaildDataList
                        ' Byte ranges become word ranges by integer division by 2, e.g.
                        ' ByteAddress 4 and ByteLength 6 give word 2, length 3.
                        vaildList.Add(New [Parameters].WordRange(vaildInfo.ByteAddress \ 2, vaildInfo.ByteLength \ 2))
                    Next
                    Dim inaccessibleRanges = RangeComplement(originalRange, vaildList)
                    ret.InaccessibleRanges = inaccessibleRanges
                    ret.Data = rng.RangeBankData
                    ret.Result = [Parameters].ReadTagResult.Success
                End If
            End If
            ' The error event fires only when Result is still Fail, so a valid bank range never
            ' raises it, even if some words are inaccessible.
            If ret.Result = [Parameters].ReadTagResult.Fail Then
                RaiseUM800LError()
            End If


            Return ret

        End Function


        ''' <summary>
        ''' Returns the words of range A not covered by any range in B by building one mask byte per
        ''' word of A, so the arrays have WordLength entries, not byte counts.
        ''' </summary>
        Private Function RangeComplement(ByVal origianlRangeA As [Parameters].WordRange, ByVal notInRangeB As List(Of [Parameters].WordRange)) As List(Of [Parameters].WordRange)
            Dim compareBytes As Byte() = New Byte(origianlRangeA.WordLength - 1) {}
            Dim maskedBytes As Byte() = New Byte(origianlRangeA.WordLength - 1) {}

            For Each rng In notInRangeB
                For wordIndex = 0 To rng.WordLength - 1
                    ' Position of the word relative to A's start; words of B that fall before or
                    ' after A give indexes outside the mask and are skipped, e.g. A starting at 4
                    ' and B starting at 2 makes B's first two words offsets -2 and -1.
                    Dim offsetWordIndex As Integer = wordIndex + rng.StartWordAddress - origianlRangeA.StartWordAddress
                    If offsetWordIndex >= 0 AndAlso offsetWordIndex < maskedBytes.Length Then
                        maskedBytes(offsetWordIndex) = &HFF
                    End If
                Next
            Next
            ' After inversion &HFF marks words that no B range covered, e.g. A = start 0, length 4
            ' and B = {start 1, length 2} give [00,FF,FF,00] before and [FF,00,00,FF] after.
            For invertedIndex = 0 To maskedBytes.Length - 1
                If maskedBytes(invertedIndex) = &HFF Then
                    maskedBytes(invertedIndex) = 0
                Else
                    maskedBytes(invertedIndex) = &HFF
                End If
            Next
            ' compareBytes stays all zero, so the only positions that can differ from it are the
            ' &HFF uncovered words; the Start and Length that GetDifference returns are used
            ' directly as the word start and word length.
            Dim differenceRange = BytesExtension.GetDifference(compareBytes, maskedBytes)
            Dim result As New List(Of [Parameters].WordRange)
            For Each rng In differenceRange
                result.Add(New [Parameters].WordRange(rng.Start, rng.Length))
            Next
            Return result
        End Function

        ''' <summary>
        ''' Returns only the EPC number, without the PC word, from the first tag read, or Nothing
        ''' after raising OnUM800LError.
        ''' </summary>
        Friend Function ReadEPC(ByVal hexAccessPassword As String) As Byte()
            Dim _gen2Tag As Gen2.Gen2Tag, epcData As Byte() = Nothing, data As Byte() = Nothing, eEpcReadOK As Boolean = False
            Dim targetBank As Gen2.MemBank = Gen2.MemBank.EPC
            ' Reads from word 1 of the EPC bank, skipping the CRC word, with a fixed length of
            ' &H40 words, so the PC word comes first in the data.
            Dim multiResultList = _um800l.MultiReadTag(hexAccessPassword, Nothing, targetBank, 1, &H40)
            If multiResultList.Count > 0 Then
                _gen2Tag = multiResultList.ToGen2Tag()

                Dim rng = _gen2Tag.MemBanks(targetBank)
                If rng.IsValid Then
                    epcData = rng.RangeBankData
                    ' The top five bits of the first PC byte hold the EPC length in words;
                    ' shifting right 3 then left 1 turns that into bytes, e.g. &H30 gives 6 words,
                    ' which is 12 bytes.
                    Dim pc As Integer = epcData(0)
                    pc >>= 3
                    pc <<= 1
                    data = New Byte(pc - 1) {}
                    ' Skips the two PC bytes and copies exactly the length the PC word declares.
                    Array.Copy(epcData, 2, data, 0, pc)
                    eEpcReadOK = True
                End If
            End If
            If Not eEpcReadOK Then
                RaiseUM800LError()
            End If
            Return data
        End Function
        Friend Function WriteTag(ByVal hexAccessPassword As String, ByVal memoryBank As [Parameters].MemoryBank, ByVal startWordAddress As Integer, ByVal data As Byte()) As Boolean
            Return WriteTag(Nothing, hexAccessPassword, memoryBank, startWordAddress, data)
        End Function

        Friend Function WriteTag(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal memoryBank As [Parameters].MemoryBank, ByVal startWordAddress As Integer, ByVal data As Byte()) As Boolean
            Return WriteTagWithCheck(False, hexSelectedPcEpc, hexAccessPassword, memoryBank, startWordAddress, data)
        End Function

        ''' <summary>
        ''' Shared write path; the data is copied into a buffer of whole words before sending, and
        ''' the caller's array is never modified.
        ''' </summary>
        Private Function WriteTagWithCheck(ByVal check As Boolean, ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal memoryBank As [Parameters].MemoryBank, ByVal startWordAddress As Integer, ByVal data As Byte()) As Boolean
            Dim success As Boolean = False
            Dim targetBank = CType(memoryBank, Gen2.MemBank)
            Dim refineData As Byte() = Nothing
            ' An odd-length buffer gains one trailing zero byte, e.g. 5 bytes are sent as 6,
            ' because the tag is written in 16-bit words.
            If (data.Length And 1) <> 0 Then
                refineData = New Byte(data.Length) {}
            Else
                refineData = New Byte(data.Length - 1) {}
            End If
            Array.Copy(data, refineData, data.Length)
            ' The check flag is passed through unchanged; the public WriteTag and WriteEPC always
            ' pass False.
            Dim multiResultList = _um800l.MultiWriteTag(check, hexAccessPassword, hexSelectedPcEpc, targetBank, startWordAddress, refineData)
            success = multiResultList.IsSuccess
            If Not success Then
                RaiseUM800LError()
            End If
            Return success
        End Function
        Friend Function WriteEPC(ByVal hexAccessPassword As String, ByVal epcData As Byte()) As Boolean
            Return WriteEPC(Nothing, hexAccessPassword, epcData)
        End Function

        ''' <summary>
        ''' Writes a new EPC by building the PC word itself, so the tag's declared EPC length
        ''' matches the data; odd-length data is refused by returning False without raising any
        ''' event.
        ''' </summary>
        Friend Function WriteEPC(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal data As Byte()) As Boolean
            Dim dataCount As Integer = data.Length
            Dim success As Boolean = False
            If (dataCount And 1) = 0 Then
                Dim wordLength As Integer = dataCount \ 2
                ' The word count goes into the top five bits of the first PC byte, e.g. 12 bytes
                ' give 6 words, which is &H30; the mask keeps only five bits of the count.
                Dim pc As Byte = CByte((wordLength << 3) And &HF8)
                Dim dataToWrite As Byte() = New Byte(dataCount + 1) {}
                Dim i As Integer
                dataToWrite(0) = pc
                dataToWrite(1) = 0
                For i = 0 To dataCount - 1
                    dataToWrite(i + 2) = data(i)
                Next
                ' Written at word 1 of the EPC bank, so the PC word and the EPC land together and
                ' word 0 is left alone.
                success = WriteTagWithCheck(False, hexSelectedPcEpc, hexAccessPassword, [Parameters].MemoryBank.EPC, 1, dataToWrite)
            End If
            Return success
        End Function


        ''' <summary>
        ''' Builds one extended-write payload in two parts: a GTIN part (bit-length byte, GTIN
        ''' length, GTIN ASCII) followed by an EPC part (filter, company prefix length, serial data
        ''' whose form depends on the SGTIN subtype). The result comes only from IsSuccess, and no
        ''' event is raised here.
        ''' </summary>
        Private Function WriteTagExSGTINInner(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal tagData As com.cyteren.EpcFormat.SGTIN) As Boolean
            Dim result As Boolean = False
            Dim gtinByteArray = tagData.GTIN
            Dim EPCSerialNumber As Byte() = Nothing
            ' Serial bytes per subtype: SGTIN_96 uses five big-endian bytes of the numeric serial,
            ' SGTIN_96_EAS uses zero bytes, and SGTIN_198 uses 20 bytes, taken either as zeros or
            ' from the ASCII of the serial string.
            If TypeOf tagData Is com.cyteren.EpcFormat.SGTIN_96 Then
                Dim tagData96 = DirectCast(tagData, com.cyteren.EpcFormat.SGTIN_96)
                EPCSerialNumber = LongToByteArray5(tagData96.SerialNumber)
            ElseIf TypeOf tagData Is com.cyteren.EpcFormat.SGTIN_96_EAS Then
                ' From V0.9 Firmware, TID must be "0000000000"
                EPCSerialNumber = New Byte(4) {}
            ElseIf TypeOf tagData Is com.cyteren.EpcFormat.SGTIN_198 Then
                Dim tagData198 = DirectCast(tagData, com.cyteren.EpcFormat.SGTIN_198)
                If String.IsNullOrEmpty(tagData198.SerialNumber) Then
                    EPCSerialNumber = New Byte(19) {}
                Else
                    ' Each character of the serial string becomes one ASCII byte, and at most 20
                    ' of them are taken.
                    EPCSerialNumber = System.Text.Encoding.ASCII.GetBytes(tagData198.SerialNumber).SubArray(0, 20)
                End If
            End If
            Dim filter = CByte(tagData.Filter)
            Dim companyLength = CByte(tagData.CompanyPrefixLength)
            ' The first payload byte is 48 for both 96-bit subtypes and 54 for SGTIN_198; any
            ' other subtype leaves it 0.
            Dim bitLength As Byte = 0
            If TypeOf tagData Is com.cyteren.EpcFormat.SGTIN_96 OrElse TypeOf tagData Is com.cyteren.EpcFormat.SGTIN_96_EAS Then
                bitLength = 48
            ElseIf TypeOf tagData Is com.cyteren.EpcFormat.SGTIN_198 Then
                bitLength = 54
            End If

            ' Two header bytes plus one ASCII byte per GTIN character, e.g. a 14-character GTIN
            ' gives a 16-byte buffer.
            Dim gtinBufferForWriting As Byte() = New Byte(1 + gtinByteArray.Length) {}
            Dim epcbufferForWriting As Byte() = Nothing
            gtinBufferForWriting(0) = bitLength
            gtinBufferForWriting(1) = CByte(gtinByteArray.Length)
            Array.Copy(System.Text.Encoding.ASCII.GetBytes(gtinByteArray), 0, gtinBufferForWriting, 2, gtinByteArray.Length)

            ' EPC part sizes: 8 bytes for SGTIN_96 (3 header bytes plus 5 serial bytes), 3 plus
            ' the serial length for SGTIN_198, and 3 for SGTIN_96_EAS, which therefore carries no
            ' serial bytes.
            If TypeOf tagData Is com.cyteren.EpcFormat.SGTIN_96 Then
                epcbufferForWriting = New Byte(7) {}
            ElseIf TypeOf tagData Is com.cyteren.EpcFormat.SGTIN_198 Then
                epcbufferForWriting = New Byte(2 + EPCSerialNumber.Length) {}
            ElseIf TypeOf tagData Is com.cyteren.EpcFormat.SGTIN_96_EAS Then
                epcbufferForWriting = New Byte(2) {}
            End If

            epcbufferForWriting(0) = filter
            epcbufferForWriting(1) = companyLength
            If TypeOf tagData Is com.cyteren.EpcFormat.SGTIN_96 Then
                ' Fixed third byte for SGTIN_96, followed by the five serial bytes.
                epcbufferForWriting(2) = &H26
                Array.Copy(EPCSerialNumber, 0, epcbufferForWriting, 3, Math.Min(EPCSerialNumber.Length, 5))
            ElseIf TypeOf tagData Is com.cyteren.EpcFormat.SGTIN_198 Then
                ' For SGTIN_198 the third byte is the serial byte count, then the serial bytes
                ' follow.
                epcbufferForWriting(2) = CByte(EPCSerialNumber.Length)
                Array.Copy(EPCSerialNumber, 0, epcbufferForWriting, 3, Math.Min(EPCSerialNumber.Length, 20))
            ElseIf TypeOf tagData Is com.cyteren.EpcFormat.SGTIN_96_EAS Then
                epcbufferForWriting(2) = 0
            End If


            ' GTIN part followed by EPC part, e.g. a 14-character GTIN with SGTIN_96 gives 16 + 8
            ' = 24 bytes.
            Dim dataToWrite As Byte() = New Byte(gtinBufferForWriting.Length + epcbufferForWriting.Length - 1) {}
            Array.Copy(gtinBufferForWriting, dataToWrite, gtinBufferForWriting.Length)
            Array.Copy(epcbufferForWriting, 0, dataToWrite, gtinBufferForWriting.Length, epcbufferForWriting.Length)

            Dim tagDataResult = _um800l.WriteTagDataEx(hexAccessPassword, hexSelectedPcEpc, UM800L.TagDataTypeConstants.SGTIN, dataToWrite)
            result = tagDataResult.IsSuccess
            Return result
        End Function

        Friend Function WriteTagEx(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal tagData As com.cyteren.EpcFormat.SGTIN_96) As Boolean
            Return WriteTagExSGTINInner(hexSelectedPcEpc, hexAccessPassword, tagData)
        End Function
        Friend Function WriteTagEx(ByVal hexAccessPassword As String, ByVal tagData As com.cyteren.EpcFormat.SGTIN_96) As Boolean
            Return WriteTagEx(Nothing, hexAccessPassword, tagData)
        End Function

        Friend Function WriteTagEx(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal tagData As com.cyteren.EpcFormat.SGTIN_96_EAS) As Boolean
            Return WriteTagExSGTINInner(hexSelectedPcEpc, hexAccessPassword, tagData)
        End Function
        Friend Function WriteTagEx(ByVal hexAccessPassword As String, ByVal tagData As com.cyteren.EpcFormat.SGTIN_96_EAS) As Boolean
            Return WriteTagExSGTINInner(Nothing, hexAccessPassword, tagData)
        End Function


        Friend Function WriteTagEx(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal tagData As com.cyteren.EpcFormat.SGTIN_198) As Boolean
            Return WriteTagExSGTINInner(hexSelectedPcEpc, hexAccessPassword, tagData)
        End Function
        Friend Function WriteTagEx(ByVal hexAccessPassword As String, ByVal tagData As com.cyteren.EpcFormat.SGTIN_198) As Boolean
            Return WriteTagEx(Nothing, hexAccessPassword, tagData)
        End Function

        ''' <summary>
        ''' Writes a barcode as a BSE-headed payload: the header byte, the barcode length, then one
        ''' ASCII byte per character. Too long a barcode raises OnError with ERR_PARAM, and a device
        ''' failure raises OnUM800LError.
        ''' </summary>
        Friend Function WriteTagEx(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal tagData As UDCTagData) As Boolean
            Dim result As Boolean = False
            Dim barcode As String = tagData.Barcode
            Dim header As Byte = EEPCHeader.BSE

            Dim barcodeLengthLimit As Integer
            Dim pattern As String = "^\d+$"
            ' Digit-only barcodes may be up to 112 characters and any others up to 56; an empty
            ' barcode does not match the pattern, so it gets the 56 limit and is written with
            ' length 0. A Nothing barcode makes Regex.Match throw.
            Dim barcodeMatch As Match = Regex.Match(barcode, pattern)
            If barcodeMatch.Success = True Then
                barcodeLengthLimit = 112
            Else
                barcodeLengthLimit = 56
            End If
            If barcode.Length > barcodeLengthLimit Then
                result = False
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, "Data length too long"))
            Else
                ' For example, "12345" becomes &HBA, 5, then the five ASCII digit bytes, 7 bytes
                ' in all.
                Dim dataToWrite(1 + barcode.Length) As Byte
                dataToWrite(0) = header
                dataToWrite(1) = CByte(barcode.Length)
                Array.Copy(System.Text.Encoding.ASCII.GetBytes(barcode), 0, dataToWrite, 2, barcode.Length)
                Dim tagDataResult = _um800l.WriteTagDataEx(hexAccessPassword, hexSelectedPcEpc, UM800L.TagDataTypeConstants.SGTIN, dataToWrite)
                If tagDataResult.IsSuccess Then
                    result = True
                Else
                    RaiseUM800LError(CInt(tagDataResult.ErrorCode))
                End If
            End If
            Return result
        End Function
        Friend Function WriteTagEx(ByVal hexAccessPassword As String, ByVal tagData As UDCTagData) As Boolean
            Return WriteTagEx(Nothing, hexAccessPassword, tagData)
        End Function

        ''' <summary>
        ''' Locks several banks in one device call; dictionary entries whose bank or action is not a
        ''' defined enum value are dropped without notice.
        ''' </summary>
        Friend Function LockTag(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal lockInfos As Dictionary(Of [Parameters].MemoryBank, [Parameters].LockAction)) As Boolean
            Dim result As Boolean = False
            Dim lockTagInfos As New List(Of Gen2.LockTagInfo)()
            For Each lockKey In lockInfos.Keys
                Dim tmpLockAction = lockInfos(lockKey)
                If [Enum].IsDefined(GetType([Parameters].MemoryBank), CInt(lockKey)) Then
                    If [Enum].IsDefined(GetType([Parameters].LockAction), CInt(tmpLockAction)) Then
                        ' Both values pass through CByte into the Gen2 enums, so the numeric
                        ' values of the two enum sets must line up.
                        Dim gen2LockInfo As New Gen2.LockTagInfo(CType(CByte(lockKey), Gen2.LockMemBank), CType(CByte(tmpLockAction), Gen2.LockAction))
                        lockTagInfos.Add(gen2LockInfo)
                    End If
                End If
            Next
            ' When every entry is dropped, or the dictionary is empty, the device is not called
            ' and the method returns False after raising OnUM800LError.
            If lockTagInfos.Count > 0 Then
                result = _um800l.LockTag(hexAccessPassword, hexSelectedPcEpc, lockTagInfos)
            End If
            If Not result Then
                RaiseUM800LError()
            End If
            Return result
        End Function

        ''' <summary>
        ''' Same filtering as the selecting overload, without a selection string.
        ''' </summary>
        Friend Function LockTag(ByVal hexAccessPassword As String, ByVal lockInfos As Dictionary(Of [Parameters].MemoryBank, [Parameters].LockAction)) As Boolean
            Dim result As Boolean = False
            Dim lockTagInfos As New List(Of Gen2.LockTagInfo)()
            For Each lockKey In lockInfos.Keys
                Dim tmpLockAction = lockInfos(lockKey)
                If [Enum].IsDefined(GetType([Parameters].MemoryBank), CInt(lockKey)) Then
                    If [Enum].IsDefined(GetType([Parameters].LockAction), CInt(tmpLockAction)) Then
                        Dim gen2LockInfo As New Gen2.LockTagInfo(CType(CByte(lockKey), Gen2.LockMemBank), CType(CByte(tmpLockAction), Gen2.LockAction))
                        lockTagInfos.Add(gen2LockInfo)
                    End If
                End If
            Next
            If lockTagInfos.Count > 0 Then
                ' A Nothing password chooses the device's LockTag overload that takes no password.
                If hexAccessPassword Is Nothing Then
                    result = _um800l.LockTag(lockTagInfos)
                Else
                    result = _um800l.LockTag(hexAccessPassword, lockTagInfos)
                End If
            End If
            If Not result Then
                RaiseUM800LError()
            End If
            Return result
        End Function

        Friend Function LockTag(ByVal lockInfos As Dictionary(Of [Parameters].MemoryBank, [Parameters].LockAction)) As Boolean
            Return LockTag(Nothing, lockInfos)
        End Function

        ''' <summary>
        ''' Kills using only the kill password; a False reply raises OnUM800LError.
        ''' </summary>
        Friend Function KillTag(ByVal hexKillPassword As String) As Boolean
            Dim result As Boolean = _um800l.KillTag(hexKillPassword)
            If Not result Then
                RaiseUM800LError()
            End If
            Return result
        End Function

        ''' <summary>
        ''' Kills after accessing the tag with the access password.
        ''' </summary>
        Friend Function KillTag(ByVal hexAccessPassword As String, ByVal hexKillPassword As String) As Boolean
            Dim result As Boolean = _um800l.KillTag(hexAccessPassword, hexKillPassword)
            If Not result Then
                RaiseUM800LError()
            End If
            Return result
        End Function

        ''' <summary>
        ''' Maps the Parameters untraceable settings field by field onto Gen2.UntraceableInfo,
        ''' casting HideTID and Range by numeric value, and sends them as a one-element command
        ''' list.
        ''' </summary>
        Friend Function SetTagPrivacyUntraceable(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal untraceable As [Parameters].UntraceableInfo) As Boolean
            Dim gen2Untraceable As New Gen2.UntraceableInfo(untraceable.IsAssertXPCFlagU,
                                                            untraceable.IsHideEPC,
                                                            untraceable.NewEPCWordLength,
                                                            CType(untraceable.HideTID, Gen2.UntraceableHideTIDConstants),
                                                            untraceable.IsHideUserBank,
                                                            CType(untraceable.Range, Gen2.UntraceableRangeConstants))

            Dim result = _um800l.ProtectTagPrivacy(hexAccessPassword, hexSelectedPcEpc, New List(Of ProtectTagPrivacy.IProtectCommandArgs)(New ProtectTagPrivacy.IProtectCommandArgs() {gen2Untraceable}))
            ' Success means only that the device returned a result object; no error event is
            ' raised on failure.
            Dim ret = (result IsNot Nothing)
            Return ret
        End Function
        ''' <summary>
        ''' Sends one ImpinjQT write command built from the persistence setting and the range and
        ''' memory-profile config, and judges success as non-Nothing.
        ''' </summary>
        Friend Function SetTagPrivacyImpinjQt(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal impinjQt As [Parameters].ImpinjQtWrite) As Boolean
            Dim impinjQTCommand = New ProtectTagPrivacy.ImpinjQT(CType(impinjQt.Persistence, ProtectTagPrivacy.ImpinjQT.WritePersistenceConstants), New ProtectTagPrivacy.ImpinjQTConfig(CType(impinjQt.Config.Range, ProtectTagPrivacy.ImpinjRangeOptionConstants), CType(impinjQt.Config.memoryProfile, ProtectTagPrivacy.ImpinjMemoryProfileConstants)))
            Dim result = _um800l.ProtectTagPrivacy(hexAccessPassword, hexSelectedPcEpc, New List(Of ProtectTagPrivacy.IProtectCommandArgs)(New ProtectTagPrivacy.IProtectCommandArgs() {impinjQTCommand}))
            Dim ret = (result IsNot Nothing)
            Return ret
        End Function

        Friend Function GetTagPrivacyImpinjQt(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String) As [Parameters].ImpinjQtConfig
            Dim result As [Parameters].ImpinjQtConfig = Nothing
            ' The parameterless ImpinjQT carries no settings; the config comes back inside the
            ' result.
            Dim impinjQTCommand = New ProtectTagPrivacy.ImpinjQT()
            Dim r = _um800l.ProtectTagPrivacy(hexAccessPassword, hexSelectedPcEpc, New List(Of ProtectTagPrivacy.IProtectCommandArgs)(New ProtectTagPrivacy.IProtectCommandArgs() {impinjQTCommand}))
            If r IsNot Nothing Then
                ' Any result that is not a ProtectTagWithQTConfigResult leaves the return value
                ' Nothing, as does a Nothing result.
                If TypeOf r Is ProtectTagPrivacy.ProtectTagWithQTConfigResult Then
                    Dim resultWithConfig = DirectCast(r, ProtectTagPrivacy.ProtectTagWithQTConfigResult)
                    result = New [Parameters].ImpinjQtConfig(CType(resultWithConfig.QTConfig.Range, [Parameters].ImpinjQtConfig.Ranges), CType(resultWithConfig.QTConfig.MemoryProfile, [Parameters].ImpinjQtConfig.MemoryProfiles))
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Sends one ImpinjShortRange command with the range cast by value, and judges success as
        ''' non-Nothing.
        ''' </summary>
        Friend Function SetTagPrivacyImpinjShortRange(ByVal hexSelectedPcEpc As String, ByVal hexAccessPassword As String, ByVal shortRange As [Parameters].ImpinjShortRange) As Boolean
            Dim impinjQTCommand = New ProtectTagPrivacy.ImpinjShortRange(CType(shortRange.Range, ProtectTagPrivacy.ImpinjRangeOptionConstants))
            Dim result = _um800l.ProtectTagPrivacy(hexAccessPassword, hexSelectedPcEpc, New List(Of ProtectTagPrivacy.IProtectCommandArgs)(New ProtectTagPrivacy.IProtectCommandArgs() {impinjQTCommand}))
            Dim ret = (result IsNot Nothing)
            Return ret
        End Function



#End Region

    End Class
End Namespace
