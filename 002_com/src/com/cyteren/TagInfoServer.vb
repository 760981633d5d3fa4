Option Explicit On

Imports System.Text

Namespace com.cyteren
<System.Diagnostics.DebuggerDisplay("{ToString()}")> _
Friend Class TagInfoServer

    Public Enum DataTypeConstants
        Empty = -2

        Undefined = -1

        Reserved = 0

        EPCBank = 1

        TIDBank = 2

        UserBank = 3

    End Enum


    Public Sub New(ByVal iAddress As Integer, ByVal iRSSI As Integer, ByVal iFrequencyKHz As Integer, ByVal bPCAndEPCBytes As Byte(), ByVal bTIDBytes As Byte(), ByVal iDataType As DataTypeConstants, ByVal bDataBytes As Byte(), ByVal iAntenna As Integer)
        Address = iAddress
        RSSI = iRSSI
        FrequencyKHz = iFrequencyKHz
        ' Per RRP.pdf for TagInfo Spec:
        '----------------------------------------------------------------------
        ' SingulationData (P + X + E) Structure:
        ' This field will have the following structure:
        '    Invervals             Bytes                     Format
        '    0 to 2 bytes   P[0:1]: PC (optional)             MSB to LSB
        '    0 to 2 bytes   X[0:1]: XPC (optional)            MSB to LSB
        '    1 to 62 bytes  E[0:61]: EPC [1 or more bytes]    MSB to LSB
        '----------------------------------------------------------------------
        Dim bPCBytes As Byte() = Nothing
        Dim bXPCBytes As Byte() = Nothing
        Dim bEPCBytes As Byte() = Nothing
        If bPCAndEPCBytes IsNot Nothing Then
            Dim iPCAndEPCByteLength As Integer = bPCAndEPCBytes.Length
            ' Only a non-empty, even-length buffer is split. An odd or empty buffer leaves PC, XPC
            ' and EPC all Nothing, so IsEmpty then rests on TID and data alone.
            If (iPCAndEPCByteLength And 1) = 0 AndAlso 0 < iPCAndEPCByteLength Then
                Dim iEPCStartOffset As Integer = 0
                ' A buffer of at least two bytes is read as starting with the two PC bytes. For
                ' example, a 14-byte buffer with no XPC yields a 2-byte PC and a 12-byte EPC.
                If 2 <= iPCAndEPCByteLength Then
                    ' PC Bytes content:' PC[0:1]    
                    ' Value of bits 0/1/2 of PC[1]: MSB correspondence, depending on the EPCC Generation
                    ' EPCC Generation 1 (EPCGen1 Tags)                  [000/01]
                    ' EPCC Generation 2 (EPCGen2 Tags)                  [000/10]
                    ' Bit 15 of PC[0]: Indicate Extended PC (XPC) or not [1/0] 
                    ' Bit 15 of XPC[1]: if XPC presented, to indicate User Memory (UMI) exists or not [1/0]
                    Dim iXPCByteLength As Integer = 0
                    bPCBytes = New Byte(1) {}
                    Array.Copy(bPCAndEPCBytes, 0, bPCBytes, 0, 2)
                    ' When bit &H2 of the first PC byte is set, one XPC word follows the PC. When
                    ' bit &H80 of byte 3 is also set, a second XPC word follows.
                    If (bPCBytes(0) And &H2) <> 0 Then
                        iXPCByteLength += 2
                        If 3 < iPCAndEPCByteLength AndAlso (bPCAndEPCBytes(3) And &H80) <> 0 Then
                            iXPCByteLength += 2
                        End If
                        ' If the XPC words would run past the buffer, the PC is dropped too. EPC
                        ' then starts at offset 0 and takes the whole buffer.
                        If iXPCByteLength + 2 <= iPCAndEPCByteLength Then
                            ReDim bXPCBytes(iXPCByteLength - 1)
                            Array.Copy(bPCAndEPCBytes, 2, bXPCBytes, 0, iXPCByteLength)
                        Else
                            bPCBytes = Nothing
                        End If
                    End If
                    If bPCBytes IsNot Nothing Then
                        ' EPC starts after the PC and any XPC bytes: offset 2, 4 or 6.
                        iEPCStartOffset = 2 + iXPCByteLength
                    End If
                End If
                ' When the PC and XPC consume the whole buffer, EPCBytes stays Nothing rather than
                ' becoming a zero-length array.
                If iEPCStartOffset < iPCAndEPCByteLength Then
                    Dim bEPCBytesTemp As Byte() = New Byte(iPCAndEPCByteLength - iEPCStartOffset - 1) {}
                    Array.Copy(bPCAndEPCBytes, iEPCStartOffset, bEPCBytesTemp, 0, iPCAndEPCByteLength - iEPCStartOffset)
                    bEPCBytes = bEPCBytesTemp
                End If
            End If
        End If
        PCBytes = bPCBytes
        XPCBytes = bXPCBytes
        EPCBytes = bEPCBytes

        TIDBytes = bTIDBytes

        ' A null or zero-length data array forces DataType to Empty, whatever type the caller
        ' passed. DataType therefore names a bank only when there are data bytes.
        If bDataBytes Is Nothing OrElse bDataBytes.Length = 0 Then
            iDataType = DataTypeConstants.Empty
        End If
        DataType = iDataType
        DataBytes = bDataBytes

        Antenna = iAntenna

        ' Tag is a free slot for the caller and starts as Nothing.
        Tag = Nothing

    End Sub

    ''' <summary>
    ''' Builds a placeholder with -1 for address, RSSI, frequency and antenna and no byte arrays, so
    ''' IsEmpty returns True.
    ''' </summary>
    Public Sub New()
        Me.New(-1, -1, -1, Nothing, Nothing, DataTypeConstants.Empty, Nothing, -1)
    End Sub

    Public ReadOnly Address As Integer

    ''' <summary>
    ''' Signed strength. Parse converts the raw byte with SByteToInteger.
    ''' </summary>
    Public ReadOnly RSSI As Integer

    ''' <summary>
    ''' Parse builds this from three header bytes, most significant first. For example, 0E 06 28
    ''' gives 919080 kHz.
    ''' </summary>
    Public ReadOnly FrequencyKHz As Integer

    ''' <summary>
    ''' Reinterprets a byte as a two's-complement value. For example, 200 becomes 200 - 256 = -56,
    ''' and 127 stays 127.
    ''' </summary>
    Private Shared Function SByteToInteger(ByVal bValue As Byte) As Integer
        Dim iValue As Integer = bValue
        If 127 < iValue Then
            iValue += (-256)
        End If
        Return iValue
    End Function

    ''' <summary>
    ''' Takes the top five bits of the PC high byte as a word count and doubles it into bytes. For
    ''' example, &amp;H30 gives (&amp;H30 And &amp;HF8) &gt;&gt; 3 = 6 words, which is 12 EPC bytes.
    ''' </summary>
    Private Shared Function GetPCEPCByteLength(ByVal bPCHighByte As Byte) As Integer
        Dim iPCEPCBitLength As Integer = (bPCHighByte And &HF8) >> 3
        Return iPCEPCBitLength << 1
    End Function

    ''' <summary>
    ''' XPCBytes is not checked here. A report with only XPC bytes still counts as empty.
    ''' </summary>
    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Dim bEmpty As Boolean = True

            If PCBytes IsNot Nothing AndAlso PCBytes.Length > 0 Then
                bEmpty = False
            ElseIf EPCBytes IsNot Nothing AndAlso EPCBytes.Length > 0 Then
                bEmpty = False
            ElseIf TIDBytes IsNot Nothing AndAlso TIDBytes.Length > 0 Then
                bEmpty = False
            ElseIf DataBytes IsNot Nothing AndAlso DataBytes.Length > 0 Then
                bEmpty = False
            End If

            Return bEmpty
        End Get
    End Property


    ''' <summary>
    ''' Returns Nothing for a null array and "" for an empty one. Otherwise it returns uppercase hex
    ''' pairs with the dashes removed, so {&amp;H30, &amp;H00} becomes "3000".
    ''' </summary>
    Private Shared Function ToHex(ByVal bDatas As Byte()) As String
        Dim szData As String = Nothing
        If bDatas IsNot Nothing Then
            szData = BitConverter.ToString(bDatas).Replace("-", "")
        End If
        Return szData
    End Function

    Public ReadOnly PCBytes As Byte()

    Public ReadOnly XPCBytes As Byte()


    Public ReadOnly Property PC() As String
        Get
            Return ToHex(PCBytes)
        End Get
    End Property

    Public ReadOnly Property XPC() As String
        Get
            Return ToHex(XPCBytes)
        End Get
    End Property

    Public ReadOnly EPCBytes As Byte()

    Public ReadOnly Property EPC() As String
        Get
            Return ToHex(EPCBytes)
        End Get
    End Property

    ''' <summary>
    ''' Missing parts contribute nothing, so a tag with no XPC gives PC, two delimiters in a row,
    ''' then EPC.
    ''' </summary>
    Public ReadOnly Property ID(ByVal szDelimiter As String) As String
        Get
            Return ToHex(PCBytes) & szDelimiter & ToHex(XPCBytes) & szDelimiter & ToHex(EPCBytes)
        End Get
    End Property

    Public ReadOnly Property ID() As String
        Get
            Return ToHex(PCBytes) & ToHex(XPCBytes) & ToHex(EPCBytes)
        End Get
    End Property

    Public ReadOnly TIDBytes As Byte()

    Public ReadOnly Property TID() As String
        Get
            Return ToHex(TIDBytes)
        End Get
    End Property

    Public ReadOnly DataType As DataTypeConstants

    Public ReadOnly DataBytes As Byte()

    Public ReadOnly Property DataHex() As String
        Get
            Return ToHex(DataBytes)
        End Get
    End Property

    Public ReadOnly Antenna As Integer

    ''' <summary>
    ''' Parses one tag report starting at iOffset. Any exception during parsing, such as an index
    ''' past the buffer end, makes it return Nothing.
    ''' </summary>
    Public Tag As Object
    Public Shared Function Parse(ByVal iAddress As Integer, ByVal bBuffer As Byte(), ByVal iOffset As Integer) As TagInfoServer
        Dim oTagInfo As TagInfoServer = Nothing

        Try
            If bBuffer IsNot Nothing Then
                Dim iBufferLength As Integer = bBuffer.Length
                ' At least seven bytes must remain: the six header bytes plus at least one tag
                ' byte. Byte 5 of the header holds the tag block length N.
                If 6 < (iBufferLength - iOffset) Then
                    Dim iLength As Integer = bBuffer(iOffset + 5)
                    If 0 < iLength Then

                        ' Per CMS.pdf for API_TAGINFO:
                        '------------------------------------------------------------------
                        ' 1st Byte: Value 0 to 255          P: Port where the tag was found. Where "0" is the "first" port 
                        ' 2nd Byte: Value -127 to 127       S: Will hold the RSSI value 
                        ' 3rd to 5th Bytes: Value 0 to 255  K: Will hold the tag frequency as provided by the reader
                        ' 6th memory location: Value 0 to 255
                        '                     Will represent the number of bytes [N] taken up
                        '                     by the tag specific information. This does not include
                        '                     the length of the byte.
                        ' Next "N" locations: Value 0 to 255
                        '                     This will hold CM, UMI, EPC, TID, DATA as defined above.
                        '                     NOTE: If millimeter dust incorporated E.g: CM or UMI exist on Tag, 
                        '                     will push out pend on EPC and TID position in returned array.
                        ' Optional last memory location: Value 0 to 255. Which Antenna this tag is found from.  
                        '------------------------------------------------------------------------------------------------------
                        Dim iPort As Integer = bBuffer(iOffset)
                        Dim iRSSI As Integer = SByteToInteger(bBuffer(iOffset + 1))
                        Dim iFrequencyKHz As Integer = bBuffer(iOffset + 4) Or (CInt(bBuffer(iOffset + 3)) << 8) Or (CInt(bBuffer(iOffset + 2)) << 16)

                        Dim bPCAndEPCBytes As Byte() = Nothing
                        Dim bTIDBytes As Byte() = Nothing
                        Dim iDataType As DataTypeConstants = DataTypeConstants.Empty
                        Dim bDataBytes As Byte() = Nothing
                        Dim iAntenna As Integer = -1
                        ' From here iOffset points at the first byte of the N-byte tag block.
                        iOffset += 6
                        If 0 < iLength Then
                            '-------------------------------------------------------------------------------------------------------------------
                            ' 1st Byte: (Last Byte(which N th)in the returned Hex array for GetTags), 
                            ' Value 2 to 255: 
                            '                 Will represent the number of bytes [R] taken up by the Tag.
                            '                 Start CM bits counting.(This does not include the length of the byte.) 
                            '
                            ' Next "R, Last N - CM(if TID and DATA exist)" locations: 
                            ' PC and EPC Byte array: if MultiBank read is not enabled, then 16 bytes are sent. For multiBank Values 0 to 255 
                            ' EPC_LENGTH = (PC[0] >> 11) x 2 (offset 2 for PC and CM)
                            ' RESULT (EPC_LENGTH can be from 0 to 62)
                            Dim iPCEPCBytesLength As Integer = 2 + GetPCEPCByteLength(bBuffer(iOffset))
                            ' Counts every byte after the N-byte tag block: the optional length
                            ' byte, data type byte, data bytes and antenna byte.
                            Dim iDatasLength As Integer = bBuffer.Length - (iOffset + iLength)
                            If iDatasLength > 1 Then
                                If 3 <= iDatasLength Then

                                    ' The byte right after the tag block is read as the length of
                                    ' the trailing data section. It is used only when it is
                                    ' smaller than the bytes that remain.
                                    Dim iDataLength As Integer = bBuffer(iOffset + iLength)

                                    If iDataLength < iDatasLength Then
                                        iDatasLength = iDataLength
                                    Else
                                        iLength = bBuffer.Length - iOffset
                                        If (iLength And 1) <> 0 Then
                                            iLength -= 1
                                        End If
                                        ' The block is PC+EPC followed by the 2-byte CRC (as in
                                        ' UM800L.6), which lands in the TID slot below.
                                        iPCEPCBytesLength = iLength - 2
                                        iDatasLength = 0
                                    End If
                                End If
                            Else
                                iDatasLength = 0
                            End If


                            ' Bytes in the tag block beyond the PC+EPC length are taken as TID.
                            ' For example, N = 26 with a PC+EPC length of 14 gives a 12-byte TID.
                            If iLength > iPCEPCBytesLength Then
                                Dim iTIDLength As Integer = iLength - iPCEPCBytesLength
                                bPCAndEPCBytes = New Byte(iPCEPCBytesLength - 1) {}
                                Array.Copy(bBuffer, iOffset, bPCAndEPCBytes, 0, iPCEPCBytesLength)
                                iOffset += iPCEPCBytesLength
                                If iTIDLength > 0 Then
                                    bTIDBytes = New Byte(iTIDLength - 1) {}
                                    Array.Copy(bBuffer, iOffset, bTIDBytes, 0, iTIDLength)
                                    iOffset += iTIDLength
                                End If
                            ElseIf iLength < iPCEPCBytesLength Then
                                iPCEPCBytesLength = iLength
                                bPCAndEPCBytes = New Byte(iPCEPCBytesLength - 1) {}
                                Array.Copy(bBuffer, iOffset, bPCAndEPCBytes, 0, iPCEPCBytesLength)
                                iOffset += iPCEPCBytesLength
                            Else
                                bPCAndEPCBytes = New Byte(iPCEPCBytesLength - 1) {}
                                Array.Copy(bBuffer, iOffset, bPCAndEPCBytes, 0, iPCEPCBytesLength)
                                iOffset += iPCEPCBytesLength
                            End If
                            ' Layout of the data section: a length byte is skipped, then one byte
                            ' gives the memory bank, then the remaining bytes are data. For
                            ' example, a length of 5 gives the type byte plus 4 data bytes.
                            If 1 < iDatasLength Then
                                ' N th Byte(Last byte, Length) will be followed with 1 byte data type in Hex indicated the reserve area
                                iOffset += 1
                                ' The raw byte is cast without a range check, so values outside
                                ' the enum are kept as bare numbers.
                                iDataType = CType(bBuffer(iOffset), TagInfoServer.DataTypeConstants)
                                iOffset += 1
                                iDatasLength -= 1
                                bDataBytes = New Byte(iDatasLength - 1) {}
                                Array.Copy(bBuffer, iOffset, bDataBytes, 0, iDatasLength)
                            ElseIf 0 < iDatasLength Then
                                iDatasLength += 1
                            End If
                            ' Moves iOffset past the data section so it lands on the optional
                            ' antenna byte.
                            iOffset += iDatasLength
                        End If

                        ' The antenna is whatever byte follows the parsed sections. When the
                        ' buffer ends first, the antenna stays -1.
                        If iOffset < bBuffer.Length Then
                            iAntenna = bBuffer(iOffset)
                        End If
                        oTagInfo = New TagInfoServer(iAddress, iRSSI, iFrequencyKHz, bPCAndEPCBytes, bTIDBytes, iDataType, bDataBytes, iAntenna)
                    End If
                End If
            End If
        Catch ex As Exception
            oTagInfo = Nothing

        End Try

        Return oTagInfo
    End Function

    ''' <summary>
    ''' Parses an event's payload from offset 0 using the event's address. A Nothing event gives
    ''' Nothing.
    ''' </summary>
    Public Shared Function Parse(ByVal oGNetPlusEvent As GNetTCPClient.GNetPlusEventArgs) As TagInfoServer
        Dim oTagInfo As TagInfoServer = Nothing
        If oGNetPlusEvent IsNot Nothing Then
            With oGNetPlusEvent
                oTagInfo = Parse(.Address, .Datas, 0)
            End With
        End If
        Return oTagInfo

    End Function
    ''' <summary>
    ''' The returned string always has the form ID:TID:DataHex. Missing parts leave their fields
    ''' blank, so a tag with only an EPC ends in "::". The debugger display shows this text.
    ''' </summary>
    Public Overloads Function ToString() As String
        Dim szTag As String = Nothing
        Dim sbTag As StringBuilder

        If Not IsEmpty Then
            sbTag = New StringBuilder

            With sbTag
                .Append(ID)
                If TIDBytes IsNot Nothing Then
                    .Append(":")
                    .Append(TID)
                Else
                    If DataBytes IsNot Nothing Then
                        .Append(":")
                    End If
                End If

                If DataBytes IsNot Nothing Then
                    .Append(":")
                    .Append(DataHex)
                End If

            End With
        End If

        ' Here modified for GetTags
        ' EPC supper set [ Can be from 0-62 hex] will contains
        '                  PC     [0 - 2  if PC exist 
        '                  TID   [4  max ] [  :1:0xXXXXXXXX] if TID exist
        '                  User  [x ]  [ :1:0xXXXX..]  if User exist
        szTag = ID & ":" & TID & ":" & DataHex
        Return szTag
    End Function



End Class
End Namespace
