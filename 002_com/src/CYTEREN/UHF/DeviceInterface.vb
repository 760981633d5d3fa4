' Defines the argument types for device events and a read-only view of a tag read.
' DeviceStatusChangedArgs adds a status kind and an integer value to the device and source
' identifiers held by DeviceEventArgsBase. TagInformationFormat keeps one TagInfo and exposes its
' fields through read-only properties, deriving the plain EPC and the text device ID on each read.
Imports CYTEREN.UHF.Parameters
Namespace CYTEREN.UHF
<DebuggerNonUserCode()>
<DebuggerDisplay("DeviceID: {DeviceID}, SourceID: {SourceID}")>
Public Class DeviceEventArgsBase
    Inherits EventArgs
    Public ReadOnly DeviceID As Integer
    Public ReadOnly SourceID As DeviceSourceIDConstants
    Public Sub New(iDeviceID As Integer, iSourceID As DeviceSourceIDConstants)
        DeviceID = iDeviceID : SourceID = iSourceID
    End Sub
    Enum DeviceSourceIDConstants
        GPIO = 0
        Status = 1
    End Enum
End Class

<DebuggerNonUserCode()>
<DebuggerDisplay("DeviceID: {DeviceID}, SourceID: {SourceID}, ID: {ID}, Status: {Status}")>
Public Class DeviceStatusChangedArgs
    Inherits DeviceEventArgsBase
    Public ReadOnly ID As StatusIDConstants
    Public ReadOnly Status As Int32
    Public Sub New(iDeviceID As Integer, iSourceID As DeviceSourceIDConstants, iStatusID As StatusIDConstants, iStatus As Int32)
        MyBase.New(iDeviceID, iSourceID)
        ID = iStatusID
        Status = iStatus
    End Sub

    ''' <summary>
    ''' Each status kind's value is the character code of its letter, so ScanTag is 83, Power is 80
    ''' and Battery is 66.
    ''' </summary>
    Enum StatusIDConstants
        ScanTag = Asc("S")
        Power = Asc("P")
        Battery = Asc("B")
    End Enum
End Class

Namespace Parameters
Public Class DeviceInformationFormat
    Public Property Version As String
End Class

Public Class TagInformationFormat
    Dim _tagInfo As TagInfo
    Public ReadOnly Property EpcHex As String
        Get
            ' Mid from position 5 drops the first four characters that PcEpcHex keeps, so
            ' "3000ABCD" gives "ABCD".
            Return Mid(_tagInfo.EPCHex, 5)
        End Get
    End Property
    Public ReadOnly Property TidHex As String
        Get
            Return _tagInfo.TIDHex
        End Get
    End Property
    Public ReadOnly Property PcEpcHex As String
        Get
            Return _tagInfo.EPCHex
        End Get
    End Property
    Public ReadOnly Property Rssi As Integer
        Get
            Return _tagInfo.RSSI
        End Get
    End Property
    Public ReadOnly Property DeviceID As String
        Get
            ' CStr turns the stored DeviceID into text on every read.
            Return CStr(_tagInfo.DeviceID)
        End Get
    End Property

    Public Sub New(tagInfo As TagInfo)
        _tagInfo = tagInfo
    End Sub
End Class
End Namespace
End Namespace
