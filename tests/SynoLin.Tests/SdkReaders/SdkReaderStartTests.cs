/*
 * Runs each SDK- or DLL-backed reader from a workbook opened in the host with client.config
 * settings written as "key=value;key=value". Each test then waits for the tag's text in column A
 * and for the reader's connected icon. Tags come from a temp file named by an environment
 * variable, from a FakeReader on a port, or from a virtual card under pcscd. Dispose closes the
 * workbook and clears the variable and the file, so no test sees another test's tag.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using SynoLin.Common;
using SynoLin.Tests.Workbook;
using Xunit;
using Office = Microsoft.Office.Core;

namespace SynoLin.Tests.SdkReaders
{
	/// <summary>
	/// The readers behind SDKs and DLLs, each run from the workbook's start in the host stand-in:
	/// the SDK stand-in (or the fake device behind the real SDK) gives a tag, the tag reaches
	/// column A of the sheet, and the reader's toolbar icon shows it connected (and disconnected again, where the reader
	/// watches for that).
	/// </summary>
	public class SdkReaderStartTests : IDisposable
	{
		const string Epc = "E28011606000020849AB0C3D";
		readonly string _file = Path.GetTempFileName();
		string _variable;
		OpenWorkbook _wb;

		OpenWorkbook Open(string settings)
		{
			// Splits on ';' and then on '=', keeping the first two parts, so a value must hold
			// neither character. For example, "AlienPow=3" becomes <add key="AlienPow" value="3"
			// />.
			return _wb = new OpenWorkbook(string.Concat(settings.Split(';').Select(kv =>
				"<add key=\"" + kv.Split('=')[0] + "\" value=\"" + kv.Split('=')[1] + "\" />")));
		}

		/// <summary>Puts the tag in the field of an SDK stand-in (README: tags from a file).</summary>
		void Give(string variable, string text)
		{
			File.WriteAllText(_file, text);
			// The variable's name is kept so that Dispose can clear it.
			Environment.SetEnvironmentVariable(_variable = variable, _file);
		}

		bool OnSheet(string tag)
		{
			// Only rows 1 to 10 of column 1 are searched.
			return Enumerable.Range(1, 10).Any(row => _wb.Window.Sheet.GetText(row, 1) == tag);
		}

		bool Connected(ConnectDeviceNo icon)
		{
			// Read on the UI thread: connected means the icon's On button is visible and its Off
			// button is hidden, both indexed by the ConnectDeviceNo value.
			return _wb.OnUi(() => _wb.Field<Office.CommandBarButton[]>("connectButtonOn")[(int)icon].Visible
				&& !_wb.Field<Office.CommandBarButton[]>("connectButtonOff")[(int)icon].Visible);
		}

		void AssertTagReachesTheSheet(string tag, ConnectDeviceNo icon)
		{
			Assert.True(Wait.Until(() => OnSheet(tag), 15000), "no " + tag + " on the sheet");
			Assert.True(Wait.Until(() => Connected(icon)));
		}

		public void Dispose()
		{
			_wb?.Dispose();
			if (_variable != null) Environment.SetEnvironmentVariable(_variable, null);
			File.Delete(_file);
		}

		[Theory]
		[InlineData("Alien=True;AlienIP=127.0.0.1;AlienPow=3", "SYNOLIN_TAGS_ALIEN", ConnectDeviceNo.ALIEN)]
		[InlineData("Impinj=True;ImpinjIP=127.0.0.1;ImpinjFreq1=True", "SYNOLIN_TAGS_OCTANE", ConnectDeviceNo.IMPINJ)]
		[InlineData("ATM2000=True;ATM2000Port=3;ATM2000Pow=3", "SYNOLIN_TAGS_ATM2000", ConnectDeviceNo.ATM2000)]
		[InlineData("A312=True;A312IP=127.0.0.1;A312Pow=5", "SYNOLIN_TAGS_APULSETECH", ConnectDeviceNo.A312)]
		public void GateReader_StartsAndStopsWithTheStartButtonAndItsTagsReachTheSheet(string settings, string variable, ConnectDeviceNo icon)
		{
			Give(variable, Epc);
			var wb = Open(settings);
			// A gate reader must stay off until the start button is pressed, so after a second's
			// wait its icon must still be off.
			Thread.Sleep(1000);
			Assert.False(Connected(icon));

			wb.Press("startButton");
			AssertTagReachesTheSheet(Epc, icon);

			// A second press stops the reader, and the icon must go back to off.
			wb.Press("startButton");
			Assert.True(Wait.Until(() => !Connected(icon)));
		}

		[Theory]
		[InlineData("MurataUHF=True;MurataUHFPow=10", "SYNOLIN_TAGS_PHYCHIPS", ConnectDeviceNo.MURATA, false)]
		[InlineData("Stix=True;StixPow=2", "SYNOLIN_TAGS_NURAPI", ConnectDeviceNo.STIXlib, true)]
		public void UsbReader_StartsWithTheWorkbookAndItsTagsReachTheSheet(string settings, string variable, ConnectDeviceNo icon, bool reportsUnplugging)
		{
			Give(variable, Epc);
			Open(settings);
			AssertTagReachesTheSheet(Epc, icon);

			File.Delete(_file);                                   // unplugged (RED4 does not watch for it)
			// Only a reader flagged as reporting unplugging is checked for the off icon.
			if (reportsUnplugging)
				Assert.True(Wait.Until(() => !Connected(icon)));
		}

		[Fact]
		public void NR800_DrivesPart002OnItsPortAndItsTagsReachTheSheet()
		{
			using (var reader = new FakeReader(50))
			{
				Open("NR800=True;NR800Port=50;NR800Pow=4");
				AssertTagReachesTheSheet("E20000000000000000000001", ConnectDeviceNo.NURAPI);
				// The expected value is 24 minus the NR800Pow setting of 4, so the device's
				// register must hold 20.
				Assert.Equal(24 - 4, reader.Ram[0]);                 // the power register, set for this session
			}
		}

		[Fact]
		public void Acs_ReadsTheCardThroughPcscAndWritesTheNdefTextOfTheSelectedRow()
		{
			using (var pcsc = new Pcsc("ACS ACR122U"))
			using (var card = new VirtualCard(pcsc.Port, new byte[] { 0x04, 0x11, 0x22, 0x33, 0x44, 0x55, 0x66 }))
			{
				var wb = Open("ACS=True;ACRNDEF=2");
				// Row 1, column 2 holds the URI text that the reader is to write to the card.
				wb.Window.Sheet.SetText(1, 2, "ab.jp/x");
				AssertTagReachesTheSheet("04112233445566", ConnectDeviceNo.ACR122);
				Assert.True(Wait.Until(() => card.Memory[16] == 0x03));
				// Seven framing bytes (03, length, D1, 01, length, 55, 00) come before the text,
				// so its 7 characters start at offset 23.
				Assert.Equal("ab.jp/x", System.Text.Encoding.ASCII.GetString(card.Memory, 16 + 7, 7));
			}
		}

		[Fact]
		public void FeliCa_ReadsTheIdmThroughThePasoriSlot()
		{
			using (var pcsc = new Pcsc("Sony PaSoRi"))
			using (new VirtualCard(pcsc.Port, new byte[] { 0x01, 0x2E, 0x3C, 0x4D, 0x5E, 0x6F, 0x70, 0x81 }))
			{
				Open("FeliCa=True");
				AssertTagReachesTheSheet("012E3C4D5E6F7081", ConnectDeviceNo.FGREAD);
			}
		}

		[Fact]
		public void Tokin_PollsTheCardThroughTheDriverAndWritesTheNdefTextOfTheSelectedRow()
		{
			// The card file holds a line with the UID, then 16 zeroed four-byte pages in hex, one
			// per line.
			Give("ITRW_CARD_FILE", "A 04A1B2C3D4E580\n" + string.Concat(Enumerable.Repeat("00000000\n", 16)));
			var wb = Open("TOKIN=True;TOKINNDEF=2");
			wb.Window.Sheet.SetText(1, 2, "ab.jp/x");
			AssertTagReachesTheSheet("04A1B2C3D4E580", ConnectDeviceNo.TOKIN);
			// Entry 4 of the file's lines is page 3, the capability container, because entry 0
			// holds the UID. Pages 4 to 7 follow with the same URI record as in the ACR122 test.
			Assert.True(Wait.Until(() => File.ReadAllLines(_file).Length > 5 && File.ReadAllLines(_file)[4] == "E1100600"));
			Assert.Equal(new[] { "030CD101", "08550061", "622E6A70", "2F78FE00" }, File.ReadAllLines(_file).Skip(5).Take(4));
			Environment.SetEnvironmentVariable("ITRW_CARD_FILE", null);   // the reader unplugged
			Assert.True(Wait.Until(() => !Connected(ConnectDeviceNo.TOKIN)));
		}
	}
}
