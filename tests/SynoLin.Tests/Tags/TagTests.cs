using System;
using System.Drawing;
using System.Linq;
using System.Text.RegularExpressions;
using SynoLin.Tests.FenbeLor;
using SynoLin.Tests.Workbook;
using Xunit;
using DorlatixHandy = global::FenbeLor.DorlatixHandy;
using Office = Microsoft.Office.Core;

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
	}
}
