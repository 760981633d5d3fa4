Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Reflection

Namespace com.cyteren

    ''' <summary>
    ''' Tag report enriched with decoded entries: either parsed from a reader message that carries
    ''' the device serial number, TID, tag serial number, decode type and a list of typed data
    ''' fields, or built from a plain detected tag whose raw EPC and TID become the only entries;
    ''' lookups and text output all work over DataList.
    ''' </summary>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("{ToString()}")> _
    Friend Class TagDecodeInfo
        Inherits TagInfo

        ''' <summary>
        ''' Top-level decode category, read from a single byte of the message; the TagData value is
        ''' 0, so it is also what DecodeType holds when parsing stops before that byte is read.
        ''' </summary>
        Public Enum DecodedTypeConstants As Integer
            <Description("Tag Data")> TagData = &H00
            UDC = &HBA
            <Description("EAN/UPC (SGTIN-96)")> EAN_UPC = &H30
            <Description("EAN/UPC (SGTIN-198)")> EAN_UPC_198 = &H36
            Manager = &HBF
        End Enum

        ''' <summary>
        ''' Each entry type is formed as the decode type in the high byte and the per-entry type
        ''' byte in the low byte, so the values under TagData run from &amp;H01 to &amp;H13 and the
        ''' others carry their decode type above them; for example UDC (&amp;HBA) with entry byte
        ''' &amp;H01 gives &amp;HBA01, UDC_ASCII.
        ''' </summary>
        Public Enum DataTypeConstants As Integer
            <Description("PC")> TagData_PC = &H1
            <Description("EPC")> TagData_EPC = &H2
            <Description("PC+EPC")> TagData_PC_EPC = &H3
            <Description("TID")> TagData_TID = &H4
            <Description("User")> TagData_User = &H8
            <Description("EPC (ASCII)")> TagData_ASCII_EPC = &H10
            <Description("Deactive")> TagData_Deactive = &H12
            <Description("Reactive")> TagData_Reactive = &H13
            <Description("Barcode (BCD)")> UDC_BCD = &HBA00
            <Description("Barcode (ASCII)")> UDC_ASCII = &HBA01
            <Description("EAN/UPC (SGTIN-96)")> EAN_UPC_WithoutEAS = &H3000
            <Description("EAN/UPC (SGTIN-96+EAS)")> EAN_UPC_WithEAS = &H3001
            <Description("EAN/UPC (SGTIN-198)")> EAN_UPC_198 = &H3600
            <Description("SGTIN-198 S/N")> EAN_UPC_198_SerialNumber = &H3602
            <Description("Card Type")> Manager_CardType = &HBF00
            <Description("Issue Date")> Manager_IssueDate = &HBF01
            <Description("User ID (BCD)")> Manager_UserID_BCD = &HBF02
            <Description("User ID (ASCII)")> Manager_UserID_ASCII = &HBF03
            <Description("User Name")> Manager_UserName = &HBF04
        End Enum

        Public ReadOnly DecodeType As DecodedTypeConstants
        ''' <summary>
        ''' Nothing when the serial number field was not reached, and also for tags built from a
        ''' detected tag.
        ''' </summary>
        Public ReadOnly SerialNumber As TagSerialNumber
        Public ReadOnly DeviceSerialNumber As BytesData
        ''' <summary>
        ''' Entries in message order; stays Nothing for a detected tag that had neither EPC nor TID
        ''' bytes.
        ''' </summary>
        Public ReadOnly DataList As List(Of TagDecodeData)

        ''' <summary>
        ''' All parsing happens in DecodeDataList before the base constructor runs, so the base
        ''' receives the EPC bytes already rebuilt with their PC prefix.
        ''' </summary>
        Private Sub New(ByVal iDeviceID As Integer, ByVal oData As DecodeDataList)
            MyBase.New(iDeviceID, oData.EPCs, oData.TIDs, -1)
            With oData
                DecodeType = .DecodeType
                SerialNumber = .SerialNumber
                DeviceSerialNumber = .DeviceSerialNumber
                DataList = .DataList
            End With
        End Sub

        Public Sub New(ByVal iDeviceID As Integer, ByVal bDecodeDatas() As Byte, ByVal iOffset As Integer)
            Me.New(iDeviceID, New DecodeDataList(bDecodeDatas, iOffset))
        End Sub

        ''' <summary>
        ''' Mirrors a decoded message so callers can treat both kinds alike: the EPC is stored as a
        ''' PC+EPC entry and the TID as a TID entry, in that order.
        ''' </summary>
        Public Sub New(ByVal iDeviceID As Integer, ByVal iIndex As Integer, ByVal iRSSI As Integer, ByVal iFrequencyKHz As Integer, ByVal bIsXEPCWithTID As Boolean, ByVal bEPCs() As Byte, ByVal bTIDs() As Byte, ByVal oData As TagData, ByVal iAntenna As Integer)
            'create constructor from detected tag
            MyBase.New(iDeviceID, iIndex, iRSSI, iFrequencyKHz, bIsXEPCWithTID, bEPCs, bTIDs, oData, iAntenna)
            DecodeType = DecodedTypeConstants.TagData
            SerialNumber = Nothing
            DeviceSerialNumber = Nothing
            If bEPCs IsNot Nothing OrElse bTIDs IsNot Nothing Then
                DataList = New List(Of TagDecodeData)
                With DataList
                    If bEPCs IsNot Nothing Then
                        .Add(TagDecodeData.GetDecodeData(DataTypeConstants.TagData_PC_EPC, True, bEPCs))
                    End If
                    If bTIDs IsNot Nothing Then
                        .Add(TagDecodeData.GetDecodeData(DataTypeConstants.TagData_TID, True, bTIDs))
                    End If
                End With
            Else
                DataList = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Linear search that returns the position of the first entry with the requested type,
        ''' skipping Nothing entries; returns -1 when DataList is Nothing or holds no match, and
        ''' later duplicates are never found.
        ''' </summary>
        Public Function IndexOf(ByVal iDataType As DataTypeConstants) As Integer
            Dim iIndex As Integer = -1

            If DataList IsNot Nothing Then
                Dim oData As TagDecodeData

                For iCount = 0 To DataList.Count - 1
                    oData = DataList.Item(iCount)
                    If oData IsNot Nothing Then
                        If iDataType = oData.DataType Then
                            iIndex = iCount
                            Exit For
                        End If
                    End If
                Next
            End If

            Return iIndex
        End Function

        ''' <summary>
        ''' Returns Nothing when IndexOf finds no entry, so callers must check the result before
        ''' using it.
        ''' </summary>
        Public Function Find(ByVal iDataType As DataTypeConstants) As TagDecodeData
            Dim oTagData As TagDecodeData = Nothing
            Dim iIndex = IndexOf(iDataType)

            If iIndex >= 0 AndAlso DataList IsNot Nothing Then
                If iIndex < DataList.Count Then oTagData = DataList.Item(iIndex)
            End If

            Return oTagData
        End Function

        Public ReadOnly Property DecodeTypeName() As String
            Get
                Return GetEnumDescription(DecodeType.GetType, DecodeType)
            End Get
        End Property

        ''' <summary>
        ''' A PC counts as present whether it arrived on its own or as the leading bytes of a
        ''' combined PC+EPC entry.
        ''' </summary>
        Public ReadOnly Property HasPC() As Boolean
            Get
                Dim iIndex = IndexOf(DataTypeConstants.TagData_PC)

                If iIndex < 0 Then iIndex = IndexOf(DataTypeConstants.TagData_PC_EPC)

                Return iIndex >= 0
            End Get
        End Property

        Public ReadOnly Property HasASCII_EPC() As Boolean
            Get
                Return IndexOf(DataTypeConstants.TagData_ASCII_EPC) >= 0
            End Get
        End Property

        ''' <summary>
        ''' Uses the member's DescriptionAttribute when it has one and falls back to Value.ToString
        ''' otherwise; UDC has no description, so it shows as "UDC", and a byte matching no member
        ''' gives no name and shows as its number.
        ''' </summary>
        <DebuggerNonUserCode()> _
        Protected Friend Shared Function GetEnumDescription(ByVal oEnumType As Type, ByVal Value As Object) As String
            Dim szDescription As String = Nothing
            Dim szName As String = System.Enum.GetName(oEnumType, Value)

            If szName IsNot Nothing Then
                Dim oFieldInfo As FieldInfo = oEnumType.GetField(szName)

                If oFieldInfo IsNot Nothing Then
                    Dim oAttr = Attribute.GetCustomAttribute(oFieldInfo, GetType(DescriptionAttribute))

                    If oAttr IsNot Nothing Then
                        With CType(oAttr, DescriptionAttribute)
                            szDescription = .Description
                        End With
                    End If
                End If
            End If

            If szDescription Is Nothing Then
                szDescription = Value.ToString
            End If

            Return szDescription
        End Function

        ''' <summary>
        ''' Always writes the device serial number (or "&lt;Null&gt;"), decode name and TID; the tag
        ''' serial number is added only when it has at least one byte, and then each non-Nothing
        ''' entry follows in list order.
        ''' </summary>
        <DebuggerNonUserCode()> _
        Public Overloads Function ToString(ByVal szDelimiter As String) As String
            Dim oBuilder = New System.Text.StringBuilder

            With oBuilder
                .Append("Device S/N: ")
                If DeviceSerialNumber IsNot Nothing Then
                    .Append(DeviceSerialNumber.ToHexString)
                Else
                    .Append("<Null>")
                End If
                .Append(szDelimiter)
                .Append("Decode: ")
                .Append(DecodeTypeName)
                'Serial Number
                If SerialNumber IsNot Nothing AndAlso 0 < SerialNumber.ByteLength Then
                    .Append(szDelimiter)
                    .Append("S/N: ")
                    .Append(SerialNumber.ToString)
                End If
                .Append(szDelimiter)
                .Append("TID: ")
                .Append(TIDHex)
                If DataList IsNot Nothing Then
                    Dim oEnumType = GetType(DataTypeConstants)
                    For Each oDecodeData In DataList
                        If oDecodeData IsNot Nothing Then
                            Dim szDataTypeName As String
                            Dim szData As String

                            With oDecodeData
                                szDataTypeName = .DataTypeName

                                ' Barcode, ASCII EPC and EAN/UPC entries have readable text forms,
                                ' so they use ToString; every other type is shown as hex.
                                Select Case .DataType
                                    Case DataTypeConstants.TagData_ASCII_EPC, DataTypeConstants.UDC_BCD, DataTypeConstants.UDC_ASCII
                                        'UDC or ASCII EPC
                                        szData = .ToString

                                    Case DataTypeConstants.EAN_UPC_WithoutEAS, DataTypeConstants.EAN_UPC_WithEAS, _
                                        DataTypeConstants.EAN_UPC_198, DataTypeConstants.EAN_UPC_198_SerialNumber
                                        'EAN/UPC
                                        szData = .ToString

                                    Case Else
                                        szData = .ToHexString
                                End Select
                            End With
                            .Append(szDelimiter)
                            .Append(szDataTypeName)
                            .Append(": ")
                            .Append(szData)
                        End If
                    Next
                End If
            End With

            Return oBuilder.ToString
        End Function

        Public Overrides Function ToString() As String
            Return ToString(", ")
        End Function

        ''' <summary>
        ''' Builds the caller's subclass by reflection through a constructor taking (Integer,
        ''' Byte(), Integer); a type that is not a subclass, a missing constructor, or an exception
        ''' thrown while the subclass parses all fall back to a plain TagDecodeInfo over the same
        ''' buffer.
        ''' </summary>
        Public Shared Function Parse(ByVal iAddress As Integer, ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal oNewTagType As Type) As TagDecodeInfo
            Dim oTagDecode As TagDecodeInfo = Nothing

            Try
                If oNewTagType IsNot Nothing AndAlso oNewTagType.IsSubclassOf(GetType(TagDecodeInfo)) Then
                    oTagDecode = CType(Activator.CreateInstance(oNewTagType, iAddress, bBuffer, iOffset), TagDecodeInfo)
                End If
            Catch ex As Exception
                oTagDecode = Nothing
            End Try

            ' The fallback runs outside the Try, so an exception raised by it reaches the caller.
            If oTagDecode Is Nothing Then oTagDecode = New TagDecodeInfo(iAddress, bBuffer, iOffset)

            Return oTagDecode
        End Function

        Public Shared Function Parse(ByVal iAddress As Integer, ByVal bBuffer() As Byte, ByVal iOffset As Integer) As TagDecodeInfo
            Return Parse(iAddress, bBuffer, iOffset, Nothing)
        End Function

        ''' <summary>
        ''' Single-pass parser for a decode message, kept separate so that every field is known
        ''' before the base constructor is called.
        ''' </summary>
        <DebuggerNonUserCode()> _
        Private Class DecodeDataList
            Public DataList As List(Of TagDecodeData) = New List(Of TagDecodeData)
            Public DecodeType As DecodedTypeConstants
            Public DeviceSerialNumber As BytesData
            Public SerialNumber As TagSerialNumber
            Public TIDs() As Byte
            Public EPCs() As Byte
            ''' <summary>
            ''' Never assigned by the parser.
            ''' </summary>
            Public PC As Integer

            ''' <summary>
            ''' Expected layout: a byte length and the device serial bytes, a byte length and the
            ''' TID bytes, a bit length and the serial bytes, one decode type byte, then repeated
            ''' entries of type byte, length byte and data; each early Exit Sub leaves the fields
            ''' not yet reached at their defaults.
            ''' </summary>
            Public Sub New(ByVal bDecodeDatas() As Byte, ByVal iOffset As Integer)
                Dim bPc() As Byte = Nothing, bEpc() As Byte = Nothing
                Dim iLen As Integer, iByteLen As Integer

                iLen = bDecodeDatas(iOffset)
                iOffset += 1
                ' Requires the field plus one more byte, so that the next length byte can be read
                ' safely.
                If bDecodeDatas.Length - iOffset < iLen + 1 Then Exit Sub
                ' The message gives lengths in bytes, while GetBytesData takes a bit count, hence
                ' the shift by 3.
                DeviceSerialNumber = BytesData.GetBytesData(True, bDecodeDatas, iOffset, iLen << 3)
                iOffset += iLen
                iLen = (CInt(bDecodeDatas(iOffset)))
                iOffset += 1
                If bDecodeDatas.Length - iOffset < iLen + 1 Then Exit Sub
                If 0 < iLen Then
                    ReDim TIDs(iLen - 1)
                    Array.Copy(bDecodeDatas, iOffset, TIDs, 0, iLen)
                End If
                iOffset += iLen
                iLen = bDecodeDatas(iOffset)
                ' This length is in bits, so it is rounded up to whole bytes to step over the
                ' field; for example 20 bits occupy 3 bytes.
                iByteLen = (iLen + 7) >> 3 'convert to byte length
                iOffset += 1
                If bDecodeDatas.Length - iOffset < iByteLen + 1 Then Exit Sub
                ' Stored as a numeric serial number (IsString False).
                SerialNumber = TagSerialNumber.GetSerialNumber(False, bDecodeDatas, iOffset, iLen)
                iOffset += iByteLen 'adjust to next data start
                DecodeType = CType(bDecodeDatas(iOffset), DecodedTypeConstants)
                iOffset += 1
                ' An entry needs at least its type and length bytes; the loop ends when fewer
                ' remain, or when a declared length runs past the buffer end.
                Do While bDecodeDatas.Length > iOffset + 1
                    Dim iDataType = CType((CType(DecodeType, Integer) << 8) Or CInt(bDecodeDatas(iOffset)), DataTypeConstants)
                    Dim oData As TagDecodeData

                    iOffset += 1
                    iLen = bDecodeDatas(iOffset)
                    iOffset += 1
                    ' A truncated last entry is dropped without error, and the entries read before
                    ' it are kept.
                    If bDecodeDatas.Length - iOffset < iLen Then Exit Do
                    ' An entry for which GetDecodeData returns Nothing is skipped, but the offset
                    ' still advances past its data.
                    oData = TagDecodeData.GetDecodeData(iDataType, True, bDecodeDatas, iOffset, iLen << 3)
                    If oData IsNot Nothing Then
                        'store decoded tag data
                        DataList.Add(oData)
                        Select Case iDataType
                            Case DataTypeConstants.TagData_PC_EPC
                                EPCs = oData.Bytes
                            Case DataTypeConstants.TagData_PC
                                bPc = oData.Bytes
                            Case DataTypeConstants.TagData_EPC, DataTypeConstants.TagData_ASCII_EPC
                                bEpc = oData.Bytes
                            ' The SGTIN-198 serial number replaces the header serial number only
                            ' when that one is missing or zero bits long, and it is then kept in
                            ' text form.
                            Case DataTypeConstants.EAN_UPC_198_SerialNumber
                                If SerialNumber Is Nothing OrElse 0 = SerialNumber.BitLength Then
                                    SerialNumber = TagSerialNumber.GetSerialNumber(True, CType(oData, BytesData))
                                End If

                        End Select
                    End If
                    iOffset += iLen
                Loop

                ' When no combined PC+EPC entry was sent, a PC+EPC array is built from the
                ' separate PC and EPC entries, where present.
                If Me.EPCs Is Nothing Then
                    Dim iEPCLen = 0

                    If bPc IsNot Nothing AndAlso bPc.Length = 2 Then
                        ' Bits 7..3 of the first PC byte give the EPC length in 16-bit words;
                        ' doubling gives bytes, so &H30 yields 6 words, or 12 bytes.
                        iEPCLen = ((CInt(bPc(0)) >> 3) And &H1F) << 1
                    End If
                    ' A separate EPC is used only when its length matches the PC or when there is
                    ' no PC; on a mismatch EPCs stays Nothing.
                    If bEpc IsNot Nothing AndAlso (iEPCLen = bEpc.Length OrElse bPc Is Nothing) Then
                        If bPc IsNot Nothing Then
                            ' ReDim takes an upper bound, so 1 + iEPCLen gives two PC bytes plus
                            ' the EPC bytes.
                            ReDim EPCs(1 + iEPCLen)
                            Array.Copy(bPc, 0, EPCs, 0, 2)
                        Else
                            iEPCLen = bEpc.Length
                            ReDim EPCs(1 + iEPCLen)
                            ' Builds a PC from the EPC length in words, rounded up; a 12-byte EPC
                            ' gives 6 words and a first byte of &H30, and the second PC byte is
                            ' left as 0.
                            EPCs(0) = CByte((((iEPCLen + 1) >> 1) << 3) And &HF8)
                        End If
                        Array.Copy(bEpc, 0, EPCs, 2, iEPCLen)
                    End If
                End If
            End Sub
        End Class

    End Class

    ''' <summary>
    ''' Tag serial number that keeps its raw bits and is read either as a number or as text,
    ''' depending on IsString.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Friend Class TagSerialNumber
        Inherits BytesData

        Public ReadOnly IsString As Boolean

        Private Sub New(ByVal bIsString As Boolean, ByVal oData As BytesData)
            MyBase.New(oData.IsBigEndian, oData.Bytes, oData.BitLength)
            Me.IsString = bIsString
        End Sub

        ''' <summary>
        ''' A text serial number is parsed as a decimal Long, and any text that does not parse gives
        ''' 0.
        ''' </summary>
        Public Overrides Function ToLong() As Long
            Dim lSerialNumber As Long

            If Me.IsString Then
                Dim szValue As String

                lSerialNumber = 0
                szValue = MyBase.ToString
                If Not Long.TryParse(szValue, lSerialNumber) Then
                    lSerialNumber = 0
                End If
            Else
                lSerialNumber = MyBase.ToLong
            End If

            Return lSerialNumber
        End Function

        ''' <summary>
        ''' Numeric serial numbers are shown in decimal.
        ''' </summary>
        Public Overrides Function ToString() As String
            If Me.IsString Then
                'format with my own way rather than re-create from long value to avoid different language system.
                Return MyBase.ToString
            Else
                Return MyBase.ToLong.ToString
            End If
        End Function


        Public Shared Function GetSerialNumber(ByVal bIsString As Boolean, ByVal bBytes() As Byte, ByVal iByteOffset As Integer, ByVal iBitLength As Integer) As TagSerialNumber
            Return GetSerialNumber(bIsString, BytesData.GetBytesData(True, bBytes, iByteOffset, iBitLength))
        End Function

        ''' <summary>
        ''' Returns Nothing when given no data, so callers such as ToString check for Nothing before
        ''' using the result.
        ''' </summary>
        Public Shared Function GetSerialNumber(ByVal bIsString As Boolean, ByVal oData As BytesData) As TagSerialNumber
            Dim oSerialNumber As TagSerialNumber = Nothing

            If oData IsNot Nothing Then
                oSerialNumber = New TagSerialNumber(bIsString, oData)
            End If

            Return oSerialNumber
        End Function

    End Class

    ''' <summary>
    ''' Builds the argument bytes for tag privacy commands and holds their results; every argument
    ''' array starts with the three-byte header made by MakeProtectCommandArgumentHeader.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Friend Class ProtectTagPrivacy

        Public Enum ProtectDesignerConstants As Integer
            Gen2
            Impinj
        End Enum

        Public Enum ProtectTagOptionConstants As Byte
            <Description("Normal Range")> NormalRange
            <Description("Short Range")> ShortRange
        End Enum

        ''' <summary>
        ''' The designer goes in the high byte and the variant in the low byte: Gen2_Untraceable is
        ''' &amp;H000, Impinj_QT is &amp;H100 and Impinj_ShortRange is &amp;H101.
        ''' </summary>
        Public Enum ProtectMethodConstants As Integer
            <Description("Gen2 Untraceable")> Gen2_Untraceable = ProtectDesignerConstants.Gen2 << 8
            <Description("Impinj QT")> Impinj_QT = ProtectDesignerConstants.Impinj << 8
            <Description("Impinj Short Range")> Impinj_ShortRange = (ProtectDesignerConstants.Impinj << 8) Or 1
        End Enum

        ''' <summary>
        ''' Same lookup as TagDecodeInfo.GetEnumDescription: the description attribute when present,
        ''' otherwise the value's ToString.
        ''' </summary>
        Protected Shared Function GetEnumDescription(ByVal oEnumType As Type, ByVal Value As Object) As String
            Dim szDescription As String = Nothing
            Dim szName As String = System.Enum.GetName(oEnumType, Value)

            If szName IsNot Nothing Then
                Dim oFieldInfo As FieldInfo = oEnumType.GetField(szName)

                If oFieldInfo IsNot Nothing Then
                    Dim oAttr = Attribute.GetCustomAttribute(oFieldInfo, GetType(DescriptionAttribute))

                    If oAttr IsNot Nothing Then
                        With CType(oAttr, DescriptionAttribute)
                            szDescription = .Description
                        End With
                    End If
                End If
            End If

            If szDescription Is Nothing Then
                szDescription = Value.ToString
            End If

            Return szDescription
        End Function

        ''' <summary>
        ''' Clamps the length to 3..255, so that it fits in byte 0 and the header always fits; byte
        ''' 0 is the total length including itself and bytes 1-2 are the method, high byte first.
        ''' Impinj_ShortRange with length 4 gives {4, 1, 1, 0}, and the caller fills the remaining
        ''' bytes.
        ''' </summary>
        Public Shared Function MakeProtectCommandArgumentHeader(ByVal iProtectMethod As ProtectMethodConstants, ByVal iArgumentLength As Integer) As Byte()
            Dim bArguments() As Byte

            If iArgumentLength < 3 Then
                iArgumentLength = 3
            ElseIf 255 < iArgumentLength Then
                iArgumentLength = 255
            End If
            ReDim bArguments(iArgumentLength - 1)
            bArguments(0) = CByte(bArguments.Length)
            bArguments(1) = CByte(iProtectMethod >> 8)
            bArguments(2) = CByte(iProtectMethod And &HFF)

            Return bArguments
        End Function

        <DebuggerNonUserCode()> _
        <DebuggerDisplay("Method: {ProtectMethod}, Tag: {ProtectTag}")> _
        Friend Class ProtectTagResult
            Public ReadOnly ProtectTag As TagInfo
            Public ReadOnly ProtectMethod As ProtectMethodConstants

            Public Sub New(ByVal oTag As TagInfo, ByVal iMethod As ProtectMethodConstants)
                ProtectMethod = iMethod
                ProtectTag = oTag
            End Sub

            ''' <summary>
            ''' Takes the designer back out of the method's high byte, for example &amp;H101 gives
            ''' Impinj.
            ''' </summary>
            Public ReadOnly Property ProtectType() As ProtectDesignerConstants
                Get
                    Return CType((ProtectMethod >> 8), ProtectDesignerConstants)
                End Get
            End Property

            Public ReadOnly Property ProtectMethodName() As String
                Get
                    Return GetEnumDescription(GetType(ProtectMethodConstants), ProtectMethod)
                End Get
            End Property
        End Class

        <DebuggerNonUserCode()> _
        <DebuggerDisplay("Method: {ProtectMethod}, Tag: {ProtectTag}")> _
        Friend Class ProtectTagWithQTConfigResult
            Inherits ProtectTagResult
            ''' <summary>
            ''' Carries the QT settings that go with the result.
            ''' </summary>
            Public ReadOnly QTConfig As ImpinjQTConfig

            Public Sub New(ByVal oTag As TagInfo, ByVal iMethod As ProtectMethodConstants, ByVal oQTConfig As ImpinjQTConfig)
                MyBase.New(oTag, iMethod)
                QTConfig = oQTConfig
            End Sub
        End Class

        ''' <summary>
        ''' Implemented by each privacy method to give its full argument array, header included.
        ''' </summary>
        Friend Interface IProtectCommandArgs
            Function GetArgumentBytes() As Byte()
        End Interface

        Public Enum ImpinjRangeOptionConstants As Integer
            <Description("Normal Range")> NormalRange = 0
            <Description("Short Range")> ShortRange = 1
        End Enum

        Public Enum ImpinjMemoryProfileConstants As Integer
            <Description("Private Memory")> PrivateMemory = 0
            <Description("Public Memory")> PublicMemory = 1
        End Enum

        ''' <summary>
        ''' 16-bit QT settings word in which bit 15 selects short range and bit 14 selects public
        ''' memory; any other bits are kept in QTConfig but ignored by the properties.
        ''' </summary>
        <DebuggerNonUserCode()> _
        Friend Class ImpinjQTConfig

            Private Const RANGE_BIT As Integer = &HF
            Private Const MEMORY_BIT As Integer = &HE

            Public ReadOnly QTConfig As Integer

            Public Sub New(ByVal iQTConfig As Integer)
                QTConfig = iQTConfig
            End Sub

            Public Sub New(ByVal iRange As ImpinjRangeOptionConstants, ByVal iMemoryProfile As ImpinjMemoryProfileConstants)
                ' ShortRange with PublicMemory gives (1 << 15) Or (1 << 14) = &HC000; NormalRange
                ' with PrivateMemory gives 0.
                Me.New(CInt(((CInt(iRange) << RANGE_BIT) Or (CInt(iMemoryProfile) << MEMORY_BIT))))
            End Sub

            Public ReadOnly Property Range() As ImpinjRangeOptionConstants
                Get
                    Dim iRange As ImpinjRangeOptionConstants = ImpinjRangeOptionConstants.NormalRange

                    If (QTConfig And (1 << RANGE_BIT)) <> 0 Then iRange = ImpinjRangeOptionConstants.ShortRange

                    Return iRange
                End Get
            End Property

            Public ReadOnly Property RangeName() As String
                Get
                    Return ProtectTagPrivacy.GetEnumDescription(GetType(ImpinjRangeOptionConstants), Range)
                End Get
            End Property

            Public ReadOnly Property MemoryProfile() As ImpinjMemoryProfileConstants
                Get
                    Dim iMemoryProfile As ImpinjMemoryProfileConstants = ImpinjMemoryProfileConstants.PrivateMemory

                    If (QTConfig And (1 << MEMORY_BIT)) <> 0 Then iMemoryProfile = ImpinjMemoryProfileConstants.PublicMemory

                    Return iMemoryProfile
                End Get
            End Property

            Public ReadOnly Property MemoryProfileName() As String
                Get
                    Return ProtectTagPrivacy.GetEnumDescription(GetType(ImpinjMemoryProfileConstants), MemoryProfile)
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Argument builder for the Impinj QT method, which sends a new QT configuration when
        ''' WriteQTConfig is set and otherwise sends the header alone.
        ''' </summary>
        <DebuggerNonUserCode()> _
        Friend Class ImpinjQT
            Implements IProtectCommandArgs

            ''' <summary>
            ''' Bit in the option byte that requests a non-volatile write.
            ''' </summary>
            Private Const OPTION_PERSISTENCE_BIT As Integer = 2

            Public Enum WritePersistenceConstants As Byte
                VolatileMemory
                NonVolatileMemory
            End Enum

            Public ReadOnly WritePersistence As WritePersistenceConstants
            Public ReadOnly WriteQTConfig As ImpinjQTConfig

            Public Sub New(ByVal bWritePersistence As WritePersistenceConstants, ByVal oWriteQTConfig As ImpinjQTConfig)
                ' Any value other than VolatileMemory is stored as NonVolatileMemory, so only the
                ' two defined values are ever kept.
                If bWritePersistence <> WritePersistenceConstants.VolatileMemory Then
                    bWritePersistence = WritePersistenceConstants.NonVolatileMemory
                End If
                WritePersistence = bWritePersistence
                WriteQTConfig = oWriteQTConfig
            End Sub

            Public Sub New()
                ' Nothing becomes VolatileMemory and no configuration, so GetArgumentBytes returns
                ' only the three-byte header.
                Me.New(Nothing, Nothing)
            End Sub

            Public Function GetArgumentBytes() As Byte() Implements IProtectCommandArgs.GetArgumentBytes
                Dim bArguments() As Byte
                Dim bOption As Byte
                Dim iData As Integer

                ' With a configuration, six bytes are sent: the header, the option byte, then the
                ' QT word high byte first; NonVolatileMemory with &HC000 gives {6, 1, 0, 4, &HC0,
                ' &H00}, and only the low 16 bits of QTConfig are sent.
                If WriteQTConfig IsNot Nothing Then
                    bArguments = MakeProtectCommandArgumentHeader(ProtectMethodConstants.Impinj_QT, 3 + 3)
                    bOption = 0
                    If WritePersistence <> WritePersistenceConstants.VolatileMemory Then bOption = CByte(bOption Or (1 << OPTION_PERSISTENCE_BIT))
                    iData = WriteQTConfig.QTConfig
                    bArguments(3) = bOption
                    bArguments(4) = CByte((iData >> 8) And &HFF)
                    bArguments(5) = CByte(iData And &HFF)
                Else
                    bArguments = MakeProtectCommandArgumentHeader(ProtectMethodConstants.Impinj_QT, 3)
                End If

                Return bArguments
            End Function
        End Class

        ''' <summary>
        ''' Argument builder for the Impinj short-range method: the header followed by one range
        ''' byte.
        ''' </summary>
        <DebuggerNonUserCode()> _
        Friend Class ImpinjShortRange
            Implements IProtectCommandArgs

            Public ReadOnly Range As ImpinjRangeOptionConstants

            Public Sub New(ByVal iRange As ImpinjRangeOptionConstants)
                ' Any value other than ShortRange becomes NormalRange, so the range byte is always
                ' 0 or 1.
                If iRange <> ImpinjRangeOptionConstants.ShortRange Then iRange = ImpinjRangeOptionConstants.NormalRange
                Me.Range = iRange
            End Sub

            Public ReadOnly Property RangeName() As String
                Get
                    Return ProtectTagPrivacy.GetEnumDescription(GetType(ImpinjRangeOptionConstants), Range)
                End Get
            End Property

            Public Function GetArgumentBytes() As Byte() Implements IProtectCommandArgs.GetArgumentBytes
                Dim bArguments() As Byte

                ' Always four bytes: ShortRange gives {4, 1, 1, 1} and NormalRange gives {4, 1, 1,
                ' 0}.
                bArguments = MakeProtectCommandArgumentHeader(ProtectMethodConstants.Impinj_ShortRange, 3 + 1)
                bArguments(3) = CByte(Range)

                Return bArguments
            End Function
        End Class

    End Class
End Namespace
