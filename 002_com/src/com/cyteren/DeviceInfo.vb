Namespace com.cyteren

#Region "DeviceInfo"

    ''' <summary>
    ''' Every field is ReadOnly and set once by a constructor. The feature properties below only
    ''' branch on DeviceType, DeviceSeries, ROMNumber, Version or VersionDate, so new parsing
    ''' results reach them with no further calls.
    ''' </summary>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("{DeviceType}: {ROMFullVersion}")> _
    Friend Class DeviceInfo

#Region "Enums"

        ''' <summary>
        ''' Series values use only the bits above the low 16. GetDeviceSeries masks a type down to
        ''' these, and a type of 0 yields OhterSeries.
        ''' </summary>
        Public Enum DeviceSeriesConstants As Integer
            OhterSeries = &H0
            UM800LSeries = &H10_0000
            UHF860Series = &H20_0000
            UHF867Series = &H30_0000
            AMSSeries = &H40_0000
            PR9000Series = &H50_0000
        End Enum

        ''' <summary>
        ''' Each type is a series base Or-ed with a small model index, and the bare bases are types
        ''' too. ToDeviceType matches members by name, so renaming a member changes which
        ''' device-name text parses to it.
        ''' </summary>
        Public Enum DeviceTypeConstants As Integer
            UNKNOWN = &H0
            UHF860 = &H20_0000
            UM860 = (UHF860 Or &H1)
            UM800 = (UHF860 Or &H2)
            PCR800 = (UHF860 Or &H3)
            UM864 = (UHF860 Or &H4)
            AIO800 = (UHF860 Or &H5)
            MUM808 = (UHF860 Or &H6)
            AMP800 = (UHF860 Or &H7)
            UHF870 = (UHF860 Or &H8)
            SLR800 = (UHF860 Or &H9)
            PR9000 = &H50_0000
            AMS = &H40_0000
            UHF867 = &H30_0000
            ''' <summary>
            ''' Handheld T1438 (UE600)
            ''' </summary>
            UE600 = &H10_0000
            ''' <summary>
            ''' Handheld T1631 (TA500)
            ''' </summary>
            TA500 = (UE600 Or &H1)
            ''' <summary>
            ''' Ultra_high-frequency of RFID (PWD100)
            ''' </summary>
            PWD100 = (UE600 Or &H2)
            ''' <summary>
            ''' T1438 M2 with the sDevice
            ''' </summary>
            UM800L = (UE600 Or &H3)
            ''' <summary>
            ''' T1438 M2 with the Cap
            ''' </summary>
            UM800C = (UE600 Or &H4)
            UHF890 = (UE600 Or &H5)
            RF385 = (UE600 Or &H6)
            ''' <summary>
            ''' Connect with suction cup (TS800)
            ''' </summary>
            TS800 = (UE600 Or &H7)
            ''' <summary>
            ''' Spin the suction cup (UD100)
            ''' </summary>
            UD100 = (UE600 Or &H8)
            ''' <summary>
            ''' Handheld Mini-Computer (MU400C)
            ''' </summary>
            MU400C = (UE600 Or &H9)
            ''' <summary>
            ''' Handheld Ultra High Frequency Tag Reader (MU400U)
            ''' </summary>
            MU400U = (UE600 Or &HA)
            ''' <summary>
            ''' Handheld High Speed Reader (MU400H)
            ''' </summary>
            MU400H = (UE600 Or &HB)
            ''' <summary>
            ''' sealing machine (TS100)
            ''' </summary>
            TS100 = (UE600 Or &HC)
            ''' <summary>
            ''' Single Lens Reflex Camera(SLR810)
            ''' </summary>
            SLR810 = (UE600 Or &HD)
            ''' <summary>
            ''' High Frequency RFID(UM808)
            ''' </summary>
            UM808 = (UE600 Or &HE)
            ''' <summary>
            ''' High Frequency RFID(UM800H)
            ''' </summary>
            UM800H = (UE600 Or &HF)
            ''' <summary>
            ''' High Frequency RFID(AM550)
            ''' </summary>
            AM550 = (UE600 Or &H10)
            ''' <summary>
            ''' PA/SG module(NUR151)
            ''' </summary>
            NUR151 = (UE600 Or &H11)
            ''' <summary>
            ''' handheld UHF reader(UHF880)
            ''' </summary>
            UHF880 = (UE600 Or &H12)
            TS50 = (UE600 Or &H13)
            ''' <summary>
            ''' High Frequency RFID(SR6)
            ''' </summary>
            SR6 = (UE600 Or &H14)
            ''' <summary>
            ''' low power RFID module (UHF860N)
            ''' </summary>
            UHF860N = (UE600 Or &H15)
            ''' <summary>
            ''' RF module (TS800)
            ''' </summary>
            TS800_60 = (UE600 Or &H16)
            ''' <summary>
            ''' Paint module (PA_T4329-01)
            ''' </summary>
            PA_T4329 = ((UE600 Or &H17))
        End Enum

#End Region

        ''' <summary>
        ''' Lookup table from ROM number to device type, searched front to back.
        ''' </summary>
        <DebuggerNonUserCode()> _
        <DebuggerDisplay("ROMCount: {Count}")> _
        Private Class ROMNumberTypeList

            Inherits List(Of ROMNumberTypeItem)

            ''' <summary>
            ''' Ignores UNKNOWN types and any ROM number already present. A later registration
            ''' therefore never overrides an existing entry, the built-in ones included.
            ''' </summary>
            Public Sub AddItem(ByVal szROMNumber As String, ByVal iDeviceType As DeviceTypeConstants)
                If DeviceTypeConstants.UNKNOWN = iDeviceType Then Return

                If ROMNumberToType(szROMNumber) = DeviceTypeConstants.UNKNOWN Then
                    Add(New ROMNumberTypeItem(szROMNumber, iDeviceType))
                End If
            End Sub

            ''' <summary>
            ''' Several ROM numbers share one type: T1438, T1724 and T1898 all map to UM800L. A
            ''' model can therefore be recognised from more than one ROM number.
            ''' </summary>
            Public Sub New()
                MyClass.AddItem("ROM-T1438", DeviceTypeConstants.UM800L)
                MyClass.AddItem("ROM-T1724", DeviceTypeConstants.UM800L)
                MyClass.AddItem("ROM-T1637", DeviceTypeConstants.UM800C)
                MyClass.AddItem("ROM-T1628", DeviceTypeConstants.UE600)
                MyClass.AddItem("ROM-T1725", DeviceTypeConstants.UE600)
                MyClass.AddItem("ROM-T1631", DeviceTypeConstants.TA500)
                MyClass.AddItem("ROM-T1791", DeviceTypeConstants.RF385)
                MyClass.AddItem("ROM-T1784", DeviceTypeConstants.RF385)
                MyClass.AddItem("ROM-T1800", DeviceTypeConstants.TS800)
                MyClass.AddItem("ROM-T1836", DeviceTypeConstants.UD100)
                MyClass.AddItem("ROM-T1870", DeviceTypeConstants.MU400H)
                MyClass.AddItem("ROM-T1849", DeviceTypeConstants.TS100)
                MyClass.AddItem("ROM-T1826", DeviceTypeConstants.TA500)
                MyClass.AddItem("ROM-T1873", DeviceTypeConstants.SLR810)
                MyClass.AddItem("ROM-T1876", DeviceTypeConstants.SLR810)
                MyClass.AddItem("ROM-T1898", DeviceTypeConstants.UM800L)
                MyClass.AddItem("ROM-T1899", DeviceTypeConstants.UM808)
                MyClass.AddItem("ROM-T1907", DeviceTypeConstants.UM800H)
                MyClass.AddItem("ROM-T1908", DeviceTypeConstants.AM550)
                MyClass.AddItem("ROM-T1911", DeviceTypeConstants.NUR151)
                MyClass.AddItem("ROM-T1914", DeviceTypeConstants.UHF880)
                MyClass.AddItem("ROM-T1912", DeviceTypeConstants.TS50)
                MyClass.AddItem("ROM-T1915", DeviceTypeConstants.SR6)
                MyClass.AddItem("ROM-T1935", DeviceTypeConstants.UHF860N)
                MyClass.AddItem("ROM-T1940", DeviceTypeConstants.TS800_60)
                MyClass.AddItem("ROM-T1968", DeviceTypeConstants.TS100)
                MyClass.AddItem("ROM-T1969", DeviceTypeConstants.TS800_60)
                MyClass.AddItem("ROM-T1956", DeviceTypeConstants.SLR810)
                MyClass.AddItem("ROM-T1886", DeviceTypeConstants.TS100)
                MyClass.AddItem("ROM-T1971", DeviceTypeConstants.PA_T4329)
            End Sub

            ''' <summary>
            ''' Returns UNKNOWN for Nothing or when no entry matches. Otherwise it returns the type
            ''' of the first entry whose text is equal.
            ''' </summary>
            Public Function ROMNumberToType(ByVal szROMNumber As String) As DeviceTypeConstants
                Dim iResult As DeviceTypeConstants = DeviceTypeConstants.UNKNOWN

                If Nothing IsNot szROMNumber Then
                    Dim i As Integer
                    For i = 0 To Count - 1 Step 1
                        With Me(i)
                            ' Two-argument String.Compare is case-sensitive, so "rom-t1438" does
                            ' not match "ROM-T1438".
                            If 0 = String.Compare(.ROMNumber, szROMNumber) Then
                                iResult = .DeviceType
                                Exit For
                            End If
                        End With
                    Next
                End If

                Return iResult
            End Function

        End Class

        ''' <summary>
        ''' Immutable pair of ROM number and type held by the lookup table.
        ''' </summary>
        <DebuggerNonUserCode()> _
        <DebuggerDisplay("{ROMNumber}: {DeviceType}")> _
        Private Class ROMNumberTypeItem

            Public ReadOnly ROMNumber As String
            Public ReadOnly DeviceType As DeviceTypeConstants

            Public Sub New(ByVal szROMNumber As String, ByVal iDeviceType As DeviceTypeConstants)
                ROMNumber = szROMNumber
                DeviceType = iDeviceType
            End Sub

        End Class

        ''' <summary>
        ''' Shared by all instances. Types are resolved in the constructor, so entries added later
        ''' affect only DeviceInfo objects built afterwards.
        ''' </summary>
        Private Shared m_oROMNumberTypeList As New ROMNumberTypeList()

        ''' <summary>
        ''' Must run before a DeviceInfo is built from that firmware text to change its result. It
        ''' has no effect for an UNKNOWN type or a ROM number already registered.
        ''' </summary>
        Public Shared Sub AddROMNumberToTypeList(ByVal szROMNumber As String, ByVal iDeviceType As DeviceTypeConstants)
            m_oROMNumberTypeList.AddItem(szROMNumber, iDeviceType)
        End Sub

        Public ReadOnly HardwardVersion As String
        Public ReadOnly ROMFullVersion As String
        Public ReadOnly DeviceName As String
        ''' <summary>
        ''' return module type from ROMFullVersion
        ''' </summary>
        Public ReadOnly DeviceType As DeviceTypeConstants
        ''' <summary>
        ''' Deprecated, return module type from ROMNumber
        ''' </summary>
        Public ReadOnly DeviceRealType As DeviceTypeConstants
        Public ReadOnly ROMNumber As String
        ''' <summary>
        ''' deprecated
        ''' </summary>
        Public ReadOnly Version As Double

        ''' <summary>
        ''' Parses firmware text of the shape "NAME-xx ROM-Tnnnn Vm.nnRr (date)". Name, ROM number
        ''' and version are each located independently, and a missing part becomes "Unknown" or -1.
        ''' For a Nothing input, InStr returns 0 everywhere, so the result is all unknown with
        ''' Version -1.
        ''' </summary>
        Public Sub New(ByVal szROMFullVersion As String, ByVal szHardwareVersion As String)

            ' Everything from the first NUL character on is dropped before any other parsing.
            ' InStr is 1-based, hence the iTempIndex - 1 length.
            Dim iTempIndex As Integer = InStr(1, szROMFullVersion, vbNullChar)
            If 0 < iTempIndex Then
                szROMFullVersion = Mid(szROMFullVersion, 1, iTempIndex - 1)
            End If
            Me.ROMFullVersion = szROMFullVersion
            Me.HardwardVersion = szHardwareVersion

            Dim szDeviceName As String = "Unknown"
            Dim iNameIndex = 0
            If Nothing IsNot szROMFullVersion Then
                iNameIndex = szROMFullVersion.IndexOf(" "c)
                If 0 < iNameIndex Then
                    ' Device name is the text before the first space. If the text starts with a
                    ' space (index 0), the name stays "Unknown".
                    szDeviceName = szROMFullVersion.Substring(0, iNameIndex)
                    iTempIndex = szDeviceName.IndexOf("-"c)
                    iNameIndex = szDeviceName.LastIndexOf("-"c)
                    ' Cuts at the last dash: "UM800L-01" becomes "UM800L" and "A-B-C" becomes
                    ' "A-B". A dash at index 0 alone is kept, because LastIndexOf must be above 0.
                    If 0 < iNameIndex AndAlso iTempIndex <= iNameIndex Then
                        szDeviceName = szDeviceName.Substring(0, iNameIndex)
                    End If
                End If
            End If
            Dim iDeviceType As DeviceTypeConstants = DeviceInfo.ToDeviceType(szDeviceName)
            Me.DeviceName = szDeviceName

            ' Case-insensitive search for "ROM-", then "PGM-". The token ends at the next space,
            ' so a ROM token at the very end of the text with no trailing space is not taken.
            iTempIndex = InStr(szROMFullVersion, "ROM-", CompareMethod.Text)
            If 0 = iTempIndex Then iTempIndex = InStr(szROMFullVersion, "PGM-", CompareMethod.Text)
            If 0 < iTempIndex Then
                iNameIndex = InStr(iTempIndex + 1, szROMFullVersion, " ")
            End If

            Dim iRealDeviceType As DeviceTypeConstants
            If (0 < iTempIndex) AndAlso (iNameIndex > iTempIndex) Then
                ' Example "UM800L-01 ROM-T1438 V1.03R3 (170930)": "ROM-" is at 11 and the next
                ' space is at 20, so Mid(s, 11, 9) gives "ROM-T1438".
                Me.ROMNumber = Mid(szROMFullVersion, iTempIndex, iNameIndex - iTempIndex)
                iRealDeviceType = m_oROMNumberTypeList.ROMNumberToType(Me.ROMNumber)

                ' Each source fills the other's gap. Both stay UNKNOWN only when neither the name
                ' nor the ROM number is recognised.
                If iDeviceType = DeviceTypeConstants.UNKNOWN Then iDeviceType = iRealDeviceType
                If iRealDeviceType = DeviceTypeConstants.UNKNOWN Then iRealDeviceType = iDeviceType

            Else
                Me.ROMNumber = "Unknown"
                iRealDeviceType = DeviceTypeConstants.UNKNOWN

            End If

            Me.DeviceType = iDeviceType
            Me.DeviceRealType = iRealDeviceType

            ' Takes the first "V" or "v" anywhere in the text, so a v earlier in the name or ROM
            ' part becomes the version start.
            iTempIndex = InStr(szROMFullVersion, "V", CompareMethod.Text)
            iNameIndex = InStr(iTempIndex + 1, szROMFullVersion, " ")
            ' T1790 V1.03R3(13)
            If 0 = iNameIndex Then
                ' With no space after the V, the version is accepted to the end of the text only
                ' when everything after the first "R" is numeric. "T1790 V1.03R3" passes, while
                ' "V1.03R3(13)" gives "3(13)", which fails and leaves the version "Unknown".
                iNameIndex = InStr(iTempIndex + 1, szROMFullVersion, "R")
                If 0 < iNameIndex Then
                    Dim szString As String = Mid(szROMFullVersion, iNameIndex + 1)
                    If IsNumeric(szString) Then
                        iNameIndex = Len(szROMFullVersion) + 1
                    Else
                        iNameIndex = 0
                    End If
                End If
            End If
            Dim szVersionFormatString As String
            If (0 < iTempIndex) AndAlso (iNameIndex > iTempIndex) Then
                ' In the example, V is at 21 and the next space at 28, so this gives "V1.03R3",
                ' which ToVersion turns into 1.003003.
                szVersionFormatString = Mid(szROMFullVersion, iTempIndex, iNameIndex - iTempIndex)
            Else
                szVersionFormatString = "Unknown"
            End If

            Me.Version = DeviceInfo.ToVersion(szVersionFormatString)

        End Sub

        Public Sub New(ByVal szROMFullVersion As String)
            Me.New(szROMFullVersion, Nothing)
        End Sub

        ''' <summary>
        ''' Placeholder object: Version -1 matches a failed parse. ROMFullVersion is Nothing, so
        ''' VersionDate gives DateTime.MinValue.
        ''' </summary>
        Public Sub New()
            HardwardVersion = Nothing
            ROMFullVersion = Nothing
            DeviceName = "Unkonwn"
            DeviceType = DeviceTypeConstants.UNKNOWN
            DeviceRealType = DeviceTypeConstants.UNKNOWN
            ROMNumber = Nothing
            Version = -1.0R
        End Sub

        ''' <summary>
        ''' Uses DeviceRealType, not DeviceType, so text without a ROM-/PGM- token always reports
        ''' OhterSeries, even when the name was recognised.
        ''' </summary>
        Public ReadOnly Property DeviceSeries() As DeviceSeriesConstants
            Get
                Return GetDeviceSeries(Me.DeviceRealType)
            End Get
        End Property

        ''' <summary>
        ''' &amp;HFFFF0000 keeps the upper 16 bits: MU400H (&amp;H10_000B) gives &amp;H10_0000,
        ''' UM800LSeries, and SLR800 (&amp;H20_0009) gives UHF860Series.
        ''' </summary>
        Public Shared Function GetDeviceSeries(ByVal iDeviceType As DeviceTypeConstants) As DeviceSeriesConstants
            Return CType(iDeviceType And &HFFFF0000, DeviceSeriesConstants)
        End Function

        ''' <summary>
        ''' Enum.GetName returns Nothing for a value that has no member.
        ''' </summary>
        Public Shared Function GetDeviceTypeName(ByVal oModuleName As DeviceTypeConstants) As String
            Return [Enum].GetName(oModuleName.GetType(), oModuleName)
        End Function

        ''' <summary>
        ''' Example "V1.03R3": the major is "1" before the dot, the minor "03" up to R is 3/1000,
        ''' and the revision "3" is 3/1000000, giving 1.003003. Comparisons between versions rank
        ''' correctly only while minor and revision stay below 1000.
        ''' </summary>
        Public Shared Function ToVersion(ByVal szValue As String) As Double

            Dim dResult As Double = -1.0R
            Try
                Dim iIndex As Integer
                If Nothing IsNot szValue Then

                    iIndex = InStr(1, szValue, "V", CompareMethod.Text)
                    If 0 < iIndex Then

                        iIndex += 1
                        Dim iIndex2 As Integer = InStr(iIndex, szValue, ".", CompareMethod.Binary)
                        ' With no "." after the V, the result stays -1.
                        If iIndex2 > iIndex Then
                            dResult = CDbl(Mid(szValue, iIndex, iIndex2 - iIndex))
                            iIndex = iIndex2 + 1

                            ' R is searched case-insensitively, while the dot search above is
                            ' binary. A dot with no later R sets -1.
                            iIndex2 = InStr(iIndex, szValue, "R", CompareMethod.Text)
                            If iIndex2 > iIndex Then
                                dResult += (CDbl(Mid(szValue, iIndex, iIndex2 - iIndex)) / 1000.0R)
                                ' Parses everything after R to the end of the text, so any
                                ' trailing characters make CDbl throw, and the catch returns -1.
                                dResult += (CDbl(Mid(szValue, iIndex2 + 1)) / 1000000.0R)
                            Else
                                dResult = -1
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                dResult = -1.0R
            End Try

            Return dResult
        End Function

        ''' <summary>
        ''' Reads the digits between the first "(" and the next ")" as yymmdd plus an optional
        ''' seconds-of-day count. "(170930)" gives 2017-09-30 00:00:00, and "(1709303600)" gives
        ''' 01:00:00 on that day. Any failure returns DateTime.MinValue.
        ''' </summary>
        Public Shared Function GetVersionDate(ByVal szROMVersion As String) As DateTime
            Dim dtResult As DateTime = DateTime.MinValue
            Try
                If Nothing IsNot szROMVersion Then
                    Dim iVersionDateStartIndex, iVersionDateEndIndex As Integer
                    Dim iVersionDateLength As Integer
                    Dim szYear, szMonth, szDay, szSecond As String

                    iVersionDateStartIndex = szROMVersion.IndexOf("("c)
                    ' "(" at index 0 is not accepted. With no ")", IndexOf gives -1, the length
                    ' goes negative and the date part is skipped.
                    If 0 < iVersionDateStartIndex Then
                        iVersionDateStartIndex += 1
                        iVersionDateEndIndex = szROMVersion.IndexOf(")"c, iVersionDateStartIndex)
                        iVersionDateLength = iVersionDateEndIndex - iVersionDateStartIndex
                        If 6 <= iVersionDateLength Then
                            szYear = szROMVersion.Substring(iVersionDateStartIndex, 2)
                            szMonth = szROMVersion.Substring(iVersionDateStartIndex + 2, 2)
                            szDay = szROMVersion.Substring(iVersionDateStartIndex + 4, 2)
                            If 6 < iVersionDateLength Then
                                szSecond = szROMVersion.Substring(iVersionDateStartIndex + 6, iVersionDateLength - 6)
                            Else
                                szSecond = "0"
                            End If

                            Dim iYear, iMonth, iDay, iSecond As Integer
                            If Integer.TryParse(szYear, iYear) AndAlso Integer.TryParse(szMonth, iMonth) _
                                AndAlso Integer.TryParse(szDay, iDay) AndAlso Integer.TryParse(szSecond, iSecond) Then
                                ' Year is 2000 plus two digits. Seconds of 86400 or more wrap the
                                ' hour through Mod 24 rather than move the date, and an invalid
                                ' month or day throws into the catch below.
                                dtResult = New DateTime(2000 + iYear, iMonth, iDay, Int(iSecond / 3600) Mod 24, Int(iSecond / 60) Mod 60, iSecond Mod 60)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                dtResult = DateTime.MinValue
            End Try
            Return dtResult
        End Function

        ''' <summary>
        ''' Only the first word is used, matched case-insensitively against member names. "um800l"
        ''' gives UM800L, "UNKNOWN" matches the 0 member, and no match gives UNKNOWN.
        ''' </summary>
        Public Shared Function ToDeviceType(ByVal szDeviceName As String) As DeviceTypeConstants
            szDeviceName = Trim(szDeviceName)
            Dim iResult As DeviceTypeConstants = CType(0, DeviceTypeConstants)
            Dim iIndex As Integer = InStr(szDeviceName, " ")
            If 0 < iIndex Then
                szDeviceName = Left(szDeviceName, iIndex - 1)
            End If
            szDeviceName = szDeviceName.ToUpper()

            Dim szNames() As String = [Enum].GetNames(iResult.GetType())
            ' GetNames and GetValues list members in the same order, so index i pairs each name
            ' with its value.
            Dim iValues() As DeviceTypeConstants = CType([Enum].GetValues(iResult.GetType()), DeviceTypeConstants())

            iResult = DeviceTypeConstants.UNKNOWN
            For iIndex = 0 To szNames.Length - 1
                ' Names must match exactly apart from case. "PA-T4329" does not match PA_T4329, so
                ' such devices get their type only from the ROM table (ROM-T1971).
                If UCase(szNames(iIndex)) = szDeviceName Then
                    iResult = iValues(iIndex)
                    Exit For
                End If
            Next

            Return iResult
        End Function

        ''' <summary>
        ''' Decided by ROM number first, then by DeviceSeries. T1543 needs Version 1.005004 or
        ''' higher, and an unparsed version of -1 fails that test.
        ''' </summary>
        Public ReadOnly Property IsRSSIThreshHoldOnHead As Boolean
            Get
                Dim bResult As Boolean = False
                Select Case Me.ROMNumber
                    Case "ROM-T1543"
                        If Version >= ToVersion("V1.05R4") Then bResult = True
                    Case "ROM-T1628", "ROM-T1644", "ROM-T1631", "ROM-T1630"
                        bResult = True
                    Case "ROM-T1438", "ROM-T1724", "ROM-T1791"
                        bResult = True
                    Case Else
                        If DeviceSeriesConstants.UM800LSeries = Me.DeviceSeries Then
                            bResult = True
                        End If
                End Select
                Return bResult
            End Get
        End Property

        ''' <summary>
        ''' Only the bare UHF860 type is version-gated, at 1.005004 or higher. Other UHF860-series
        ''' types qualify only if listed.
        ''' </summary>
        Public ReadOnly Property IsSupportAntennaMultiplexer() As Boolean
            Get
                Dim bResult As Boolean = False
                Select Case Me.DeviceType
                    Case DeviceTypeConstants.UHF860
                        If Version >= ToVersion("V1.05R4") Then bResult = True
                    Case DeviceTypeConstants.UM864, DeviceTypeConstants.MUM808
                        bResult = True
                End Select

                Return bResult
            End Get
        End Property

        ''' <summary>
        ''' Defaults to one antenna. UHF860 gives 4, and otherwise ROM-T1591 gives 8.
        ''' </summary>
        Public ReadOnly Property MaxAntennas() As Integer
            Get
                Dim iResult As Integer = 1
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

                End Select
                Return bResult
            End Get
        End Property

        ''' <summary>
        ''' True unless excluded. UM800L and UM800C need at least V1.00R1 (1.000001), so an unparsed
        ''' version of -1 turns it off.
        ''' </summary>
        Public ReadOnly Property IsSupportScanTagSettings() As Boolean
            Get
                Dim bResult As Boolean = True
                Select Case Me.DeviceType
                    Case DeviceTypeConstants.UE600, DeviceTypeConstants.TA500, DeviceTypeConstants.PWD100, DeviceTypeConstants.RF385
                        bResult = False
                    Case DeviceTypeConstants.UM800L, DeviceTypeConstants.UM800C
                        If Me.Version < ToVersion("V1.00R1") Then bResult = False
                End Select
                Return bResult
            End Get
        End Property

        ''' <summary>
        ''' The listed types depend on the release date. A missing or unparsable date yields
        ''' MinValue, which is before 2017-11-01, so the result is False.
        ''' </summary>
        Public ReadOnly Property IsSupportReportTagSettings() As Boolean
            Get
                Dim bResult As Boolean = True
                Select Case Me.DeviceType
                    Case DeviceTypeConstants.TA500, DeviceTypeConstants.PWD100
                        bResult = False
                    Case DeviceTypeConstants.UE600, DeviceTypeConstants.UM800L, DeviceTypeConstants.UM800C, DeviceTypeConstants.RF385
                        Dim dt20171101 As New DateTime(2017, 11, 1)
                        If Me.VersionDate < dt20171101 Then bResult = False
                End Select
                Return bResult
            End Get
        End Property

        ''' <summary>
        ''' V1.00R0 is 1.0, so any parsed version of 1 or higher on ROM-T1556 qualifies.
        ''' </summary>
        Public ReadOnly Property IsSupport6BTag() As Boolean
            Get
                Dim bResult As Boolean = False
                Select Case Me.ROMNumber
                    Case "ROM-T1556"
                        If Me.Version >= ToVersion("V1.00R0") Then bResult = True
                End Select

                Return bResult
            End Get
        End Property

        ''' <summary>
        ''' For UHF860, three ROM numbers qualify outright, and any other needs 1.006 or higher.
        ''' UHF880 and UHF870 always qualify.
        ''' </summary>
        Public ReadOnly Property IsSupportAutoWithTID() As Boolean
            Get
                Dim bResult As Boolean = False
                Select Case Me.DeviceType
                    Case deviceinfo.devicetypeconstants.uhf860
                        Select Case Me.ROMNumber
                            Case "ROM-T1696", "ROM-T1689", "ROM-T1687"
                                bResult = True
                            Case Else
                                If Me.Version >= ToVersion("V1.06R0") Then bResult = True
                        End Select
                    Case deviceinfo.devicetypeconstants.uhf880, deviceinfo.devicetypeconstants.uhf870 : bResult = True
                End Select
                Return bResult
            End Get
        End Property

        Public ReadOnly Property IsSupportSecurityCode() As Boolean
            Get
                Dim bResult As Boolean = False
                Select Case Me.ROMNumber
                    Case "ROM-T1543" : If Me.Version >= ToVersion("V1.05R4") Then bResult = True
                End Select
                Return bResult
            End Get
        End Property

        ''' <summary>
        ''' Same shape as IsSupportAutoWithTID, but the UHF860 version threshold is V1.06R4,
        ''' 1.006004.
        ''' </summary>
        Public ReadOnly Property IsSupportAutoWithDeviceID() As Boolean
            Get
                Dim bResult As Boolean = False
                Select Case Me.DeviceType
                    Case deviceinfo.devicetypeconstants.uhf860
                        Select Case Me.ROMNumber
                            Case "ROM-T1696", "ROM-T1689", "ROM-T1687"
                                bResult = True
                            Case Else
                                If Me.Version >= ToVersion("V1.06R4") Then bResult = True
                        End Select
                    Case deviceinfo.devicetypeconstants.uhf880, deviceinfo.devicetypeconstants.uhf870 : bResult = True
                End Select
                Return bResult
            End Get
        End Property

        Public ReadOnly Property IsSupportRS232() As Boolean
            Get
                Dim bResult As Boolean = True
                Return bResult
            End Get
        End Property

        ''' <summary>
        ''' For UHF860 the test is strictly greater than V1.02R7 (1.002007), so exactly that version
        ''' does not qualify. UHF870 needs ROM-T1640.
        ''' </summary>
        Public ReadOnly Property IsSupportWiegand() As Boolean
            Get
                Dim bResult As Boolean = False
                Select Case Me.DeviceType
                    Case DeviceTypeConstants.UHF860
                        Select Case Me.ROMNumber

                            Case "ROM-T1696", "ROM-T1689", "ROM-T1687"
                                bResult = True

                            Case Else
                                If Version > ToVersion("V1.02R7") Then bResult = True

                        End Select

                    Case DeviceTypeConstants.UM800, DeviceTypeConstants.UM864, DeviceTypeConstants.AIO800 _
                        , DeviceTypeConstants.MUM808
                        bResult = True

                    Case DeviceTypeConstants.UHF870
                        Select Case Me.ROMNumber
                            Case "ROM-T1640"
                                bResult = True
                        End Select

                    Case DeviceTypeConstants.UHF880
                        bResult = True

                    ' Listed only to make it explicit that these stay False.
                    Case DeviceTypeConstants.UM860, DeviceTypeConstants.PCR800, DeviceTypeConstants.AMP800

                End Select

                Return bResult
            End Get
        End Property

        ''' <summary>
        ''' For UHF860 the test is strictly greater than V1.03R4 (1.003004). UHF870 qualifies only
        ''' with ROM-T1608.
        ''' </summary>
        Public ReadOnly Property IsSupportMulti485() As Boolean
            Get
                Dim bResult As Boolean = False
                Select Case Me.DeviceType
                    Case DeviceTypeConstants.UHF860
                        Select Case Me.ROMNumber

                            Case "ROM-T1696", "ROM-T1689", "ROM-T1687"
                                bResult = True

                            Case Else
                                If Version > ToVersion("V1.03R4") Then bResult = True

                        End Select

                    Case DeviceTypeConstants.UM800, DeviceTypeConstants.UM864, DeviceTypeConstants.AIO800 _
                        , DeviceTypeConstants.MUM808
                        bResult = True

                    Case DeviceTypeConstants.UHF870
                        If "ROM-T1608" = Me.ROMNumber Then
                            bResult = True
                        End If

                    Case DeviceTypeConstants.UHF880
                        bResult = True

                    Case DeviceTypeConstants.UM860, DeviceTypeConstants.PCR800, DeviceTypeConstants.AMP800

                End Select

                Return bResult
            End Get
        End Property

        Public ReadOnly Property IsSupportReadBankWithPassword() As Boolean
            Get
                Dim bResult As Boolean = False
                Select Case Me.DeviceType

                    Case DeviceTypeConstants.AMP800
                        ' V1.00R2 is 1.000002.
                        If Version >= ToVersion("V1.00R2") Then bResult = True

                End Select

                Return bResult
            End Get
        End Property

        Public ReadOnly Property VersionDate() As DateTime
            Get
                ' Reparsed from the stored text on every read; nothing is cached.
                Return GetVersionDate(Me.ROMFullVersion)
            End Get
        End Property

    End Class

#End Region

End Namespace
