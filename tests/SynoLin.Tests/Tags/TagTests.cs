using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using SynoLin.Tests.FenbeLor;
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
		const string Handheld = "<add key=\"Dorlatix\" value=\"True\" /><add key=\"Port\" value=\"16\" /><add key=\"Polling\" value=\"50\" />";
		// ID bytes with their PC word; global scroll reports them as "E200 1111" and "E200 2222".
		static readonly byte[] Listed = { 0x30, 0x00, 0xE2, 0x00, 0x11, 0x11 }, Unlisted = { 0x30, 0x00, 0xE2, 0x00, 0x22, 0x22 };
		readonly FakeDorlatix _device = new FakeDorlatix(16);
		readonly EventLog _macros = new EventLog();
		OpenWorkbook _wb;

		/// <summary>Opens the workbook with the handheld on, macros that log their first argument, and the mode chosen.</summary>
		OpenWorkbook Open(int mode, string settings = "")
		{
			_device.AnswerAsHandheld();
			_wb = new OpenWorkbook(Handheld + settings);
			foreach (string name in new[] { "Recorded", "Found", "NotFound", "Listed" })
				_wb.Window.Excel.Macros[name] = args => { _macros.Add(name + " " + args[0]); return null; };
			_wb.OnUi(() => _wb.Field<Office.CommandBarComboBox>("combo1").ListIndex = mode);
			return _wb;
		}

		static string Settings(params string[] keyValues)
		{
			return string.Concat(keyValues.Select(kv => "<add key=\"" + kv.Split('=')[0] + "\" value=\"" + kv.Split('=')[1] + "\" />"));
		}

		/// <summary>The text of one of the workbook's resource strings.</summary>
		static string Resource(string name)
		{
			return (string)typeof(ThisWorkbook).Assembly.GetType("SynoLin.Properties.Resources")
				.GetProperty(name, BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic).GetValue(null);
		}

		/// <summary>Waits for a message box over the workbook, closes it and returns its caption.</summary>
		string CloseMessageBox()
		{
			Form box = null;
			Assert.True(Wait.Until(() => (box = _wb.OnUi(() => Application.OpenForms.Cast<Form>().FirstOrDefault(f => f != _wb.Window))) != null, 10000));
			return _wb.OnUi(() => { string caption = box.Text; box.DialogResult = DialogResult.OK; return caption; });
		}

		string Selected()
		{
			return _wb.OnUi(() => ((XL.Range)_wb.Window.Excel.Selection).get_Address());
		}

		void Select(int row, int column, int lastRow = 0)
		{
			_wb.OnUi(() => _wb.Window.Excel.Selection = new XL.Range(_wb.Window.Sheet, row, column, Math.Max(row, lastRow), column));
		}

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
			var wb = Open(2, Settings("ChangeBackColor=True", "FillColor=255,255,0", "InputTime=True",
				"ExecMacro3=True", "ExecMacro3Name=Found", "ExecMacro5=True", "ExecMacro5Name=NotFound"));
			var sheet = wb.Window.Sheet;
			sheet.SetText(1, 1, "Tag");
			sheet.SetText(1, 2, "Item");
			sheet.SetText(2, 1, "E200 1111");
			sheet.SetText(2, 2, "Box 1");
			sheet.SetText(3, 1, "E200 3333");
			sheet.SetText(5, 3, "E200 1111");

			_device.Give(Listed, Unlisted);

			Assert.True(Wait.Until(() => _macros.Items().Contains("NotFound E200 2222"), 20000), string.Join("; ", _macros.Items()));
			Assert.Equal(new[] { "Found E200 1111", "Found E200 1111", "NotFound E200 2222" }, _macros.Items());
			int yellow = ColorTranslator.ToOle(Color.FromArgb(255, 255, 0));
			Assert.Equal(new[] { yellow, 16777215, yellow }, new[] { sheet.GetColor(2, 1), sheet.GetColor(3, 1), sheet.GetColor(5, 3) });
			Assert.Matches(@"^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d$", sheet.GetText(2, 3));
			Assert.Matches(@"^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d$", sheet.GetText(5, 4));
			Assert.Equal("", sheet.GetText(3, 2));
			Assert.Equal("E200 2222", wb.OnUi(() => wb.Field<Office.CommandBarButton>("tagButton").Caption));
			Assert.Equal("$A$2", wb.OnUi(() => ((Microsoft.Office.Interop.Excel.Range)wb.Window.Excel.Selection).get_Address()));
		}

		[Fact]
		public void Mode1_RecordsInTheNextEmptyCellOfColumnAAndWarnsOfADuplicate()
		{
			var wb = Open(1, Settings("Duplicate=True", "DuplicateIgnore=False", "AutoCellWidth=True", "ExecMacro1=True", "ExecMacro1Name=Recorded"));
			var sheet = wb.Window.Sheet;
			sheet.SetText(2, 1, "A");
			sheet.SetText(3, 1, "B");
			sheet.SetText(7, 3, "E200 1111");
			Select(2, 2);

			_device.Give(Listed);
			Assert.Equal(Resource("Duplicate1"), CloseMessageBox());
			Assert.True(Wait.Until(() => _macros.Items().Length == 1));
			_device.Give(Unlisted);
			Assert.True(Wait.Until(() => _macros.Items().Length == 2));

			Assert.Equal(new[] { "E200 1111", "E200 2222" }, new[] { sheet.GetText(4, 1), sheet.GetText(5, 1) });
			Assert.Equal("$A$5", Selected());
			Assert.Equal(new[] { "Recorded E200 1111", "Recorded E200 2222" }, _macros.Items());
		}

		[Fact]
		public void Mode1_DuplicateIgnoreDropsATagAlreadyInTheSheetAndReplaceOverwritesTheCurrentRow()
		{
			var wb = Open(1, Settings("Duplicate=False", "DuplicateIgnore=True", "Replace=True", "ExecMacro1=True", "ExecMacro1Name=Recorded"));
			var sheet = wb.Window.Sheet;
			sheet.SetText(1, 1, "E200 1111");
			sheet.SetText(3, 1, "C");
			Select(3, 4);

			_device.Give(Listed, Unlisted);
			Assert.True(Wait.Until(() => _macros.Items().Length == 1));

			Assert.Equal(new[] { "Recorded E200 2222" }, _macros.Items());
			Assert.Equal(new[] { "E200 1111", "", "E200 2222", "" }, Enumerable.Range(1, 4).Select(r => sheet.GetText(r, 1)));
		}

		[Fact]
		public void Mode3_SearchesTheSheetAroundTheSelectionWithoutMarkingIt()
		{
			var wb = Open(3, Settings("FindMsgBox=True", "ExecMacro2=True", "ExecMacro2Name=Found", "ExecMacro4=True", "ExecMacro4Name=NotFound"));
			var sheet = wb.Window.Sheet;
			sheet.SetText(1, 1, "E200 1111");                                    // Find starts after A1: A1 comes last
			Select(4, 2);

			_device.Give(Listed);
			Assert.Equal(Resource("Found1"), CloseMessageBox());
			_device.Give(Unlisted);
			Assert.True(Wait.Until(() => _macros.Items().Length == 2));

			Assert.Equal(new[] { "Found E200 1111", "NotFound E200 2222" }, _macros.Items());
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
			nowSetting.SetValue(wb.Workbook, true);                                   // as the settings button does while its dialog is open
			var seen = new EventLog();
			global::FenbeLor.DorlatixHandyEventHandler onTag = (sender, e) => seen.Add(e.TagID);
			DorlatixHandy.FindTag += onTag;
			_device.Give(Listed);
			Assert.True(Wait.Until(() => seen.Items().Length == 1));
			DorlatixHandy.FindTag -= onTag;
			Thread.Sleep(500);
			Assert.Equal("", wb.Window.Sheet.GetText(1, 1));

			nowSetting.SetValue(wb.Workbook, false);
			_device.Give(Unlisted);
			Assert.True(Wait.Until(() => wb.Window.Sheet.GetText(1, 1) == "E200 2222"));
		}
	}
}
