Imports System.Threading
Imports CYTEREN.UHF
Imports Xunit

''' <summary>The jobs of CYTEREN.UHF.UHF, driven as NR800 drives them, against a FakeReader.</summary>
Public Class UhfTests

    <Fact>
    Public Sub ConnectReportsConnectedAndDisconnectReportsDisconnected()
        Using fake As New FakeReader(20), host As New UhfHost()
            Assert.True(host.Reader.Connect("COM20", "115200"))
            Assert.True(host.Reader.IsConnected)
            Assert.True(host.WaitFor("Connected COM20"))

            Assert.True(host.Reader.Disconnect())
            Assert.False(host.Reader.IsConnected)
            Assert.True(host.WaitFor("Disconnected COM20"))
        End Using
    End Sub

    <Fact>
    Public Sub ConnectRefusesAReaderThatFailsTheDeviceCheck()
        Using fake As New FakeReader(21), host As New UhfHost()
            fake.AnswersDeviceCheck = False

            Assert.False(host.Reader.Connect("COM21", "115200"))
            Assert.False(host.Reader.IsConnected)
            Assert.Equal(0, host.Count("Connected COM21"))
        End Using
    End Sub

    <Fact>
    Public Sub InventoryReportsTagsFromStartUntilStop()
        Using fake As New FakeReader(22), host As New UhfHost()
            Dim reader As UHF = host.Reader
            Assert.True(reader.Connect("COM22", "115200"))
            Assert.True(reader.StopInventory())
            Assert.True(reader.InitializeSettings())
            Assert.True(reader.StartInventory(UHF.RFScanTriggerSource.UHF, UHF.TagPresentedType.PCEPCUSER))

            Assert.True(fake.Received(&H12).Exists(Function(d) d.Length = 2 AndAlso d(0) = 0 AndAlso d(1) = &HFD))
            Assert.True(host.WaitFor("Tag E20000000000000000000001"))

            Assert.True(reader.StopInventory())
            Assert.False(fake.Scanning)
            Thread.Sleep(500)
            Dim seen As Integer = host.Count("Tag E20000000000000000000001")
            Thread.Sleep(500)
            Assert.Equal(seen, host.Count("Tag E20000000000000000000001"))
        End Using
    End Sub

End Class
