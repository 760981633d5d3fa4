Namespace com.cyteren
''' <summary>
''' This constructor is Friend, so only code in the same assembly can call it; both values are
''' stored unchanged.
''' </summary>
Public Class ScannedBleDeviceInfo
    Public Property MacAddress As String = Nothing
    Public Property DeviceName As String = Nothing
    Friend Sub New(ByVal macAddress As String, ByVal deviceName As String)
        Me.MacAddress = macAddress
        Me.DeviceName = deviceName
    End Sub
End Class

End Namespace
