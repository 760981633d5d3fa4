Imports System.Net
Imports System.Threading
Imports CYTEREN.UHF
Imports Xunit

''' <summary>The GNetPlus framing, CRC, reply and NAK handling under UM800L, and the buffer classes.</summary>
Public Class GNetPlusTests

    Private Shared Function Connected(ByVal fake As FakeReader) As UM800L
        Dim reader As New UM800L(New IMSComm() {New MSComm()})
        Assert.True(reader.Connect(fake.Pty.PortName, "115200"))
        SyncLock fake.Frames
            fake.Frames.Clear()
        End SyncLock
        Return reader
    End Function

    <Fact>
    Public Sub AQueryIsFramedWithItsCrcAndTheAckDataIsTheReply()
        Using fake As New FakeReader(27), reader As UM800L = Connected(fake)
            Assert.True(reader.Query(CByte(&H10), CByte(0)))

            Assert.Equal(New Byte() {1, 0, &H10, 1, 0, &H71, 0}, fake.Frames(0))
            Dim reply As String = Nothing
            Assert.True(reader.GetReplyValue(reply))
            Assert.Equal(FakeReader.Firmware, reply)
            ' A length and an offset copy that much of the reply to that place.
            Dim part(3) As Byte
            Assert.True(reader.GetReplyValues(0, part, 2, 1))
            Assert.Equal(New Byte() {0, AscW(reply(0)), AscW(reply(1)), 0}, part)
        End Using
    End Sub

    ''' <summary>
    ''' Over TCP a query checks the link while it waits, beside the pending receive; that check
    ''' must not wait for bytes the receive takes (a tag read's several replies give it many
    ''' chances, most on a new link's first replies). The reader's side closing is seen as the
    ''' port closed.
    ''' </summary>
    <Fact>
    Public Sub TagReadsOverTcpAreAnsweredAndTheReaderClosingIsSeen()
        For link As Integer = 1 To 10
            Using fake As New FakeReader(), reader As New UM800L(New IMSComm() {New TCPClientComm()})
                Dim answered As Integer = -1
                Dim work As New Thread(Sub()
                                           If Not reader.Connect("TCP:127.0.0.1:" & CType(fake.Listener.LocalEndpoint, IPEndPoint).Port, "") Then Return
                                           answered = 0
                                           Do While answered < 10 AndAlso reader.MultiReadTag(UHF.DEFAULT_PASSWORD, Gen2.MemBank.User, 0, 2).Count > 0
                                               answered += 1
                                           Loop
                                       End Sub) With {.IsBackground = True}
                work.Start()
                Assert.True(work.Join(10000), "link " & link & " hung after " & answered & " answers")
                Assert.Equal(10, answered)

                fake.Dispose()
                For waited As Integer = 0 To 5000 Step 20
                    If Not reader.PortOpen Then Exit For
                    Thread.Sleep(20)
                Next
                Assert.False(reader.PortOpen)
            End Using
        Next
    End Sub

    ''' <summary>The odd last byte, which fills no word, must not keep the packing loop going for ever.</summary>
    <Fact>
    Public Sub AMultiWriteOfAnOddNumberOfBytesEnds()
        Using fake As New FakeReader(39), reader As UM800L = Connected(fake)
            Dim odd As New Gen2.MemBankData(Of Gen2.MemBank)(Gen2.MemBank.User, 0, 2, New Byte() {1, 2, 3}, False, False)
            Dim work As New Thread(Sub() reader.MultiWriteTag(odd)) With {.IsBackground = True}
            work.Start()
            Dim ended As Boolean = work.Join(10000)
            If Not ended Then work.Abort()

            Assert.True(ended, "the write never ended")
            Assert.Equal(New Byte() {1, 2}, FakeReader.Slice(fake.UserMemory, 0, 2))
        End Using
    End Sub

    <Fact>
    Public Sub ANakEndsTheQueryWithItsErrorCode()
        Using fake As New FakeReader(28), reader As UM800L = Connected(fake)
            fake.NakFunction = &H10
            fake.NakCode = &HFB

            Assert.False(reader.Query(CByte(&H10), CByte(0)))
            Assert.Equal(UM800L.UM800LErrorCode.TIMEOUT, reader.LastErrorCode)
            Assert.Single(fake.Frames)
        End Using
    End Sub

    <Fact>
    Public Sub AReplyWithAWrongCrcIsNotTakenAndTheQueryIsSentAgain()
        Using fake As New FakeReader(29), reader As UM800L = Connected(fake)
            reader.GNetRetry = 2
            reader.Timeout = 300
            fake.CorruptReplies = True

            Assert.False(reader.Query(CByte(&H10), CByte(0)))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_TIMEOUT, reader.GNetPlus.LastErrorCode)
            Assert.Equal(2, fake.Frames.Count)
        End Using
    End Sub

    <Fact>
    Public Sub AByteBufferIsAQueueThatCopiesNumbersLowByteFirst()
        Dim buffer As New ByteBuffer()
        buffer.Append(New Byte() {1, 2, 3})
        buffer.Append(CByte(4))
        Dim number As Short
        Assert.Equal(2, buffer.CopyTo(number))
        Assert.Equal(CShort(&H201), number)

        Dim first As Byte
        Assert.Equal(1, buffer.Take(first))
        Assert.Equal(CByte(1), first)
        Dim two(2) As Byte
        Assert.Equal(2, buffer.Take(two, 1, 2))
        Assert.Equal(New Byte() {0, 2, 3}, two)
        Dim rest As Byte() = Nothing
        Assert.Equal(1, buffer.Take(rest))
        Assert.Equal(New Byte() {4}, rest)
        Assert.Equal(0, buffer.Take(rest))
        Assert.Null(rest)
    End Sub

    <Fact>
    Public Sub AGNetBufferGivesTheDataFieldAndSeesLostBytes()
        Dim nak As New GNetBuffer(New Byte() {9, 0, &H15, 1, &HFB, &H12, &H34}, 1, 6)
        Dim code As Integer
        Assert.Equal(1, nak.GNetCopyTo(code))
        Assert.Equal(&HFB, code)
        Assert.Equal(1, nak.GetDataSize())
        Assert.False(nak.IsLostByte)

        Dim cut As New GNetBuffer(New Byte() {0, 6, 4, &HAB, &HCD})
        Dim data As Byte() = Nothing
        Assert.Equal(2, cut.GNetCopyTo(data))
        Assert.Equal(New Byte() {&HAB, &HCD}, data)
        Assert.True(cut.IsLostByte)
    End Sub

End Class
