using System.Linq;
using System.Threading;
using SynoLin.Tests.Workbook;
using Xunit;
using Office = Microsoft.Office.Core;

namespace SynoLin.Tests.FixedReaders
{
	/// <summary>
	/// Each fixed and gate reader run from the workbook's start in the Excel host stand-in against
	/// its fake device: its connection icon comes on, a tag reaches cell A1 (the default mode
	/// writes it at the selection), and for the gate readers the start button starts and stops it.
	/// </summary>
	public class WorkbookFixedReaderTests
	{
		static string Key(string key, object value)
		{
			return "<add key=\"" + key + "\" value=\"" + value + "\" />";
		}

		/// <summary>Opens the workbook with these settings; a tag read twice is dropped without the warning box.</summary>
		static OpenWorkbook Open(string settings)
		{
			return new OpenWorkbook(settings + Key("Duplicate", false));
		}

		static string Reader(string name, int port)
		{
			return Key(name, true) + Key(name + "Port", port);
		}

		static bool Icon(OpenWorkbook wb, int slot)
		{
			var on = wb.Field<Office.CommandBarButton[]>("connectButtonOn");
			var off = wb.Field<Office.CommandBarButton[]>("connectButtonOff");
			return wb.OnUi(() => on[slot].Visible && !off[slot].Visible);
		}

		static void WaitIcon(OpenWorkbook wb, int slot, bool on = true)
		{
			Assert.True(Wait.Until(() => Icon(wb, slot) == on, 10000), "icon " + slot + (on ? " on" : " off"));
		}

		static void WaitTag(OpenWorkbook wb, string tag)
		{
			Assert.True(Wait.Until(() => wb.OnUi(() => wb.Window.Sheet.GetText(1, 1)) == tag, 10000), "tag " + tag + " in A1");
		}

		/// <summary>
		/// A reader that starts with the workbook: its icon comes on, and once the device has had
		/// the <paramref name="setup"/> messages the class sends first, its tag reaches the sheet.
		/// </summary>
		static void ConnectsAtStartAndItsTagReachesTheSheet(string settings, int slot, FakeSerialReader device, int setup, byte[] tag, string tagId)
		{
			using (device)
			using (var wb = Open(settings))
			{
				WaitIcon(wb, slot);
				Assert.True(Wait.Until(() => device.Messages().Length >= setup));
				device.Send(tag);
				WaitTag(wb, tagId);
			}
		}

		/// <summary>A gate reader: nothing until the start button; then its icon and tag; the button again stops it (and, with <paramref name="again"/>, a third press connects it anew).</summary>
		static void StartButtonStartsAndStops(string settings, int slot, FakeSerialReader device, int setup, byte[] tag, string tagId, bool again = false)
		{
			using (device)
			using (var wb = Open(settings))
			{
				Thread.Sleep(1500);
				Assert.Empty(device.Messages());
				Assert.False(Icon(wb, slot));
				wb.Press("startButton");
				WaitIcon(wb, slot);
				Assert.True(Wait.Until(() => device.Messages().Length >= setup));
				device.Send(tag);
				WaitTag(wb, tagId);
				wb.Press("startButton");
				WaitIcon(wb, slot, false);
				if (!again) return;
				wb.Press("startButton");
				WaitIcon(wb, slot);
			}
		}

		static byte[] Ascii(string text)
		{
			return System.Text.Encoding.ASCII.GetBytes(text);
		}

		[Fact]
		public void Baltech()
		{
			using (Fakes.Baltech(40, () => true))
			using (var wb = Open(Reader("BALTECH", 40) + Key("BALTECH15693", true)))
			{
				WaitIcon(wb, 23);
				WaitTag(wb, "44332211");
			}
		}

		[Fact]
		public void Blaster()
		{
			ConnectsAtStartAndItsTagReachesTheSheet(Reader("Blaster", 41), 26, Fakes.Atid2(41), 4, Ascii(">T0000E2001234\r\n"), "E2001234");
		}

		[Fact]
		public void AT388()
		{
			ConnectsAtStartAndItsTagReachesTheSheet(Reader("AT388", 41), 27, Fakes.Atid2(41), 4, Ascii("~eT0000E2001234\r\n"), "E2001234");
		}

		[Fact]
		public void ATD100()
		{
			ConnectsAtStartAndItsTagReachesTheSheet(Reader("ATD100", 41) + Key("ATD100Buzzer", true), 30, Fakes.Atid2(41), 4, Ascii("~eC00E2001234\r\n"), "E2001234");
		}

		[Fact]
		public void UR30InTriggerMode()
		{
			ConnectsAtStartAndItsTagReachesTheSheet(Reader("UR30", 42) + Key("UR30Trigger", true), 29, Fakes.UR30(42), 5, Ascii("RFUGI,E2001234,01\r"), "E2001234");
		}

		[Fact]
		public void UR30WithoutTrigger_PollsBetweenStartAndStop()
		{
			using (var device = Fakes.UR30(42))
			using (var wb = Open(Reader("UR30", 42) + Key("UR30Trigger", false)))
			{
				WaitIcon(wb, 29);
				Assert.True(Wait.Until(() => device.Lines().Length == 4));
				Assert.DoesNotContain("RFUI", device.Lines());
				wb.Press("startButton");
				Assert.True(Wait.Until(() => device.Lines().Last() == "RFUI"));
				device.Say("RFUGI,E2001234,01\r");
				WaitTag(wb, "E2001234");
				wb.Press("startButton");
				Assert.True(Wait.Until(() => device.Lines().Last() == "RFUS"));
				Assert.True(Icon(wb, 29));
			}
		}

		[Fact]
		public void UR30_UnpluggedGoesOffAndComesBackWhenPluggedInAgain()
		{
			using (var wb = Open(Reader("UR30", 42) + Key("UR30Trigger", true)))
			{
				using (Fakes.UR30(42))
					WaitIcon(wb, 29);
				WaitIcon(wb, 29, false);                  // its line dropped CTS, DSR and CD
				using (Fakes.UR30(42))
					WaitIcon(wb, 29);
			}
		}

		[Fact]
		public void ASI4300_KeepsPollingWithRepliesOfOneLengthWhileTR3IsBusy()
		{
			// The open command is answered once, and every status poll with the same 9 bytes.
			using (var asi4300 = Fakes.ASI4300(35))
			using (var tr3 = Fakes.TR3(44))
			using (var wb = Open(Reader("ASI4300", 35) + Reader("TR3", 44)))
			{
				wb.Press("startButton");
				WaitIcon(wb, 12);
				for (int i = 0; i < 50; i++, Thread.Sleep(150))
					tr3.Send(Fakes.TR3Tag);
				int polls = Fakes.Polls(asi4300);
				Assert.True(polls >= 10, polls + " polls");
			}
		}

		[Fact]
		public void TR3AndASI4300_UnpluggedComeBackWhenPluggedInAgain()
		{
			using (var wb = Open(Reader("ASI4300", 35) + Reader("TR3", 44)))
			{
				using (Fakes.ASI4300(35))
				using (Fakes.TR3(44))
				{
					wb.Press("startButton");
					WaitIcon(wb, 12);
					WaitIcon(wb, 46);
				}
				WaitIcon(wb, 12, false);                  // their lines dropped CTS, DSR and CD
				WaitIcon(wb, 46, false);
				using (var asi4300 = Fakes.ASI4300(35))
				using (var tr3 = Fakes.TR3(44))
				{
					WaitIcon(wb, 12);
					WaitIcon(wb, 46);
					tr3.Send(Fakes.TR3Tag);
					WaitTag(wb, "8877665544332211");
					Assert.True(Wait.Until(() => Fakes.Polls(asi4300) >= 4), "ASI4300 polls");
				}
			}
		}

		[Fact]
		public void UTRSHR()
		{
			ConnectsAtStartAndItsTagReachesTheSheet(Reader("UTRSHR", 43), 45, Fakes.Takaya(43), 5, Fakes.TakayaTag, "E2001234");
		}

		[Fact]
		public void UTRSUN_StartButtonStartsAndStops()
		{
			StartButtonStartsAndStops(Reader("UTRSUN", 43), 44, Fakes.Takaya(43), 5, Fakes.TakayaTag, "E2001234");
		}

		[Fact]
		public void TR3_StartButtonStartsStopsAndStartsAgain()
		{
			StartButtonStartsAndStops(Reader("TR3", 44), 46, Fakes.TR3(44), 1, Fakes.TR3Tag, "8877665544332211", again: true);
		}

		[Fact]
		public void MR11()
		{
			ConnectsAtStartAndItsTagReachesTheSheet(Reader("MR11", 45), 47, new FakeSerialReader(45, FakeSerialReader.Lines((byte)'\n')), 0, Ascii("1,2,E2001234\r\n"), "E2001234");
		}

		[Fact]
		public void MASPRO_StartButtonStartsAndStops()
		{
			StartButtonStartsAndStops(Reader("MASPRO", 46), 31, Fakes.Maspro(46), 2, Fakes.MasproTag, "E2001234");
		}

		[Fact]
		public void V780_ConnectsAtStartAndPollsBetweenStartAndStop()
		{
			using (var device = new FakeV780())
			using (var wb = Open(Key("V780", true) + Key("V780IP", "127.0.0.1")))
			{
				device.Tags = new[] { new byte[] { 0xE2, 0, 0, 0x17, 0x22, 0x11, 1, 0x23, 0x45, 0x67, 0x89, 0xAB } };
				WaitIcon(wb, 48);
				Thread.Sleep(500);
				Assert.Equal(0, device.Count("64 00 03 00 02"));
				wb.Press("startButton");
				WaitTag(wb, "E200001722110123456789AB");
				wb.Press("startButton");
				Thread.Sleep(300);
				int polls = device.Count("64 00 03 00 02");
				Thread.Sleep(1000);
				Assert.Equal(polls, device.Count("64 00 03 00 02"));
				Assert.True(Icon(wb, 48));
			}
		}
	}
}
