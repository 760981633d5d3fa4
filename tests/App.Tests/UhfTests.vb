' Exercises the UHF reader class over a serial port against a FakeReader, following the call order
' NR800 uses. Each test opens its own fake on a distinct port number and a UhfHost whose Reader
' talks to it. Tests then check three things: the host's status messages, the frames the fake
' recorded per function code, and its RAM and EEPROM bytes. The fake's NakFunction and NakCode
' make it refuse a chosen function.
Imports System.Threading
Imports CYTEREN.UHF
Imports Xunit

''' <summary>The jobs of CYTEREN.UHF.UHF, driven as NR800 drives them, against a FakeReader.</summary>
Public Class UhfTests

    <Fact>
    Public Sub ConnectReportsConnectedAndDisconnectReportsDisconnected()
        ' VB disposes the resources of one Using in reverse order, so host is disposed before fake
        ' and the reader side closes while the fake still answers.
        Using fake As New FakeReader(20), host As New UhfHost()
            Assert.True(host.Reader.Connect("COM20", "115200"))
            Assert.True(host.Reader.IsConnected)
            ' Status lines are awaited through WaitFor, not counted at once.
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
            ' A failed device check must not produce any "Connected" message.
            Assert.Equal(0, host.Count("Connected COM21"))
        End Using
    End Sub

    <Fact>
    Public Sub InventoryReportsTagsFromStartUntilStop()
        Using fake As New FakeReader(22), host As New UhfHost()
            Dim reader As UHF = host.Reader
            Assert.True(reader.Connect("COM22", "115200"))
            ' Inventory is stopped before any setup, as NR800 does.
            Assert.True(reader.StopInventory())
            Assert.True(reader.InitializeSettings())
            Assert.True(reader.EnableKeyboardOutput(True, False))
            Assert.True(reader.SetRfPower(True, 24 - 4))
            Assert.True(reader.SetDecodedType(False, UHF.DecodedType.EPCEPCUSER))
            Assert.True(reader.StartInventory(UHF.RFScanTriggerSource.UHF, UHF.TagPresentedType.PCEPCUSER))

            ' The fake must have recorded a two-byte &H12 frame of 0 and &HFD.
            Assert.True(fake.Received(&H12).Exists(Function(d) d.Length = 2 AndAlso d(0) = 0 AndAlso d(1) = &HFD))
            Assert.True(host.WaitFor("Tag E20000000000000000000001"))

            Assert.True(reader.StopInventory())
            Assert.False(fake.Scanning)
            ' The first pause lets reports already in flight arrive. The count must then stay the
            ' same over a second pause, proving no tags are reported after the stop.
            Thread.Sleep(500)
            Dim seen As Integer = host.Count("Tag E20000000000000000000001")
            Thread.Sleep(500)
            Assert.Equal(seen, host.Count("Tag E20000000000000000000001"))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsAreWrittenToTheReaderRegisters()
        Using fake As New FakeReader(23), host As New UhfHost()
            Dim reader As UHF = host.Reader
            Assert.True(reader.Connect("COM23", "115200"))

            Assert.True(reader.EnableKeyboardOutput(True, False))
            Assert.Equal(CByte(&HFF), fake.Ram(22))
            Assert.True(reader.SetRfPower(True, 24 - 4))
            Assert.Equal(CByte(20), fake.Ram(0))
            ' With True as first argument the power goes only to RAM. Power 20 lands as 20 and
            ' power 30 lands as 11, so the register value is not always the argument.
            Assert.False(fake.Eeprom.ContainsKey(0))
            Assert.True(reader.SetRfPower(True, 30))
            Assert.Equal(CByte(11), fake.Ram(0))

            ' A lasting setting goes to the EEPROM and is then loaded into the registers.
            Assert.True(reader.SetDecodedType(False, UHF.DecodedType.EPCEPCUSER))
            ' EPCEPCUSER is stored as the TAG_DATA register value, yet GetDecodedType maps it back
            ' to EPCEPCUSER.
            Assert.Equal(CByte(UHF.DecodedType.TAG_DATA), fake.Eeprom(23))
            Assert.Equal(CByte(UHF.DecodedType.TAG_DATA), fake.Ram(23))
            Assert.Equal(UHF.DecodedType.EPCEPCUSER, reader.GetDecodedType())
        End Using
    End Sub

    <Fact>
    Public Sub ASettingTheReaderRefusesReportsFailure()
        Using fake As New FakeReader(24), host As New UhfHost()
            Assert.True(host.Reader.Connect("COM24", "115200"))
            fake.NakFunction = &H22
            fake.NakCode = &HFB

            Assert.False(host.Reader.SetDecodedType(False, UHF.DecodedType.EPCEPCUSER))
            ' After the refusal, no &H22 frame starting with two &HFF bytes may follow.
            Assert.Empty(fake.Received(&H22).FindAll(Function(d) d(0) = &HFF AndAlso d(1) = &HFF))
        End Using
    End Sub

    <Fact>
    Public Sub InventoryIsNotStartedWhenTheReaderRefusesAutoMode()
        Using fake As New FakeReader(37), host As New UhfHost()
            Assert.True(host.Reader.Connect("COM37", "115200"))
            fake.NakFunction = &H12
            fake.NakCode = &HFB

            Dim started As Boolean = host.Reader.StartInventory(UHF.RFScanTriggerSource.UHF, UHF.TagPresentedType.PCEPCUSER)
            ' Disconnect leaves auto mode first: let the reader take that, or the port stays open.
            fake.NakFunction = -1

            Assert.False(started)
            ' No four-byte &HDC frame of 1, 2, any, 1 may be sent once auto mode is refused.
            Assert.False(fake.Received(&HDC).Exists(Function(d) d.Length = 4 AndAlso d(0) = 1 AndAlso d(1) = 2 AndAlso d(3) = 1))
        End Using
    End Sub

    <Fact>
    Public Sub AFailedPowerReadReportsAnError()
        Using fake As New FakeReader(38), host As New UhfHost()
            Assert.True(host.Reader.Connect("COM38", "115200"))
            fake.NakFunction = &H24
            fake.NakCode = &HFB

            ' Only &H24 is refused, and the test expects both getters to report -1.
            Assert.Equal(-1, host.Reader.GetRfPower())
            Assert.Equal(CType(-1, UHF.BuzzerOperationMode), host.Reader.GetBuzzerOperationMode())
        End Using
    End Sub

    <Fact>
    Public Sub TagMemoryIsWrittenAndReadBack()
        Using fake As New FakeReader(25), host As New UhfHost()
            Dim reader As UHF = host.Reader
            Assert.True(reader.Connect("COM25", "115200"))
            Dim data As Byte() = {&H12, &H34, &H56, &H78, &H9A, &HBC}

            ' Address and count are in 16-bit words. Word 2 is byte offset 4, and the 6 bytes are
            ' 3 words, which ReadData asks for back.
            Assert.True(reader.WriteData(UHF.DEFAULT_PASSWORD, UHF.MemoryBank.User, 2, data))
            Assert.Equal(data, FakeReader.Slice(fake.UserMemory, 4, 6))
            Assert.Equal(data, reader.ReadData(UHF.DEFAULT_PASSWORD, UHF.MemoryBank.User, 2, 3))
            ' An odd byte count such as 3 does not fill whole words and is refused.
            Assert.False(reader.WriteData(UHF.DEFAULT_PASSWORD, UHF.MemoryBank.User, 2, New Byte() {1, 2, 3}))
        End Using
    End Sub

    ''' <summary>
    ''' Under Mono the port's loss is seen only as a failed read, which closes the port (Windows
    ''' also reports it through WM_DEVICECHANGE, which Mono does not send). A new Connect, as
    ''' NR800's live check makes, opens it again once the reader is back.
    ''' </summary>
    <Fact>
    Public Sub LosingThePortClosesItUntilItConnectsAgain()
        Using host As New UhfHost()
            Using fake As New FakeReader(26)
                Assert.True(host.Reader.Connect("COM26", "115200"))

                fake.Pty.Cut()
                ' Polls in 20 ms steps for up to 5000 ms, 251 checks, until the failed read has
                ' closed the port.
                For waited As Integer = 0 To 5000 Step 20
                    If Not host.Reader.IsConnected Then Exit For
                    Thread.Sleep(20)
                Next
                Assert.False(host.Reader.IsConnected)
                ' With the port closed, writes fail instead of reaching a reader.
                Assert.False(host.Reader.SetRfPower(True, 10))
            End Using
            ' A new fake on the same port number stands for the reader coming back, and Connect
            ' must reopen it.
            Using fake As New FakeReader(26)
                Assert.True(host.Reader.Connect("COM26", "115200"))
                Assert.True(host.Reader.SetRfPower(True, 10))
                Assert.True(host.Reader.Disconnect())
            End Using
        End Using
    End Sub

End Class
