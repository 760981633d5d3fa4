' Parses a reader's firmware version banner into a read-only description (device name, model, ROM
' number, numeric version and build date) and answers capability questions from it. The
' constructor cuts the text at the first NUL and takes the name from before the first space or
' dash. It then resolves the model from that name and from a shared ROM-number table, and converts
' the text from the first "V" onward into a number with ToVersion. The table is filled by its own
' constructor and by AddROMNumberToTypeList. Types are resolved only at construction, so a ROM
' number must be registered before any DeviceInfo that relies on it is built. Capability
' properties compare DeviceType, ROMNumber, Version or VersionDate against fixed thresholds.
Namespace CYTEREN.UHF

<System.Diagnostics.DebuggerDisplay("{DeviceType}: {ROMFullVersion}")> _
<System.Diagnostics.DebuggerNonUserCode()> _
Public Class DeviceInfo
    ''' <summary>
    ''' Each model code is a series base value plus a small offset, so GetDeviceSeries can recover
    ''' the series by clearing the low 16 bits; UNKNOWN is 0.
    ''' </summary>
    Public Enum DeviceTypeConstants
        UNKNOWN
        '                     DEVICE_SERIES   
        UHF860 = DeviceSeriesConstants.UHF860Series
        ''' <summary>
        ''' Example: UM860 is &amp;H200000 + 1 = &amp;H200001, which masks back to &amp;H200000,
        ''' UHF860Series.
        ''' </summary>
        UM860 = UHF860 + 1
        UM800 = UHF860 + 2
        PCR800 = UHF860 + 3
        UM864 = UHF860 + 4
        AIO800 = UHF860 + 5
        MUM808 = UHF860 + 6
        AMP800 = UHF860 + 7
        UHF870 = UHF860 + 8
        SLR800 = UHF860 + 9
        PR9000 = DeviceSeriesConstants.PR9000Series
        AMS = DeviceSeriesConstants.AMSSeries
        UHF867 = DeviceSeriesConstants.UHF867Series
        ''' <summary>
        ''' UE600 takes the UM800L series base value itself, and the models after it count up from
        ''' there by offsets 1 to 13.
        ''' </summary>
        UE600 = DeviceSeriesConstants.UM800LSeries

        TA500 = UE600 + 1
        PWD100 = UE600 + 2
        UM800L = UE600 + 3
        UM800C = UE600 + 4
        UHF890 = UE600 + 5
        RF385 = UE600 + 6
        TS800 = UE600 + 7
        UD100 = UE600 + 8
        MU400C = UE600 + 9
        MU400U = UE600 + 10
        MU400 = UE600 + 11
        TS100 = UE600 + 12
        SLR810 = UE600 + 13

    End Enum

    ''' <summary>
    ''' Each series sits on a distinct multiple of &amp;H100000, leaving the low bits free for model
    ''' offsets; OhterSeries is 0, which is what UNKNOWN masks to.
    ''' </summary>
    Public Enum DeviceSeriesConstants
        OhterSeries     'Unkown, PR9000, AMS
        '                 DEVICE_SERIES   
        UM800LSeries = &H100000 * 1
        UHF860Series = &H100000 * 2
        UHF867Series = &H100000 * 3
        AMSSeries = &H100000 * 4
        PR9000Series = &H100000 * 5
    End Enum

    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("{ROMNumber}: {DeviceType}")> _
    Private Class ROMNumberTypeItem
        Public ReadOnly ROMNumber As String
        Public ReadOnly DeviceType As DeviceTypeConstants
        Public Sub New(ByVal szROMNumber As String, ByVal iDeviceType As DeviceTypeConstants)
            ROMNumber = szROMNumber
            DeviceType = iDeviceType
        End Sub
    End Class

    ''' <summary>
    ''' Table of ROM number to model, filled in its constructor; lookups scan the entries in
    ''' insertion order.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("ROMCount: {Count}")> _
    Private Class ROMNumberTypeList
        Inherits System.Collections.Generic.List(Of ROMNumberTypeItem)

        ''' <summary>
        ''' The first mapping for a ROM number wins: UNKNOWN types are dropped, and a number already
        ''' present is not overwritten, so a later call cannot change an existing entry.
        ''' </summary>
        Public Sub AddItem(ByVal szROMNumber As String, ByVal iDeviceType As DeviceTypeConstants)
            If iDeviceType = DeviceTypeConstants.UNKNOWN Then Return
            If ROMNumberToType(szROMNumber) <> DeviceTypeConstants.UNKNOWN Then Return
            Add(New ROMNumberTypeItem(szROMNumber, iDeviceType))

        End Sub

        ''' <summary>
        ''' Built-in mappings; several models have more than one ROM number, e.g. ROM-T1438 and
        ''' ROM-T1724 both map to UM800L.
        ''' </summary>
        Public Sub New()
            AddItem("ROM-T1438", DeviceTypeConstants.UM800L)
            AddItem("ROM-T1724", DeviceTypeConstants.UM800L)

            AddItem("ROM-T1637", DeviceTypeConstants.UM800C)

            AddItem("ROM-T1628", DeviceTypeConstants.UE600)
            AddItem("ROM-T1725", DeviceTypeConstants.UE600)

            AddItem("ROM-T1631", DeviceTypeConstants.TA500)

            AddItem("ROM-T1791", DeviceTypeConstants.RF385)
            AddItem("ROM-T1784", DeviceTypeConstants.RF385)

            AddItem("ROM-T1800", DeviceTypeConstants.TS800)
            AddItem("ROM-T1836", DeviceTypeConstants.UD100)
            AddItem("ROM-T1870", DeviceTypeConstants.MU400)
            AddItem("ROM-T1849", DeviceTypeConstants.TS100)
            AddItem("ROM-T1826", DeviceTypeConstants.TA500)
            AddItem("ROM-T1873", DeviceTypeConstants.SLR810)
            AddItem("ROM-T1876", DeviceTypeConstants.SLR810)
        End Sub

        ''' <summary>
        ''' Returns the type of the first entry whose ROM number matches exactly (String.Compare is
        ''' case-sensitive), or UNKNOWN for Nothing or when nothing matches.
        ''' </summary>
        Public Function ROMNumberToType(ByVal szROMNumber As String) As DeviceTypeConstants
            Dim iResult As DeviceTypeConstants = DeviceTypeConstants.UNKNOWN
            If szROMNumber Is Nothing Then Return iResult
            For i As Integer = 0 To Count - 1
                With Me(i)
                    If (String.Compare(.ROMNumber, szROMNumber) = 0) Then
                        iResult = .DeviceType
                        Exit For
                    End If
                End With
            Next
            Return iResult
        End Function
    End Class


    ''' <summary>
    ''' One table shared by every DeviceInfo; additions affect only objects constructed afterwards.
    ''' </summary>
    Private Shared m_oROMNumberTypeList As New ROMNumberTypeList
    ''' <summary>
    ''' Registers an extra ROM number under the same rules as AddItem: UNKNOWN is ignored and an
    ''' existing entry is kept.
    ''' </summary>
    Public Shared Sub AddROMNumberToTypeList(ByVal szROMNumber As String, ByVal iDeviceType As DeviceTypeConstants)
        m_oROMNumberTypeList.AddItem(szROMNumber, iDeviceType)
    End Sub

    ''' <summary>
    ''' Worked example for "UHF860 ROM-T1543 V1.05R4": the first space (7) comes before the dash
    ''' (11), so DeviceName is "UHF860". "ROM-" starts at 8 and the next space is at 17, giving
    ''' ROMNumber "ROM-T1543". The version text is "V1.05R4", which ToVersion turns into 1.005004.
    ''' </summary>
    Public Sub New(ByVal szROMFullVersion As String, ByVal szHardwareVersion As String)
        ' Truncating at the first NUL lets zero-padded fixed-length buffers parse like plain
        ' strings.
        Dim l As Integer = InStr(1, szROMFullVersion, Chr(0))
        If l > 0 Then szROMFullVersion = Mid(szROMFullVersion, 1, l - 1)
        Me.ROMFullVersion = szROMFullVersion
        Me.HardwardVersion = szHardwareVersion

        l = InStr(szROMFullVersion, "-", CompareMethod.Text)
        Dim m As Integer = InStr(szROMFullVersion, " ", CompareMethod.Text)
        ' The name ends at whichever comes first, the dash or the space, and at the space when
        ' there is no dash. If a dash exists but no space does, m is 0, so l becomes 0 and the
        ' name falls back to "Unknown".
        If l = 0 OrElse m < l Then
            l = m
        End If
        If l > 0 Then
            Me.DeviceName = Left(szROMFullVersion, l - 1)
        Else
            Me.DeviceName = "Unknown"
        End If
        Dim iDeviceType As DeviceTypeConstants = ToDeviceType(Me.DeviceName)
        Dim realType As DeviceTypeConstants = DeviceTypeConstants.UNKNOWN
        l = InStr(szROMFullVersion, "ROM-", CompareMethod.Text)
        ' "PGM-" is accepted as the prefix when "ROM-" is absent.
        If l = 0 Then l = InStr(szROMFullVersion, "PGM-", CompareMethod.Text)
        If l > 0 Then m = InStr(l + 1, szROMFullVersion, " ", CompareMethod.Binary)
        ' The ROM number must be followed by a space. A number at the very end of the text leaves
        ' ROMNumber as "Unknown", DeviceRealType as UNKNOWN, and DeviceType with its name-based
        ' result.
        If l > 0 AndAlso m > l Then
            Me.ROMNumber = Mid(szROMFullVersion, l, m - l)
            ' DeviceType prefers the model named in the banner and falls back to the table;
            ' DeviceRealType does the opposite. So a banner named UHF860 carrying ROM-T1438 gives
            ' DeviceType UHF860 and DeviceRealType UM800L.
            If iDeviceType = DeviceTypeConstants.UNKNOWN Then
                iDeviceType = m_oROMNumberTypeList.ROMNumberToType(Me.ROMNumber)
            End If
            realType = m_oROMNumberTypeList.ROMNumberToType(Me.ROMNumber)
            If realType = DeviceTypeConstants.UNKNOWN Then
                realType = iDeviceType
            End If
        Else
            Me.ROMNumber = "Unknown"
        End If
        Me.DeviceType = iDeviceType
        Me.DeviceRealType = realType

        '韧体版本 {V1.xx.R.}
        l = InStr(szROMFullVersion, "V", CompareMethod.Text)
        ' The version starts at the first V found case-insensitively and normally ends at the next
        ' space. When no space follows, it runs to the end only if the text after the next R is
        ' numeric, as for a banner ending in "V1.05R4".
        m = InStr(l + 1, szROMFullVersion, " ", CompareMethod.Binary)
        If m = 0 Then
            m = InStr(l + 1, szROMFullVersion, "R", CompareMethod.Binary)
            If m > 0 Then
                Dim szValue As String = Mid(szROMFullVersion, m + 1)
                If IsNumeric(szValue) Then
                    ' Len + 1 makes the Mid below take everything from the V to the end of the
                    ' text.
                    m = Len(szROMFullVersion) + 1
                Else
                    m = 0
                End If
            End If
        End If
        Dim szROMVersion As String
        ' With no V found, the version text becomes "Unknown", which contains no V, so Version
        ' ends up -1.
        If l > 0 AndAlso m > l Then
            szROMVersion = Mid(szROMFullVersion, l, m - l)
        Else
            szROMVersion = "Unknown"
        End If
        Version = ToVersion(szROMVersion)

    End Sub

    Public Sub New(ByVal szROMFullVersion As String)
        Me.New(szROMFullVersion, Nothing)
    End Sub


    ''' <summary>
    ''' Empty instance: Version -1 fails every version threshold below, and with UNKNOWN types and a
    ''' Nothing ROM number each capability property keeps the value it starts with.
    ''' </summary>
    Public Sub New()
        HardwardVersion = Nothing
        ROMFullVersion = Nothing
        DeviceName = "Unkonwn"
        DeviceType = DeviceTypeConstants.UNKNOWN
        DeviceRealType = DeviceTypeConstants.UNKNOWN
        ROMNumber = Nothing
        Version = -1
    End Sub
    ''' <summary>
    ''' Read-only fields set only in the constructors; HardwardVersion is stored as given and never
    ''' parsed.
    ''' </summary>
    Public ReadOnly HardwardVersion As String
    Public ReadOnly ROMFullVersion As String
    Public ReadOnly DeviceName As String
    Public ReadOnly DeviceType As DeviceTypeConstants
    ''' <summary>
    ''' Model from the ROM table when known, otherwise the name-based model; only DeviceSeries reads
    ''' it, while the capability properties use DeviceType.
    ''' </summary>
    Public ReadOnly DeviceRealType As DeviceTypeConstants
    Public ReadOnly ROMNumber As String
    ''' <summary>
    ''' Holds major + minor/1000 + revision/1000000, or -1 when the text could not be parsed.
    ''' </summary>
    Public ReadOnly Version As Double

    Public ReadOnly Property DeviceSeries() As DeviceSeriesConstants
        Get
            Return GetDeviceSeries(Me.DeviceRealType)
        End Get
    End Property
    ''' <summary>
    ''' Clears the low 16 bits. For example, SLR810 = &amp;H100000 + 13 = &amp;H10000D masks to
    ''' &amp;H100000, which is UM800LSeries, and UNKNOWN gives 0, which is OhterSeries.
    ''' </summary>
    Public Shared Function GetDeviceSeries(ByVal iDeviceType As DeviceTypeConstants) As DeviceSeriesConstants
        Return CType(iDeviceType And &HFFFF0000, DeviceSeriesConstants)
    End Function
    Public Shared Function GetDeviceTypeName(ByVal oModuleName As DeviceTypeConstants) As String
        ' Gives the enum member's name, or Nothing for a value the enum does not define.
        Return [Enum].GetName(oModuleName.GetType, oModuleName)
    End Function
    ''' <summary>
    ''' Reads the major part between the V and the first dot, the minor part between that dot and
    ''' the next R (case-insensitive), and the revision after the R. "V1.05R4" gives 1 + 5/1000 +
    ''' 4/1000000 = 1.005004. Nothing input, no dot after the V, or no R after the dot gives -1. A
    ''' non-numeric part makes CDbl throw, and the Catch returns -1.
    ''' </summary>
    Public Shared Function ToVersion(ByVal szValue As String) As Double
        Dim dResult As Double = -1
        Try
            If szValue Is Nothing Then Return dResult
            Dim l As Integer
            '解析 "V1.xx.R" 格式
            l = InStr(1, szValue, "V", CompareMethod.Text)
            If l > 0 Then
                l = l + 1
                Dim m As Integer = InStr(l, szValue, ".", CompareMethod.Binary)
                If m > l Then
                    dResult = CDbl(Mid(szValue, l, m - l))
                    l = m + 1
                    m = InStr(l, szValue, "R", CompareMethod.Text)
                    If m > l Then
                        dResult = dResult + CDbl(Mid(szValue, l, m - l)) / 1000
                        dResult = dResult + CDbl(Mid(szValue, m + 1)) / 1000000
                    Else
                        dResult = -1
                    End If
                End If
            End If
        Catch ex As Exception
            dResult = -1
        End Try
        Return dResult
    End Function
    ''' <summary>
    ''' Needs a "(" that is not the first character and a ")" after it, with at least six characters
    ''' between them. Those are a two-digit year counted from 2000, a two-digit month, a two-digit
    ''' day, and then an optional count of seconds into the day. A trailing 3725 gives 1:02:05
    ''' (3725/3600 floors to 1 hour, 62 mod 60 = 2 minutes, 3725 mod 60 = 5 seconds).
    ''' </summary>
    Public Shared Function GetVersionDate(ByVal szROMVersion As String) As Date
        Dim DefaultValue As Date = Date.MinValue
        Dim oResult As Date = DefaultValue

        Try
            If Not szROMVersion Is Nothing Then
                Dim index As Integer = szROMVersion.IndexOf("("c)
                If index > 0 Then
                    index = index + 1
                    Dim index1 = szROMVersion.IndexOf(")"c, index)
                    ' Without a closing parenthesis IndexOf returns -1, so the length comes out
                    ' negative and the text is rejected.
                    Dim iLength As Integer = index1 - index
                    If iLength >= 6 Then
                        Dim szYear As String = szROMVersion.Substring(index, 2)
                        Dim szMonth As String = szROMVersion.Substring(index + 2, 2)
                        Dim szDay As String = szROMVersion.Substring(index + 4, 2)
                        Dim szHour As String
                        If iLength > 6 Then
                            szHour = szROMVersion.Substring(index + 6, iLength - 6)
                        Else
                            szHour = "0"
                        End If
                        Dim iYear, iMonth, iDay, iHour As Integer
                        If Integer.TryParse(szYear, iYear) _
                            AndAlso Integer.TryParse(szMonth, iMonth) _
                            AndAlso Integer.TryParse(szDay, iDay) _
                            AndAlso Integer.TryParse(szHour, iHour) Then
                            ' An out-of-range month or day makes the Date constructor throw, and
                            ' the Catch below turns that into Date.MinValue.
                            oResult = New Date(2000 + iYear, iMonth, iDay, Int(iHour / 3600) Mod 24, Int(iHour / 60) Mod 60, iHour Mod 60)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            oResult = DefaultValue
        End Try
        Return oResult
    End Function
    ''' <summary>
    ''' Matches the first word of the name against the enum member names case-insensitively: "
    ''' um800l rev2" becomes "UM800L" and returns UM800L. Anything else, including an empty name,
    ''' gives UNKNOWN.
    ''' </summary>
    Public Shared Function ToDeviceType(ByVal szDeviceName As String) As DeviceTypeConstants
        szDeviceName = Trim(szDeviceName)
        Dim iResult As DeviceTypeConstants
        Dim l As Integer = InStr(szDeviceName, " ", CompareMethod.Binary)
        If l > 0 Then szDeviceName = Left(szDeviceName, l - 1)
        szDeviceName = szDeviceName.ToUpper
        ' GetNames and GetValues are both ordered by value, so index l refers to the same member
        ' in both arrays.
        Dim aryDeviceTypeName() As String = [Enum].GetNames(iResult.GetType)
        Dim aryDeviceTypeValue() As DeviceTypeConstants = [Enum].GetValues(iResult.GetType)
        iResult = DeviceTypeConstants.UNKNOWN
        For l = 0 To aryDeviceTypeName.Length - 1
            If UCase(aryDeviceTypeName(l)) = szDeviceName Then
                iResult = aryDeviceTypeValue(l)
                Exit For
            End If
        Next
        Return iResult
    End Function

    Public ReadOnly Property IsRSSIThreshHoldOnHead() As Boolean
        Get
            Dim bResult As Boolean = False
            ' Keyed on ROMNumber rather than on the model, so the result does not depend on how
            ' the device name parsed.
            Select Case Me.ROMNumber
                Case "ROM-T1543"
                    ' ROM-T1543 qualifies from 1.005004 (V1.05R4) upward.
                    If Me.Version >= ToVersion("V1.05R4") Then
                        bResult = True
                    End If
                Case "ROM-T1628", "ROM-T1631", "ROM-T1630", "ROM-T1644"
                    bResult = True
                Case "ROM-T1438", "ROM-T1724", "ROM-T1791"
                    bResult = True
            End Select
            Return bResult
        End Get
    End Property

    Public ReadOnly Property IsSupportAntennaMultiplexer() As Boolean
        Get
            Dim bResult As Boolean = False
            ' UHF860 qualifies from 1.005004 (V1.05R4); UM864 and MUM808 qualify at any version.
            Select Case Me.DeviceType
                Case DeviceTypeConstants.UHF860
                    If Me.Version >= ToVersion("V1.05R4") Then
                        bResult = True
                    End If
                Case DeviceTypeConstants.UM864, DeviceTypeConstants.MUM808
                    bResult = True
            End Select
            Return bResult
        End Get
    End Property

    Public ReadOnly Property MaxAntennas() As Integer
        Get
            Dim iResult As Integer = 1
            ' UHF860 reports 4, ROM-T1591 on any other model reports 8, and everything else
            ' reports 1.
            Select Case Me.DeviceType
                Case DeviceTypeConstants.UHF860
                    iResult = 4
                Case Else
                    Select Case Me.ROMNumber
                        Case "ROM-T1591"
                            iResult = 8
                    End Select
            End Select
            Return iResult
        End Get
    End Property

    Public ReadOnly Property IsSupportScanAntenna() As Boolean
        Get
            Dim bResult As Boolean = False
            Select Case Me.DeviceType
                Case DeviceTypeConstants.UHF860, DeviceTypeConstants.UM864, DeviceTypeConstants.MUM808, DeviceTypeConstants.UHF870
                    bResult = True
                ' AIO800 and AMP800 have empty branches, so they stay False like any unlisted
                ' model.
                Case DeviceTypeConstants.AIO800
                Case DeviceTypeConstants.AMP800
            End Select
            Return bResult
        End Get
    End Property
    Public ReadOnly Property IsSupportScanTagSettings() As Boolean
        Get
            ' Starts True, so UNKNOWN and unlisted models count as supporting it; UM800L and
            ' UM800C need at least 1.000001 (V1.00R1).
            Dim bResult As Boolean = True
            Select Case Me.DeviceType
                Case DeviceTypeConstants.UE600, DeviceTypeConstants.TA500, DeviceTypeConstants.PWD100, DeviceTypeConstants.RF385
                    bResult = False
                Case DeviceTypeConstants.UM800L, DeviceTypeConstants.UM800C
                    If Me.Version < ToVersion("V1.00R1") Then
                        bResult = False
                    End If
            End Select
            Return bResult
        End Get
    End Property


    Public ReadOnly Property IsSupportReportTagSettings() As Boolean
        Get
            ' Starts True. For the four models on the second branch, the build date from
            ' VersionDate must reach a fixed cut-off, and a banner without a parsable date gives
            ' Date.MinValue and therefore False.
            Dim bResult As Boolean = True
            Select Case Me.DeviceType
                Case DeviceTypeConstants.TA500, DeviceTypeConstants.PWD100
                    bResult = False
                Case DeviceTypeConstants.UE600, DeviceTypeConstants.UM800L, DeviceTypeConstants.UM800C, DeviceTypeConstants.RF385
                    Dim dtRomDate As New Date(2017, 11, 1)
                    If Me.VersionDate < dtRomDate Then
                        bResult = False
                    End If
            End Select
            Return bResult
        End Get
    End Property


    Public ReadOnly Property IsSupport6BTag() As Boolean
        Get
            Dim bResult As Boolean = False
            Select Case Me.ROMNumber
                Case "ROM-T1556"
                    ' "V1.00R0" converts to 1.0, so any parsed version of 1 or more qualifies,
                    ' while the -1 of an unparsed banner does not.
                    If Me.Version >= ToVersion("V1.00R0") Then
                        bResult = True
                    End If
            End Select
            Return bResult
        End Get
    End Property
    Public ReadOnly Property IsSupportAutoWithTID() As Boolean
        Get
            Dim bResult As Boolean = False
            Select Case Me.DeviceType
                Case DeviceTypeConstants.UHF860
                    ' On UHF860 the two listed ROM numbers qualify at any version; other ROMs need
                    ' 1.006 (V1.06R0) or later.
                    Select Case Me.ROMNumber
                        Case "ROM-T1696", "ROM-T1689"
                            bResult = True
                        Case Else
                            If Me.Version >= ToVersion("V1.06R0") Then
                                bResult = True
                            End If
                    End Select
            End Select
            Return bResult
        End Get
    End Property
    Public ReadOnly Property IsSupportSecurityCode() As Boolean
        Get
            Dim bResult As Boolean = False
            Select Case Me.ROMNumber
                ' Uses the same ROM number and threshold as the ROM-T1543 case of
                ' IsRSSIThreshHoldOnHead.
                Case "ROM-T1543"
                    If Me.Version >= ToVersion("V1.05R4") Then
                        bResult = True
                    End If
            End Select
            Return bResult
        End Get
    End Property
    Public ReadOnly Property IsSupportAutoWithDeviceID() As Boolean
        Get
            Dim bResult As Boolean = False
            Select Case Me.DeviceType
                Case DeviceTypeConstants.UHF860
                    ' Same pattern as IsSupportAutoWithTID, but other ROMs need 1.006004
                    ' (V1.06R4).
                    Select Case Me.ROMNumber
                        Case "ROM-T1696", "ROM-T1689"
                            bResult = True
                        Case Else
                            If Me.Version >= ToVersion("V1.06R4") Then
                                bResult = True
                            End If
                    End Select
            End Select
            Return bResult
        End Get
    End Property


    Public ReadOnly Property IsSupportRS232() As Boolean
        Get
            Dim bResult As Boolean = False
            Select Case Me.DeviceType
                Case DeviceTypeConstants.UHF860, DeviceTypeConstants.UM800, DeviceTypeConstants.UM864, DeviceTypeConstants.UHF867
                    bResult = True
                Case DeviceTypeConstants.AIO800, DeviceTypeConstants.MUM808, DeviceTypeConstants.AMP800, DeviceTypeConstants.SLR800
                    bResult = True
                ' UM860, PCR800 and UHF870 have empty branches and stay False.
                Case DeviceTypeConstants.UM860
                Case DeviceTypeConstants.PCR800
                Case DeviceTypeConstants.UHF870
            End Select
            Return bResult
        End Get
    End Property
    Public ReadOnly Property IsSupportWiegand() As Boolean
        Get
            Dim bResult As Boolean = False
            Select Case Me.DeviceType
                Case DeviceTypeConstants.UHF860
                    Select Case Me.ROMNumber
                        Case "ROM-T1696", "ROM-T1689"
                            bResult = True
                        Case Else
                            ' Strictly greater: a UHF860 at exactly 1.002007 (V1.02R7) does not
                            ' qualify, only later versions do.
                            If Me.Version > ToVersion("V1.02R7") Then
                                bResult = True
                            End If
                    End Select
                Case DeviceTypeConstants.UM800, DeviceTypeConstants.UM864, DeviceTypeConstants.AIO800, DeviceTypeConstants.MUM808
                    bResult = True
                Case DeviceTypeConstants.UHF870
                    ' On UHF870 only ROM-T1640 qualifies.
                    If Me.ROMNumber = "ROM-T1640" Then
                        bResult = True
                    End If
            End Select
            Return bResult
        End Get
    End Property

    Public ReadOnly Property IsSupportMulti485() As Boolean
        Get
            Dim bResult As Boolean = False
            Select Case Me.DeviceType
                Case DeviceTypeConstants.UHF860
                    Select Case Me.ROMNumber
                        Case "ROM-T1696", "ROM-T1689"
                            bResult = True
                        Case Else
                            ' Strictly greater than 1.003004 (V1.03R4), so that exact version does
                            ' not qualify.
                            If Me.Version > ToVersion("V1.03R4") Then
                                bResult = True
                            End If
                    End Select
                Case DeviceTypeConstants.UM800, DeviceTypeConstants.UM864, DeviceTypeConstants.AIO800, DeviceTypeConstants.MUM808
                    bResult = True
                Case DeviceTypeConstants.UHF870
                    ' On UHF870 only ROM-T1608 qualifies here, a different ROM from the one the
                    ' Wiegand check accepts.
                    If Me.ROMNumber = "ROM-T1608" Then
                        bResult = True
                    End If
            End Select
            Return bResult
        End Get
    End Property

    Public ReadOnly Property IsSupportReadBankWithPassword() As Boolean
        Get
            Dim bResult As Boolean = False
            Select Case Me.DeviceType
                Case DeviceTypeConstants.AMP800
                    ' AMP800 needs 1.000002 (V1.00R2) or later.
                    If Me.Version >= ToVersion("V1.00R2") Then
                        bResult = True
                    End If
            End Select
            Return bResult
        End Get
    End Property

    Public ReadOnly Property VersionDate() As Date
        Get
            ' Recomputed from ROMFullVersion on each read; Date.MinValue when the banner holds no
            ' usable date.
            Return GetVersionDate(ROMFullVersion)
        End Get
    End Property
End Class
End Namespace
