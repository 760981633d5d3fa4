Imports System.Net
Namespace com.cyteren.Parameters
    ''' <summary>
    ''' Holds only a Bluetooth name; the copy constructor leaves Name as Nothing when given Nothing.
    ''' </summary>
    Public Class BLESettings
        Public Property Name As String
        Public Sub New()
        End Sub

        Friend Sub New(another As BLESettings)
            If another IsNot Nothing Then
                Me.Name = another.Name
            End If
        End Sub

        ''' <summary>
        ''' Compares Name only, using VB string equality, under which Nothing and an empty string
        ''' count as equal.
        ''' </summary>
        Friend Function ValuesEqual(another As BLESettings) As Boolean
            Return Me.Name = another.Name
        End Function
    End Class

    ''' <summary>
    ''' By default DHCP is on and all three addresses are 0.0.0.0. The five-argument constructor
    ''' sets the static addresses but leaves DHCPEnabled True.
    ''' </summary>
    Public Class WiFiSettings
        Public Property SSID As String
        Public Property Password As String
        Public Property DHCPEnabled As Boolean = True
        Public Property StaticIP As IPAddress = System.Net.IPAddress.Parse("0.0.0.0")
        Public Property SubnetMask As IPAddress = System.Net.IPAddress.Parse("0.0.0.0")
        Public Property Gateway As IPAddress = System.Net.IPAddress.Parse("0.0.0.0")

        Public Sub New()
        End Sub

        Public Sub New(ssid As String, password As String)
            Me.SSID = ssid
            Me.Password = password
        End Sub

        Public Sub New(ssid As String, password As String, staticIP As IPAddress, subnetMask As IPAddress, gateway As IPAddress)
            Me.SSID = ssid
            Me.Password = password
            Me.StaticIP = staticIP
            Me.SubnetMask = subnetMask
            Me.Gateway = gateway
        End Sub

        ''' <summary>
        ''' Re-parses each address from its text, so the copy holds its own IPAddress objects. A
        ''' Nothing source leaves every default in place.
        ''' </summary>
        Friend Sub New(another As WiFiSettings)
            If another IsNot Nothing Then
                Me.SSID = another.SSID
                Me.Password = another.Password
                Me.DHCPEnabled = another.DHCPEnabled
                Me.StaticIP = System.Net.IPAddress.Parse(another.StaticIP.ToString)
                Me.SubnetMask = System.Net.IPAddress.Parse(another.SubnetMask.ToString)
                Me.Gateway = System.Net.IPAddress.Parse(another.Gateway.ToString)
            End If
        End Sub

        ''' <summary>
        ''' Compares addresses by their text form and compares strings with VB =, where Nothing
        ''' equals empty. A Nothing argument returns False.
        ''' </summary>
        Friend Function ValuesEqual(another As WiFiSettings) As Boolean
            If another Is Nothing Then Return False

            Return Me.SSID = another.SSID AndAlso _
            Me.Password = another.Password AndAlso _
            Me.DHCPEnabled = another.DHCPEnabled AndAlso _
            Me.StaticIP.ToString = another.StaticIP.ToString AndAlso _
            Me.SubnetMask.ToString = another.SubnetMask.ToString AndAlso _
            Me.Gateway.ToString = another.Gateway.ToString
        End Function
    End Class
End Namespace
