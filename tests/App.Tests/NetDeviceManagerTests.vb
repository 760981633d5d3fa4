Imports System.Net
Imports CYTEREN.UHF
Imports Xunit

''' <summary>NetDeviceManager's reading of a device's reply to the UDP search, as its receive callback reads it.</summary>
Public Class NetDeviceManagerTests

    <Fact>
    Public Sub AReplyWithAnAddressPartAboveFFIsNoDevice()
        Dim sender As New IPEndPoint(IPAddress.Loopback, 65535)
        Dim device As NetDeviceManager.NetDeviceInfo =
            NetDeviceManager.NetDeviceInfo.ParseCommandXInfo(sender, "GA0.1A.2B.3C.4D.5E/1001/---T*/0/R01/Reader1")
        Assert.Equal("Reader1", device.DeviceName)
        Assert.Equal(&H5E4D3C2B1A00L, device.ID)

        Assert.Null(NetDeviceManager.NetDeviceInfo.ParseCommandXInfo(sender, "GA0.1A.2B.3C.4D.1FF/1001/---T*/0/R01/Reader1"))
    End Sub

End Class
