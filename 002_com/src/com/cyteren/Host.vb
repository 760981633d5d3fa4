Imports System.Collections.Generic

Namespace com.cyteren
''' <summary>
''' Owns one GNetPlus over HID, serial, TCP and BLE transports and turns its port events into
''' OnPortStateChanged. Each instance joins a shared list so that RaiseComportEvent can broadcast to
''' every Host.
''' </summary>
<DebuggerNonUserCode()>
Public Class Host
#Region "Members"
    Private WithEvents _gNetPlus As GNetPlus
    Private _ble As BLEClientComm = New BLEClientComm
    Private _BleDeviceSearcherEnabled As Boolean

    ''' <summary>
    ''' Guards _allHosts, which the constructor adds to and RaiseComportEvent iterates.
    ''' </summary>
    Private Shared _allHostsLock As New Object
    Private Shared _allHosts As List(Of Host) = New List(Of Host)
#End Region

#Region "Events"
    ''' <summary>
    ''' RaiseCommEvent and _gNetPlus_OnPort map each IMSComm.CommPortEventConstants value
    ''' to this enum explicitly.
    ''' </summary>
    Public Enum PortState
        PlugIn = 0
        Removed = 1
        RemovedAndClosed = 2
    End Enum
    Public Event OnPortStateChanged(ByVal sender As Object, ByVal portName As String, ByVal portState As PortState)

#End Region

#Region "Methods"
    Public Sub New()
        Dim usbName As String = $"{SdkOption.UsbDevicePrefix} (Name)"
        If Not usbName Is Nothing AndAlso usbName.Length > 0 AndAlso Not IsNumeric(usbName) Then
            ' The same _ble instance is passed to GNetPlus. BleDeviceSearcherEnabled and
            ' GetBlePortInfo therefore act on the transport that GNetPlus uses.
            _gNetPlus = New GNetPlus(New IMSComm() {New GHIDComm(usbName), New MSComm(), New TCPClientComm(), _ble})
        Else
            _gNetPlus = New GNetPlus(New IMSComm() {New GHIDComm(), New MSComm(), New TCPClientComm(), _ble})
        End If

        SyncLock _allHostsLock
            _allHosts.Add(Me)
        End SyncLock
    End Sub
    <Obsolete("Use GetPortNames() instead")>
    Public Function GetPortCount() As Integer
        Return _gNetPlus.NumberOfCommPorts()
    End Function

    <Obsolete("Use GetPortNames() instead")>
    Public Function GetPortName(ByVal index As Integer) As String
        Return _gNetPlus.EnumCommPort(index)
    End Function

    ''' <summary>
    ''' An exception during enumeration ends the loop, and the names gathered so far are returned.
    ''' The result may be empty but is never Nothing.
    ''' </summary>
    Public Function GetPortNames() As List(Of String)
        Dim result As New List(Of String)
        Try
            Dim portCount As Integer = _gNetPlus.NumberOfCommPorts()
            For i = 0 To (portCount - 1)
                result.Add(_gNetPlus.EnumCommPort(i))
            Next
        Catch
        End Try
        Return result

    End Function

    ''' <summary>
    ''' Events other than these three are ignored.
    ''' </summary>
    Private Sub _gNetPlus_OnPort(ByVal sender As Object, ByVal action As IMSComm.CommPortEventConstants, ByVal CommPort As String) Handles _gNetPlus.OnPort

        Select Case action
            Case IMSComm.CommPortEventConstants.comEvPlugin
                RaiseEvent OnPortStateChanged(sender, CommPort, Host.PortState.PlugIn)
            Case IMSComm.CommPortEventConstants.comEvRemove
                RaiseEvent OnPortStateChanged(sender, CommPort, Host.PortState.Removed)
            Case IMSComm.CommPortEventConstants.comEvRemoveClosed
                RaiseEvent OnPortStateChanged(sender, CommPort, Host.PortState.RemovedAndClosed)
        End Select
    End Sub

    ''' <summary>
    ''' Reads and writes the shared searcher's Breaked flag, inverted. The setting applies to the
    ''' whole process, not only to this Host.
    ''' </summary>
    Public Property NetDeviceSearcherEnabled As Boolean
        Get
            Return Not NetDeviceManager.Searcher.Breaked
        End Get
        Set(ByVal value As Boolean)
            NetDeviceManager.Searcher.Breaked = Not value
        End Set
    End Property

    Public Property BleDeviceSearcherEnabled As Boolean
        Get
            Return _ble.StartScan
        End Get
        Set(ByVal value As Boolean)
            _ble.StartScan = value
        End Set
    End Property

    Public Function GetBlePortInfo(ByVal portName As String) As ScannedBleDeviceInfo
        Return _ble.GetBlePortInfo(portName)
    End Function

    ''' <summary>
    ''' Every host's handlers run while the lock is held, so a slow handler delays other broadcasts
    ''' and new Host registrations.
    ''' </summary>
    Friend Shared Sub RaiseComportEvent(ByVal action As IMSComm.CommPortEventConstants, ByVal CommPort As String)
        SyncLock _allHostsLock
            For Each h As Host In _allHosts
                h.RaiseCommEvent(action, CommPort)
            Next
        End SyncLock


    End Sub
    Private Sub RaiseCommEvent(ByVal action As IMSComm.CommPortEventConstants, ByVal CommPort As String)
        _gNetPlus_OnPort(Me, action, CommPort)
    End Sub

#End Region
End Class
End Namespace
