Imports System.Text

Namespace com.cyteren
Friend Class BluetoothLeDeviceInfo

    Private _macAddressInUlong As ULong
    Private _macAddress As String
    Private _deviceName As String

    Public Sub New(ByVal macAddressInUlong As ULong, ByVal deviceName As String)
        _macAddressInUlong = macAddressInUlong
        _deviceName = deviceName

        Dim sb As New StringBuilder()

        ' Uppercase hex padded to 12 digits, so an address like &H1A2B3C4D5E6F is read as
        ' "1A2B3C4D5E6F" and becomes "1A:2B:3C:4D:5E:6F".
        Dim addr = macAddressInUlong.ToString("X012")
        For i = 0 To 10 Step 2
            sb.Append(addr, i, 2)
            ' The last pair, at index 10, gets no trailing colon.
            If i >= 10 Then
                Exit For
            End If
            sb.Append(":")
        Next

        _macAddress = sb.ToString()
    End Sub

    Public ReadOnly Property MacAddressInUlong() As ULong
        Get
            Return _macAddressInUlong
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return _deviceName
        End Get
    End Property

    Public ReadOnly Property MacAddress() As String
        Get
            Return _macAddress
        End Get
    End Property

    ''' <summary>
    ''' Hashes the formatted address string, which Equals compares, so equal entries always share a
    ''' hash code.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return MacAddress.GetHashCode()
    End Function

    Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
        Return Equals(TryCast(obj, BluetoothLeDeviceInfo))
    End Function

    ''' <summary>
    ''' Only the address decides equality, so two entries with different names but the same address
    ''' count as one device.
    ''' </summary>
    Public Overloads Function Equals(ByVal another As BluetoothLeDeviceInfo) As Boolean
        Return another IsNot Nothing AndAlso another.MacAddress = MacAddress
    End Function

End Class
End Namespace
