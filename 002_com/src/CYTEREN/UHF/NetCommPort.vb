' Describes one network endpoint and converts it to and from a text form such as
' "TCP:{Name|IP}:{Port} [IP:{Address}, MAC:{MAC}]". The endpoint holds a protocol, an IP address
' or host name, a port, an optional MAC address and a network interface index. All public
' constructors pass through one protected constructor that fills the immutable IPAndPort endpoint,
' and the interface index alone decides listen versus connect mode. GetCommPortInfo builds the
' text behind CommPort, CommPortEx and ToString, and the shared Parse reads that text back,
' keeping only the last parsed string and its result in a shared cache. Compare orders endpoints
' by protocol, interface index, port and address bytes.
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

Namespace CYTEREN.UHF
    ''' <summary>
    ''' The debugger shows instances through ToString, so the display leaves out the MAC address,
    ''' and DebuggerNonUserCode makes the debugger step over this class's code.
    ''' </summary>
    <System.Diagnostics.DebuggerDisplay("{ToString()}"), _
     System.Diagnostics.DebuggerNonUserCode()> _
    Public Class NetCommPort
        '/* =================================================================== */
        '/* ----------------------------------------------------------------------- Constant */
        Public Const DEFAULT_PORT As Integer = 1001
        Public Const INTERFACE_INDEX_ALL As Integer = Integer.MaxValue 'Listen 0.0.0.0:1001
        ''' <summary>
        ''' Every index other than this one, including INTERFACE_INDEX_ALL and real interface
        ''' numbers, makes IsListeneMode return True.
        ''' </summary>
        Public Const INTERFACE_INDEX_INVALID As Integer = -1 'Connect to 127.0.0.1:1001
#Region "Parse Class"
        '/* ----------------------------------------------------------------------- Parse Class */
        Protected Class IPAndName
            Public ReadOnly Name As String
            Public ReadOnly IP As System.Net.IPAddress

            ''' <summary>
            ''' Splits a text address into exactly one of two forms: a parsable IP literal sets IP
            ''' and leaves Name Nothing, while any other text is kept as Name with IP set to
            ''' IPAddress.Any, so IP never ends up Nothing.
            ''' </summary>
            Public Sub New(ByVal szAddressName As String)
                Dim oIPAddress As System.Net.IPAddress

                Try
                    oIPAddress = System.Net.IPAddress.Parse(szAddressName)
                Catch oEx As Exception
                    oIPAddress = Nothing
                End Try

                If Not oIPAddress Is Nothing Then 'Is IP
                    IP = oIPAddress
                    Name = Nothing
                Else 'Is Domain, Name, Bluetooth, ... etc
                    IP = System.Net.IPAddress.Any
                    Name = szAddressName
                End If
            End Sub
        End Class

        ''' <summary>
        ''' Immutable pair of the exact string last given to Parse and the NetCommPort built from
        ''' it; holding both in one object lets Parse read them together as one consistent entry.
        ''' </summary>
        Private Class ParseCache
            '/* ----------------------------------------------------------------------- Parse Cache */
            Public ReadOnly ParseText As String
            Public ReadOnly CommPort As NetCommPort

            Public Sub New(ByVal szCommPort As String, ByVal oNetCommPort As NetCommPort)
                ParseText = szCommPort
                CommPort = oNetCommPort
            End Sub
        End Class
#End Region
        '/* ----------------------------------------------------------------------- Member Variable */
        Protected m_szName As String
        Protected m_oMACAddress As PhysicalAddress
        Protected m_iNetworkInterfaceIndex As Integer '-1:Invalid(Transmitter), int.MaxValue:All(Listener)
        Protected m_iProtocol As ProtocolType '-1:Invalid, TCP, UDP
        ''' <summary>
        ''' Fixed at construction; IP, Port, Address and the Compare ordering all read from this
        ''' endpoint.
        ''' </summary>
        Public ReadOnly IPAndPort As System.Net.IPEndPoint '(Address & Port)
        '/* ----------------------------------------------------------------------- Parse Cache */
        Private Shared ms_oParseCache As ParseCache = Nothing

        ''' <summary>
        ''' Every public constructor delegates here. A Nothing address becomes IPAddress.Any, so
        ''' IPAndPort.Address is never Nothing, and a port outside 0..65535 makes the IPEndPoint
        ''' constructor throw ArgumentOutOfRangeException.
        ''' </summary>
        Protected Sub New(ByVal iNetworkInterfaceIndex As Integer, ByVal szEndPointName As String, ByVal oIPAddress As System.Net.IPAddress, ByVal iPort As Integer, ByVal oMACAddress As PhysicalAddress, ByVal iProtocol As ProtocolType)
            MyBase.New()

            m_iProtocol = iProtocol
            m_szName = szEndPointName
            m_oMACAddress = oMACAddress

            If oIPAddress Is Nothing Then oIPAddress = System.Net.IPAddress.Any
            IPAndPort = New System.Net.IPEndPoint(oIPAddress, iPort)
            m_iNetworkInterfaceIndex = iNetworkInterfaceIndex
        End Sub

        '/* ---------------------------------------------------------------------------------------- Construct For Listen 0.0.0.0:1001 */
        Public Sub New(ByVal iNetworkInterfaceIndex As Integer, ByVal iPort As Integer, ByVal iProtocol As ProtocolType)
            ' Listen mode is marked by the interface index, not by the address; these listen
            ' constructors store IPAddress.Any.
            Me.New(iNetworkInterfaceIndex, Nothing, System.Net.IPAddress.Any, iPort, Nothing, iProtocol)
        End Sub

        Public Sub New(ByVal iPort As Integer, ByVal iProtocol As ProtocolType)
            Me.New(INTERFACE_INDEX_ALL, Nothing, System.Net.IPAddress.Any, iPort, Nothing, iProtocol)
        End Sub

        Public Sub New(ByVal iProtocol As ProtocolType)
            Me.New(INTERFACE_INDEX_ALL, Nothing, System.Net.IPAddress.Any, DEFAULT_PORT, Nothing, iProtocol)
        End Sub
        '/* ---------------------------------------------------------------------------------------- Construct For Connect 127.0.0.1:1001 */
        Public Sub New(ByVal oIPAddress As System.Net.IPAddress, ByVal iPort As Integer, ByVal iProtocol As ProtocolType)
            ' The connect-mode constructors all pass INTERFACE_INDEX_INVALID, so IsListeneMode is
            ' False for them; a Nothing address passed here still becomes IPAddress.Any.
            Me.New(INTERFACE_INDEX_INVALID, Nothing, oIPAddress, iPort, Nothing, iProtocol)
        End Sub

        Public Sub New(ByVal szEndPointName As String, ByVal oIPAddress As System.Net.IPAddress, ByVal iPort As Integer, ByVal iProtocol As ProtocolType)
            Me.New(INTERFACE_INDEX_INVALID, szEndPointName, oIPAddress, iPort, Nothing, iProtocol)
        End Sub

        Public Sub New(ByVal szEndPointName As String, ByVal oIPAddress As System.Net.IPAddress, ByVal iPort As Integer, _
        ByVal oMACAddress As PhysicalAddress, ByVal iProtocol As ProtocolType)
            Me.New(INTERFACE_INDEX_INVALID, szEndPointName, oIPAddress, iPort, oMACAddress, iProtocol)
        End Sub

        Public Sub New(ByVal oIPAddress As System.Net.IPAddress, ByVal iProtocol As ProtocolType)
            Me.New(INTERFACE_INDEX_INVALID, Nothing, oIPAddress, DEFAULT_PORT, Nothing, iProtocol)
        End Sub

        Public Sub New(ByVal szEndPointName As String, ByVal oIPAddress As System.Net.IPAddress, ByVal iProtocol As ProtocolType)
            Me.New(INTERFACE_INDEX_INVALID, szEndPointName, oIPAddress, DEFAULT_PORT, Nothing, iProtocol)
        End Sub

        Public Sub New(ByVal szEndPointName As String, ByVal oIPAddress As System.Net.IPAddress, ByVal oMACAddress As PhysicalAddress, ByVal iProtocol As ProtocolType)
            Me.New(INTERFACE_INDEX_INVALID, szEndPointName, oIPAddress, DEFAULT_PORT, oMACAddress, iProtocol)
        End Sub
        '/* ---------------------------------------------------------------------------------------- Construct For Default */
        Public Sub New()
            ' The parameterless form yields a TCP endpoint in connect mode with no name and
            ' address Any on DEFAULT_PORT, so CommPort and ToString return Nothing for it.
            Me.New(INTERFACE_INDEX_INVALID, Nothing, System.Net.IPAddress.Any, DEFAULT_PORT, Nothing, ProtocolType.Tcp)
        End Sub
        '/* ----------------------------------------------------------------------- Property */
        Public Overridable ReadOnly Property Name() As String
            Get
                Return m_szName
            End Get
        End Property

        Public Overridable ReadOnly Property IP() As System.Net.IPAddress
            Get
                Return Me.IPAndPort.Address
            End Get
        End Property

        Public Overridable ReadOnly Property Port() As Integer
            Get
                Return Me.IPAndPort.Port
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing for IPAddress.Any; AddressName and GetCommPortInfo rely on that to treat
        ''' the address as absent.
        ''' </summary>
        Public Overridable ReadOnly Property Address() As String '(Without Port)
            Get
                Dim szAddress As String = Nothing
                Dim oIPAddress As System.Net.IPAddress

                oIPAddress = Me.IPAndPort.Address
                If Not oIPAddress Is Nothing Then
                    If Not Equals(oIPAddress, System.Net.IPAddress.Any) Then 'Not Set Or Listeneing All Interface
                        szAddress = oIPAddress.ToString
                    End If
                End If

                Return szAddress
            End Get
        End Property

        Public Overridable ReadOnly Property AddressName() As String '(Without Port)
            Get
                Dim szAddressName As String

                ' A name, when set, takes priority over the address text; with neither a name nor
                ' a non-Any address the result is Nothing.
                szAddressName = m_szName
                If szAddressName Is Nothing Then
                    szAddressName = Me.Address
                End If

                Return szAddressName
            End Get
        End Property

        Public Overridable ReadOnly Property MACAddress() As PhysicalAddress
            Get
                Return m_oMACAddress
            End Get
        End Property

        Public Overridable ReadOnly Property NetworkInterfaceIndex() As Integer
            Get
                Return m_iNetworkInterfaceIndex
            End Get
        End Property

        Public Overridable ReadOnly Property Protocol() As ProtocolType
            Get
                Return m_iProtocol
            End Get
        End Property

        Public Overridable ReadOnly Property IsListeneMode() As Boolean
            Get
                Dim bResult As Boolean = False

                ' Only the connect marker -1 counts as not listening; a specific interface index
                ' is treated as listening, just like INTERFACE_INDEX_ALL.
                If INTERFACE_INDEX_INVALID <> m_iNetworkInterfaceIndex Then
                    bResult = True
                End If

                Return bResult
            End Get
        End Property

        Public Overridable ReadOnly Property IsAnyAddress() As Boolean
            Get
                Dim bResult As Boolean = False

                ' Without a name this returns False whatever the address is. With a name it is
                ' True only when the stored address is IPAddress.Any, as Parse leaves it for a
                ' host-name string with no IP option.
                If Not m_szName Is Nothing Then
                    bResult = Equals(Me.IPAndPort.Address, IPAddress.Any)
                End If

                Return bResult
            End Get
        End Property

        Public Overridable ReadOnly Property IsLoopbackAddress() As Boolean
            Get
                Dim bResult As Boolean = False

                If Not m_szName Is Nothing Then
                    bResult = Equals(Me.IPAndPort.Address, IPAddress.Loopback)
                End If

                Return bResult
            End Get
        End Property

        Public Overridable ReadOnly Property ProtocolName() As String
            Get
                ' Gives the upper-cased enum name, for example "TCP" or "UDP"; for
                ' ProtocolType.Unknown this is "UNKNOWN".
                Return m_iProtocol.ToString.ToUpper
            End Get
        End Property
        '/* ----------------------------------------------------------------------- Shared Function */
        Private Shared Function CompareIPAddress(ByVal oIPAddressA As System.Net.IPAddress, ByVal oIPAddressB As System.Net.IPAddress) As Integer
            Dim iResult As Integer = 0
            Dim abIPAddressA() As Byte
            Dim abIPAddressB() As Byte
            Dim iIndex As Integer

            If Not oIPAddressA Is Nothing Then
                If Not oIPAddressB Is Nothing Then
                    abIPAddressA = oIPAddressA.GetAddressBytes()
                    abIPAddressB = oIPAddressB.GetAddressBytes()
                    If abIPAddressA.Length < abIPAddressB.Length Then
                        iResult = -1
                    ElseIf abIPAddressA.Length > abIPAddressB.Length Then
                        iResult = 1
                    Else
                        For iIndex = 0 To abIPAddressA.Length - 1
                            ' Bytes are widened to Integer before subtracting so that the
                            ' difference can go negative.
                            iResult = CInt(abIPAddressA(iIndex)) - CInt(abIPAddressB(iIndex))
                            If 0 < iResult Then
                                iResult = 1
                                Exit For
                            ElseIf 0 > iResult Then
                                iResult = -1
                                Exit For
                            End If
                        Next
                    End If
                Else
                    iResult = -1
                End If
            End If

            Return iResult
        End Function

        ''' <summary>
        ''' Orders by protocol enum value (Tcp 6 before Udp 17), then interface index (connect ports
        ''' at -1 before any listening index), then port, then address bytes. Name and MACAddress
        ''' play no part, so endpoints that differ only in them compare as 0. A Nothing first port
        ''' gives 0, and a Nothing second port alone gives -1.
        ''' </summary>
        Public Shared Function Compare(ByVal oPortA As NetCommPort, ByVal oPortB As NetCommPort) As Integer
            Dim iResult As Integer = 0

            If Not oPortA Is Nothing Then
                If Not oPortB Is Nothing Then
                    iResult = CInt(oPortA.Protocol) - CInt(oPortB.Protocol)
                    If iResult = 0 Then
                        ' CompareTo is used rather than subtraction, because INTERFACE_INDEX_ALL
                        ' minus -1 would overflow Integer and throw.
                        iResult = oPortA.NetworkInterfaceIndex.CompareTo(oPortB.NetworkInterfaceIndex)
                        If iResult = 0 Then
                            ' Plain subtraction is fine here because IPEndPoint keeps ports within
                            ' 0..65535.
                            iResult = oPortA.Port - oPortB.Port
                            If iResult = 0 Then
                                iResult = CompareIPAddress(oPortA.IP, oPortB.IP)
                            End If
                        End If
                    End If
                Else
                    iResult = -1
                End If
            End If

            Return iResult
        End Function
        '/* ----------------------------------------------------------------------- Public Overridable Function */
        Private Function GetCommPortInfo(ByVal bIsAllInfo As Boolean) As String '{Protocol}:{Address|IP}:{Port} [IP:{Address},MAC:{MAC Address}]
            '!! Shared Function: Parse()

            Dim oResultBuf As New System.Text.StringBuilder
            Dim oCommPortBuf As New System.Text.StringBuilder
            Dim szCommPort As String = Nothing
            Dim szIP As String
            Dim szName As String

            ' Blank or whitespace-only names and addresses are folded to Nothing so they count as
            ' absent below.
            szName = m_szName
            If Not szName Is Nothing Then
                szName = szName.Trim()
                If szName.Length = 0 Then szName = Nothing
            End If

            szIP = Me.Address
            If Not szIP Is Nothing Then
                szIP = szIP.Trim()
                If szIP.Length = 0 Then szIP = Nothing
            End If

            With oCommPortBuf
                If (szName Is Nothing) AndAlso (szIP Is Nothing) Then
                    'nops
                Else
                    Select Case m_iProtocol
                        Case ProtocolType.Tcp
                            .Append("TCP:")
                        Case ProtocolType.Udp
                            .Append("UDP:")
                    End Select
                End If

                ' The buffer is empty only when no TCP or UDP prefix was written, so other
                ' protocols produce no text at all.
                If 0 < .Length() Then
                    If (Not szIP Is Nothing) OrElse (Not szName Is Nothing) Then
                        If Not szName Is Nothing Then
                            .Append(szName)
                        Else
                            .Append(szIP)
                            ' Clearing szIP stops the address from also being written into the
                            ' bracket tail.
                            szIP = Nothing 'Clear Flag
                        End If

                        If 0 > Me.Port Then 'Not Set Or Sending to 0.0.0.0 Address
                            'nops
                        Else
                            .Append(":")
                            .Append(CStr(Me.Port))
                        End If

                        If Not szIP Is Nothing Then
                            With oResultBuf
                                .Append("IP:")
                                .Append(szIP)
                            End With
                        End If

                        If bIsAllInfo Then
                            If Not m_oMACAddress Is Nothing Then
                                With oResultBuf
                                    If 0 < .Length Then .Append(", ")
                                    .Append("MAC:")
                                    ' StringBuilder.Replace runs on the whole tail buffer and
                                    ' strips the dashes that BitConverter puts between bytes,
                                    ' leaving 12 upper-case hex digits, the form ParseToMACAddress
                                    ' accepts.
                                    .Append(System.BitConverter.ToString(m_oMACAddress.GetAddressBytes())).Replace("-", "")
                                End With
                            End If
                        End If

                        ' Options are joined with ", "; Parse splits on the comma and trims each
                        ' key and value, so this tail reads back.
                        If 0 < oResultBuf.Length Then
                            With oCommPortBuf
                                .Append(" [")
                                .Append(oResultBuf.ToString)
                                .Append("]")
                            End With
                        End If

                        szCommPort = .ToString
                    End If
                End If
            End With

            Return szCommPort
        End Function

        Public ReadOnly Property CommPort() As String
            Get
                ' CommPort and ToString leave out the MAC address; only CommPortEx includes it.
                Return GetCommPortInfo(False)
            End Get
        End Property

        Public ReadOnly Property CommPortEx() As String
            Get
                Return GetCommPortInfo(True)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return GetCommPortInfo(False)
        End Function
        '/* ----------------------------------------------------------------------- Public Shared Function */
        Public Shared Function ParseToMACAddress(ByVal szMACAddress As String) As PhysicalAddress
            ' Accepts 12 hex digits, or 17 characters with dash or colon separators, upper-casing
            ' the text first; colons become dashes before PhysicalAddress.Parse. Any other length,
            ' Nothing, or text that PhysicalAddress.Parse rejects yields Nothing rather than an
            ' exception.
            Dim oMACAddress As PhysicalAddress

            Try
                oMACAddress = Nothing
                If Not szMACAddress Is Nothing Then
                    szMACAddress = szMACAddress.ToUpper
                    If 12 = szMACAddress.Length Then
                        oMACAddress = PhysicalAddress.Parse(szMACAddress) '001122AABBCC
                    ElseIf 17 = szMACAddress.Length Then
                        ' The replacement needs a colon after position 0; a string whose only
                        ' colon is at the start is parsed as is.
                        If 0 < szMACAddress.IndexOf(":"c) Then szMACAddress = szMACAddress.Replace(":"c, "-"c) '00:11:22:AA:BB:CC
                        oMACAddress = PhysicalAddress.Parse(szMACAddress) '00-11-22-AA-BB-CC
                    End If
                End If
            Catch oEx As Exception
                oMACAddress = Nothing
            End Try

            Return oMACAddress
        End Function

        Public Shared Function ParseToProtocolType(ByVal szCommPort As String) As ProtocolType
            ' Matches the prefix case-insensitively, so "tcp:host" gives Tcp. Anything without a
            ' TCP: or UDP: prefix, including Nothing, gives Unknown, which Parse treats as
            ' unparsable.
            Dim iProtocol As ProtocolType = ProtocolType.Unknown

            If Not szCommPort Is Nothing Then
                If szCommPort.StartsWith("TCP:", True, Nothing) Then 'Ignore Case
                    iProtocol = ProtocolType.Tcp
                ElseIf szCommPort.StartsWith("UDP:", True, Nothing) Then 'Ignore Case
                    iProtocol = ProtocolType.Udp
                End If
            End If

            Return iProtocol
        End Function

        ''' <summary>
        ''' Same as the two-argument form with no fallback, so text that cannot be parsed returns
        ''' Nothing.
        ''' </summary>
        Public Shared Function Parse(ByVal szCommPort As String) As NetCommPort
            Return Parse(szCommPort, Nothing)
        End Function

        ''' <summary>
        ''' Reads the format GetCommPortInfo writes. A string identical (case-sensitive) to the last
        ''' successfully parsed one returns the cached instance, and oDefault is then ignored.
        ''' Otherwise, text without a TCP: or UDP: prefix returns oDefault and leaves the cache
        ''' unchanged. Results are always built with INTERFACE_INDEX_INVALID, so IsListeneMode is
        ''' False for them.
        ''' </summary>
        Public Shared Function Parse(ByVal szCommPort As String, ByVal oDefault As NetCommPort) As NetCommPort
            '!! Overridable Function: ToString()

            Dim oNetCommPort As NetCommPort
            Dim szParseText As String
            Dim oParseCache As ParseCache

            oNetCommPort = Nothing
            szParseText = szCommPort
            ' The shared cache is read once into a local so that the text and the instance come
            ' from the same entry, even if another call replaces it meanwhile.
            oParseCache = ms_oParseCache
            If Not (oParseCache Is Nothing) Then
                With oParseCache
                    If String.Compare(.ParseText, szCommPort) = 0 Then oNetCommPort = .CommPort
                End With
            End If

            If oNetCommPort Is Nothing Then
                oNetCommPort = oDefault
                If Not szCommPort Is Nothing Then
                    Dim iDefaultPort As Integer = NetCommPort.DEFAULT_PORT
                    Dim oIPAddress As System.Net.IPAddress = System.Net.IPAddress.Any
                    Dim oMACAddress As PhysicalAddress = Nothing
                    Dim szName As String = Nothing
                    Dim iInterfaceIndex As Integer = INTERFACE_INDEX_INVALID
                    Dim iProtocol As ProtocolType = ProtocolType.Unknown
                    Dim iIndex As Integer = 0
                    Dim iPos As Integer
                    Dim szIP As String
                    Dim szKey As String
                    Dim szValue As String

                    ' The head ends at the first carriage return, else the first space, else the
                    ' first "[", else the end of the string; everything from that point on is
                    ' scanned for options.
                    iPos = szCommPort.IndexOf(vbCr)
                    If -1 = iPos Then
                        iPos = szCommPort.IndexOf(" "c)
                        If -1 = iPos Then iPos = szCommPort.IndexOf("["c)
                        If -1 = iPos Then iPos = szCommPort.Length
                    End If

                    szValue = szCommPort.Substring(iPos) '{Protocol}:{Address|IP}:{Port} [{Options}]
                    szCommPort = szCommPort.Substring(0, iPos)
                    If Not szValue Is Nothing Then
                        '{Protocol}:{Address|IP}:{Port} [IP:{Address},MAC:{MAC Address}]
                        iIndex = szValue.IndexOf("["c) '[
                        ' Only the text between the first "[" and the last "]" is kept: in the
                        ' example "[" sits at 1 and "]" at 18, leaving "MAC:001122AABBCC". Without
                        ' brackets, the tail is split as is.
                        If 0 < iIndex Then
                            iPos = szValue.LastIndexOf("]"c)
                            iIndex += 1 '[IP:{Address},MAC:{MAC Address}]
                            If iPos > iIndex Then szValue = szValue.Substring(iIndex, iPos - iIndex)
                        End If

                        'IP:{Address},MAC:{MAC Address}
                        Dim aszTemp() As String = Split(szValue, ",")
                        Dim iItem As Integer

                        ' Each comma-separated item needs a colon after its first character. Keys
                        ' are trimmed and upper-cased, values are trimmed, unknown keys are
                        ' ignored, and a later duplicate key overwrites an earlier one.
                        For iItem = 0 To aszTemp.Length - 1
                            szValue = aszTemp(iItem)
                            iIndex = szValue.IndexOf(":"c)
                            If 0 < iIndex Then
                                szKey = szValue.Substring(0, iIndex).Trim.ToUpper
                                szValue = szValue.Substring(iIndex + 1).Trim
                                Select Case szKey
                                    Case "IP"
                                        Try
                                            oIPAddress = System.Net.IPAddress.Parse(szValue)
                                        Catch oEx As Exception
                                            ' An unparsable IP option clears the address; the
                                            ' constructor turns Nothing back into IPAddress.Any.
                                            oIPAddress = Nothing
                                        End Try
                                    Case "NAME"
                                        szName = szValue
                                    Case "MAC"
                                        oMACAddress = ParseToMACAddress(szValue)
                                End Select
                            End If
                        Next
                    End If

                    iProtocol = ParseToProtocolType(szCommPort)
                    If ProtocolType.Unknown <> iProtocol Then
                        szIP = szCommPort.Substring(4)
                        iIndex = szIP.LastIndexOf(":"c)
                        If 0 < iIndex Then
                            If Integer.TryParse(szIP.Substring(iIndex + 1), iDefaultPort) Then
                                szIP = szIP.Substring(0, iIndex)
                            Else
                                ' TryParse writes 0 on failure, so the default port is restored
                                ' and the text after the colon stays part of the host.
                                iDefaultPort = NetCommPort.DEFAULT_PORT
                            End If
                        End If

                        Dim oMyIPAddress As System.Net.IPAddress

                        Try
                            oMyIPAddress = System.Net.IPAddress.Parse(szIP)
                        Catch ex As Exception
                            oMyIPAddress = Nothing
                        End Try

                        ' An IP literal in the head replaces any IP option. Otherwise the head is
                        ' taken as a host name, unless a non-empty NAME option already supplied
                        ' one, and the address stays as the IP option left it, or Any.
                        If Not oMyIPAddress Is Nothing Then
                            oIPAddress = oMyIPAddress
                        Else
                            If szName Is Nothing OrElse (0 = szName.Length) Then
                                szName = szIP
                            End If
                        End If

                        oNetCommPort = New NetCommPort(iInterfaceIndex, szName, oIPAddress, iDefaultPort, oMACAddress, iProtocol)
                        ' Only successful parses are cached, keyed by the untouched input text
                        ' including its options.
                        ms_oParseCache = New ParseCache(szParseText, oNetCommPort)
                    End If
                End If
            End If

            Return oNetCommPort
        End Function
        '/* =================================================================== */
    End Class
End Namespace
