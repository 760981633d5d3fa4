' Maps a fixed set of UHF reader setting names onto the register layout of a concrete device and
' reads and writes typed values through a shared DeviceDataSource. A derived class supplies an
' enum whose member names match UHFSettingsConstants and whose values are register offsets.
' Attributes on those members give each setting's byte length, limits, default, byte order, array
' stride, split addresses and value converter. Every typed access builds a short-lived
' UHFDeviceSetting that resolves the name to an offset by reflection and gathers those attributes.
' It then moves bytes to or from the data source, converting and range-checking on the way. The
' named properties at the end wrap those typed accessors, and a few combine several settings into
' one value.
Namespace CYTEREN.UHF
<DebuggerNonUserCode()> _
Public MustInherit Class UHFDeviceSettingsBase
    ''' <summary>
    ''' Same &amp;HFF used by the *_DEFAULT members of the enums further down.
    ''' </summary>
    Public Const DEFAULT_VALUE As Byte = &HFF

#Region "IniFile - Setting Data"
    ''' <summary>
    ''' Only the member names matter here: UHFDeviceSetting looks up the same name in the device
    ''' enum and uses that member's value as the register offset. A name the device enum lacks
    ''' resolves to offset -1, so reads give defaults or Nothing and writes are dropped.
    ''' </summary>
    Public Enum UHFSettingsConstants As Integer
        UNDEFINE = -1
        DEVICE_ADDRESS
        ACTIVE_MODE
        SECURITY_CODE
        TAG_EVENT_TYPE
        DEVICE_EVENT_MASK
        BAUDRATE
        OUTPUT_INTERFACE
        OUTPUT_WIEGAND_START_BIT
        OUTPUT_WIEGAND_BITS
        OUTPUT_EPC_HALF_BYTE_START
        OUTPUT_EPC_HALF_BYTE_LENGTH
        RF_POWER
        RF_SENSITIVITY
        TIME_TO_REMOVE
        REPEAT_INTERVAL
        HOPPING_DELAY_TIME

        GEN2_RX_DECODE
        GEN2_SESSION
        GEN2_LINK_FREQUENCY
        GEN2_TREXT
        GEN2_BEGIN_Q

        SCAN_ANTENNA_1To4_SEQUENCE
        SCAN_ANTENNA_5To8_SEQUENCE
        SCAN_TAG_MODE
        SCAN_TAG_TIMEOUT
        SCAN_TAG_DETECTABLE_TYPE

        UHF_FREQUENCY_PROFILE_ID
        UHF_NUMBER_OF_FREQUENCY
        UHF_FREQUENCY_LISTEN_TIME
        UHF_FREQUENCY_MAX_ALLOCATION
        UHF_FREQUENCY_IDLE
        UHF_FREQUENCY_RSSI
        UHF_FIRST_FREQUENCY

        TRIGGER_A_SOURCE
        TRIGGER_B_SOURCE
        DEVICE_SERIAL_NUMBER
        GPIO_CONFIGURES
    End Enum

#Region "IniFile - ValueConverter"
    ''' <summary>
    ''' Attribute a device enum member can carry to translate between the stored number (Original)
    ''' and the number callers see (Value). UHFDeviceSetting applies ToValue after every read and
    ''' ToOriginal before every write, and each width has its own overload so the typed accessors
    ''' can call the matching one.
    ''' </summary>
    Public MustInherit Class ValueConverterBase
        Inherits Attribute
        Public MustOverride Function ToValue(ByVal Original As Byte) As Byte
        Public MustOverride Function ToValue(ByVal Original As Integer) As Integer
        Public MustOverride Function ToValue(ByVal Original As Long) As Long
        Public MustOverride Function ToOriginal(ByVal Value As Byte) As Byte
        Public MustOverride Function ToOriginal(ByVal Value As Integer) As Integer
        Public MustOverride Function ToOriginal(ByVal Value As Long) As Long
    End Class
    ''' <summary>
    ''' Identity converter; UHFDeviceSetting falls back to one shared instance when a member carries
    ''' no converter, so the typed accessors never need a null check before converting.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Class BypassValueConverter
        Inherits ValueConverterBase
        Public Overrides Function ToOriginal(ByVal Value As Byte) As Byte
            Return Value
        End Function
        Public Overrides Function ToOriginal(ByVal Value As Integer) As Integer
            Return Value
        End Function
        Public Overrides Function ToOriginal(ByVal Value As Long) As Long
            Return Value
        End Function
        Public Overrides Function ToValue(ByVal Original As Byte) As Byte
            Return Original
        End Function
        Public Overrides Function ToValue(ByVal Original As Integer) As Integer
            Return Original
        End Function
        Public Overrides Function ToValue(ByVal Original As Long) As Long
            Return Original
        End Function
    End Class
    ''' <summary>
    ''' Treats a stored byte as a signed value in -128..127 for the Integer and Long overloads, and
    ''' maps negative values back into 0..255 when storing.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Class SByteConverter
        Inherits ValueConverterBase
        ''' <summary>
        ''' Byte.MaxValue \ 2 is 127, so 128..255 become negative: 200 gives -56, while 127 stays
        ''' 127.
        ''' </summary>
        Private Shared Function SByteToInteger(ByVal bValue As Byte) As Integer
            Dim iValue As Integer = bValue
            If iValue > Byte.MaxValue \ 2 Then
                iValue -= 256
            End If
            Return iValue
        End Function
        ''' <summary>
        ''' Inverse of SByteToInteger: -56 becomes 200, and the mask keeps only the low 8 bits of
        ''' anything larger, so 300 becomes 44.
        ''' </summary>
        Private Shared Function IntegerToSByte(ByVal iValue As Integer) As Byte
            If iValue < 0 Then iValue += 256
            Dim bValue As Byte
            Try
                bValue = CByte(iValue And Byte.MaxValue)
            Catch exp As Exception
                Debug.Print("IntegerToSByte - " & exp.ToString)
            End Try
            Return bValue
        End Function


        ''' <summary>
        ''' The round trip through SByteToInteger and the mask gives back the same byte, so the Byte
        ''' overload leaves values unchanged; a Byte cannot hold the signed form.
        ''' </summary>
        Public Overrides Function ToValue(ByVal Original As Byte) As Byte
            Return CByte(SByteToInteger(Original) And CInt(Byte.MaxValue))
        End Function
        ''' <summary>
        ''' CByte needs Original to be within 0..255; a negative or larger Integer raises an
        ''' overflow error before any sign conversion happens.
        ''' </summary>
        Public Overrides Function ToValue(ByVal Original As Integer) As Integer
            Return SByteToInteger(CByte(Original))
        End Function
        Public Overrides Function ToValue(ByVal Original As Long) As Long
            Return SByteToInteger(CByte(Original))
        End Function
        Public Overrides Function ToOriginal(ByVal Value As Byte) As Byte
            Return IntegerToSByte(Value)
        End Function
        Public Overrides Function ToOriginal(ByVal Value As Integer) As Integer
            Return IntegerToSByte(Value)
        End Function
        ''' <summary>
        ''' The Long is narrowed to Integer and then reduced to a byte by IntegerToSByte, so -1 is
        ''' stored as 255.
        ''' </summary>
        Public Overrides Function ToOriginal(ByVal Value As Long) As Long
            Return IntegerToSByte(CInt(Value And &HFFFFFFFF))
        End Function
    End Class
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("Value: {Value}, Original: {Original}, DisplayName: {DisplayName}")> _
    Public Class PairedValue
        Public ReadOnly DisplayName As String
        Public ReadOnly Original As Integer
        Public ReadOnly Value As Integer
        Public Sub New(ByVal iOriginal As Integer, _
                       ByVal iValue As Integer, _
                       ByVal szDisplayName As String)
            Me.DisplayName = szDisplayName
            Me.Original = iOriginal
            Me.Value = iValue
        End Sub
        Public Sub New(ByVal iOriginal As Integer, _
                       ByVal iValue As Integer)
            Me.New(iOriginal, iValue, Nothing)
        End Sub
        ''' <summary>
        ''' Falls back to the Value when no label was given, so a list shows "12" instead of an
        ''' empty entry.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim szDisplayName = Me.DisplayName
            If szDisplayName Is Nothing Then szDisplayName = Me.Value
            Return szDisplayName
        End Function
    End Class
    <DebuggerDisplay("Count: {Count}, Config: {Description}")> _
    Public Class PairedValueList
        Inherits List(Of PairedValue)
        ''' <summary>
        ''' Copies the entries into a new array, so changing the array leaves the list as it was; an
        ''' empty list gives Nothing rather than a zero-length array.
        ''' </summary>
        Public Shadows ReadOnly Property Item() As PairedValue()
            Get
                Dim vItems As PairedValue() = Nothing
                If Me.Count > 0 Then
                    ReDim vItems(0 To Me.Count - 1)
                    Me.CopyTo(vItems)
                End If
                Return vItems
            End Get
        End Property
        ''' <summary>
        ''' Each label is prefixed with a comma and Mid then drops the first character, so labels A
        ''' and B give "A,B"; an entry without a label adds an empty field.
        ''' </summary>
        Public ReadOnly Property Description()
            Get
                Dim szDescription As String = Nothing
                For iIndex As Integer = 0 To Me.Count - 1
                    With MyBase.Item(iIndex)
                        szDescription &= "," & .DisplayName
                    End With
                Next
                szDescription = Mid(szDescription, 2)
                Return szDescription
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Converter driven by an explicit table: numbers found in the table are translated, and any
    ''' other number passes through unchanged.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Class PairedValueConverter
        Inherits ValueConverterBase
        Public ReadOnly Items As PairedValueList
        ''' <summary>
        ''' Exchange sort by Value, ascending, done in place on the array passed in, so an array
        ''' handed to the ParamArray constructor is reordered as well. After construction Items(0)
        ''' holds the smallest Value, which is what Default returns.
        ''' </summary>
        Private Function SortItems(ByVal oItems As PairedValue()) As PairedValue()
            If Not oItems Is Nothing Then
                Dim oSwap As PairedValue
                Dim iNext As Integer
                For iIndex As Integer = 0 To oItems.Length - 2
                    For iNext = iIndex + 1 To oItems.Length - 1
                        If oItems(iIndex).Value > oItems(iNext).Value Then
                            oSwap = oItems(iIndex)
                            oItems(iIndex) = oItems(iNext)
                            oItems(iNext) = oSwap
                        End If
                    Next
                Next
            End If
            Return oItems
        End Function


        ''' <summary>
        ''' Called with separate arguments, a ParamArray is an array, possibly empty, so Items
        ''' becomes Nothing only when an explicit Nothing array is passed.
        ''' </summary>
        Public Sub New(ByVal ParamArray oItems As PairedValue())
            If Not oItems Is Nothing Then
                Me.Items = New PairedValueList
                Me.Items.AddRange(Me.SortItems(oItems))
            Else
                Me.Items = Nothing
            End If
        End Sub
        ''' <summary>
        ''' Parses text such as "3=12:Fast,4=20" split on szDelimiter. In each part the number
        ''' before '=' is stored as PairedValue.Original, the number after it as Value, and text
        ''' after ':' as DisplayName, so "3=12:Fast" gives Original 3, Value 12 and label Fast. Text
        ''' with no '=' anywhere leaves Items Nothing.
        ''' </summary>
        Public Sub New(ByVal szPairedValueList As String, _
                       ByVal szDelimiter As String)

            Dim oItems As PairedValue() = Nothing

            If Not szPairedValueList Is Nothing AndAlso InStr(szPairedValueList, "=") > 0 Then

                Dim vList As String() = Split(szPairedValueList, szDelimiter)
                ReDim oItems(0 To vList.Length - 1)
                Dim iValue As Integer
                Dim iOriginal As Integer
                Dim iIndex As Integer = 0
                Dim iPos As Integer
                Dim szItem As String
                Dim szDisplayName As String
                For Each szItem In vList
                    szDisplayName = Nothing
                    iOriginal = 0
                    iValue = 0
                    iPos = InStr(szItem, "=")
                    ' Parts without '=', or starting with '=', are skipped and fill no slot.
                    If iPos > 1 Then
                        ' A part whose numbers do not convert ends the parse; entries read before
                        ' it are kept and the rest of the text is ignored.
                        Try
                            iValue = CInt(Mid(szItem, 1, iPos - 1).Trim)
                            szItem = Mid(szItem, iPos + 1).Trim

                            iPos = InStr(szItem, ":")
                            If iPos > 0 Then
                                szDisplayName = Mid(szItem, iPos + 1).Trim
                                szItem = Mid(szItem, 1, iPos - 1).Trim
                            End If
                            iOriginal = CInt(szItem)
                        Catch ex As Exception
                            Exit For
                        End Try
                        oItems(iIndex) = New PairedValue(iValue, iOriginal, szDisplayName)
                        iIndex += 1
                    End If
                Next
                ' Shrinks the array to the slots actually filled; when none were, ReDim gives a
                ' zero-length array, so Items becomes an empty list rather than Nothing.
                If iIndex <> oItems.Length Then
                    ReDim Preserve oItems(0 To iIndex - 1)
                End If
            End If
            If Not oItems Is Nothing Then
                Me.Items = New PairedValueList
                Me.Items.AddRange(Me.SortItems(oItems))
            Else
                Me.Items = Nothing
            End If
        End Sub
        ''' <summary>
        ''' Comma-delimited form of the parsing constructor.
        ''' </summary>
        Public Sub New(ByVal szValueList As String)
            Me.New(szValueList, ",")
        End Sub

        ''' <summary>
        ''' The entry with the smallest Value after sorting, or Nothing when there is no table or it
        ''' is empty.
        ''' </summary>
        Public ReadOnly Property [Default]() As PairedValue
            Get
                Dim oValue As PairedValue = Nothing
                If Not Me.Items Is Nothing AndAlso Me.Items.Count > 0 Then
                    oValue = Me.Items(0)
                End If
                Return oValue
            End Get
        End Property
        ''' <summary>
        ''' Linear search that returns the first match in sorted order, so with duplicate Values the
        ''' entry sorted first wins; Nothing when absent.
        ''' </summary>
        Protected Function FindItemByValue(ByVal iValue As Integer) As PairedValue
            Dim oFind As PairedValue = Nothing
            Dim oItem As PairedValue

            If Not Me.Items Is Nothing AndAlso Me.Items.Count > 0 Then
                For Each oItem In Me.Items
                    If oItem.Value = iValue Then
                        oFind = oItem
                        Exit For
                    End If
                Next
            End If
            Return oFind
        End Function
        ''' <summary>
        ''' Same search by Original; duplicate Originals resolve to the entry with the smaller
        ''' Value.
        ''' </summary>
        Protected Function FindItemByOriginal(ByVal iOriginal As Integer) As PairedValue
            Dim oFind As PairedValue = Nothing
            Dim oItem As PairedValue
            If Not Me.Items Is Nothing AndAlso Me.Items.Count > 0 Then
                For Each oItem In Me.Items
                    If oItem.Original = iOriginal Then
                        oFind = oItem
                        Exit For
                    End If
                Next
            End If
            Return oFind
        End Function

        ''' <summary>
        ''' Goes through the Integer lookup and keeps the low 8 bits, so a table Original of 300 is
        ''' stored as 44.
        ''' </summary>
        Public Overrides Function ToOriginal(ByVal Value As Byte) As Byte
            Return CByte(Me.ToOriginal(CInt(Value)) And Byte.MaxValue)
        End Function
        ''' <summary>
        ''' Looks the caller's number up by Value and returns that entry's Original; a number
        ''' missing from the table is stored as given. With the row Original 3, Value 12, an input
        ''' of 12 stores 3 and 13 stores 13.
        ''' </summary>
        Public Overrides Function ToOriginal(ByVal Value As Integer) As Integer
            Dim iOriginal As Integer = Value
            Dim oValue As PairedValue = Me.FindItemByValue(Value)
            If Not oValue Is Nothing Then
                iOriginal = oValue.Original
            End If
            Return iOriginal
        End Function
        ''' <summary>
        ''' Unlike the Integer overload the result is masked to 8 bits, so a Long setting using this
        ''' converter stores only 0..255; the input must also fit an Integer for CInt.
        ''' </summary>
        Public Overrides Function ToOriginal(ByVal Value As Long) As Long
            Return Me.ToOriginal(CInt(Value)) And Byte.MaxValue
        End Function

        Public Overrides Function ToValue(ByVal Original As Byte) As Byte
            Return CByte(Me.ToValue(CInt(Original)) And Byte.MaxValue)
        End Function
        ''' <summary>
        ''' Reverse lookup: finds the stored number among the Originals and returns its Value,
        ''' passing unknown numbers through, so a stored 3 reads back as 12.
        ''' </summary>
        Public Overrides Function ToValue(ByVal Original As Integer) As Integer
            Dim iValue As Integer = Original
            Dim oValue As PairedValue = Me.FindItemByOriginal(Original)
            If Not oValue Is Nothing Then
                iValue = oValue.Value
            End If
            Return iValue
        End Function
        ''' <summary>
        ''' Masked to 8 bits like the Long ToOriginal.
        ''' </summary>
        Public Overrides Function ToValue(ByVal Original As Long) As Long
            Return Me.ToValue(CInt(Original)) And Byte.MaxValue
        End Function
    End Class

    ''' <summary>
    ''' Scales by a fixed step: storage holds a count of steps and callers see that count times
    ''' StepValue, so with step 10 a stored 5 reads as 50.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Class StepValueConverter
        Inherits ValueConverterBase
        Public ReadOnly StepValue As Integer
        ''' <summary>
        ''' A step of zero would make ToOriginal divide by zero, so it becomes 1, which turns this
        ''' converter into an identity.
        ''' </summary>
        Public Sub New(ByVal iStepValue As Integer)
            If iStepValue = 0 Then iStepValue = 1
            Me.StepValue = iStepValue
        End Sub
        ''' <summary>
        ''' Divides and rounds to the nearest stored step using Math.Round's default banker's
        ''' rounding: with step 10, 27 stores 3, 25 stores 2 and 35 stores 4.
        ''' </summary>
        Public Overrides Function ToOriginal(ByVal Value As Byte) As Byte
            Value = CByte(Math.Round(Value / StepValue))
            Return Value
        End Function
        Public Overrides Function ToOriginal(ByVal Value As Integer) As Integer
            Value = CInt(Math.Round(Value / StepValue))
            Return Value
        End Function
        Public Overrides Function ToOriginal(ByVal Value As Long) As Long
            Value = CLng(Math.Round(Value / StepValue))
            Return Value
        End Function

        ''' <summary>
        ''' Multiplies back, so with step 10 a stored 3 reads as 30; the product has to fit the
        ''' parameter type, which for the Byte overload means at most 255.
        ''' </summary>
        Public Overrides Function ToValue(ByVal Original As Byte) As Byte
            Original *= StepValue
            Return Original
        End Function
        Public Overrides Function ToValue(ByVal Original As Integer) As Integer
            Original *= StepValue
            Return Original
        End Function
        Public Overrides Function ToValue(ByVal Original As Long) As Long
            Original *= StepValue
            Return Original
        End Function
    End Class
#End Region
#Region "IniFile - Custom attribute of setting value"
    ''' <summary>
    ''' Attribute describing one setting's storage: byte length, default, the inclusive limits the
    ''' typed accessors check, a read-only flag and byte order.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Class SettingValueInfo
        Inherits Attribute
        Public ReadOnly Length As Integer
        Public ReadOnly DefaultValue As Long
        Public ReadOnly MaxValue As Long
        Public ReadOnly MinValue As Long
        Public ReadOnly IsBigEndian As Boolean
        Public ReadOnly IsReadOnly As Boolean
        Public Sub New(ByVal iLength As Integer, _
                       ByVal lDefaultValue As Long, _
                       ByVal lMinValue As Long, _
                       ByVal lMaxValue As Long, _
                       ByVal bIsReadOnly As Boolean, _
                       ByVal bIsBigEndian As Boolean)

            ' A length of 0 or 1 needs no byte swapping, so big-endian is switched off; negative
            ' lengths become 1, while 0 is kept and is what UHFDeviceSetting gives a setting the
            ' device does not define.
            If iLength <= 1 Then
                If iLength < 0 Then iLength = 1
                bIsBigEndian = False
            End If

            ' The default is clamped into the limits so an out-of-range read or write falls back
            ' to a value that itself passes the check: default 300 with limits 0..255 becomes 255.
            If lDefaultValue > lMaxValue Then
                lDefaultValue = lMaxValue
            ElseIf lDefaultValue < lMinValue Then
                lDefaultValue = lMinValue
            End If

            Me.Length = iLength
            Me.MaxValue = lMaxValue
            Me.MinValue = lMinValue
            Me.DefaultValue = lDefaultValue
            Me.IsBigEndian = bIsBigEndian
            Me.IsReadOnly = bIsReadOnly
        End Sub
        ''' <summary>
        ''' Writable and big-endian, with explicit limits and default.
        ''' </summary>
        Public Sub New(ByVal iLength As Integer, _
                       ByVal lDefaultValue As Long, _
                       ByVal lMinValue As Long, _
                       ByVal lMaxValue As Long)
            Me.New(iLength, lDefaultValue, _
                   lMinValue, lMaxValue, _
                   False, True)
        End Sub
        ''' <summary>
        ''' Length only: unlimited range, default -1, writable and big-endian, although big-endian
        ''' is dropped again when the length is 1 or less.
        ''' </summary>
        Public Sub New(ByVal iLength As Integer)
            Me.New(iLength, -1L, _
                   Long.MinValue, Long.MaxValue, _
                   False, True)
        End Sub
        ''' <summary>
        ''' As the length-only form, with the byte order chosen by the caller.
        ''' </summary>
        Public Sub New(ByVal iLength As Integer, _
                       ByVal bIsBigEndian As Boolean)
            Me.New(iLength, -1L, _
                   Long.MinValue, Long.MaxValue, _
                   False, bIsBigEndian)
        End Sub
    End Class
    ''' <summary>
    ''' Same storage description with IsReadOnly set and big-endian order.
    ''' </summary>
    Public Class SettingReadOnlyValueInfo
        Inherits SettingValueInfo
        Public Sub New(ByVal iLength As Integer, _
                       ByVal lDefaultValue As Long, _
                       ByVal lMinValue As Long, _
                       ByVal lMaxValue As Long)
            MyBase.New(iLength, lDefaultValue, _
                       lMinValue, lMaxValue, _
                       True, True)
        End Sub
        ''' <summary>
        ''' With only a length the minimum is 0, so the default of -1 is clamped up to 0.
        ''' </summary>
        Public Sub New(ByVal iLength As Integer)
            MyBase.New(iLength, -1L, _
                       0, Long.MaxValue, _
                       True, True)
        End Sub
    End Class
    ''' <summary>
    ''' Attribute for a setting whose bytes are split across several register blocks: the member's
    ''' own offset holds the first block and each listed address holds one more block of the same
    ''' length.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Class SettingMergeInfo
        Inherits Attribute
        Private ReadOnly MergeAddressList As List(Of Integer)
        Public Sub New(ByVal ParamArray iAddresses As Integer())
            If Not iAddresses Is Nothing Then
                MergeAddressList = New List(Of Integer)
                MergeAddressList.AddRange(iAddresses)
            Else
                MergeAddressList = Nothing
            End If
        End Sub
        ''' <summary>
        ''' Counts blocks including the member's own: two extra addresses give 3, while no addresses
        ''' give 0, and GetAddressList then returns Nothing so the setting is read as one block.
        ''' </summary>
        Public ReadOnly Property Count() As Integer
            Get
                Dim iCount As Integer
                If Not MergeAddressList Is Nothing Then
                    iCount = MergeAddressList.Count
                    If iCount > 0 Then
                        iCount += 1
                    End If
                End If
                Return iCount
            End Get
        End Property
        ''' <summary>
        ''' Turns absolute addresses into offsets from iBaseAddress, led by 0 for the base block.
        ''' With base 10 and addresses 20 and 30 the list is 0, 10, 20, and since the caller adds
        ''' the base back the blocks are read at 10, 20 and 30.
        ''' </summary>
        Public Function GetAddressList(ByVal iBaseAddress As Integer) As List(Of Integer)
            Dim vList As List(Of Integer) = Nothing
            If Not MergeAddressList Is Nothing AndAlso MergeAddressList.Count > 0 Then
                vList = New List(Of Integer)
                vList.Add(0)
                For Each iAddress As Integer In MergeAddressList
                    vList.Add(iAddress - iBaseAddress)
                Next
            End If
            Return vList
        End Function
    End Class
    ''' <summary>
    ''' Attribute for a setting repeated Count times; NextOffset is the distance between entries,
    ''' and any value below the setting's length means the entries are packed back to back.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Class SettingArrayInfo
        Inherits Attribute
        Public ReadOnly Count As Integer
        Public ReadOnly NextOffset As Integer
        Public Sub New(ByVal iCount As Integer)
            Me.Count = iCount
            Me.NextOffset = 0
        End Sub
        Public Sub New(ByVal iCount As Integer, _
                       ByVal iNextOffset As Integer)
            Me.Count = iCount
            Me.NextOffset = iNextOffset
        End Sub
    End Class
#End Region
#End Region
    Public Enum SessionConstants As Byte
        S0 = 0
        S1
        S2
        S3
        SL
    End Enum
    ''' <summary>
    ''' The two naming schemes share the values 0, 1 and 2, so A equals UnSel, B equals Sel, and the
    ''' two exchange members are equal.
    ''' </summary>
    Public Enum TargetConstants As Byte
        A = 0
        B = 1
        Exchange_A_B = 2
        UnSel = 0
        Sel = 1
        Exchange_UnSel_Sel = 2
    End Enum
    ''' <summary>
    ''' The _DEFAULT members use &amp;HFF, the same as DEFAULT_VALUE, which keeps them apart from
    ''' every numbered choice.
    ''' </summary>
    Public Enum RxDecodeConstants As Byte
        FM0 = 0
        Miller2 = &H1
        Miller2_DEFAULT = &HFF
        Miller4 = &H2
        Miller8 = &H3
    End Enum
    Public Enum LinkFrequencyConstants As Byte
        LF40KHZ = 0
        LF80KHZ = 3
        LF160KHZ = 6
        LF213K3HZ = 8
        LF256KHZ = 9
        LF256KHZ_DEFAULT = &HFF
        LF320KHZ = 12
        LF640KHZ = 15
    End Enum

    ''' <summary>
    ''' Persistent device information data source
    ''' </summary>
    Public ReadOnly DataSource As DeviceDataSource

    ''' <summary>
    ''' Enum whose member names match the setting names and whose values are register offsets; its
    ''' member attributes describe each setting.
    ''' </summary>
    Public ReadOnly DeviceSettingsType As Type
    ''' <summary>
    ''' Enum whose member names are looked up in DeviceSettingsType.
    ''' </summary>
    Public ReadOnly UHFSettingsType As Type

    ''' <summary>
    ''' Initial device settings
    ''' </summary>
    Protected Sub New(ByVal oDataSource As DeviceDataSource, _
                      ByVal oDeviceSettingsType As Type, _
                      ByVal oUHFSettingsType As Type)

        ' A missing data source is replaced by a fresh DeviceDataSource, so later accesses can
        ' rely on DataSource being set.
        Me.UHFSettingsType = oUHFSettingsType
        Me.DeviceSettingsType = oDeviceSettingsType

        If oDataSource Is Nothing Then oDataSource = New DeviceDataSource
        Me.DataSource = oDataSource
    End Sub
    Protected Sub New(ByVal oDataSource As DeviceDataSource, _
                      ByVal DeviceSettingsType As Type)
        ' Standard form, taking the setting names from UHFSettingsConstants.
        Me.New(oDataSource, DeviceSettingsType, GetType(UHFSettingsConstants))
    End Sub

    ''' <summary>
    ''' To take a snapshot of the object in order to determine
    ''' if the current state is modified since the time it is taken
    ''' </summary>
    Public Sub TakeSnapshot()
        ' Snapshot and change state live in DataSource, so settings objects built over the same
        ' data source see the same snapshot.
        Me.DataSource.TakeSnapshot()
    End Sub
    Public ReadOnly Property IsValueChanged() As Boolean
        Get
            Return Me.DataSource.IsValueChanged
        End Get
    End Property

    ''' <summary>
    ''' Convert string with hexadecimal data to array of bytes data
    ''' </summary>
    ''' <param name="szHex">hexadecimal string</param>
    ''' <returns>Bytes data</returns>
    <DebuggerNonUserCode()> _
    Protected Function HexToBytes(ByVal szHex As String) As Byte()
        ' Returns Nothing for Nothing input.
        Dim vData As Byte() = Nothing
        Dim iLength As Integer
        Dim iIndex As Integer, iOffset As Integer
        If Not szHex Is Nothing Then
            iLength = szHex.Length
            ' An odd-length string gets a leading 0 so digits pair from the right: "ABC" decodes
            ' as 0A BC.
            If (iLength And 1) = 1 Then szHex = "0" & szHex

            ' Hex digits encode to one byte per character, so the buffer is decoded in place: each
            ' pair is read at iIndex and iIndex+1 while the result goes to iOffset, which is half
            ' of iIndex and so never overtakes the reads.
            vData = System.Text.Encoding.Default.GetBytes(szHex)
            iLength = vData.Length
            Dim iByte As Integer
            Dim iData As Integer
            For iIndex = 0 To iLength - 1 Step 2
                iData = vData(iIndex)
                Select Case iData
                    Case Asc("0") To Asc("9")
                        iData -= Asc("0")
                    Case (Asc("A")) To Asc("F")
                        iData = iData - Asc("A") + 10
                    Case (Asc("a")) To Asc("f")
                        iData = iData - Asc("a") + 10
                    ' Decoding stops at the first character that is not a hex digit and keeps the
                    ' bytes already produced, so "12G4" yields just 12.
                    Case Else
                        Debug.WriteLine("modByte.HexToBytes() - Data:" & szHex & vbCrLf)
                        Exit For
                End Select

                iByte = vData(iIndex + 1)
                Select Case iByte
                    Case (Asc("0")) To Asc("9")
                        vData(iOffset) = CByte(iData << 4 Or (vData(iIndex + 1) - Asc("0")))
                    Case Asc("A") To Asc("F")
                        vData(iOffset) = CByte(iData << 4 Or (vData(iIndex + 1) - Asc("A") + 10))
                    Case Asc("a") To Asc("f")
                        vData(iOffset) = CByte(iData << 4 Or (vData(iIndex + 1) - Asc("a") + 10))
                    Case Else
                        Debug.WriteLine("modByte.HexToBytes() - Data:" & szHex & vbCrLf)
                        Exit For
                End Select
                iOffset += 1
            Next
            ' Nothing, rather than an empty array, when no byte was decoded; the SecurityCode
            ' setter then writes nothing.
            If iOffset > 0 Then
                ReDim Preserve vData(0 To iOffset - 1)
            Else
                vData = Nothing
            End If
        End If
        Return vData
    End Function

#Region "UHF Device Setting Information"
    ''' <summary>
    ''' Resolved view of one setting: offset, attributes and converter are gathered once in the
    ''' constructor, and every property then reads or writes DataSource directly, so an instance
    ''' keeps no setting values of its own.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Protected Class UHFDeviceSetting
        Public ReadOnly UHFDeviceSettings As UHFDeviceSettingsBase
        Public ReadOnly ValueInfo As SettingValueInfo
        Public ReadOnly SettingValue As Integer
        Public ReadOnly IsDefined As Boolean
        Private ReadOnly DataSource As DeviceDataSource
        Protected ReadOnly ArrayInfo As SettingArrayInfo
        Protected ReadOnly MergeInfo As SettingMergeInfo
        Protected ReadOnly ValueConverter As ValueConverterBase
        Private Shared m_oBypassValueConverter As New BypassValueConverter

        <DebuggerNonUserCode()> _
        Public Sub New(ByVal oUHFDeviceSettings As UHFDeviceSettingsBase, _
                       ByVal iValue As UHFSettingsConstants)
            Me.UHFDeviceSettings = oUHFDeviceSettings
            Me.DataSource = oUHFDeviceSettings.DataSource
            ' This offset is the base address for all reads and writes; it is -1 when the device
            ' enum lacks the name, and getArrayOffset passes that through as no storage.
            Me.SettingValue = Me.ToDeviceSettingValue(iValue)
            Dim oAttributes As New EnumCustomAttribute(oUHFDeviceSettings.DeviceSettingsType, Me.SettingValue)
            Me.IsDefined = oAttributes.IsDefined
            Dim oConverter As ValueConverterBase
            Dim oValueInfo As SettingValueInfo = oAttributes.GetCustomAttribute(Of SettingValueInfo)()
            ' A defined member without SettingValueInfo becomes a one-byte setting with no limits;
            ' an undefined one gets length 0.
            If oValueInfo Is Nothing Then
                If Me.IsDefined Then
                    oValueInfo = New SettingValueInfo(1)
                Else
                    oValueInfo = New SettingValueInfo(0)
                End If
            End If
            Me.ValueInfo = oValueInfo
            If Me.IsDefined Then
                Me.ArrayInfo = oAttributes.GetCustomAttribute(Of SettingArrayInfo)()
                Me.MergeInfo = oAttributes.GetCustomAttribute(Of SettingMergeInfo)()
                ' Attribute.GetCustomAttribute matches derived attribute types, so any
                ' ValueConverterBase subclass on the member is found here.
                oConverter = oAttributes.GetCustomAttribute(Of ValueConverterBase)()
            Else
                Me.ArrayInfo = Nothing
                Me.MergeInfo = Nothing
                oConverter = Nothing
            End If
            If oConverter Is Nothing Then oConverter = m_oBypassValueConverter
            Me.ValueConverter = oConverter
        End Sub

        ''' <summary>
        ''' Translates by name: the UHFSettingsConstants member's name is looked up in the device
        ''' enum and that member's numeric value is returned, so DEVICE_ADDRESS = 16 in the device
        ''' enum gives offset 16. A missing name or any failure yields -1.
        ''' </summary>
        Private Function ToDeviceSettingValue(ByVal iSetting As UHFSettingsConstants) As Integer
            Dim oType As Type
            Dim iValue As Integer = -1
            Try
                oType = Me.UHFDeviceSettings.DeviceSettingsType
                Dim szName As String = [Enum].GetName(Me.UHFDeviceSettings.UHFSettingsType, iSetting)
                If [Enum].IsDefined(oType, szName) Then iValue = CInt([Enum].Parse(oType, szName))
            Catch ex As Exception
            End Try
            Return iValue
        End Function

        ''' <summary>
        ''' Exposes the lookup table when the member's converter is table-based, for example to fill
        ''' a selection list; Nothing for any other converter.
        ''' </summary>
        Public ReadOnly Property PairedValues() As PairedValueList
            Get
                Dim oList As PairedValueList = Nothing
                If TypeOf Me.ValueConverter Is PairedValueConverter Then
                    With CType(Me.ValueConverter, PairedValueConverter)
                        oList = .Items
                    End With
                End If
                Return oList
            End Get
        End Property

        ''' <summary>
        ''' Address of entry Index. Index 0, a negative index or a non-array setting gives the base
        ''' offset, so every index on a non-array setting reaches the same single value. For arrays
        ''' the stride is NextOffset, or the length when NextOffset is smaller: base 40, length 4,
        ''' NextOffset 0 gives 48 for index 2, and NextOffset 6 gives 52. An index at or past Count
        ''' returns -1.
        ''' </summary>
        Private Function getArrayOffset(ByVal Index As Integer) As Integer
            Dim iOffset As Integer = Me.SettingValue
            If Index > 0 AndAlso Not Me.ArrayInfo Is Nothing Then
                With Me.ArrayInfo
                    If Index < .Count Then
                        Dim iLength As Integer = Me.ValueInfo.Length
                        If .NextOffset < iLength Then
                            iOffset += Index * iLength
                        Else
                            iOffset += Index * .NextOffset
                        End If
                    Else
                        iOffset = -1
                    End If
                End With
            End If
            Return iOffset
        End Function
        ''' <summary>
        ''' Relative block offsets for a split setting, or Nothing when the member is not split.
        ''' </summary>
        Private Function getMergeAddressList(ByVal iBaseAddress As Integer) As List(Of Integer)
            Dim vList As List(Of Integer)
            If Not Me.MergeInfo Is Nothing Then
                vList = Me.MergeInfo.GetAddressList(iBaseAddress)
            Else
                vList = Nothing
            End If
            Return vList
        End Function

        ''' <summary>
        ''' 0 for non-array settings, which lets FrequencyList tell a single shared value from a
        ''' per-index one.
        ''' </summary>
        Public ReadOnly Property SettingArrayCount() As Integer
            Get
                Dim iCount As Integer = 0
                If Not Me.ArrayInfo Is Nothing Then iCount = Me.ArrayInfo.Count
                Return iCount
            End Get
        End Property

        ''' <summary>
        ''' No fixed length: the getter returns exactly what storage holds, or Nothing when the
        ''' setting is absent.
        ''' </summary>
        Default Public Property Bytes(ByVal iIndex As Integer) As Byte()
            Get
                Return Me.Bytes(iIndex, 0)
            End Get
            Set(ByVal value As Byte())
                Me.Bytes(iIndex, 0) = value
            End Set
        End Property
        ''' <summary>
        ''' Joins the stored blocks of one entry, reverses them when IsBigEndian so the first byte
        ''' is the least significant, then, when iFixLength is positive, truncates or zero-pads to
        ''' that size. The typed accessors pass 2, 4 or 8, so BitConverter gets exactly that many
        ''' bytes, and an absent setting reads as all zeros before conversion and range checking.
        ''' </summary>
        Default Public Property Bytes(ByVal iIndex As Integer, _
                                      ByVal iFixLength As Integer) As Byte()
            Get
                Dim iOffset As Integer
                Dim vData As Byte() = Nothing
                iOffset = Me.getArrayOffset(iIndex)
                If iOffset <> -1 Then
                    Dim vAddressList As List(Of Integer) = Nothing
                    Dim iLength As Integer = Me.ValueInfo.Length
                    vAddressList = Me.getMergeAddressList(iOffset)
                    If Not vAddressList Is Nothing Then
                        Dim iTotal As Integer
                        Dim vPart As Byte()
                        Dim iSize As Integer, iPos As Integer
                        ' Each block adds Length bytes: a 2-byte setting split over three
                        ' addresses gives 6 bytes, base block first.
                        Dim iCount As Integer = vAddressList.Count
                        iTotal = iLength * iCount
                        ReDim vData(0 To iTotal - 1)
                        iPos = 0
                        For iItem As Integer = 0 To iCount - 1
                            iSize = iTotal - iPos
                            If iSize <= 0 Then Exit For
                            If iSize > iLength Then iSize = iLength
                            vPart = Me.DataSource.RegisterBytes(iOffset + vAddressList(iItem), iSize)
                            Array.Copy(vPart, 0, vData, iPos, iSize)
                            iPos += iSize
                            vPart = Nothing
                        Next
                    Else
                        vData = Me.DataSource.RegisterBytes(iOffset, iLength)
                    End If
                    ' The whole joined buffer is reversed, not each block, so for a big-endian
                    ' split setting the bytes of the last block come first.
                    If Not vData Is Nothing AndAlso Me.ValueInfo.IsBigEndian Then Array.Reverse(vData)
                End If
                If iFixLength > 0 Then
                    If Not vData Is Nothing Then
                        ' ReDim Preserve keeps the leading bytes, which after any reversal are the
                        ' least significant, so a 4-byte value fitted to 2 keeps its low half and
                        ' one fitted to 8 gains zero high bytes.
                        If vData.Length <> iFixLength Then ReDim Preserve vData(0 To iFixLength - 1)
                    Else
                        ReDim vData(0 To iFixLength - 1)
                    End If
                End If
                Return vData
            End Get
            Set(ByVal value As Byte())
                ' Writes are dropped when value is Nothing or the entry is absent. The input is
                ' fitted to Length times the block count, so an Integer written to a 1-byte
                ' setting keeps only its first byte (the low byte on a little-endian machine) and
                ' a short input is zero-padded.
                Dim vAddressList As List(Of Integer) = Nothing
                Dim iOffset As Integer = Me.getArrayOffset(iIndex)
                If Not value Is Nothing AndAlso iOffset <> -1 Then
                    Dim iLength As Integer = Me.ValueInfo.Length
                    Dim iCount As Integer
                    Dim iTotal As Integer = iLength
                    vAddressList = Me.getMergeAddressList(iOffset)
                    iCount = 0
                    If Not vAddressList Is Nothing Then
                        iCount = vAddressList.Count
                        If iCount > 0 Then iTotal = iLength * iCount
                    End If
                    ' The Clone keeps the Array.Reverse below from changing the caller's array;
                    ' the ReDim Preserve branch already works on a new array.
                    If value.Length <> iTotal Then ReDim Preserve value(0 To iTotal - 1) Else value = CType(value.Clone(), Byte())
                    ' Puts the most significant byte first for big-endian storage: 258 as
                    ' little-endian 02 01 00 00 is stored as 00 01 02 if its length is 3, or 00 00
                    ' 01 02 if 4.
                    If Me.ValueInfo.IsBigEndian Then Array.Reverse(value)
                    If Not vAddressList Is Nothing Then
                        Dim vPart As Byte()
                        Dim iSize As Integer
                        Dim iPos As Integer = 0
                        ' Splits the buffer into Length-sized blocks in the same order the getter
                        ' joins them.
                        For iItem As Integer = 0 To iCount - 1
                            iSize = value.Length - iPos
                            If iSize <= 0 Then Exit For
                            If iSize > iLength Then iSize = iLength
                            ReDim vPart(0 To iSize - 1)
                            Array.Copy(value, iPos, vPart, 0, iSize)
                            Me.DataSource.RegisterBytes(iOffset + vAddressList(iItem), iLength) = vPart
                            iPos += iSize
                            vPart = Nothing
                        Next
                    Else
                        Me.DataSource.RegisterBytes(iOffset, iLength) = value
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Reads only the byte at the entry's address, ignoring Length, split blocks and byte
        ''' order. The raw byte is converted, then checked against the limits, and an out-of-range
        ''' result becomes the low byte of DefaultValue, so a default of -1 reads as 255. An absent
        ''' entry starts from 0 and still passes through the converter and the check.
        ''' </summary>
        Public Property [Byte](ByVal iIndex As Integer) As Byte
            Get
                Dim bValue As Byte = 0
                Dim iOffset As Integer = Me.getArrayOffset(iIndex)
                If iOffset <> -1 Then bValue = Me.DataSource.RegisterByte(iOffset)
                bValue = Me.ValueConverter.ToValue(bValue)
                With Me.ValueInfo
                    If bValue < .MinValue OrElse bValue > .MaxValue Then bValue = CByte(.DefaultValue And &HFFL)
                End With
                Return bValue
            End Get
            Set(ByVal value As Byte)
                Dim iOffset As Integer = Me.getArrayOffset(iIndex)
                If iOffset <> -1 Then
                    With Me.ValueInfo
                        ' Limits are checked on the caller's number before conversion, just as the
                        ' getter checks after converting, so both directions judge the
                        ' caller-facing value.
                        If value < .MinValue OrElse value > .MaxValue Then value = CByte(.DefaultValue And &HFFL)
                    End With
                    value = Me.ValueConverter.ToOriginal(value)
                    Me.DataSource.RegisterByte(iOffset) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Two bytes from Bytes, read in machine order by BitConverter, converted through the
        ''' Integer overload and checked. The fallback sign-extends the low 16 bits of DefaultValue:
        ''' 40000 is 9C40 hex and becomes -25536, while -1 stays -1.
        ''' </summary>
        Public Property [Short](ByVal iIndex As Integer) As Short
            Get
                Dim vData As Byte() = Me.Bytes(iIndex, 2)
                Dim iValue As Short = BitConverter.ToInt16(vData, 0)
                iValue = CShort(Me.ValueConverter.ToValue(CInt(iValue)))
                With Me.ValueInfo
                    If iValue < .MinValue OrElse iValue > .MaxValue Then iValue = CShort(((.DefaultValue And &HFFFFL) Xor &H8000L) - &H8000L)
                End With
                Return iValue
            End Get
            Set(ByVal value As Short)
                Dim vData As Byte()
                With Me.ValueInfo
                    If value < .MinValue OrElse value > .MaxValue Then value = CShort(((.DefaultValue And &HFFFFL) Xor &H8000L) - &H8000L)
                End With
                value = CShort(Me.ValueConverter.ToOriginal(CInt(value)))
                vData = BitConverter.GetBytes(value)
                ' Bytes then fits these two bytes to the setting's own length and block count.
                Me.Bytes(iIndex, vData.Length) = vData
            End Set
        End Property

        ''' <summary>
        ''' Same pattern with 32 bits; the XOR and subtraction sign-extend the low 32 bits of
        ''' DefaultValue, so 4294967295 becomes -1 and 100 stays 100.
        ''' </summary>
        Public Property [Integer](ByVal iIndex As Integer) As Integer
            Get
                Dim vData As Byte() = Me.Bytes(iIndex, 4)
                Dim iValue As Integer = BitConverter.ToInt32(vData, 0)
                iValue = Me.ValueConverter.ToValue(iValue)
                With Me.ValueInfo
                    If iValue < .MinValue OrElse iValue > .MaxValue Then iValue = CInt(((.DefaultValue And &HFFFFFFFFL) Xor &H80000000L) - &H80000000L)
                End With
                Return iValue
            End Get
            Set(ByVal value As Integer)
                Dim vData As Byte()
                With Me.ValueInfo
                    If value < .MinValue OrElse value > .MaxValue Then value = CInt(((.DefaultValue And &HFFFFFFFFL) Xor &H80000000L) - &H80000000L)
                End With
                value = Me.ValueConverter.ToOriginal(value)
                vData = BitConverter.GetBytes(value)
                Me.Bytes(iIndex, vData.Length) = vData
            End Set
        End Property

        ''' <summary>
        ''' Eight bytes with no narrowing, so DefaultValue is used as it stands; a shorter setting
        ''' is zero-padded to 8 bytes before conversion.
        ''' </summary>
        Public Property [Long](ByVal iIndex As Integer) As Long
            Get
                Dim vData As Byte() = Me.Bytes(iIndex, 8)
                Dim lValue As Long = BitConverter.ToInt64(vData, 0)
                lValue = Me.ValueConverter.ToValue(lValue)
                With Me.ValueInfo
                    If lValue < .MinValue OrElse lValue > .MaxValue Then lValue = .DefaultValue
                End With
                Return lValue
            End Get
            Set(ByVal value As Long)
                Dim vData As Byte()
                With Me.ValueInfo
                    If value < .MinValue OrElse value > .MaxValue Then value = .DefaultValue
                End With
                value = Me.ValueConverter.ToOriginal(value)
                vData = BitConverter.GetBytes(value)
                Me.Bytes(iIndex, vData.Length) = vData
            End Set
        End Property

        ''' <summary>
        ''' Finds the enum field whose value equals iValue so its attributes can be read; when the
        ''' value is not defined no field is kept and every lookup returns Nothing.
        ''' </summary>
        <DebuggerNonUserCode()> _
        Private Class EnumCustomAttribute
            Public ReadOnly IsDefined As Boolean
            Private ReadOnly m_oField As Reflection.FieldInfo
            Public Sub New(ByVal oEnumType As Type, ByVal iValue As Integer)
                Dim oField As Reflection.FieldInfo = Nothing
                Me.IsDefined = [Enum].IsDefined(oEnumType, iValue)
                If Me.IsDefined Then
                    Dim szName As String = [Enum].GetName(oEnumType, iValue)
                    If Not szName Is Nothing Then oField = oEnumType.GetField(szName)
                End If
                Me.m_oField = oField
            End Sub
            ''' <summary>
            ''' Attribute.GetCustomAttribute raises AmbiguousMatchException when the field carries
            ''' more than one attribute of the requested type, so each member may carry at most one
            ''' of each kind, including one converter.
            ''' </summary>
            Public Function GetCustomAttribute(Of AttributeType)() As AttributeType
                Dim oAttribute As AttributeType
                oAttribute = Nothing
                If Not Me.m_oField Is Nothing Then
                    Dim oValue As Object = Attribute.GetCustomAttribute(Me.m_oField, GetType(AttributeType))
                    If Not oValue Is Nothing Then oAttribute = CType(oValue, AttributeType)
                End If
                Return oAttribute
            End Function
        End Class
    End Class

    Protected Function GetDeviceSetting(ByVal iSetting As UHFSettingsConstants) As UHFDeviceSetting
        ' A fresh UHFDeviceSetting, with its reflection lookups, is built on every call and
        ' nothing is cached, so each access reflects the current DataSource contents.
        Return New UHFDeviceSetting(Me, iSetting)
    End Function
    ''' <summary>
    ''' Default property: Me(setting) gives the number of array entries, 0 for a non-array or
    ''' undefined setting; FrequencyList uses this form.
    ''' </summary>
    Default Public ReadOnly Property SettingArrayCount(ByVal iSetting As UHFSettingsConstants) As Integer
        Get
            Return Me.GetDeviceSetting(iSetting).SettingArrayCount
        End Get
    End Property

    ''' <summary>
    ''' Raw bytes of the first entry, with no converter or limits applied.
    ''' </summary>
    Public Property SettingBytes(ByVal iSetting As UHFSettingsConstants) As Byte()
        Get
            Return Me.GetDeviceSetting(iSetting).Bytes(0)
        End Get
        Set(ByVal Value As Byte())
            Me.GetDeviceSetting(iSetting).Bytes(0) = Value
        End Set
    End Property
    Public Property SettingBytes(ByVal iSetting As UHFSettingsConstants, ByVal iIndex As Integer) As Byte()
        Get
            Return Me.GetDeviceSetting(iSetting).Bytes(iIndex)
        End Get
        Set(ByVal Value As Byte())
            Me.GetDeviceSetting(iSetting).Bytes(iIndex) = Value
        End Set
    End Property

    ''' <summary>
    ''' First-entry byte, converted and range-checked as in UHFDeviceSetting.Byte.
    ''' </summary>
    Public Property SettingByte(ByVal iSetting As UHFSettingsConstants) As Byte
        Get
            Return Me.GetDeviceSetting(iSetting).Byte(0)
        End Get
        Set(ByVal Value As Byte)
            Me.GetDeviceSetting(iSetting).Byte(0) = Value

        End Set
    End Property
    Public Property SettingByte(ByVal iSetting As UHFSettingsConstants, _
                                ByVal iIndex As Integer) As Byte
        Get
            Return Me.GetDeviceSetting(iSetting).Byte(iIndex)
        End Get
        Set(ByVal Value As Byte)
            Me.GetDeviceSetting(iSetting).Byte(iIndex) = Value
        End Set
    End Property

    Public Property SettingShort(ByVal iSetting As UHFSettingsConstants) As Short
        Get
            Return Me.GetDeviceSetting(iSetting).Short(0)
        End Get
        Set(ByVal Value As Short)
            Me.GetDeviceSetting(iSetting).Short(0) = Value
        End Set
    End Property
    Public Property SettingShort(ByVal iSetting As UHFSettingsConstants, _
                                 ByVal iIndex As Integer) As Short
        Get
            Return Me.GetDeviceSetting(iSetting).Short(iIndex)
        End Get
        Set(ByVal Value As Short)
            Me.GetDeviceSetting(iSetting).Short(iIndex) = Value
        End Set
    End Property

    Public Property SettingInteger(ByVal iSetting As UHFSettingsConstants) As Integer
        Get
            Return Me.GetDeviceSetting(iSetting).Integer(0)
        End Get
        Set(ByVal Value As Integer)
            Me.GetDeviceSetting(iSetting).Integer(0) = Value
        End Set
    End Property
    Public Property SettingInteger(ByVal iSetting As UHFSettingsConstants, _
                                   ByVal iIndex As Integer) As Integer
        Get
            Return Me.GetDeviceSetting(iSetting).Integer(iIndex)
        End Get
        Set(ByVal Value As Integer)
            Me.GetDeviceSetting(iSetting).Integer(iIndex) = Value
        End Set
    End Property

    Public Property SettingLong(ByVal iSetting As UHFSettingsConstants) As Long
        Get
            Return Me.GetDeviceSetting(iSetting).Long(0)
        End Get
        Set(ByVal Value As Long)
            Me.GetDeviceSetting(iSetting).Long(0) = Value
        End Set
    End Property
    Public Property SettingLong(ByVal iSetting As UHFSettingsConstants, _
                                ByVal iIndex As Integer) As Long
        Get
            Return Me.GetDeviceSetting(iSetting).Long(iIndex)
        End Get
        Set(ByVal Value As Long)
            Me.GetDeviceSetting(iSetting).Long(iIndex) = Value
        End Set
    End Property
#End Region
#Region "UHF Device Setting Properties"
    ''' <summary>
    ''' Each named Integer property reads and writes through SettingInteger, so the device enum's
    ''' length, limits, byte order and converter for that name decide the stored form; a name the
    ''' device lacks reads as 0 after conversion and range checking, and writes to it are dropped.
    ''' </summary>
    Public Overridable Property Baudrate() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.BAUDRATE)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.BAUDRATE) = Value
        End Set
    End Property
    Public Overridable Property DeviceAddress() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.DEVICE_ADDRESS)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.DEVICE_ADDRESS) = Value
        End Set
    End Property
    Public Overridable Property TagEventType() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.TAG_EVENT_TYPE)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.TAG_EVENT_TYPE) = Value
        End Set
    End Property
    Public Overridable Property ActiveMode() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.ACTIVE_MODE)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.ACTIVE_MODE) = Value
        End Set
    End Property

    Public Overridable Property RFPower() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.RF_POWER)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.RF_POWER) = Value
        End Set
    End Property
    Public Overridable Property RFSensitivity() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.RF_SENSITIVITY)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.RF_SENSITIVITY) = Value
        End Set
    End Property

    Public Overridable Property FrequencyList() As UHFFrequencyList
        Get
            ' Builds the list from the profile and timing settings plus one entry per stored
            ' frequency.
            Dim oFreqList As New UHFFrequencyList(CType(Me.FrequencyProfileID, UHFFrequencyList.FrequencyProfileIDConstants), _
                                                  Me.FrequencyListeningTime, _
                                                  Me.FrequencyMaxAllocationTime, _
                                                  Me.FrequencyIdleTime)

            Dim iNumberOfFrequency As Integer = Me.NumberOfFrequency
            ' Me(...) is the default SettingArrayCount property, so these two lines read array
            ' sizes, not values.
            Dim iTotalFrequency As Integer = Me(UHFSettingsConstants.UHF_FIRST_FREQUENCY)
            Dim iRSSICount As Integer = Me(UHFSettingsConstants.UHF_FREQUENCY_RSSI)

            Dim iIndex As Integer
            Dim iFrequency As Integer
            Dim iRSSIThreshHold As Integer
            ' The entry count is NumberOfFrequency capped by the UHF_FIRST_FREQUENCY array size,
            ' so a non-array frequency setting yields an empty list.
            If iNumberOfFrequency > iTotalFrequency Then iNumberOfFrequency = iTotalFrequency

            ' When UHF_FREQUENCY_RSSI is not an array, one threshold is read once and shared by
            ' every entry; otherwise each entry reads its own.
            If (iRSSICount = 0) Then iRSSIThreshHold = Me.SettingInteger(UHFSettingsConstants.UHF_FREQUENCY_RSSI)
            For iIndex = 0 To iNumberOfFrequency - 1
                iFrequency = Me.SettingInteger(UHFSettingsConstants.UHF_FIRST_FREQUENCY, iIndex)
                If iRSSICount > 0 Then iRSSIThreshHold = Me.SettingInteger(UHFSettingsConstants.UHF_FREQUENCY_RSSI, iIndex)
                ' Stored frequencies are thousandths of a MHz: 902750 becomes 902.75.
                oFreqList.Add(New UHFFrequency(iFrequency / 1000.0R, iRSSIThreshHold))
            Next
            Return oFreqList
        End Get
        Set(ByVal oFreqList As UHFFrequencyList)
            ' Profile and timings are written first, then the count capped to the array size;
            ' entries past that size are not written.
            Dim iTotalFrequency As Integer = Me(UHFSettingsConstants.UHF_FIRST_FREQUENCY)
            ' This variable holds the RSSI array size, not a threshold; an entry's threshold is
            ' written only while its index does not exceed that size, so with a non-array RSSI
            ' setting only the first entry's threshold is stored, at the single RSSI location.
            Dim iRSSIThreshHold As Integer = Me(UHFSettingsConstants.UHF_FREQUENCY_RSSI)
            Dim iNumberOfFrequency = oFreqList.Count

            Dim iIndex As Integer
            If iNumberOfFrequency > iTotalFrequency Then iNumberOfFrequency = iTotalFrequency
            Me.FrequencyProfileID = oFreqList.ProfileID
            Me.FrequencyListeningTime = oFreqList.ListeningTime
            Me.FrequencyMaxAllocationTime = oFreqList.MaxAllocationTime
            Me.FrequencyIdleTime = oFreqList.IdleTime
            Me.NumberOfFrequency = iNumberOfFrequency
            If iNumberOfFrequency > 0 Then
                For iIndex = 0 To iNumberOfFrequency - 1
                    With oFreqList.Item(iIndex)
                        ' Rounded to thousandths of a MHz: 902.75 stores 902750.
                        Me.SettingInteger(UHFSettingsConstants.UHF_FIRST_FREQUENCY, iIndex) = CInt(Math.Round(.FrequencyMHz * 1000))
                        If iIndex <= iRSSIThreshHold Then
                            Me.SettingInteger(UHFSettingsConstants.UHF_FREQUENCY_RSSI, iIndex) = .RSSIThreshHold
                        End If
                    End With
                Next
            End If
        End Set
    End Property
    Public Overridable Property FrequencyProfileID() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.UHF_FREQUENCY_PROFILE_ID)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.UHF_FREQUENCY_PROFILE_ID) = Value
        End Set
    End Property
    Public Overridable Property FrequencyIdleTime() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.UHF_FREQUENCY_IDLE)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.UHF_FREQUENCY_IDLE) = Value
        End Set
    End Property
    Public Overridable Property FrequencyListeningTime() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.UHF_FREQUENCY_LISTEN_TIME)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.UHF_FREQUENCY_LISTEN_TIME) = Value
        End Set
    End Property
    Public Overridable Property FrequencyMaxAllocationTime() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.UHF_FREQUENCY_MAX_ALLOCATION)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.UHF_FREQUENCY_MAX_ALLOCATION) = Value
        End Set
    End Property
    Public Overridable Property NumberOfFrequency() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.UHF_NUMBER_OF_FREQUENCY)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.UHF_NUMBER_OF_FREQUENCY) = Value
        End Set
    End Property

    Public Overridable Property GEN2BeginQ() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.GEN2_BEGIN_Q)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.GEN2_BEGIN_Q) = Value
        End Set
    End Property
    Public Overridable Property GEN2LinkFrequency() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.GEN2_LINK_FREQUENCY)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.GEN2_LINK_FREQUENCY) = Value
        End Set
    End Property
    Public Overridable Property GEN2RxDecode() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.GEN2_RX_DECODE)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.GEN2_RX_DECODE) = Value
        End Set
    End Property
    Public Overridable Property GEN2Session() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.GEN2_SESSION)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.GEN2_SESSION) = Value
        End Set
    End Property
    Public Overridable Property GEN2Trext() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.GEN2_TREXT)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.GEN2_TREXT) = Value
        End Set
    End Property

    Public Overridable Property ScanTagMode() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.SCAN_TAG_MODE)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.SCAN_TAG_MODE) = Value
        End Set
    End Property
    Public Overridable Property ScanTagTimeout() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.SCAN_TAG_TIMEOUT)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.SCAN_TAG_TIMEOUT) = Value
        End Set
    End Property
    Public Overridable Property ScanTagDetectableType() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.SCAN_TAG_DETECTABLE_TYPE)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.SCAN_TAG_DETECTABLE_TYPE) = Value
        End Set
    End Property
    Public Overridable Property SecurityCode() As Byte()
        Get
            ' Raw stored bytes; writes are fitted to the setting's Length and block count by
            ' Bytes.
            Return Me.SettingBytes(UHFSettingsConstants.SECURITY_CODE)
        End Get
        Set(ByVal Value As Byte())
            Me.SettingBytes(UHFSettingsConstants.SECURITY_CODE) = Value
        End Set
    End Property
    ''' <summary>
    ''' Hex text without separators in upper case: bytes 0A BC give "0ABC". The setter parses with
    ''' HexToBytes, so text with a bad character writes only the digits before it, and text with no
    ''' valid pair writes nothing.
    ''' </summary>
    Public Overridable Property SecurityCodeHex() As String
        Get
            Dim szCode As String = Nothing
            Dim vCode As Byte() = Me.SecurityCode
            If Not vCode Is Nothing Then
                szCode = BitConverter.ToString(vCode).Replace("-", "")
            End If
            Return szCode
        End Get
        Set(ByVal Value As String)
            Me.SecurityCode = Me.HexToBytes(Value)
        End Set
    End Property
    ''' <summary>
    ''' Text form in the platform's default encoding both ways; setting Nothing passes Nothing to
    ''' SecurityCode, which leaves storage unchanged.
    ''' </summary>
    Public Overridable Property SecurityCodeText() As String
        Get
            Dim szCode As String = Nothing
            Dim vCode As Byte() = Me.SecurityCode
            If Not vCode Is Nothing Then
                szCode = System.Text.Encoding.Default.GetString(vCode)
            End If
            Return szCode
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                Me.SecurityCode = Nothing
            Else
                Me.SecurityCode = System.Text.Encoding.Default.GetBytes(Value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Read through the Long accessor, so the converter and limits for DEVICE_SERIAL_NUMBER apply.
    ''' </summary>
    Public Overridable Property SerialNumber() As Long
        Get
            Return Me.SettingLong(UHFSettingsConstants.DEVICE_SERIAL_NUMBER)
        End Get
        Set(ByVal Value As Long)
            Me.SettingLong(UHFSettingsConstants.DEVICE_SERIAL_NUMBER) = Value
        End Set
    End Property

    Public Overridable Property ScanAntennas() As Byte()
        Get
            ' Each stored byte holds two antenna numbers, high nibble first, and the 1To4 bytes
            ' come before the 5To8 bytes: stored 12 34 and 56 78 give 1,2,3,4,5,6,7,8. A missing
            ' setting is skipped, and Nothing is returned when both are missing.
            Dim vAntenna As Byte() = Nothing
            Dim vSetting As UHFSettingsConstants() = New UHFSettingsConstants() _
            {UHFSettingsConstants.SCAN_ANTENNA_1To4_SEQUENCE, _
            UHFSettingsConstants.SCAN_ANTENNA_5To8_SEQUENCE}
            Dim vData As Byte()
            Dim iOffset As Integer = 0
            For iIndex As Integer = 0 To 1
                vData = Me.SettingBytes(vSetting(iIndex))
                If Not vData Is Nothing Then
                    ' Grows the result by two slots per byte just read, keeping the entries
                    ' already filled.
                    ReDim Preserve vAntenna(iOffset + (vData.Length << 1) - 1)
                    For iPos As Integer = 0 To vData.Length - 1
                        vAntenna(iOffset) = CByte((vData(iPos) >> 4) And &HF)
                        iOffset += 1
                        vAntenna(iOffset) = CByte(vData(iPos) And &HF)
                        iOffset += 1
                    Next
                    vData = Nothing
                End If
            Next
            Return vAntenna
        End Get
        Set(ByVal value As Byte())
            ' Places the numbers back in the same nibble order, one setting at a time, reading
            ' each setting first so nibbles beyond the end of value keep their stored contents:
            ' 5,6,7 over stored 12 34 gives 56 74. Only the low 4 bits of each number are kept,
            ' and a missing first setting stops the write altogether.
            If Not value Is Nothing AndAlso value.Length > 0 Then
                Dim vSetting As UHFSettingsConstants() = New UHFSettingsConstants() _
                {UHFSettingsConstants.SCAN_ANTENNA_1To4_SEQUENCE, _
                UHFSettingsConstants.SCAN_ANTENNA_5To8_SEQUENCE}
                Dim vData As Byte()
                Dim iOffset As Integer = 0
                For iIndex As Integer = 0 To 1
                    vData = Me.SettingBytes(vSetting(iIndex))
                    If vData Is Nothing Then Exit For
                    For iPos As Integer = 0 To vData.Length - 1
                        If iOffset >= value.Length Then Exit For
                        ' The shift drops bits above the Byte and the mask keeps the new high
                        ' nibble, while the stored low nibble is preserved until the next number
                        ' replaces it.
                        vData(iPos) = CByte((value(iOffset) << 4) And &HF0 Or (vData(iPos) And &HF))
                        iOffset += 1

                        If iOffset >= value.Length Then Exit For
                        vData(iPos) = CByte((value(iOffset) And &HF) Or (vData(iPos) And &HF0))
                        iOffset += 1
                    Next
                    Me.SettingBytes(vSetting(iIndex)) = vData
                    vData = Nothing
                    ' Stops before touching the second setting once every number has been placed.
                    If iOffset >= value.Length Then Exit For
                Next
            End If
        End Set
    End Property
    Public Overridable Property RepeatInterval() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.REPEAT_INTERVAL)
        End Get
        Set(ByVal value As Integer)
            Me.SettingInteger(UHFSettingsConstants.REPEAT_INTERVAL) = value
        End Set
    End Property
    Public Overridable Property TimeToRemove() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.TIME_TO_REMOVE)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.TIME_TO_REMOVE) = Value
        End Set
    End Property
    Public Overridable Property OutputInterface() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.OUTPUT_INTERFACE)
        End Get
        Set(ByVal value As Integer)
            Me.SettingInteger(UHFSettingsConstants.OUTPUT_INTERFACE) = value
        End Set
    End Property
    Public Overridable Property OutputWiegandStartBit() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.OUTPUT_WIEGAND_START_BIT)
        End Get
        Set(ByVal value As Integer)
            Me.SettingInteger(UHFSettingsConstants.OUTPUT_WIEGAND_START_BIT) = value
        End Set
    End Property
    Public Overridable Property OutputWiegandBits() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.OUTPUT_WIEGAND_BITS)
        End Get
        Set(ByVal value As Integer)
            Me.SettingInteger(UHFSettingsConstants.OUTPUT_WIEGAND_BITS) = value
        End Set
    End Property
    Public Overridable Property OutputEPCHalfByteStart() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.OUTPUT_EPC_HALF_BYTE_START)
        End Get
        Set(ByVal value As Integer)
            Me.SettingInteger(UHFSettingsConstants.OUTPUT_EPC_HALF_BYTE_START) = value
        End Set
    End Property
    Public Overridable Property OutputEPCHalfByteLength() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.OUTPUT_EPC_HALF_BYTE_LENGTH)
        End Get
        Set(ByVal value As Integer)
            Me.SettingInteger(UHFSettingsConstants.OUTPUT_EPC_HALF_BYTE_LENGTH) = value
        End Set
    End Property
    Public Overridable Property HoppingDelayTime() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.HOPPING_DELAY_TIME)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.HOPPING_DELAY_TIME) = Value
        End Set
    End Property

    Public Overridable Property GPIOConfigures() As Byte()
        Get
            ' Raw bytes, so no converter or limits apply; the byte count follows the setting's
            ' Length and any split blocks.
            Return Me.SettingBytes(UHFSettingsConstants.GPIO_CONFIGURES)
        End Get
        Set(ByVal Value As Byte())
            Me.SettingBytes(UHFSettingsConstants.GPIO_CONFIGURES) = Value
        End Set
    End Property
    Public Overridable Property TriggerASource() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.TRIGGER_A_SOURCE)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.TRIGGER_A_SOURCE) = Value
        End Set
    End Property
    Public Overridable Property TriggerBSource() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.TRIGGER_B_SOURCE)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.TRIGGER_B_SOURCE) = Value
        End Set
    End Property
    Public Overridable Property DeviceEventMask() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.DEVICE_EVENT_MASK)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.DEVICE_EVENT_MASK) = Value
        End Set
    End Property
#End Region
End Class

End Namespace
