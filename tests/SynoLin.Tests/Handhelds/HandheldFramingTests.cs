/*
 * Drives serial handheld reader classes one at a time against a SerialFake on its own port. Run
 * wires the events, starts the stub pump, then starts the reader. Dispose stops the reader, the
 * pump and the device in that order, and clears the WMI_DATA_FILE variable one test sets.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using SerialStubs;
using Xunit;

namespace SynoLin.Tests.Handhelds
{
	/// <summary>
	/// The framing and error paths of the serial handheld readers, each driven directly against
	/// its fake device on a pseudo-terminal (COM31-COM35), with stubs/serial's pump raising
	/// DataReceived as the host program does.
	/// </summary>
	public class HandheldFramingTests : IDisposable
	{
		HandyClass _reader;
		SerialFake _device;

		/// <summary>
		/// The reader and device are kept in fields so Dispose can stop them even after a failed
		/// assertion.
		/// </summary>
		ReaderEvents Run(HandyClass reader, int port)
		{
			_device = new SerialFake(port);
			_reader = reader;
			var events = new ReaderEvents(reader);
			SerialEventPump.Start(reader);
			reader.Start(port);
			return events;
		}

		public void Dispose()
		{
			_reader?.Stop();
			SerialEventPump.Stop();
			_device?.Dispose();
			Environment.SetEnvironmentVariable("WMI_DATA_FILE", null);
		}

		/// <summary>
		/// Turns space-separated hex pairs into bytes, e.g. "6E 3D" into 0x6E, 0x3D.
		/// </summary>
		static byte[] Bytes(string hex) => hex.Split(' ').Select(b => Convert.ToByte(b, 16)).ToArray();

		[Fact]
		public void At870PassesOnlyCommandLinesWhileTheHandheldSaysItIsDisconnected()
		{
			string wmi = Path.GetTempFileName();
			// Points WMI_DATA_FILE at a temp file listing a PnP entity whose name ends in (COM31),
			// the port the reader runs on.
			File.WriteAllText(wmi, "[Win32_PnPEntity]\nName=Silicon Labs CP210x USB to UART Bridge (COM31)\n");
			Environment.SetEnvironmentVariable("WMI_DATA_FILE", wmi);
			var events = Run(new AT870Handy("AT880"), 31);
			Assert.True(events.WaitFor("connected"));
			_device.SendLine(">DISCONNECTED");
			Assert.True(events.WaitFor("disconnected"));
			_device.SendLine("E200001");                   // dropped: not a command
			_device.SendLine(">ST");                       // a command reconnects and passes
			Assert.True(events.WaitFor("tag >ST"));
			_device.SendLine(">CONNECTED");                // no change: already connected
			_device.SendLine("E200002");
			Assert.True(events.WaitFor("tag E200002"));
			Assert.Equal(new[] { "connected", "disconnected", "connected", "tag >ST", "tag E200002" }, events.All());
			File.Delete(wmi);
		}

		[Fact]
		public void Bht1281ReportsEveryLineAndFramesItsReplies()
		{
			var events = Run(new BHT1281(), 32);
			Assert.True(events.WaitFor("connected"));
			_device.SendLine("T1");
			_device.SendLine("T1");
			Assert.True(Wait.Until(() => events.Tags().Length == 2));
			((BHT1281)_reader).SendDataEx("T1", "A", "");
			((BHT1281)_reader).SendDownloadData("A");
			// "A" goes out as base64 QQ==, and each reply ends in CRLF; the download reply carries
			// a REQ6 prefix.
			Assert.True(_device.WaitText("T1,QQ==,\r\nREQ6QQ==\r\n"));
		}

		[Fact]
		public void StopWithoutStartDoesNotThrow()
		{
			new Atid2(true).Stop();
			new DHT126S().Stop();
			new BHT1281().Stop();
		}

		[Fact]
		public void PanasonicHandy2StripsLeadingJunkAndSendsIndexAndText()
		{
			var events = Run(new PanasonicHandy2(), 33);
			Assert.True(events.WaitFor("connected"));
			// "@? " is junk ahead of the tag text, which must be reported as X12.
			_device.Send(Encoding.ASCII.GetBytes("@? X12\r\n"));
			Assert.True(events.WaitFor("tag X12"));
			_reader.SendIndex(2);
			_reader.SendData("A1");
			Assert.True(_device.WaitText("2GMTA1\r"));
		}

		[Fact]
		public void MrfidConnectsPollsAndKeepsInStepAfterAnUnexpectedFrame()
		{
			var events = Run(new MRFID(), 34);
			// The reader opens with this 12-byte frame and reports connected only after the reply
			// that follows.
			Assert.True(_device.WaitBytes(Bytes("7F 80 00 42 00 00 02 00 10 00 6E 3D")));
			_device.Send(Bytes("7F 80 00 C2 05 00 04 00 10 00 01 01 00 00"));
			Assert.True(events.WaitFor("connected"));
			Assert.True(_device.WaitBytes(Bytes("7F 80 00 70 05 00 00 00")));
			Assert.True(_device.WaitText("RFI getid mode=S"));
			_device.Send(Bytes("7F 80 00 70 01 00 00 00 00 00"));   // the device's ACK of the poll
			byte[] body = Encoding.ASCII.GetBytes("RFI getid tagid01=3000ABCD1234");
			// The header's 1E = 30 is the body's length, followed by two trailing bytes; the
			// reported ID drops the 3000 ahead of ABCD1234.
			_device.Send(Bytes("7F 80 00 C0 06 00 1E 00").Concat(body).Concat(new byte[2]).ToArray());
			Assert.True(events.WaitFor("tag ABCD1234"));
			Assert.True(_device.WaitBytes(Bytes("7F 80 00 70 06 00 00 00")));
			// Clearing the received bytes lets each WaitText match only a poll sent afterwards.
			_device.Clear();
			Assert.True(_device.WaitText("RFI getid mode=S"));    // the next poll, left unanswered,
			_device.Clear();
			Assert.True(_device.WaitText("RFI getid mode=S"));    // is sent again
		}

		[Fact]
		public void Asi4300OpensReportsEachRecordOnceAndAnswersStatus()
		{
			var events = Run(new ASI4300(), 35);
			Assert.True(_device.WaitBytes(Bytes("02 00 4E 07 00 00 00 80 00 00 00 03 DA 0D")));
			_device.Send(Bytes("02 00 30 00 03 35 0D"));
			Assert.True(events.WaitFor("connected"));
			Assert.True(_device.WaitBytes(Bytes("02 00 78 01 F0 03 6E 0D")));
			// Two 8-byte records follow the 02 00 30 00 00 header, and each is reported reversed:
			// 01..08 becomes 0807060504030201.
			byte[] records = Bytes("02 00 30 00 00 01 02 03 04 05 06 07 08 11 12 13 14 15 16 17 18 03 00 0D");
			_device.Send(records);
			_device.Send(records);                         // the same tags again within 3 s
			Assert.True(events.WaitFor("tag 1817161514131211"));
			_device.Send(Bytes("02 00 30 02 F0 05 03 00 0D"));
			// The status frame 30 02 F0 05 must draw a 4F reply carrying 54 00 05.
			Assert.True(_device.WaitBytes(Bytes("02 00 4F 03 54 00 05 03 B0 0D")));
			Assert.Equal(new[] { "tag 0807060504030201", "tag 1817161514131211" }, events.Tags());
		}
	}
}
