/*
 * Drives the workbook with tags and key lines from devices on serial ports, then checks what lands
 * in the sheet, which macros run, which boxes show and which toolbar icons are visible. Each test
 * calls Open, or builds its own OpenWorkbook, before the helpers Select, Selected and Icon, which
 * all reach the workbook through _wb on its UI thread. Tags come from _device on port 16. The key,
 * upload and power tests also open a SerialFake on the port their MorphicPort setting names.
 * Macros registered in Open append "name argument" to _macros, so a test can assert the order in
 * which the workbook called them.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using SynoLin.Tests.FenbeLor;
using SynoLin.Tests.Handhelds;
using SynoLin.Tests.Workbook;
using Xunit;
using DorlatixHandy = global::FenbeLor.DorlatixHandy;
using Office = Microsoft.Office.Core;
using XL = Microsoft.Office.Interop.Excel;

namespace SynoLin.Tests.Tags
{
	/// <summary>
	/// Tags reach the sheet: the workbook started in the host stand-in reads them from a fake
	/// Dorlatix handheld on COM16 (DorlatixHandy takes ports 1 to 16 only), in global scroll mode.
	/// </summary>
	public class TagTests : IDisposable
	{
		/// <summary>
		/// The reader settings every Open starts with: reader on, port 16 to match _device, polling
		/// 50. Open appends the per-test settings after them.
		/// </summary>
		const string Handheld = "<add key=\"Dorlatix\" value=\"True\" /><add key=\"Port\" value=\"16\" /><add key=\"Polling\" value=\"50\" />";
		// ID bytes with their PC word; global scroll reports them as "E200 1111" and "E200 2222".
		static readonly byte[] Listed = { 0x30, 0x00, 0xE2, 0x00, 0x11, 0x11 }, Unlisted = { 0x30, 0x00, 0xE2, 0x00, 0x22, 0x22 };
		/// <summary>
		/// xUnit makes a new instance of the class for each test, so each test gets its own device
		/// on port 16 and its own macro log.
		/// </summary>
		readonly FakeDorlatix _device = new FakeDorlatix(16);
		readonly EventLog _macros = new EventLog();
		/// <summary>
		/// Set only by Open; it stays null in a test that builds its own OpenWorkbook, which is why
		/// Dispose uses ?. on it.
		/// </summary>
		OpenWorkbook _wb;

		/// <summary>Opens the workbook with the handheld on, macros that log their first argument, and the mode chosen.</summary>
		OpenWorkbook Open(int mode, string settings = "")
		{
			// Set before the workbook is created, so the device already answers when the workbook
			// starts reading.
			_device.AnswerAsHandheld();
			_wb = new OpenWorkbook(Handheld + settings);
			// The foreach variable is a fresh one in each pass, so each lambda logs its own name.
			// FirstOrDefault gives null for a call with no arguments, which logs "F6 " with a
			// trailing space.
			foreach (string name in new[] { "Recorded", "Found", "NotFound", "F6", "DataUpload", "DataDownloadEnd" })
				_wb.Window.Excel.Macros[name] = args => { _macros.Add(name + " " + args.FirstOrDefault()); return null; };
			// OnUi needs a Func, and the assignment expression returns the mode, so it serves as
			// the result.
			_wb.OnUi(() => _wb.Field<Office.CommandBarComboBox>("combo1").ListIndex = mode);
			return _wb;
		}

		static string Settings(params string[] keyValues)
		{
			// Each "Key=Value" becomes one add element. For example, "FillColor=255,255,0" gives
			// key FillColor and value 255,255,0; only the text between the first and second '=' is
			// taken as the value.
			return string.Concat(keyValues.Select(kv => "<add key=\"" + kv.Split('=')[0] + "\" value=\"" + kv.Split('=')[1] + "\" />"));
		}

		/// <summary>The text of one of the workbook's resource strings.</summary>
		static string Resource(string name)
		{
			// Reads the static property by reflection from the workbook's assembly, so the
			// expected box texts follow the resources rather than fixed text.
			return (string)typeof(ThisWorkbook).Assembly.GetType("SynoLin.Properties.Resources")
				.GetProperty(name, BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic).GetValue(null);
		}

		string Selected()
		{
			// Returns the absolute address, such as "$A$5".
			return _wb.OnUi(() => ((XL.Range)_wb.Window.Excel.Selection).get_Address());
		}

		void Select(int row, int column, int lastRow = 0)
		{
			// Selects one column. A lastRow of 0 (the default) or below row gives a single cell;
			// for example, Select(3, 4) selects D3.
			_wb.OnUi(() => _wb.Window.Excel.Selection = new XL.Range(_wb.Window.Sheet, row, column, Math.Max(row, lastRow), column));
		}

		/// <summary>
		/// The workbook is closed first. Then the reader monitor and connection, which are called
		/// statically, are stopped, and the device goes last, so the next test starts with none of
		/// them.
		/// </summary>
		public void Dispose()
		{
			_wb?.Dispose();
			DorlatixHandy.MonitorStop();
			DorlatixHandy.Disconnect();
			_device.Dispose();
		}

		[Fact]
		public void Mode2_ColoursAndTimeStampsEveryMatchAndReportsTheOtherTagAsNotFound()
		{
			// FillColor colours matched cells yellow and InputTime stamps them; macro 3 runs for a
			// match and macro 5 for a tag found nowhere.
			var wb = Open(2, Settings("ChangeBackColor=True", "FillColor=255,255,0", "InputTime=True",
				"ExecMacro3=True", "ExecMacro3Name=Found", "ExecMacro5=True", "ExecMacro5Name=NotFound"));
			var sheet = wb.Window.Sheet;
			sheet.SetText(1, 1, "Tag");
			sheet.SetText(1, 2, "Item");
			sheet.SetText(2, 1, "E200 1111");
			sheet.SetText(2, 2, "Box 1");
			sheet.SetText(3, 1, "E200 3333");
			sheet.SetText(5, 3, "E200 1111");

			// Both tags arrive in one read; only E200 1111 is in the sheet.
			_device.Give(Listed, Unlisted);

			// The last expected macro is awaited for up to 20 s, and the log is shown if it never
			// comes.
			Assert.True(Wait.Until(() => _macros.Items().Contains("NotFound E200 2222"), 20000), string.Join("; ", _macros.Items()));
			// One Found per matching cell: E200 1111 stands in A2 and in C5, so Found runs twice.
			// E200 3333 in A3 is never read, so no macro runs for it.
			Assert.Equal(new[] { "Found E200 1111", "Found E200 1111", "NotFound E200 2222" }, _macros.Items());
			// ToOle gives the same kind of value GetColor returns for the FillColor yellow.
			int yellow = ColorTranslator.ToOle(Color.FromArgb(255, 255, 0));
			// A3 holds an unread tag, so it keeps the colour an unmarked cell has.
			Assert.Equal(new[] { yellow, 16777215, yellow }, new[] { sheet.GetColor(2, 1), sheet.GetColor(3, 1), sheet.GetColor(5, 3) });
			// B2 already holds "Box 1", so the time for A2 lands in C2; the match in C5 puts its
			// time in D5.
			Assert.Matches(@"^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d$", sheet.GetText(2, 3));
			Assert.Matches(@"^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d$", sheet.GetText(5, 4));
			// The unmatched row gets no time stamp.
			Assert.Equal("", sheet.GetText(3, 2));
			// The caption shows the last tag read, including one not found.
			Assert.Equal("E200 2222", wb.OnUi(() => wb.Field<Office.CommandBarButton>("tagButton").Caption));
			// Slot 1 is this reader's icon pair: On is shown and Off hidden while the device
			// answers.
			Assert.Equal(new[] { true, false }, wb.OnUi(() => new[] { wb.Field<Office.CommandBarButton[]>("connectButtonOn")[1].Visible, wb.Field<Office.CommandBarButton[]>("connectButtonOff")[1].Visible }));
			_device.Dispose();                                                         // the handheld goes away
			Assert.True(Icon("connectButtonOff", 1));
			Assert.False(wb.OnUi(() => wb.Field<Office.CommandBarButton[]>("connectButtonOn")[1].Visible));
			// The selection ends on A2, the first match, not on C5.
			Assert.Equal("$A$2", wb.OnUi(() => ((Microsoft.Office.Interop.Excel.Range)wb.Window.Excel.Selection).get_Address()));
		}

		[Fact]
		public void Mode2_TimeReplaceWritesTheNextColumnAndAMatchIsFoundWhereverItStands()
		{
			// InputTimeReplace writes the time into the next column even when that column is
			// filled, and ChangeBackColor=False leaves the colour alone.
			var wb = Open(2, Settings("ChangeBackColor=False", "InputTime=True", "InputTimeReplace=True"));
			wb.Window.Sheet.SetText(4, 5, "E200 1111");
			wb.Window.Sheet.SetText(4, 6, "old");
			// The selection is placed far from the tag in E4 to show that the search covers the
			// whole sheet.
			Select(9, 9);

			_device.Give(Listed);

			Assert.True(Wait.Until(() => wb.Window.Sheet.GetText(4, 6) != "old"));
			Assert.Matches(@"^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d$", wb.Window.Sheet.GetText(4, 6));
			// With ChangeBackColor=False, the match keeps an unmarked cell's colour.
			Assert.Equal(16777215, wb.Window.Sheet.GetColor(4, 5));
			// The selection moves to the match.
			Assert.Equal("$E$4", Selected());
		}

		[Fact]
		public void Mode1_RecordsInTheNextEmptyCellOfColumnAAndWarnsOfADuplicate()
		{
			// Duplicate warns of a tag already in the sheet; DuplicateIgnore=False still records
			// it, so macro 1 runs for both tags.
			var wb = Open(1, Settings("Duplicate=True", "DuplicateIgnore=False", "AutoCellWidth=True", "ExecMacro1=True", "ExecMacro1Name=Recorded"));
			var sheet = wb.Window.Sheet;
			sheet.SetText(2, 1, "A");
			sheet.SetText(3, 1, "B");
			sheet.SetText(7, 3, "E200 1111");
			// The selection is in column B, yet records go to column A.
			Select(2, 2);

			// The boxes are answered OK inside the using; its Dispose stops the watcher before
			// Shown is read.
			using (var boxes = new MessageBoxes())
			{
				_device.Give(Listed, Unlisted);
				Assert.True(Wait.Until(() => _macros.Items().Length == 2));
				// One box, for E200 1111 only. It already stands in C7, outside column A, so the
				// duplicate check spans the sheet.
				Assert.Equal(new[] { Resource("Duplicate1") + ": " + Resource("Duplicate2") + "\r\nE200 1111" }, boxes.Shown);
			}

			// A2 and A3 are filled, so the first empty cells are A4 and then A5.
			Assert.Equal(new[] { "E200 1111", "E200 2222" }, new[] { sheet.GetText(4, 1), sheet.GetText(5, 1) });
			Assert.Equal("$A$5", Selected());
			Assert.Equal(new[] { "Recorded E200 1111", "Recorded E200 2222" }, _macros.Items());
		}

		[Fact]
		public void Mode1_DuplicateIgnoreDropsATagAlreadyInTheSheetAndReplaceOverwritesTheCurrentRow()
		{
			// DuplicateIgnore drops a tag already in the sheet; Replace writes into column A of
			// the selected row instead of the next empty cell.
			var wb = Open(1, Settings("Duplicate=False", "DuplicateIgnore=True", "Replace=True", "ExecMacro1=True", "ExecMacro1Name=Recorded"));
			var sheet = wb.Window.Sheet;
			sheet.SetText(1, 1, "E200 1111");
			sheet.SetText(3, 1, "C");
			// Row 3 picks the row Replace writes to; column D does not matter.
			Select(3, 4);

			_device.Give(Listed, Unlisted);
			// The dropped tag runs no macro, so only one Recorded call can be awaited.
			Assert.True(Wait.Until(() => _macros.Items().Length == 1));

			Assert.Equal(new[] { "Recorded E200 2222" }, _macros.Items());
			// A3's "C" is overwritten, and A2 stays empty although it was the next empty cell.
			Assert.Equal(new[] { "E200 1111", "", "E200 2222", "" }, Enumerable.Range(1, 4).Select(r => sheet.GetText(r, 1)));
		}

		[Fact]
		public void Mode3_SearchesTheSheetAroundTheSelectionWithoutMarkingIt()
		{
			// FindMsgBox shows a box for a found tag; macro 2 runs for a tag found and macro 4 for
			// one not found.
			var wb = Open(3, Settings("FindMsgBox=True", "ExecMacro2=True", "ExecMacro2Name=Found", "ExecMacro4=True", "ExecMacro4Name=NotFound"));
			var sheet = wb.Window.Sheet;
			sheet.SetText(1, 1, "E200 1111");                                    // Find starts after A1: A1 comes last
			Select(4, 2);

			using (var boxes = new MessageBoxes())
			{
				_device.Give(Listed, Unlisted);
				Assert.True(Wait.Until(() => _macros.Items().Length == 2));
				// One box only: the tag that was not found shows none.
				Assert.Equal(new[] { Resource("Found1") + ": " + Resource("Found2") }, boxes.Shown);
			}

			Assert.Equal(new[] { "Found E200 1111", "NotFound E200 2222" }, _macros.Items());
			// Searching marks nothing: the colour stays, no time is written beside A1, and the
			// selection stays on B4.
			Assert.Equal(16777215, sheet.GetColor(1, 1));
			Assert.Equal("", sheet.GetText(1, 2));
			Assert.Equal("$B$4", Selected());
		}

		[Fact]
		public void TagsAreDroppedWhileTheSettingsDialogIsOpen()
		{
			var wb = Open(1);
			Select(1, 1);
			FieldInfo nowSetting = typeof(ThisWorkbook).GetField("_nowSetting", BindingFlags.NonPublic | BindingFlags.Instance);
			// While _nowSetting is true, a tag read in mode 1 must not reach the sheet.
			nowSetting.SetValue(wb.Workbook, true);                                   // as the settings button does while its dialog is open
			var seen = new EventLog();
			// This handler confirms that the reader raised the tag, so an empty A1 shows the
			// workbook dropped it rather than that no tag came.
			global::FenbeLor.DorlatixHandyEventHandler onTag = (sender, e) => seen.Add(e.TagID);
			DorlatixHandy.FindTag += onTag;
			_device.Give(Listed);
			Assert.True(Wait.Until(() => seen.Items().Length == 1));
			DorlatixHandy.FindTag -= onTag;
			// Gives the workbook's own handler time to write, if it were going to.
			Thread.Sleep(500);
			Assert.Equal("", wb.Window.Sheet.GetText(1, 1));

			nowSetting.SetValue(wb.Workbook, false);
			_device.Give(Unlisted);
			// Column A is empty, so mode 1 writes the next tag into A1.
			Assert.True(Wait.Until(() => wb.Window.Sheet.GetText(1, 1) == "E200 2222"));
		}

		bool Icon(string onOrOff, int slot)
		{
			// Waits up to 10 s for the icon in that slot of the On or Off array to become visible.
			return Wait.Until(() => _wb.OnUi(() => _wb.Field<Office.CommandBarButton[]>(onOrOff)[slot].Visible), 10000);
		}

		[Fact]
		public void AHandheldThatStopsAnsweringGoesOffWithinItsReadTimeoutsAndComesBackWhenItAnswers()
		{
			Open(1);
			Assert.True(Icon("connectButtonOn", 1));
			// The device now returns null to every request.
			_device.Answer = (sid, payload) => null;
			Assert.True(Wait.Until(() => _wb.OnUi(() => _wb.Field<Office.CommandBarButton[]>("connectButtonOff")[1].Visible), 20000));
			_device.AnswerAsHandheld();
			Assert.True(Icon("connectButtonOn", 1));
		}

		[Fact]
		public void HandheldKeysMoveTheSelectionTypeClearCycleTheModeAndRunTheF6Macro()
		{
			using (var handy = new SerialFake(60))
			{
				// The SerialFake port matches MorphicPort; PanaMacroF6 names the F6 macro that
				// Open registers.
				var wb = Open(1, Settings("Morphic=True", "MorphicPort=60", "PanaMacroF6=F6"));
				Assert.True(Icon("connectButtonOn", 19));
				// Kept so the final check can show that key lines do not change the tag caption.
				string caption = wb.OnUi(() => wb.Field<Office.CommandBarButton>("tagButton").Caption);
				Select(3, 3);
				// Each entry is the line sent and the address expected after it. From C3: UP gives
				// C2, LF gives B2, DW gives B3, RH gives C3, UP gives C2, and DW gives C3 again.
				foreach (var key in new[] { ">UP $C$2", ">LF $B$2", ">DW $B$3", ">RH $C$3", ">UP $C$2", ">DW $C$3" })
				{
					handy.SendLine(key.Split(' ')[0]);
					Assert.True(Wait.Until(() => Selected() == key.Split(' ')[1]), key);
				}
				handy.SendLine(">I4");
				handy.SendLine(">I2");
				// The two input lines append to the selected C3: "4" and then "2" give "42".
				Assert.True(Wait.Until(() => wb.Window.Sheet.GetText(3, 3) == "42"));
				handy.SendLine(">CL");
				Assert.True(Wait.Until(() => wb.Window.Sheet.GetText(3, 3) == ""));
				var combo = wb.Field<Office.CommandBarComboBox>("combo1");
				// Open left mode 1, so three MD lines go to 2, 3, and back to 1.
				foreach (int mode in new[] { 2, 3, 1 })
				{
					handy.SendLine(">MD");
					Assert.True(Wait.Until(() => wb.OnUi(() => combo.ListIndex) == mode));
				}
				handy.SendLine(">F6");
				// F6 runs with no argument, which Open logs as "F6 ".
				Assert.True(Wait.Until(() => _macros.Items().Contains("F6 ")));
				Assert.Equal(caption, wb.OnUi(() => wb.Field<Office.CommandBarButton>("tagButton").Caption));    // keys are not tags
			}
		}

		[Fact]
		public void HandheldUploadDownloadEndAndPictureRunTheWorkbooksMacrosAndPlaceThePicture()
		{
			using (var handy = new SerialFake(61))
			{
				var wb = Open(1, Settings("Morphic=True", "MorphicPort=61"));
				var log = new EventLog();
				// The host's log is the only place the picture placement shows.
				wb.Window.Excel.Log += log.Add;
				Assert.True(Icon("connectButtonOn", 19));
				Select(2, 2);
				// The upload text is encoded with code page 932 and then base64; the DataUpload
				// macro gets it back decoded, and DataDownloadEnd gets no argument.
				handy.SendLine(">DU" + Convert.ToBase64String(Encoding.GetEncoding(932).GetBytes("品番,3")));
				handy.SendLine(">DE");
				Assert.True(Wait.Until(() => _macros.Items().Length == 2));
				Assert.Equal(new[] { "DataUpload 品番,3", "DataDownloadEnd " }, _macros.Items());

				var picture = new MemoryStream();
				// The bitmap is disposed after saving; the stream keeps the PNG bytes.
				using (var bitmap = new Bitmap(2, 2))
					bitmap.Save(picture, System.Drawing.Imaging.ImageFormat.Png);
				handy.SendLine(">PI:" + Convert.ToBase64String(picture.ToArray()));
				Assert.True(Wait.Until(() => log.Items().Any(l => l.StartsWith("AddPicture: ") && l.EndsWith(" at 48,15"))));
			}
		}

		[Fact]
		public void SuspendStopsBothReaderGroupsAndResumeRestartsThem()
		{
			using (var handy = new SerialFake(62))
			{
				var wb = Open(1, Settings("Morphic=True", "MorphicPort=62", "TR3=True", "TR3Port=69"));
				Assert.True(Icon("connectButtonOn", 19));
				// Start runs the TR3 live-check thread first, so its absence after Suspend shows
				// that Suspend stopped it.
				wb.Press("startButton");
				var tr3 = wb.Field<HandyClass>("_tr3");
				// Reads the field on each call; a non-null thread counts as running.
				Func<bool> tr3Runs = () => OpenWorkbook.Field<Thread>(tr3, "_liveCheckThread") != null;
				MethodInfo power = typeof(ThisWorkbook).GetMethod("SystemEvents_PowerModeChanged", BindingFlags.NonPublic | BindingFlags.Instance);
				// Calls the workbook's private power handler on its UI thread, with a null sender.
				Action<PowerModes> raise = mode => wb.OnUi(() => power.Invoke(wb.Workbook, new object[] { null, new PowerModeChangedEventArgs(mode) }));

				raise(PowerModes.Suspend);
				Assert.True(Icon("connectButtonOff", 19));
				Assert.False(tr3Runs());

				raise(PowerModes.Resume);
				Assert.True(Icon("connectButtonOn", 19));
				Assert.True(tr3Runs());
			}
		}

		[Fact]
		public void TheSettingsDialogsSoundOffBoxIsSavedUnderTheKeyThatMutesTheWorkbook()
		{
			// This OpenWorkbook also points XDG_CONFIG_HOME at its new folder, and the form and
			// the path below then use that folder.
			using (var wb = new OpenWorkbook(""))
				Assert.False(wb.Field<bool>("_soundOff"));
			using (var form = new SettingForm(new System.Collections.Generic.List<string>(), "16.0", new ZENNOLIOClientUtil("ClientSetting")))
			{
				form.Show();
				var box = (CheckBox)form.Controls.Find("checkBoxSound", true).Single();
				Assert.Equal("Sound off", box.Text);
				// Clicking button2 after ticking the box is what writes the file checked below.
				box.Checked = true;
				((Button)form.Controls.Find("button2", true).Single()).PerformClick();
			}
			// The environment variable still names the folder the first OpenWorkbook made.
			string config = Path.Combine(Environment.GetEnvironmentVariable("XDG_CONFIG_HOME"), "Talnevik Information", "SYNOLIN", "client.config");
			Assert.Contains("<add key=\"SoundOff\" value=\"True\" />", File.ReadAllText(config));
			// A new OpenWorkbook writes its own config with SoundOff, which checks that the
			// workbook reads the key back.
			using (var wb = new OpenWorkbook(Settings("SoundOff=True")))
				Assert.True(wb.Field<bool>("_soundOff"));
		}
	}
}
