' Keeps an editable list of network endpoints that converts to and from text, one endpoint per
' CRLF-separated line, and shows each endpoint as a four-column list-view row. IPAddressBook is
' the list and IPAddressItem is one row wrapping a NetCommPortWritable. Each setter on the row
' changes that endpoint and then rewrites the matching column, so the row and the endpoint stay in
' step. NetCommPortWritable adds setters over NetCommPort's protected fields, which is why the
' item holds it by that type. Text written by ToString is read back by Parse, which rebuilds each
' row from NetCommPort.Parse output.
Imports SysPhysicalAddress = System.Net.NetworkInformation.PhysicalAddress
Imports System.Text
Imports System.Net.Sockets

Namespace CYTEREN.UHF
''' <summary>
''' A List subclass, so callers add, remove and index items directly; only the text conversion is
''' added here.
''' </summary>
Public Class IPAddressBook
    Inherits List(Of IPAddressBook.IPAddressItem)
    ''' <summary>
    ''' Joins each item's text with CRLF and adds no trailing separator, so two items give "a" &amp;
    ''' vbCrLf &amp; "b" and an empty list gives an empty string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim szResult As New StringBuilder
        Dim oItrator As IPAddressItem
        Dim szRow As String
        For Each oItrator In Me
            szRow = oItrator.ToString
            With szResult
                If .Length > 0 Then .Append(vbCrLf)
                .Append(szRow)
            End With
        Next

        Return szResult.ToString
    End Function

    ''' <summary>
    ''' Reverses ToString: a Nothing argument yields an empty book, and lines for which
    ''' IPAddressItem.Parse returns Nothing are skipped, so the result can hold fewer items than the
    ''' text has lines.
    ''' </summary>
    Public Shared Function Parse(ByVal szListText As String) As IPAddressBook
        Dim oList As New IPAddressBook
        If szListText IsNot Nothing Then
            Dim oItem As IPAddressItem
            ' Splits only on the two-character CRLF; text separated by a bare LF stays in one
            ' piece and reaches the item parser whole.
            Dim sSplit() As String = Split(szListText, vbCrLf)
            Dim i As Integer
            For i = 0 To sSplit.Length - 1
                oItem = IPAddressItem.Parse(sSplit(i))
                If oItem IsNot Nothing Then oList.Add(oItem)
            Next
        End If

        Return oList
    End Function

    ''' <summary>
    ''' One list-view row per endpoint: Text holds the protocol, and the sub-items hold address,
    ''' port and MAC at the positions given by the ITEM_IDX constants.
    ''' </summary>
    <System.Diagnostics.DebuggerDisplay("{ToString()}")>
    Public Class IPAddressItem
        Inherits System.Windows.Forms.ListViewItem

        Private m_oCommPort As NetCommPortWritable
        ''' <summary>
        ''' Column positions within SubItems. Index 0 is the row's own Text, so the constructor sets
        ''' Text first and then adds the other three in this order.
        ''' </summary>
        Private Const ITEM_IDX_TYPE As Integer = 0
        Private Const ITEM_IDX_ADDRESS As Integer = 1
        Private Const ITEM_IDX_PORT As Integer = 2
        Private Const ITEM_IDX_MAC_ADDRESS As Integer = 3

        Public Sub New(ByVal oCommPort As NetCommPort)
            ' A writable port passed in is kept as the same object, so later edits through this
            ' item also change the caller's instance; any other NetCommPort is copied field by
            ' field into a new writable one.
            If TypeOf (oCommPort) Is NetCommPortWritable Then
                m_oCommPort = DirectCast(oCommPort, NetCommPortWritable)
            Else
                With oCommPort
                    m_oCommPort = New NetCommPortWritable(.NetworkInterfaceIndex, .Name, .IP, .Port, .MACAddress, .Protocol)
                End With
            End If
            With m_oCommPort
                MyBase.Text = .ProtocolName
                MyBase.SubItems.Add(.AddressName)
                MyBase.SubItems.Add(.Port.ToString)
                Dim szMac As String = Nothing
                ' The MAC column is added even when there is no address, so the port and MAC
                ' sub-items stay at indices 2 and 3.
                If .MACAddress IsNot Nothing Then szMac = .MACAddress.ToString
                MyBase.SubItems.Add(szMac)
            End With
        End Sub

        Public Sub New()
            ' Default row: IPAddress.Any over TCP, which through the matching NetCommPortWritable
            ' constructor gets interface index -1 and port 1001.
            Me.New(New NetCommPortWritable(System.Net.IPAddress.Any, System.Net.Sockets.ProtocolType.Tcp))
        End Sub
        Public Sub New(ByVal szAddressName As String, ByVal iPort As Integer, ByVal szMACAddress As String, ByVal iProtocol As System.Net.Sockets.ProtocolType)
            Me.New(New NetCommPortWritable(szAddressName, iPort, NetCommPort.ParseToMACAddress(szMACAddress), iProtocol))
        End Sub

        Public ReadOnly Property CommPort() As NetCommPort
            Get
                Return m_oCommPort
            End Get
        End Property

        Public Property ProtocolType() As System.Net.Sockets.ProtocolType
            Get
                Return m_oCommPort.Protocol
            End Get
            Set(ByVal value As System.Net.Sockets.ProtocolType)
                ' Only a real change touches the row; the first column then gets the enum member
                ' name, e.g. ProtocolType.Udp shows as "Udp".
                If value <> m_oCommPort.Protocol Then
                    m_oCommPort.Protocol = value
                    MyBase.Text = value.ToString
                End If
            End Set
        End Property

        Public Property Address() As String
            Get
                With m_oCommPort
                    Dim szIP As String = .Name
                    ' Prefers the stored name and falls back to the IP's text, returning Nothing
                    ' when both are missing.
                    If szIP Is Nothing Then If .IP IsNot Nothing Then szIP = .IP.ToString
                    Return szIP
                End With
            End Get
            Set(ByVal value As String)
                Dim szAddress As String = Nothing
                Dim oValue As String
                With m_oCommPort
                    oValue = .Name
                    If oValue Is Nothing Then
                        oValue = Nothing
                        If .IP IsNot Nothing Then oValue = .IP.ToString
                    End If
                End With

                ' An IP literal is normalised through IPAddress.Parse, e.g. "0:0:0:0:0:0:0:1"
                ' becomes "::1", so equivalent spellings compare equal; any parse failure,
                ' including a Nothing value, leaves the text as given.
                Dim oIP As System.Net.IPAddress
                Try
                    oIP = System.Net.IPAddress.Parse(value)
                Catch Ex As Exception
                    oIP = Nothing
                End Try

                If oIP IsNot Nothing Then
                    szAddress = oIP.ToString
                Else
                    szAddress = value
                End If

                ' VB string equality treats Nothing and an empty string as equal, so clearing an
                ' already empty address changes nothing.
                If oValue = szAddress Then
                    'Ok same
                Else
                    If oIP IsNot Nothing Then
                    Else
                        With m_oCommPort
                        End With
                    End If
                    ' The column receives the value as typed, not the normalised form used for the
                    ' comparison.
                    SubItems(ITEM_IDX_ADDRESS).Text = value
                End If
            End Set
        End Property

        Public Property Port() As Integer
            Get
                Return m_oCommPort.Port
            End Get
            Set(ByVal value As Integer)
                If value <> m_oCommPort.Port Then
                    m_oCommPort.Port = value
                    ' The column is refreshed from the endpoint rather than from value, because
                    ' the writable Port setter ignores values outside 0 to 65535; setting 70000
                    ' leaves the old port in both places.
                    SubItems(ITEM_IDX_PORT).Text = m_oCommPort.Port.ToString
                End If
            End Set
        End Property

        Public Property MACAddress() As String
            Get
                Dim szMACAddress As String = Nothing
                Dim oMac As SysPhysicalAddress = m_oCommPort.MACAddress
                If oMac IsNot Nothing Then szMACAddress = oMac.ToString
                Return szMACAddress
            End Get
            Set(ByVal value As String)
                ' Old and new values are compared as PhysicalAddress.ToString text, so two
                ' spellings of the same MAC count as no change.
                Dim szOldValue As String = Me.MACAddress
                Dim szMAC As String = Nothing
                Dim oNewMAC As SysPhysicalAddress = NetCommPort.ParseToMACAddress(value)
                If oNewMAC IsNot Nothing Then
                    szMAC = oNewMAC.ToString
                ElseIf value IsNot Nothing AndAlso value.Length > 0 Then
                    Throw New System.FormatException("Error Mac Address Format")
                End If

                If szOldValue = szMAC Then
                    'OK same
                Else
                    m_oCommPort.MACAddress = oNewMAC
                    SubItems(ITEM_IDX_MAC_ADDRESS).Text = szMAC
                End If
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return m_oCommPort.ToString
        End Function

        ''' <summary>
        ''' Returns Nothing when NetCommPortWritable.Parse yields no port, and IPAddressBook.Parse
        ''' uses that to skip the line.
        ''' </summary>
        Public Shared Function Parse(ByVal szCommPort As String) As IPAddressItem
            Dim oResult As IPAddressItem = Nothing
            Dim oCommPort As NetCommPort = NetCommPortWritable.Parse(szCommPort)
            If oCommPort IsNot Nothing Then
                oResult = New IPAddressItem(oCommPort)
            End If

            Return oResult
        End Function
    End Class

    'For access reador to properties 
    Private Class NetCommPortWritable
        Inherits NetCommPort

        ''' <summary>
        ''' Each overload forwards to the base constructor and fills omitted parts with defaults.
        ''' The interface index is -1 unless it is passed, except in the port-and-protocol overload,
        ''' which uses Integer.MaxValue. The port is 1001 where none is passed, and a missing name,
        ''' IP or MAC becomes Nothing.
        ''' </summary>
        Public Sub New(ByVal iNetworkInterfaceIndex As Integer, ByVal szEndPointName As String, ByVal oIPAddress As System.Net.IPAddress, ByVal iPort As Integer, _
                       ByVal oMACAddress As System.Net.NetworkInformation.PhysicalAddress, ByVal iProtocol As System.Net.Sockets.ProtocolType)
            MyBase.New(iNetworkInterfaceIndex, szEndPointName, oIPAddress, iPort, oMACAddress, iProtocol)
        End Sub

        Public Sub New(ByVal iNetworkInterfaceIndex As Integer, ByVal iPort As Integer, ByVal iProtocol As System.Net.Sockets.ProtocolType)
            MyBase.New(iNetworkInterfaceIndex, Nothing, Nothing, iPort, Nothing, iProtocol)
        End Sub

        Public Sub New(ByVal iPort As Integer, ByVal iProtocol As System.Net.Sockets.ProtocolType)
            MyBase.New(Integer.MaxValue, Nothing, Nothing, iPort, Nothing, iProtocol)
        End Sub

        Public Sub New(ByVal oIPAddress As System.Net.IPAddress, ByVal iPort As Integer, ByVal iProtocol As System.Net.Sockets.ProtocolType)
            MyBase.New(-1, Nothing, oIPAddress, iPort, Nothing, iProtocol)
        End Sub

        Public Sub New(ByVal szEndPointName As String, ByVal oIPAddress As System.Net.IPAddress, ByVal iPort As Integer, ByVal iProtocol As System.Net.Sockets.ProtocolType)
            MyBase.New(-1, szEndPointName, oIPAddress, iPort, Nothing, iProtocol)
        End Sub

        Public Sub New(ByVal szEndPointName As String, ByVal oIPAddress As System.Net.IPAddress, ByVal iPort As Integer, ByVal oMACAddress As System.Net.NetworkInformation.PhysicalAddress, ByVal iProtocol As System.Net.Sockets.ProtocolType)
            MyBase.New(-1, szEndPointName, oIPAddress, iPort, oMACAddress, iProtocol)
        End Sub

        Public Sub New(ByVal oIPAddress As System.Net.IPAddress, ByVal iProtocol As System.Net.Sockets.ProtocolType)
            MyBase.New(-1, Nothing, oIPAddress, 1001, Nothing, iProtocol)
        End Sub

        Public Sub New(ByVal szEndPointName As String, ByVal oIPAddress As System.Net.IPAddress, ByVal iProtocol As System.Net.Sockets.ProtocolType)
            MyBase.New(-1, szEndPointName, oIPAddress, 1001, Nothing, iProtocol)
        End Sub

        Public Sub New(ByVal szEndPointName As String, ByVal oIPAddress As System.Net.IPAddress, ByVal oMACAddress As System.Net.NetworkInformation.PhysicalAddress, ByVal iProtocol As System.Net.Sockets.ProtocolType)
            MyBase.New(-1, szEndPointName, oIPAddress, 1001, oMACAddress, iProtocol)
        End Sub

        Protected Sub New(ByVal oIPAndName As IPAndName, ByVal iPort As Integer, ByVal oMACAddress As System.Net.NetworkInformation.PhysicalAddress, ByVal iProtocol As System.Net.Sockets.ProtocolType)
            MyBase.New(-1, oIPAndName.Name, oIPAndName.IP, iPort, oMACAddress, iProtocol)
        End Sub

        Public Sub New(ByVal szAddressName As String, ByVal iPort As Integer, ByVal oMACAddress As System.Net.NetworkInformation.PhysicalAddress, ByVal iProtocol As System.Net.Sockets.ProtocolType)
            Me.New(New IPAndName(szAddressName), iPort, oMACAddress, iProtocol)
        End Sub

        ''' <summary>
        ''' The parameterless form defaults to loopback, TCP and port 1001.
        ''' </summary>
        Public Sub New()
            MyBase.New(-1, Nothing, System.Net.IPAddress.Loopback, 1001, Nothing, System.Net.Sockets.ProtocolType.Tcp)
        End Sub

        ''' <summary>
        ''' The Shadows members below add setters over the base class's protected fields. They apply
        ''' only when the object is reached through a NetCommPortWritable reference, not through the
        ''' NetCommPort returned by CommPort.
        ''' </summary>
        Public Shadows Property Name() As String
            Get
                Return m_szName
            End Get
            Set(ByVal value As String)
                m_szName = value
            End Set
        End Property
        Public Shadows Property AddressName() As String
            Get
                Return MyBase.AddressName
            End Get
            Set(ByVal value As String)
                ' The text is split by IPAndName, and its IP and Name replace the endpoint's
                ' address and the stored name together.
                Dim oNameIP As New IPAndName(value)
                IPAndPort.Address = oNameIP.IP
                m_szName = oNameIP.Name
            End Set
        End Property

        Public Shadows Property Port() As Integer
            Get
                ' With no endpoint object the getter falls through and returns 0, the default for
                ' Integer.
                If IPAndPort IsNot Nothing Then Return IPAndPort.Port
            End Get
            Set(ByVal value As Integer)
                ' Values outside the 16-bit port range 0 to 65535 are ignored without an error.
                If value >= 0 AndAlso value <= &HFFFF Then
                    IPAndPort.Port = value
                End If
            End Set
        End Property

        Public Shadows Property MACAddress() As System.Net.NetworkInformation.PhysicalAddress
            Get
                Return m_oMACAddress
            End Get
            Set(ByVal value As System.Net.NetworkInformation.PhysicalAddress)
                m_oMACAddress = value
            End Set
        End Property

        Public Shadows Property NetworkInterfaceIndex() As Integer
            Get
                Return m_iNetworkInterfaceIndex
            End Get
            Set(ByVal value As Integer)
                m_iNetworkInterfaceIndex = value
            End Set
        End Property

        Public Shadows Property Protocol() As System.Net.Sockets.ProtocolType
            Get
                Return m_iProtocol
            End Get
            Set(ByVal value As System.Net.Sockets.ProtocolType)
                m_iProtocol = value
            End Set
        End Property

        Public Shared Shadows Function Parse(ByVal szCommPort As String) As NetCommPortWritable
            Return Parse(szCommPort, Nothing)
        End Function
        ''' <summary>
        ''' Parsing is delegated to NetCommPort.Parse with the given default, and a successful
        ''' result is copied into a writable instance; Nothing passes through unchanged.
        ''' </summary>
        Public Shared Shadows Function Parse(ByVal szCommPort As String, ByVal oDefault As NetCommPort) As NetCommPortWritable

            Dim oResult As NetCommPortWritable = Nothing
            Dim oMyPort As NetCommPort = NetCommPort.Parse(szCommPort, oDefault)
            If oMyPort IsNot Nothing Then
                With oMyPort
                    oResult = New NetCommPortWritable(.NetworkInterfaceIndex, .Name, .IP, .Port, .MACAddress, .Protocol)
                End With
            End If

            Return oResult
        End Function
    End Class
End Class
End Namespace
