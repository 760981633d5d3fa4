Imports com.cyteren.Extensions

Namespace com.cyteren.Parameters
    ''' <summary>
    ''' Wrapper tag decoded information
    ''' </summary>
    Public Class DecodedTagData
        ''' <summary>
        ''' The decode type
        ''' </summary>
        Public Enum DecodedType
            ''' <summary>
            ''' Each value is the decode-type byte read from a buffer, and each also forms the high
            ''' byte of the DataInfo.DataType values.
            ''' </summary>
            TagData = &H0
            UDC = &HBA
            EAN_UPC = 48
            EAN_UPC_198 = CInt(&H36)
        End Enum

        ''' <summary>
        ''' Tells TagSerialNumberInfo how to read its bytes: as a big-endian number or as ASCII
        ''' text. This decides which of its conversions return a value.
        ''' </summary>
        Public Enum SerialNumberType
            Number = 0
            AsciiString = 1
        End Enum

        ''' <summary>
        ''' The device serial number's length byte is always the first byte of the buffer. The three
        ''' fields below are set per instance while parsing, each computed from the lengths read
        ''' before it.
        ''' </summary>
        Private Const ADDRESS_DEVICE_SN_LENGTH = &H0
        Private ADDRESS_TID_LENGTH As Integer
        Private ADDRESS_SERIAL_NUMBER_BIT_LENGTH As Integer
        Private ADDRESS_DECODE_TYPE As Integer

        ''' <summary>
        ''' Set only by the TagDecodeInfo constructor; Antenna and EpcHex read through it.
        ''' </summary>
        Private _tagInfo As TagDecodeInfo
        Public ReadOnly DeviceAddress As Integer
        Public ReadOnly DeviceSerialNumber As DeviceSerialNumberInfo
        Public ReadOnly TID As TIDInfo
        Public ReadOnly TagSerialNumber As TagSerialNumberInfo

        Public ReadOnly InputDecodedType As DecodedType
        ''' <summary>
        ''' Every constructor assigns a list, and entries keep the order in which they were found.
        ''' </summary>
        Public ReadOnly Data As List(Of DataInfo)

        Public ReadOnly Property Antenna() As Integer
            Get
                If _tagInfo.Data IsNot Nothing Then
                    Antenna = _tagInfo.Antenna
                Else
                    Antenna = 0
                End If
            End Get
        End Property

        Public ReadOnly Property EpcHex() As String
            Get
                ' Mid is 1-based, so this drops the first four characters of the EPC hex; for
                ' example, "ABCD1234" becomes "1234".
                EpcHex = Mid(_tagInfo.EPCHex, 5)
            End Get
        End Property

        ''' <summary>
        ''' Builds from separately read memory banks. There is no device or tag serial number, the
        ''' decode type is TagData, and there is one DataInfo for each non-Nothing array, in the
        ''' order PC, EPC, TID, User. The tid array is shared between TID and its DataInfo.
        ''' </summary>
        Friend Sub New(address As Integer, pc As Byte(), epc As Byte(), tid As Byte(), userData As Byte())
            Me.Data = New List(Of DataInfo)
            Me.DeviceAddress = address

            Me.DeviceSerialNumber = Nothing
            If tid IsNot Nothing Then
                Dim length = tid.Length
                Dim bytes = tid
                Me.TID = New TIDInfo(length, bytes)
            Else
                Me.TID = Nothing
            End If
            Me.TagSerialNumber = Nothing

            Me.InputDecodedType = DecodedType.TagData
            If pc IsNot Nothing Then
                Dim info = New DataInfo(Me.InputDecodedType, DataInfo.DataType.TagData_PC, pc.Length, pc)
                Me.Data.Add(info)
            End If
            If epc IsNot Nothing Then
                Dim info = New DataInfo(Me.InputDecodedType, DataInfo.DataType.TagData_EPC, epc.Length, epc)
                Me.Data.Add(info)
            End If
            If tid IsNot Nothing Then
                Dim info = New DataInfo(Me.InputDecodedType, DataInfo.DataType.TagData_TID, tid.Length, tid)
                Me.Data.Add(info)
            End If
            If userData IsNot Nothing Then
                Dim info = New DataInfo(Me.InputDecodedType, DataInfo.DataType.TagData_User, userData.Length, userData)
                Me.Data.Add(info)
            End If
        End Sub

        ''' <summary>
        ''' Parses [SN length][SN][TID length][TID][serial bit length][serial][decode type], then
        ''' repeated [type][length][bytes] entries. When a length does not fit, parsing stops, so
        ''' later fields stay Nothing and InputDecodedType stays TagData.
        ''' </summary>
        Friend Sub New(address As Integer, buffer As Byte())
            Me.Data = New List(Of DataInfo)
            Me.DeviceAddress = address
            'Read Device SN
            Dim raw As Byte() = buffer
            If Not Fits(raw, ADDRESS_DEVICE_SN_LENGTH, 1) Then Exit Sub
            Dim snLen As Integer = raw(ADDRESS_DEVICE_SN_LENGTH)
            ' The extra 1 keeps the TID length byte that follows the serial number in range, so
            ' the read below stays inside the array; for example, snLen 4 needs at least 6 bytes.
            If Not Fits(raw, 1, snLen + 1) Then Exit Sub
            Dim bytes(snLen - 1) As Byte
            Array.Copy(raw, 1, bytes, 0, snLen)
            Me.DeviceSerialNumber = New DeviceSerialNumberInfo(snLen, bytes)

            ADDRESS_TID_LENGTH = 1 + snLen
            'Read TID
            Dim TIDlen As Integer = raw(ADDRESS_TID_LENGTH)
            ' The +1 reserves the serial-number bit-length byte that follows the TID, which is
            ' read next.
            If Not Fits(raw, ADDRESS_TID_LENGTH + 1, TIDlen + 1) Then Exit Sub
            Dim TIDbytes(TIDlen - 1) As Byte
            Array.Copy(raw, ADDRESS_TID_LENGTH + 1, TIDbytes, 0, TIDbytes.Length)
            Me.TID = New TIDInfo(TIDlen, TIDbytes)

            'Read Serial Number bit length
            ADDRESS_SERIAL_NUMBER_BIT_LENGTH = ADDRESS_TID_LENGTH + 1 + TIDlen
            Dim sn_bit_len As Integer = raw(ADDRESS_SERIAL_NUMBER_BIT_LENGTH)
            'Get byte length
            Dim sn_byte_len As Integer = sn_bit_len / 8
            ' The +1 reserves the decode-type byte that follows the serial number.
            If Not Fits(raw, ADDRESS_SERIAL_NUMBER_BIT_LENGTH + 1, sn_byte_len + 1) Then Exit Sub
            Dim snBytes(sn_byte_len - 1) As Byte
            Array.Copy(raw, ADDRESS_SERIAL_NUMBER_BIT_LENGTH + 1, snBytes, 0, sn_byte_len)
            Me.TagSerialNumber = New TagSerialNumberInfo(sn_bit_len, snBytes)

            ADDRESS_DECODE_TYPE = ADDRESS_SERIAL_NUMBER_BIT_LENGTH + 1 + sn_byte_len
            ' The byte is stored as the enum value even when it matches none of the named members.
            Me.InputDecodedType = raw(ADDRESS_DECODE_TYPE)

            Dim cursor = ADDRESS_DECODE_TYPE + 1
            ' At least two bytes must remain, one for the type and one for the length; a single
            ' trailing byte is ignored.
            While cursor < raw.Length - 1
                ' The entry type puts the decode type in the high byte and the entry byte in the
                ' low byte: decode type &HBA with entry byte 1 gives &HBA01, which is UDC_ASCII.
                Dim dataType = CType(CInt(Me.InputDecodedType) << 8 Or raw(cursor), DataInfo.DataType)
                cursor = cursor + 1

                Dim dataLen As Integer = raw(cursor)
                cursor = cursor + 1

                ' A truncated final entry ends parsing, and entries already added remain. A zero
                ' length gives an empty array.
                If Not Fits(raw, cursor, dataLen) Then Exit While
                Dim dataBytes(dataLen - 1) As Byte
                Array.Copy(raw, cursor, dataBytes, 0, dataLen)

                Dim info = New DataInfo(Me.InputDecodedType, dataType, dataLen, dataBytes)
                Me.Data.Add(info)
                cursor = cursor + dataLen
            End While
        End Sub

        ''' <summary>
        ''' Copies from an already decoded TagDecodeInfo and keeps it for Antenna and EpcHex.
        ''' InputDecodedType is not assigned here, so it stays TagData; each DataInfo gets the
        ''' info's DecodeType instead.
        ''' </summary>
        Friend Sub New(tagDecodeInfo As TagDecodeInfo)
            _tagInfo = tagDecodeInfo

            With tagDecodeInfo
                Me.DeviceAddress = .DeviceID
                If .DeviceSerialNumber IsNot Nothing Then
                    Dim length = .DeviceSerialNumber.ByteLength
                    Dim bytes = .DeviceSerialNumber.Bytes
                    Me.DeviceSerialNumber = New DeviceSerialNumberInfo(length, bytes)
                End If
                If .TIDs IsNot Nothing Then
                    Dim length = .TIDs.Length
                    Dim bytes = .TIDs
                    Me.TID = New TIDInfo(length, bytes)
                End If
                If .SerialNumber IsNot Nothing Then
                    Dim length = .SerialNumber.BitLength
                    Dim byteLength = .SerialNumber.ByteLength
                    Dim bytes = .SerialNumber.Bytes
                    Me.TagSerialNumber = New TagSerialNumberInfo(length, bytes)
                End If

                Me.Data = New List(Of DataInfo)
                For Each decodeData As TagDecodeData In .DataList
                    Dim decodeType = CType(.DecodeType, DecodedType)
                    Dim dataType = CType(decodeData.DataType, DataInfo.DataType)
                    Dim dataLen = decodeData.ByteLength
                    Dim bytes = decodeData.Bytes
                    Dim info = New DataInfo(decodeType, dataType, dataLen, bytes)
                    Me.Data.Add(info)
                Next
            End With
        End Sub

        ''' <summary>
        ''' Reads the event's Address and Datas using the same layout as the buffer constructor. It
        ''' adds one step for EAN_UPC_198, which can replace the serial number with ASCII text.
        ''' </summary>
        Friend Sub New(oEvent As GNetTCPClient.GNetPlusEventArgs)
            Me.Data = New List(Of DataInfo)
            Me.DeviceAddress = oEvent.Address
            'Read Device SN
            Dim raw As Byte() = oEvent.Datas
            If Not Fits(raw, ADDRESS_DEVICE_SN_LENGTH, 1) Then Exit Sub
            Dim snLen As Integer = raw(ADDRESS_DEVICE_SN_LENGTH)
            If Not Fits(raw, 1, snLen + 1) Then Exit Sub
            Dim bytes(snLen - 1) As Byte
            Array.Copy(raw, 1, bytes, 0, snLen)
            Me.DeviceSerialNumber = New DeviceSerialNumberInfo(snLen, bytes)

            ADDRESS_TID_LENGTH = 1 + snLen
            'Read TID
            Dim TIDlen As Integer = raw(ADDRESS_TID_LENGTH)
            If Not Fits(raw, ADDRESS_TID_LENGTH + 1, TIDlen + 1) Then Exit Sub
            Dim TIDbytes(TIDlen - 1) As Byte
            Array.Copy(raw, ADDRESS_TID_LENGTH + 1, TIDbytes, 0, TIDbytes.Length)
            Me.TID = New TIDInfo(TIDlen, TIDbytes)

            'Read Serial Number bit length
            ADDRESS_SERIAL_NUMBER_BIT_LENGTH = ADDRESS_TID_LENGTH + 1 + TIDlen
            Dim sn_bit_len As Integer = raw(ADDRESS_SERIAL_NUMBER_BIT_LENGTH)
            'Get byte length
            Dim sn_byte_len As Integer = sn_bit_len / 8
            If Not Fits(raw, ADDRESS_SERIAL_NUMBER_BIT_LENGTH + 1, sn_byte_len + 1) Then Exit Sub
            Dim snBytes(sn_byte_len - 1) As Byte
            Array.Copy(raw, ADDRESS_SERIAL_NUMBER_BIT_LENGTH + 1, snBytes, 0, sn_byte_len)
            Me.TagSerialNumber = New TagSerialNumberInfo(sn_bit_len, snBytes)

            ADDRESS_DECODE_TYPE = ADDRESS_SERIAL_NUMBER_BIT_LENGTH + 1 + sn_byte_len
            Me.InputDecodedType = raw(ADDRESS_DECODE_TYPE)
            'SN types
            If Me.InputDecodedType = DecodedType.EAN_UPC_198 Then
                Dim header As Integer = ADDRESS_DECODE_TYPE + 2
                ' Each failed bounds check jumps past this block, which keeps the numeric serial
                ' number read above.
                If raw.Length <= header Then GoTo EXIT_LABEL
                Dim GS1_Header_ValueA As Integer = raw(header)

                Dim GS1_Coupon_CodeLength_Prefix As Integer = ADDRESS_DECODE_TYPE + 2 + GS1_Header_ValueA + 1
                If raw.Length <= GS1_Coupon_CodeLength_Prefix Then GoTo EXIT_LABEL
                Dim GS1_Coupon_CodeLength As Integer = raw(GS1_Coupon_CodeLength_Prefix)

                If GS1_Coupon_CodeLength = 2 Then
                    Dim codeLength_ValueLength As Integer = GS1_Coupon_CodeLength_Prefix + 1
                    If raw.Length <= codeLength_ValueLength Then GoTo EXIT_LABEL
                    Dim GS1_Coupon_CodeLength_ValueLength As Integer = raw(codeLength_ValueLength)

                    If raw.Length < codeLength_ValueLength + 1 + GS1_Coupon_CodeLength_ValueLength Then
                        GoTo EXIT_LABEL
                    End If
                    Dim codeBytes As Byte() = raw.SubArray(codeLength_ValueLength + 1, GS1_Coupon_CodeLength_ValueLength)
                    Me.TagSerialNumber = New TagSerialNumberInfo(GS1_Coupon_CodeLength_ValueLength * 8, codeBytes, SerialNumberType.AsciiString)
                End If
            End If

EXIT_LABEL:
            ' The entry loop always starts right after the decode-type byte, so the EAN_UPC_198
            ' block's bytes are also read as entries.
            Dim cursor = ADDRESS_DECODE_TYPE + 1
            While cursor < raw.Length - 1
                Dim dataType = CType(CInt(Me.InputDecodedType) << 8 Or raw(cursor), DataInfo.DataType)
                cursor = cursor + 1

                Dim dataLen As Integer = raw(cursor)
                cursor = cursor + 1

                If Not Fits(raw, cursor, dataLen) Then Exit While
                Dim dataBytes(dataLen - 1) As Byte
                Array.Copy(raw, cursor, dataBytes, 0, dataLen)

                Dim info = New DataInfo(Me.InputDecodedType, dataType, dataLen, dataBytes)
                Me.Data.Add(info)
                cursor = cursor + dataLen
            End While
        End Sub

        ''' <summary>
        ''' Returns True when count bytes starting at offset lie inside raw. Comparing against
        ''' Length - count avoids adding offset and count. With Length 10, offset 8 and count 2 fit,
        ''' but offset 9 and count 2 do not. Nothing or negative arguments give False.
        ''' </summary>
        Private Shared Function Fits(raw As Byte(), offset As Integer, count As Integer) As Boolean
            Return raw IsNot Nothing AndAlso offset >= 0 AndAlso count >= 0 AndAlso offset <= raw.Length - count
        End Function

        ''' <summary>
        ''' Tag decoded data info structure
        ''' </summary>
        Public Class DataInfo
            ''' <summary>
            ''' Each value is a decode type shifted into the high byte plus a subtype in the low
            ''' byte, which matches how the parsers build entry types.
            ''' </summary>
            Public Enum DataType
                TagData_PC = DecodedType.TagData << 8 Or &H1
                TagData_EPC = DecodedType.TagData << 8 Or &H2
                TagData_PC_EPC = DecodedType.TagData << 8 Or &H3
                TagData_TID = DecodedType.TagData << 8 Or &H4
                TagData_User = DecodedType.TagData << 8 Or &H8
                TagData_ASCII = DecodedType.TagData << 8 Or &H10
                TagData_Deactive = DecodedType.TagData << 8 Or &H12
                TagData_Reactive = DecodedType.TagData << 8 Or &H13

                UDC_BCD = DecodedType.UDC << 8 Or &H0
                UDC_ASCII = DecodedType.UDC << 8 Or &H1

                EAN_UPC_WithoutEAS = DecodedType.EAN_UPC << 8 Or &H0
                EAN_UPC_WithEAS = DecodedType.EAN_UPC << 8 Or &H1

                EAN_UPC_198 = DecodedType.EAN_UPC_198 << 8 Or &H0
                EAN_UPC_198_SerialNumber = DecodedType.EAN_UPC_198 << 8 Or &H2
            End Enum

            Private DecodeType As DecodedType
            Private ReadOnly data() As Byte
            Public ReadOnly Length As Integer
            Public ReadOnly OutputDataType As DataType

            ''' <summary>
            ''' dataLength is taken as a Byte. The array is stored as given, and ToBytes returns
            ''' that same array.
            ''' </summary>
            Friend Sub New(decodeType As DecodedType, dataType As DataType, dataLength As Byte, data() As Byte)
                Me.DecodeType = decodeType
                Me.OutputDataType = dataType
                Me.data = data
                Me.Length = dataLength
            End Sub

            ''' <summary>
            ''' UDC, EAN_UPC and EAN_UPC_198 data decode as text in the system default code page,
            ''' and so does TagData, but only for TagData_ASCII entries. Everything else becomes
            ''' uppercase hex with no separators; for example, {&amp;H0A,&amp;HFF} gives "0AFF".
            ''' Nothing data returns Nothing.
            ''' </summary>
            Public Overrides Function ToString() As String
                Dim asciiAvailable As Boolean = False
                Dim str As String = Nothing
                If Me.data Is Nothing Then Return str
                Select Case Me.DecodeType
                    Case DecodedType.UDC
                        asciiAvailable = True
                    Case DecodedType.TagData
                        If Me.OutputDataType = DataType.TagData_ASCII Then asciiAvailable = True
                    Case DecodedType.EAN_UPC
                        asciiAvailable = True
                    Case DecodedType.EAN_UPC_198
                        asciiAvailable = True
                End Select
                If asciiAvailable Then
                    str = System.Text.Encoding.Default.GetString(data)
                Else
                    str = BitConverter.ToString(data).Replace("-", "")
                    If Length > str.Length Then str = str.Substring(0, Length)
                End If
                Return str
            End Function

            Public Function ToBytes() As Byte()
                Return data
            End Function
        End Class

        ''' <summary>
        ''' Length is the byte count given by the source, not recomputed from the array.
        ''' </summary>
        Public Class TIDInfo
            Public ReadOnly Length As Integer
            Private ReadOnly data() As Byte

            Friend Sub New(length As Integer, data() As Byte)
                Me.Length = length
                Me.data = data
            End Sub

            Public Function ToBytes() As Byte()
                Return data
            End Function

            Public Function ToHexString() As String
                Return BitConverter.ToString(data).Replace("-", "")
            End Function
        End Class

        ''' <summary>
        ''' Length is in bits, not bytes. ToHexString and ToDecimal answer only for Number, and
        ''' ToAsciiString only for AsciiString; in the other case they return Nothing or 0.
        ''' </summary>
        Public Class TagSerialNumberInfo
            Public ReadOnly Length As Integer
            Private ReadOnly data() As Byte
            Public ReadOnly Property SerialNumberType As SerialNumberType

            Friend Sub New(bitLen As Integer, data() As Byte, Optional serialNumberType As SerialNumberType = SerialNumberType.Number)
                Me.Length = bitLen
                Me.data = data
                Me.SerialNumberType = serialNumberType
            End Sub

            Public Function ToBytes() As Byte()
                Return data
            End Function

            Public Function ToHexString() As String
                Dim result As String = Nothing
                If Me.SerialNumberType = SerialNumberType.AsciiString Then
                    result = Nothing
                ElseIf Me.SerialNumberType = SerialNumberType.Number Then
                    result = BitConverter.ToString(data).Replace("-", "")
                End If
                Return result
            End Function

            ''' <summary>
            ''' Reads the bytes as big-endian: reversing puts them in little-endian order, and ReDim
            ''' pads with zero high bytes to the 8 bytes that ToInt64 reads. For example,
            ''' {&amp;H01,&amp;H02} gives 258. With more than 8 bytes, only the last 8 (the least
            ''' significant) are kept, and 8 bytes with the top bit set come out negative.
            ''' </summary>
            Public Function ToDecimal() As Int64
                Dim result As Int64 = 0
                If Me.SerialNumberType = SerialNumberType.AsciiString Then
                    result = 0
                ElseIf Me.SerialNumberType = SerialNumberType.Number Then
                    Dim tmp() As Byte = CType(data.Clone, Byte())
                    Array.Reverse(tmp)
                    ReDim Preserve tmp(7)
                    result = BitConverter.ToInt64(tmp, 0)
                End If
                Return result
            End Function

            Public Function ToAsciiString() As String
                Dim result As String = Nothing
                If Me.SerialNumberType = SerialNumberType.AsciiString Then
                    ' ASCII decoding turns any byte above &H7F into '?'.
                    result = System.Text.Encoding.ASCII.GetString(data)
                ElseIf Me.SerialNumberType = SerialNumberType.Number Then
                    result = Nothing
                End If
                Return result
            End Function

            ''' <summary>
            '''Convert to string with respect to different SN type on its own.
            '''"ToAsciiString()" shall be used if specific ascii type is desired.
            ''' </summary>
            Public Overrides Function ToString() As String
                Dim result As String = Nothing
                If Me.SerialNumberType = SerialNumberType.AsciiString Then
                    result = Me.ToAsciiString
                ElseIf Me.SerialNumberType = SerialNumberType.Number Then
                    result = Me.ToDecimal.ToString
                End If
                Return result
            End Function
        End Class

        ''' <summary>
        ''' Length is the byte count read from the buffer's first byte or taken from the source's
        ''' ByteLength.
        ''' </summary>
        Public Class DeviceSerialNumberInfo
            Public ReadOnly Length As Integer
            Private ReadOnly data() As Byte

            Friend Sub New(length As Integer, data() As Byte)
                Me.Length = length
                Me.data = data
            End Sub

            Public Function ToBytes() As Byte()
                Return data
            End Function

            Public Function ToHexString() As String
                Return BitConverter.ToString(data).Replace("-", "")
            End Function
        End Class
    End Class
End Namespace
