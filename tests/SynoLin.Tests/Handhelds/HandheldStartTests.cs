/*
 * Plays each handheld reader end to end through the workbook. Open turns key/value pairs into
 * config entries and seeds A1:C1, so later checks can match the display line built from B1 and C1.
 * Each test then acts as the device, over a serial pty (SerialFake) or over loopback Wi-Fi, and
 * checks both what lands in the sheet and what the workbook writes back. Select has to run before
 * each send, because the toolbar mode and the selected row decide whether a tag is recorded,
 * looked up or answered. Every helper works on _wb, which Open sets and Dispose closes together
 * with clearing WMI_DATA_FILE.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using SynoLin.Tests.Workbook;
using Xunit;
using Office = Microsoft.Office.Core;
using XL = Microsoft.Office.Interop.Excel;

namespace SynoLin.Tests.Handhelds
{
	/// <summary>
	/// The handheld readers run from the program's start in the Excel host stand-in: each one
	/// enabled in client.config, its fake device on COM31-COM35 or on Wi-Fi (127.0.0.1), tags
	/// reaching the sheet and the workbook's replies reaching the device.
	/// </summary>
	public class HandheldStartTests : IDisposable
	{
		/// <summary>
		/// Code page 932 turns the workbook's display text into bytes, so the expected lines match
		/// byte for byte, for example "棚A".
		/// </summary>
		static readonly Encoding Cp932 = Encoding.GetEncoding(932);
		OpenWorkbook _wb;

		public void Dispose()
		{
			_wb?.Dispose();
			Environment.SetEnvironmentVariable("WMI_DATA_FILE", null);
		}

		/// <summary>Opens the workbook with these settings (key, value, key, value…) and a sheet of
		/// "T1" in A1 with its display columns "Name" in B1 and "棚A" in C1.</summary>
		OpenWorkbook Open(params object[] settings)
		{
			var xml = new StringBuilder();
			// Arguments come in key/value pairs; an odd count throws at settings[i + 1].
			for (int i = 0; i < settings.Length; i += 2)
				xml.Append("<add key=\"" + settings[i] + "\" value=\"" + settings[i + 1] + "\" />");
			_wb = new OpenWorkbook(xml.ToString());
			// OnUi runs the lambda on the workbook's UI thread and hands back its result, so this
			// setup returns a dummy 0.
			_wb.OnUi(() =>
			{
				_wb.Window.Sheet.SetText(1, 1, "T1");
				_wb.Window.Sheet.SetText(1, 2, "Name");
				_wb.Window.Sheet.SetText(1, 3, "棚A");
				return 0;
			});
			return _wb;
		}

		/// <summary>Sets the toolbar's mode (1 record, 2 check, 3 search) and selects A&lt;row&gt;.</summary>
		void Select(int mode, int row)
		{
			_wb.OnUi(() =>
			{
				// The mode number is used directly as the combo's ListIndex.
				_wb.Field<Office.CommandBarComboBox>("combo1").ListIndex = mode;
				_wb.Window.Excel.Selection = new XL.Range(_wb.Window.Sheet, row, 1, row, 1);
				return 0;
			});
		}

		string Cell(int row, int column) => _wb.OnUi(() => _wb.Window.Sheet.GetText(row, column));

		/// <summary>
		/// Polls for up to 15 s for the on button of the reader's slot to become visible; IconOff
		/// does the same for the off button.
		/// </summary>
		bool IconOn(int slot) => Wait.Until(() => _wb.OnUi(() =>
			_wb.Field<Office.CommandBarButton[]>("connectButtonOn")[slot].Visible), 15000);

		bool IconOff(int slot) => Wait.Until(() => _wb.OnUi(() =>
			_wb.Field<Office.CommandBarButton[]>("connectButtonOff")[slot].Visible), 15000);

		/// <summary>Once the reader's icon shows it connected, a tag it sends is recorded in A3.</summary>
		void Records(int slot, Action<string> send, string tag)
		{
			// Tags sent before the reader shows as connected would be lost, so the slot is checked
			// first.
			Assert.True(IconOn(slot));
			Select(1, 3);
			send(tag);
			Assert.True(Wait.Until(() => Cell(3, 1) == tag));
		}

		/// <summary>
		/// Example: "Name" gives the bytes 4E 61 6D 65, which encode as "TmFtZQ==".
		/// </summary>
		static string B64(string text) => Convert.ToBase64String(Cp932.GetBytes(text));

		/// <summary>The display line the workbook sends for T1 in A1.</summary>
		static readonly string T1Display = "T1," + B64("Name") + "," + B64("棚A") + "\r\n";

		[Fact]
		public void At880OnItsSerialPortRecordsTagsAnswersTheModeAndShowsAFoundTag()
		{
			string wmi = Path.GetTempFileName();
			// One Win32_PnPEntity entry naming COM31, read through WMI_DATA_FILE.
			File.WriteAllText(wmi, "[Win32_PnPEntity]\nName=Silicon Labs CP210x USB to UART Bridge (COM31)\n");
			Environment.SetEnvironmentVariable("WMI_DATA_FILE", wmi);
			using (var device = new SerialFake(31))
			using (Open("AT870", "True", "AT870Port", 31, "AT870Disp1", 2, "AT870Disp2", 3))
			{
				Records(3, device.SendLine, "E2001");
				device.SendLine(">ST");
				// The reader answers ">ST" with the current mode appended, which is 1 (record)
				// here.
				Assert.True(device.WaitText(">ST1\r\n"));
				Select(2, 5);
				// In check mode the tag T1 matches A1, so the display line built from columns 2
				// and 3 (Disp1 and Disp2) is sent back.
				device.SendLine("T1");
				Assert.True(device.WaitText(T1Display));
				// This line from the device turns slot 3's icon off.
				device.SendLine(">DISCONNECTED");
				Assert.True(IconOff(3));
			}
			File.Delete(wmi);
		}

		[Fact]
		public void MorphicSendsTheSelectionsDisplayLinesAndTheDownloadChunks()
		{
			using (var device = new SerialFake(31))
			using (Open("Morphic", "True", "MorphicPort", 31, "MorphicDisp1", 2, "MorphicDisp2", 3))
			{
				Assert.True(IconOn(19));
				var chunks = new[] { "A", "END" }.ToList();
				// The macro serves "A" on its first call and "END" on its second; a third call
				// would throw on the empty list.
				_wb.Window.Excel.Macros["DataDownload"] = args => { string c = chunks[0]; chunks.RemoveAt(0); return c; };
				Select(1, 1);
				device.SendLine(">SI");
				// ">SI" is answered with the display line for the selected row, followed by
				// "SIEND".
				Assert.True(device.WaitText(T1Display + "SIEND\r\n"));
				device.SendLine(">DD");
				Assert.True(device.WaitText("REQ6QQ==\r\n" + B64("DD:END") + "\r\n"));
			}
		}

		[Fact]
		public void Bht1281OnItsSerialPortRecordsTagsAndShowsAFoundTag()
		{
			using (var device = new SerialFake(32))
			using (Open("DENSO", "True", "DENSOPort", 32, "DENSODisp1", 2, "DENSODisp2", 3))
			{
				Records(17, device.SendLine, "E2002");
				Select(2, 5);
				device.SendLine("T1");
				Assert.True(device.WaitText(T1Display));
			}
		}

		[Fact]
		public void Kdc200RecordsTagsShowsTheFoundTagsColumnAndAnswersTheMode()
		{
			using (var device = new SerialFake(33))
			using (Open("KDC200", "True", "KDC200Port", 33, "KDC200Disp1", 3))
			{
				// The KDC200 lines end with CRLF, unlike SendLine's bare LF.
				Records(6, tag => device.Send(Encoding.ASCII.GetBytes(tag + "\r\n")), "E2003");
				Select(2, 5);
				device.Send(Encoding.ASCII.GetBytes("T1\r\n"));      // read once more than 3 bytes wait
				// Only Disp1 (column C) is set, so the reply is "GMT" followed by C1's text and a
				// CR.
				Assert.True(device.WaitText("GMT棚A\r"));
				device.Send(Encoding.ASCII.GetBytes(">ST\r\n"));
				// WaitText searches everything received so far, so the mode digit 2 must follow
				// straight after the earlier reply.
				Assert.True(device.WaitText("GMT棚A\r2"));           // the mode, as bare digits
			}
		}

		[Fact]
		public void MrfidRecordsTagsAndSendsTheMacrosAnswerForAnUnknownTag()
		{
			using (var device = new SerialFake(34))
			using (Open("MRFID", "True", "MRFIDPort", 34, "ExecMacro5", "True", "ExecMacro5Name", "Unknown"))
			{
				_wb.Window.Excel.Macros["Unknown"] = args => "RFI writelrdata proid=01";
				// The test waits for the frame the code writes at start and answers it before
				// checking the icon.
				Assert.True(device.WaitBytes(new byte[] { 0x7F, 0x80, 0x00, 0x42 }));
				device.Send(0x7F, 0x80, 0x00, 0xC2, 0x00, 0x00, 0x04, 0x00, 0x10, 0x00, 0x01, 0x01, 0x00, 0x00);
				Assert.True(IconOn(7));
				Select(1, 3);
				Tag(device, "tagid01=3000E2004");
				// The 3000 in front of the code is not kept: tagid01=3000E2004 lands in A3 as
				// "E2004".
				Assert.True(Wait.Until(() => Cell(3, 1) == "E2004"));
				Select(2, 5);
				Tag(device, "tagid01=3000E2005");
				// In check mode E2005 matches no row, so the Unknown macro runs and its return
				// value goes to the device.
				Assert.True(device.WaitText("RFI writelrdata proid=01"));
			}
		}

		/// <summary>The MRFID device's answer to a getid poll.</summary>
		static void Tag(SerialFake device, string code)
		{
			Assert.True(device.WaitText("RFI getid mode=S"));
			// Clearing here makes the next Tag call wait for a fresh poll rather than match this
			// one again.
			device.Clear();
			byte[] body = Encoding.ASCII.GetBytes("RFI getid " + code);
			// The body length goes in the seventh byte. For example, "RFI getid tagid01=3000E2004"
			// is 27 bytes, so that byte is 0x1B; two zero bytes follow the body.
			device.Send(new byte[] { 0x7F, 0x80, 0x00, 0xC0, 0x00, 0x00, (byte)body.Length, 0x00 }.Concat(body).Concat(new byte[2]).ToArray());
		}

		[Fact]
		public void Asi4300OpensAndRecordsTags()
		{
			using (var device = new SerialFake(35))
			using (Open("ASI4300", "True", "ASI4300Port", 35))
			{
				Assert.True(device.WaitBytes(new byte[] { 0x02, 0x00, 0x4E, 0x07 }));
				device.Send(0x02, 0x00, 0x30, 0x00, 0x03, 0x35, 0x0D);
				Assert.True(IconOn(12));
				Select(1, 3);
				device.Send(0x02, 0x00, 0x30, 0x00, 0x00, 0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x07, 0x08, 0x03, 0x00, 0x0D);
				// The eight data bytes 01 to 08 land in the cell in reverse order, as hex.
				Assert.True(Wait.Until(() => Cell(3, 1) == "0807060504030201"));
			}
		}

		[Fact]
		public void WifiHandheldsConnectThroughTheBroadcastThreadToTheirAddressOrByDiscovery()
		{
			int listen = FreeUdpPort(), broadcast;
			// Each probe is closed before the next one, so the same port can come back; the loop
			// keeps the two ports distinct.
			do broadcast = FreeUdpPort(); while (broadcast == listen);
			using (var handhelds = new FakeWifiHandheld())
			{
				// The fake answers discoveries on the broadcast port by replying to the listen
				// port as "ANDROID".
				handhelds.AnswerDiscovery(broadcast, listen, "ANDROID");
				using (Open("AT870", "True", "AT870Wifi", "True", "AT870WifiIP", "127.0.0.1",
					"DENSO", "True", "DENSOWifi", "True", "DENSOWifiIP", "127.0.0.1",
					"Android", "True", "AndroidWifi", "True", "UDPListenPort", listen, "UDPBroadcastPort", broadcast))
				{
					// Slots 3, 17 and 32 belong to AT870, DENSO and Android.
					Assert.True(IconOn(3) && IconOn(17) && IconOn(32));
					Assert.True(handhelds.WaitLinks(3));
					Select(1, 3);
					for (int i = 0; i < 3; i++)
					{
						handhelds.Links[i].SendLine("W" + i);
						// The selection moves down one row after each record, so W0, W1 and W2
						// land in rows 3, 4 and 5.
						Assert.True(Wait.Until(() => Cell(3 + i, 1) == "W" + i));
						handhelds.Links[i].SendLine(">ST");
						Assert.True(handhelds.Links[i].WaitText(">ST1\r\n"));
					}
					foreach (var link in handhelds.Links)
						link.Hang();
					Assert.True(IconOff(3) && IconOff(17) && IconOff(32));
				}
			}
		}

		static int FreeUdpPort()
		{
			// Binding port 0 lets the system pick a free port, which is released again when the
			// probe is disposed.
			using (var probe = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
				return ((IPEndPoint)probe.Client.LocalEndPoint).Port;
		}
	}
}
