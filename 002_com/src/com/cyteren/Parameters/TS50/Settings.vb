Imports System.Collections.Generic
Imports com.cyteren.Extensions
Imports System.Math

Namespace com.cyteren.Parameters.TS50
''' <summary>
''' Holds the reader's settings as typed properties and converts them to and from the flat EEPROM
''' byte image kept by SettingsBase. Each setting has a property plus shared Valid, ToByte and
''' ByteTo helpers, which cast enums or sets to bytes and hand them to a converter for that setting.
''' SetAllPropertiesWithEEPROMBytes decodes every property from an image.
''' WriteEEPROMBytesHereWithAllProperty encodes them back, passing in the current byte wherever
''' several settings share an address. SetValueWithAnother chains the two to copy one instance into
''' another.
''' </summary>
Public Class Settings : Inherits SettingsBase

    ' Max length of keyboard prefix/suffix
    Public Const KeyboardPrefixMaxByteLength As Integer = 16
    ''' <summary>
    ''' Both lengths size the prefix and suffix buffers the constructor allocates, and they cap how
    ''' many bytes the setters copy; each block spans 0x10 bytes of the image.
    ''' </summary>
    Public Const KeyboardSuffixMaxByteLength As Integer = 16

    ' Address 0x00
    Public Property RfPower As Integer

    ''' <summary>
    ''' These three helpers set the pattern every setting below follows: check the typed value,
    ''' encode it for its address, and decode it back; RfPower passes its Integer straight through
    ''' to RfPowerCommon.
    ''' </summary>
    Friend Shared Function RfPowerValid(rfPower As Integer) As CheckValidResult
        Return RfPowerCommon.CheckIsValid(rfPower)
    End Function

    Friend Shared Function RfPowerToByte(rfPower As Integer) As Byte
        Return RfPowerCommon.ValueToByte(rfPower)
    End Function

    Friend Shared Function ByteToRfPower(eepromByte As Byte) As Integer
        Return RfPowerCommon.ByteToValue(eepromByte)
    End Function

    ' Address 0x01
    Public Property RfSensitivity As RfSensitivityLevel

    Friend Shared Function RfSensitivityValid(rfSensitivity As RfSensitivityLevel) As CheckValidResult
        ' The enum is converted with CSByte, so the converter works on a signed byte, and
        ' ByteToRfSensitivity casts the signed result back to the enum.
        Return RfSensitivityCommon.CheckIsValid(CSByte(rfSensitivity))
    End Function

    Friend Shared Function RfSensitivityToByte(rfSensitivity As RfSensitivityLevel) As Byte
        Return RfSensitivityCommon.ValueToByte(CSByte(rfSensitivity))
    End Function

    Friend Shared Function ByteToRfSensitivity(eepromByte As Byte) As RfSensitivityLevel
        Dim value As SByte = RfSensitivityCommon.ByteToValue(eepromByte)
        Return CType(value, RfSensitivityLevel)
    End Function

    ' Address 0x1E (220 bytes)
    Private _Profile As Profile

    ''' <summary>
    ''' Callers can only read the Profile; it is replaced when an image is decoded, from the
    ''' 0xDC-byte block starting at 0x1E.
    ''' </summary>
    Public Property Profile As Profile
        Get
            Return _Profile
        End Get
        Private Set(ByVal value As Profile)
            _Profile = value
        End Set
    End Property

    Friend Shared Function BytesToProfile(bytes As Byte()) As Profile
        Return ProfileCommon.BytesToValue(bytes)
    End Function

    Friend Shared Function ProfileToBytes(profile As Profile) As Byte()
        Return ProfileCommon.ValueToByte(profile)
    End Function

    ' Address 0x08 QValue
    Friend Property QValue As Integer

    Friend Shared Function QValueValid(qValue As Integer) As CheckValidResult
        Return QValueCommon.CheckIsValid(qValue)
    End Function

    Friend Shared Function QValueToByte(qValue As Integer) As Byte
        Return QValueCommon.ValueToByte(qValue)
    End Function

    Friend Shared Function ByteToQValue(eepromByte As Byte) As Integer
        Return QValueCommon.ByteToValue(eepromByte)
    End Function

    ' Address 0x03 Session(0x03[0:1]) & Target (0x03[2])
    Friend Property Session As Session

    Friend Property Target As Target

    Friend Shared Function SessionValid(session As Session) As CheckValidResult
        Return SessionCommon.CheckIsValid(CByte(session))
    End Function

    ' the bits is not meaningful information, do not want to change
    ' the original bits...
    Friend Shared Function SessionToByte(session As Session, originalByteValue As Byte) As Byte
        Return SessionCommon.ValueToByte(CByte(session), originalByteValue)
    End Function

    ''' <summary>
    ''' ByteToSession and ByteToTarget are both handed the whole byte at 0x03, so SessionCommon and
    ''' TargetCommon decide which bits belong to each.
    ''' </summary>
    Friend Shared Function ByteToSession(eepromByte As Byte) As Session
        Dim value As Byte = SessionCommon.ByteToValue(eepromByte)
        Return CType(value, Session)
    End Function

    Friend Shared Function TargetValid(target As Target) As CheckValidResult
        Return TargetCommon.CheckIsValid(CByte(target))
    End Function

    ' the bits is not meaningful information, do not want to change
    ' the original bits...
    Friend Shared Function TargetToByte(target As Target, originalByteValue As Byte) As Byte
        Return TargetCommon.ValueToByte(CByte(target), originalByteValue)
    End Function

    Friend Shared Function ByteToTarget(eepromByte As Byte) As Target
        Dim value As Byte = TargetCommon.ByteToValue(eepromByte)
        Return CType(value, Target)
    End Function

    ''' <summary>
    ''' Checks the pair together rather than each value alone; both enums pass through their byte
    ''' values into SessionCommon.Session and TargetCommon.Target, so the two enum families must
    ''' keep matching numeric values.
    ''' </summary>
    Friend Shared Function SessionAndTargetValid(session As Session, target As Target) As CheckValidResult
        Dim result As CheckValidResult = SessionCommon.SessionAndTargetValid(CType(CByte(session), SessionCommon.Session), CType(CByte(target), TargetCommon.Target))
        Return result
    End Function

    ' Register Address: 0x02
    Public Property RxDecode As RxDecodeType


    Friend Shared Function RxDecodeValid(rxDecode As RxDecodeType) As CheckValidResult
        Return RxDecodeCommon.CheckIsValid(CByte(rxDecode))
    End Function

    Friend Shared Function RxDecodeToByte(rxDecode As RxDecodeType) As Byte
        Return RxDecodeCommon.ValueToByte(CByte(rxDecode))
    End Function

    Friend Shared Function ByteToRxDecode(eepromByte As Byte) As RxDecodeType
        Dim value As Byte = RxDecodeCommon.ByteToValue(eepromByte)
        Return CType(value, RxDecodeType)
    End Function

    ' Register Address: 0x04, it's a low byte register (range: 0 - 4)
    Public Property LinkFrequency As LinkFrequencyType


    Friend Shared Function LinkFrequencyValid(linkFrequency As LinkFrequencyType) As CheckValidResult
        Return LinkFrequencyCommon.CheckIsValid(CByte(linkFrequency))
    End Function

    Friend Shared Function LinkFrequencyToByte(linkFrequency As LinkFrequencyType) As Byte
        Return LinkFrequencyCommon.ValueToByte(CByte(linkFrequency))
    End Function

    Friend Shared Function ByteToLinkFrequency(eepromByte As Byte) As LinkFrequencyType
        Dim value As Byte = LinkFrequencyCommon.ByteToValue(eepromByte)
        Return CType(value, LinkFrequencyType)
    End Function

    'Device ID Setting
    ' Address: 0x11 (1-byte, 0 - 255, default is 0)
    Public Property DeviceId As Byte

    Friend Shared Function DeviceIdValid(DeviceId As Byte) As CheckValidResult
        Return DeviceIdCommon.CheckIsValid(DeviceId)
    End Function

    Friend Shared Function DeviceIdToByte(DeviceId As Byte) As Byte
        Return DeviceIdCommon.ValueToByte(DeviceId)
    End Function

    Friend Shared Function ByteToDeviceId(eepromByte As Byte) As Byte
        Dim value As Byte = DeviceIdCommon.ByteToValue(eepromByte)
        Return value
    End Function

    ' 0x0A buzzer operation mode
    Public Property BuzzerOperationMode As BuzzerOperationMode

    Friend Shared Function BuzzerOperationModeValid(buzzerOperationMode As BuzzerOperationMode) As CheckValidResult
        Return BuzzerOperationModeTS800.CheckIsValid(CByte(buzzerOperationMode))
    End Function

    Friend Shared Function BuzzerOperationModeToByte(buzzerOperationMode As BuzzerOperationMode) As Byte
        Return BuzzerOperationModeTS800.ValueToByte(CByte(buzzerOperationMode))
    End Function

    Friend Shared Function ByteToBuzzerOperationMode(eepromByte As Byte) As BuzzerOperationMode
        Dim value As BuzzerOperationMode = CType(BuzzerOperationModeTS800.ByteToValue(eepromByte), BuzzerOperationMode)
        Return value
    End Function

    Public Property InventoryActiveMode As ActiveMode

    Friend Shared Function InventoryActiveModeValid(activeMode As ActiveMode) As CheckValidResult
        Return InventoryActiveModeTS50.CheckIsValid(CByte(activeMode))
    End Function

    Friend Shared Function InventoryActiveModeToByte(activeMode As ActiveMode) As Byte
        Return InventoryActiveModeTS50.ValueToByte(CByte(activeMode))
    End Function

    Friend Shared Function ByteToInventoryActiveMode(eepromByte As Byte) As ActiveMode
        Return CType(InventoryActiveModeTS50.ByteToValue(eepromByte), ActiveMode)
    End Function

    Public Property Filter As HashSet(Of TagDataEncodeType)

    ''' <summary>
    ''' Converts each TagDataEncodeType to its byte before delegating to FilterTS50; both
    ''' collections are sets, so duplicates cannot arise, and a Nothing filter throws as soon as the
    ''' For Each starts.
    ''' </summary>
    Friend Shared Function FilterValid(filter As HashSet(Of TagDataEncodeType)) As CheckValidResult
        Dim byteHashSet As New HashSet(Of Byte)
        For Each encodeType As TagDataEncodeType In filter
            byteHashSet.Add(CByte(encodeType))
        Next
        Return FilterTS50.CheckIsValid(byteHashSet)
    End Function

    Friend Shared Function FilterToByte(filter As HashSet(Of TagDataEncodeType)) As Byte
        Dim byteHashSet As New HashSet(Of Byte)
        For Each encodeType As TagDataEncodeType In filter
            byteHashSet.Add(CByte(encodeType))
        Next
        Return FilterTS50.ValueToByte(byteHashSet)
    End Function

    ''' <summary>
    ''' Decodes the filter byte into a set of byte codes and casts each back to TagDataEncodeType;
    ''' CType does not check membership, so a code with no named member still becomes an enum value.
    ''' </summary>
    Friend Shared Function ByteToFilter(eepromByte As Byte) As HashSet(Of TagDataEncodeType)
        Dim byteHashSet As HashSet(Of Byte) = FilterTS50.ByteToValue(eepromByte)
        Dim filterHashSet As New HashSet(Of TagDataEncodeType)
        For Each encodeType As Byte In byteHashSet
            filterHashSet.Add(CType(encodeType, TagDataEncodeType))
        Next
        Return filterHashSet
    End Function

    ' Address1: 0x0C, [2:0]; Address2: 0x09, [2:0]
    Public Property BarcodeReadFormat As BarcodeType

    Friend Shared Function BarcodeReadFormatValid(barcodeReadFormat As BarcodeType) As CheckValidResult
        Return BarcodeReadFormatTS50.CheckIsValid(CByte(barcodeReadFormat))
    End Function

    ''' <summary>
    ''' The barcode format spans two addresses: the 0x0C encoder receives the current byte so that
    ''' its other bits survive, the 0x09 encoder builds the whole byte from the format alone, and
    ''' ByteToBarcodeType needs both bytes to rebuild the value.
    ''' </summary>
    Friend Shared Function BarcodeReadFormatToByte0x0C(barcodeType As BarcodeType, originalByteValue As Byte) As Byte
        Return BarcodeReadFormatTS50.ValueToByte0x0C(CByte(barcodeType), originalByteValue)
    End Function

    Friend Shared Function BarcodeReadFormatToByte0x09(barcodeType As BarcodeType) As Byte
        Return BarcodeReadFormatTS50.ValueToByte0x09(CByte(barcodeType))
    End Function

    Friend Shared Function ByteToBarcodeType(eepromByte0x0C As Byte, eepromByte0x09 As Byte) As BarcodeType
        Dim value As Byte = BarcodeReadFormatTS50.ByteToValue(eepromByte0x0C, eepromByte0x09)
        Return CType(value, BarcodeType)
    End Function

    ' Address 0x18
    Public Property TagMemorySelection As HashSet(Of MemoryBankSelection)

    Friend Shared Function TagMemorySelectionValid(tagMemorySelection As HashSet(Of MemoryBankSelection)) As CheckValidResult
        Dim byteHashSet As New HashSet(Of Byte)
        For Each selection As MemoryBankSelection In tagMemorySelection
            byteHashSet.Add(CByte(selection))
        Next
        Return TagMemorySelectionTS50.CheckIsValid(byteHashSet)
    End Function


    ''' <summary>
    ''' Takes the current byte at 0x18 because PostDataDelimiter is read from and written to the
    ''' same byte, so this write has to build on what is already there.
    ''' </summary>
    Friend Shared Function TagMemorySelectionToByte(tagMemorySelection As HashSet(Of MemoryBankSelection), originalByteValue As Byte) As Byte
        Dim byteHashSet As New HashSet(Of Byte)
        For Each selection As MemoryBankSelection In tagMemorySelection
            byteHashSet.Add(CByte(selection))
        Next
        Return TagMemorySelectionTS50.ValueToByte(byteHashSet, originalByteValue)
    End Function

    Friend Shared Function ByteToTagMemorySelection(eepromByte As Byte) As HashSet(Of MemoryBankSelection)
        Dim byteHashSet As HashSet(Of Byte) = TagMemorySelectionTS50.ByteToValue(eepromByte)
        Dim memoryBankHashSet As New HashSet(Of MemoryBankSelection)
        For Each selection As Byte In byteHashSet
            memoryBankHashSet.Add(CType(selection, MemoryBankSelection))
        Next
        Return memoryBankHashSet
    End Function

    Public Property SpecialDecodeSettings As SpecialDecodeSettings

    Private _Prefix As Byte()

    ''' <summary>
    ''' The getter returns the internal buffer itself, so editing the returned array changes the
    ''' setting. The setter zeroes all 16 bytes and then copies at most 16: a 3-byte value leaves
    ''' bytes 3-15 zero, a 20-byte value keeps only its first 16, and Nothing clears the prefix. The
    ''' buffer must already exist, which is why the constructor assigns _Prefix directly.
    ''' </summary>
    Public Property Prefix As Byte()
        Get
            Return _Prefix
        End Get
        Set(ByVal value As Byte())
            If value Is _Prefix Then Exit Property
            Array.Clear(_Prefix, 0, KeyboardPrefixMaxByteLength)
            If value IsNot Nothing Then
                Array.Copy(value, _Prefix, Min(value.Length, KeyboardPrefixMaxByteLength))
            End If
        End Set
    End Property

    Friend Shared Function PrefixValid(prefix As Byte()) As CheckValidResult
        Return PrefixTS100Series.CheckIsValid(prefix)
    End Function

    Friend Shared Function PrefixToBytes(prefix As Byte()) As Byte()
        Return PrefixTS100Series.ValueToByte(prefix)
    End Function

    Friend Shared Function BytesToPrefix(eepromByte As Byte()) As Byte()
        Return PrefixTS100Series.ByteToValue(eepromByte)
    End Function

    ' Address 0x110-0x11F
    Private _Suffix As Byte()

    ''' <summary>
    ''' Works like Prefix: the same 16-byte buffer is always zeroed and refilled with at most 16
    ''' bytes, taken from the 0x10 bytes at 0x110 when an image is decoded.
    ''' </summary>
    Public Property Suffix As Byte()
        Get
            Return _Suffix
        End Get
        Set(ByVal value As Byte())
            If value Is _Suffix Then Exit Property
            Array.Clear(_Suffix, 0, KeyboardSuffixMaxByteLength)
            If value IsNot Nothing Then
                Array.Copy(value, _Suffix, Min(value.Length, KeyboardSuffixMaxByteLength))
            End If
        End Set
    End Property

    Friend Shared Function SuffixValid(Suffix As Byte()) As CheckValidResult
        Return SuffixTS100Series.CheckIsValid(Suffix)
    End Function

    Friend Shared Function SuffixToBytes(Suffix As Byte()) As Byte()
        Return SuffixTS100Series.ValueToByte(Suffix)
    End Function

    Friend Shared Function BytesToSuffix(eepromByte As Byte()) As Byte()
        Return SuffixTS100Series.ByteToValue(eepromByte)
    End Function

    Public Property FieldSeparator As Byte

    Friend Shared Function FieldSeparatorValid(fieldSeparator As Byte) As CheckValidResult
        Return FieldSeparatorTS100Series.CheckIsValid(fieldSeparator)
    End Function

    Friend Shared Function FieldSeparatorToByte(fieldSeparator As Byte) As Byte
        Return FieldSeparatorTS100Series.ValueToByte(fieldSeparator)
    End Function

    Friend Shared Function ByteToFieldSeparator(eepromByte As Byte) As Byte
        Return FieldSeparatorTS100Series.ByteToValue(eepromByte)
    End Function

    Public Property PostDataDelimiter As Delimiter

    Friend Shared Function PostDataDelimiterValid(postDataDelimiter As Delimiter) As CheckValidResult
        Return PostDataDelimiterTS100Series.CheckIsValid(CByte(postDataDelimiter))
    End Function

    Friend Shared Function PostDataDelimiterToByte(postDataDelimiter As Delimiter, originalByteValue As Byte) As Byte
        Return PostDataDelimiterTS100Series.ValueToByte(CByte(postDataDelimiter), originalByteValue)
    End Function

    Friend Shared Function ByteToPostDataDelimiter(eepromByte As Byte) As Delimiter
        Dim value As Byte = PostDataDelimiterTS100Series.ByteToValue(eepromByte)
        Return CType(value, Delimiter)
    End Function

    ' Register Address: 0x0C[6:5] (2-bit, range: 0-3, default: 00)
    Public Property TagProtection As TagProtection

    Friend Shared Function TagProtectionValid(tagProtection As TagProtection) As CheckValidResult
        Return TagProtectionTS100Series.CheckIsValid(CByte(tagProtection))
    End Function

    Friend Shared Function TagProtectionToByte(tagProtection As TagProtection, originalByteValue As Byte) As Byte
        Return TagProtectionTS100Series.ValueToByte(CByte(tagProtection), originalByteValue)
    End Function

    Friend Shared Function ByteToTagProtection(eepromByte As Byte) As TagProtection
        Dim value As Byte = TagProtectionTS100Series.ByteToValue(eepromByte)
        Return CType(value, TagProtection)
    End Function

    ' 4-byte value
    Private _TagProtectionAccessPassword As Byte()

    ''' <summary>
    ''' Same fixed-buffer pattern with 4 bytes: Nothing gives four zeros, and a longer array keeps
    ''' only its first 4. The image routines in this class neither decode nor encode it, so
    ''' SetValueWithAnother copies it separately.
    ''' </summary>
    Public Property TagProtectionAccessPassword As Byte()
        Get
            Return _TagProtectionAccessPassword
        End Get
        Set(ByVal value As Byte())
            If value Is _TagProtectionAccessPassword Then Exit Property
            Array.Clear(_TagProtectionAccessPassword, 0, 4)
            If value IsNot Nothing Then
                Array.Copy(value, _TagProtectionAccessPassword, Min(value.Length, 4))
            End If
        End Set
    End Property

    Friend Shared Function TagProtectionAccessPasswordValid(password As Byte()) As CheckValidResult
        Return TagProtectionAccessPasswordTS100Series.CheckIsValid(password)
    End Function

    Friend Shared Function TagProtectionAccessPasswordToBytes(password As Byte()) As Byte()
        Return TagProtectionAccessPasswordTS100Series.ValueToByte(password)
    End Function

    Friend Shared Function BytesToTagProtectionAccessPassword(eepromByte As Byte()) As Byte()
        Return TagProtectionAccessPasswordTS100Series.ByteToValue(eepromByte)
    End Function

    ''' <summary>
    ''' Gives every property a default before any image is loaded; the prefix, suffix and password
    ''' buffers are created through their fields because their setters clear an existing array, and
    ''' Array.Clear throws on Nothing.
    ''' </summary>
    Friend Sub New(eepromLength As Integer)
        MyBase.New(eepromLength)
        ' default setting to TS-50 rfPower is 11 instead of 0
        RfPower = 11
        RfSensitivity = RfSensitivityLevel.LEVEL_6
        Me._Profile = New Profile()
        QValue = 4
        Session = TS50.Session.S0
        Target = TS50.Target.A
        RxDecode = RxDecodeType.Miller_4
        LinkFrequency = LinkFrequencyType.LF_256kHz
        DeviceId = 0
        BuzzerOperationMode = TS50.BuzzerOperationMode.[On]
        InventoryActiveMode = ActiveMode.READ
        Filter = New HashSet(Of TagDataEncodeType)({TagDataEncodeType.RAW_DATA})
        BarcodeReadFormat = BarcodeType.GTIN14
        TagMemorySelection = New HashSet(Of MemoryBankSelection)({MemoryBankSelection.EPC})
        SpecialDecodeSettings = New SpecialDecodeSettings()
        _Prefix = New Byte(KeyboardPrefixMaxByteLength - 1) {}
        _Suffix = New Byte(KeyboardSuffixMaxByteLength - 1) {}
        FieldSeparator = 44
        PostDataDelimiter = Delimiter.CrLf
        TagProtection = TS50.TagProtection.Disabled
        _TagProtectionAccessPassword = New Byte(3) {}
    End Sub

    ''' <summary>
    ''' Copies the incoming image into the base EEPROMBytes buffer and then decodes each property
    ''' from its address; Array.Copy throws if the array is longer than EEPROMBytes, and the array
    ''' must reach the suffix block at 0x110. Shared bytes are decoded more than once: 0x03 yields
    ''' Session and Target, 0x0C yields the barcode format and TagProtection, and 0x18 yields
    ''' TagMemorySelection and PostDataDelimiter.
    ''' </summary>
    Protected Overrides Sub SetAllPropertiesWithEEPROMBytes(eepromBytes As Byte())

        Array.Copy(eepromBytes, EEPROMBytes, eepromBytes.Length)

        RfPower = ByteToRfPower(eepromBytes(0))

        RfSensitivity = ByteToRfSensitivity(eepromBytes(1))

        Profile = BytesToProfile(eepromBytes.SubArray(&H1E, &HDC))

        QValue = ByteToQValue(eepromBytes(&H8))

        Me.Session = ByteToSession(eepromBytes(&H3))

        Me.Target = ByteToTarget(eepromBytes(&H3))

        RxDecode = ByteToRxDecode(eepromBytes(&H2))

        LinkFrequency = ByteToLinkFrequency(eepromBytes(&H4))

        ' 17 and 18 are decimal offsets, that is 0x11 and 0x12.
        DeviceId = ByteToDeviceId(eepromBytes(17))

        BuzzerOperationMode = ByteToBuzzerOperationMode(eepromBytes(&HA))

        InventoryActiveMode = ByteToInventoryActiveMode(eepromBytes(18))

        Filter = ByteToFilter(eepromBytes(&H17))

        BarcodeReadFormat = ByteToBarcodeType(eepromBytes(&HC), eepromBytes(&H9))
        TagMemorySelection = ByteToTagMemorySelection(eepromBytes(&H18))

        ' The prefix block starts at the base class's RegisterByteLength offset and the suffix
        ' block at 0x110, 16 bytes each; the property setters then copy them into the fixed
        ' buffers.
        Prefix = BytesToPrefix(eepromBytes.SubArray(RegisterByteLength, &H10))
        Suffix = BytesToSuffix(eepromBytes.SubArray(&H110, &H10))
        FieldSeparator = ByteToFieldSeparator(eepromBytes(&HB))
        PostDataDelimiter = ByteToPostDataDelimiter(eepromBytes(&H18))
        TagProtection = ByteToTagProtection(eepromBytes(&HC))

    End Sub

    ''' <summary>
    ''' Encodes each property into the caller's array in place; bytes it never assigns keep their
    ''' prior content. Order matters where addresses are shared: the Target write at 0x03 receives
    ''' the byte the Session write just produced, the TagProtection write at 0x0C follows the
    ''' barcode write, and the delimiter write at 0x18 follows the memory-selection write, so each
    ''' builds on the other's result.
    ''' </summary>
    Friend Overrides Sub WriteEEPROMBytesHereWithAllProperty(eepromBytes As Byte())

        eepromBytes(0) = RfPowerToByte(RfPower)

        eepromBytes(1) = RfSensitivityToByte(RfSensitivity)

        eepromBytes(8) = QValueToByte(QValue)

        eepromBytes(&H3) = SessionToByte(Me.Session, eepromBytes(&H3))

        eepromBytes(&H3) = TargetToByte(Me.Target, eepromBytes(&H3))

        eepromBytes(&H2) = RxDecodeToByte(RxDecode)

        eepromBytes(&H4) = LinkFrequencyToByte(LinkFrequency)

        eepromBytes(17) = DeviceIdToByte(DeviceId)

        eepromBytes(&HA) = BuzzerOperationModeToByte(Me.BuzzerOperationMode)
        eepromBytes(18) = InventoryActiveModeToByte(InventoryActiveMode)

        eepromBytes(&H17) = FilterToByte(Filter)
        eepromBytes(&HC) = BarcodeReadFormatToByte0x0C(BarcodeReadFormat, eepromBytes(&HC))
        eepromBytes(&H9) = BarcodeReadFormatToByte0x09(BarcodeReadFormat)

        'TS-50 data wedge but not console command, but cannot change the tag memory selection value if it is changed by command, so it need to consider original value
        eepromBytes(&H18) = TagMemorySelectionToByte(TagMemorySelection, eepromBytes(&H18))

        ' The encoded prefix is copied using its own length, so that length decides how many image
        ' bytes after RegisterByteLength change.
        Dim bytes As Byte() = PrefixToBytes(Prefix)
        Array.Copy(bytes, 0, eepromBytes, RegisterByteLength, bytes.Length)
        eepromBytes(&HC) = TagProtectionToByte(Me.TagProtection, eepromBytes(&HC))

        bytes = SuffixToBytes(Suffix)
        Array.Copy(bytes, 0, eepromBytes, &H110, bytes.Length)
        eepromBytes(&HB) = FieldSeparatorToByte(FieldSeparator)

        ' TS-50 data wedge but not console command, but cannot change the Post data delimiter value if it is changed by command, so it need to consider original value
        eepromBytes(&H18) = PostDataDelimiterToByte(PostDataDelimiter, eepromBytes(&H18))

    End Sub


    ''' <summary>
    ''' Copies another Settings through a byte round trip: the source encodes its properties into
    ''' the array taken from its EEPROMBytes, and this instance decodes that array with
    ''' SetAllPropertiesWithEEPROMBytesInternal. An argument that is not a Settings is ignored. The
    ''' access password is assigned afterwards because the image routines do not carry it; its
    ''' setter copies the bytes into this instance's own buffer.
    ''' </summary>
    Friend Overrides Sub SetValueWithAnother(anotherSettings As SettingsBase)
        If TypeOf anotherSettings Is Settings Then
            Dim sourceSettings As Settings = CType(anotherSettings, Settings)
            Dim bytes As Byte()
            bytes = sourceSettings.EEPROMBytes
            sourceSettings.WriteEEPROMBytesHereWithAllProperty(bytes)
            SetAllPropertiesWithEEPROMBytesInternal(bytes)
            TagProtectionAccessPassword = sourceSettings.TagProtectionAccessPassword
        End If
    End Sub

End Class
End Namespace
