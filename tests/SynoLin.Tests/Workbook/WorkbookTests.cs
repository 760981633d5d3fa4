/*
 * Opens the workbook with settings written to its config, then checks what it builds and runs. The
 * checks cover the toolbar state at startup, the start button starting and stopping the TR3
 * reader's live-check thread, each command button running its own macro, and closing stopping the
 * readers and the workbook's threads. Private fields are read by reflection through
 * OpenWorkbook.Field.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Xunit;
using Office = Microsoft.Office.Core;

namespace SynoLin.Tests.Workbook
{
	public class WorkbookTests
	{
		// TR3 is a gate reader on a serial port that does not exist here, so it only polls for it.
		const string Tr3 = "<add key=\"TR3\" value=\"True\" /><add key=\"TR3Port\" value=\"7351\" />";

		[Fact]
		public void Startup_BuildsTheToolbarWithTheModeAtStartAndTheIconsOfTheEnabledReadersShownAsDisconnected()
		{
			// StartSelect sets the starting mode, and DOTR and TR3 are the two readers enabled.
			using (var wb = new OpenWorkbook(Tr3 + "<add key=\"DOTR\" value=\"True\" /><add key=\"StartSelect\" value=\"3\" />"))
			{
				var on = wb.Field<Office.CommandBarButton[]>("connectButtonOn");
				var off = wb.Field<Office.CommandBarButton[]>("connectButtonOff");
				var combo = wb.Field<Office.CommandBarComboBox>("combo1");
				// OnUi needs a Func, so the checks return 0.
				wb.OnUi(() =>
				{
					// Exactly two Off icons show, one per enabled reader. Slot 46's tooltip names
					// TR3, which leaves slot 4 for DOTR.
					Assert.Equal(new[] { 4, 46 }, Enumerable.Range(0, off.Length).Where(i => off[i].Visible));
					Assert.DoesNotContain(on, b => b.Visible);
					Assert.Equal("TR3 Not connected", off[46].TooltipText);
					Assert.Equal(3, combo.ListCount);
					Assert.Equal(3, combo.ListIndex);
					Assert.True(wb.Field<Office.CommandBarButton>("startButton").Visible);
					Assert.False(wb.Field<Office.CommandBarButton>("printButton").Visible);
					Assert.True(wb.Window.Excel.CommandBars["Zennolio Tool"].Visible);
					return 0;
				});
			}
		}

		[Fact]
		public void StartButton_StartsAndStopsTheGateReadersAndTogglesItsCaption()
		{
			using (var wb = new OpenWorkbook(Tr3))
			{
				var start = wb.Field<Office.CommandBarButton>("startButton");
				var tr3 = wb.Field<HandyClass>("_tr3");
				// Before Start, no live-check thread exists.
				Assert.Null(OpenWorkbook.Field<Thread>(tr3, "_liveCheckThread"));

				wb.Press("startButton");
				Assert.Equal("Stop", wb.OnUi(() => start.Caption));
				// Each press toggles the thread and the caption.
				Assert.True(OpenWorkbook.Field<Thread>(tr3, "_liveCheckThread").IsAlive);

				wb.Press("startButton");
				Assert.Equal("Start", wb.OnUi(() => start.Caption));
				Assert.Null(OpenWorkbook.Field<Thread>(tr3, "_liveCheckThread"));
			}
		}

		[Fact]
		public void CommandButtons_RunTheMacrosConfiguredForThem()
		{
			string settings = string.Concat(Enumerable.Range(1, 5).Select(n =>
				"<add key=\"Command" + n + "\" value=\"True\" /><add key=\"Command" + n + "Name\" value=\"Button " + n + "\" />" +
				"<add key=\"Command" + n + "Macro\" value=\"Macro" + n + "\" />"));
			using (var wb = new OpenWorkbook(settings))
			{
				var ran = new List<string>();
				for (int n = 1; n <= 5; n++)
				{
					string name = "Macro" + n;
					// name is declared inside the loop, so each macro logs its own name. A length
					// of 0 shows the buttons pass no arguments.
					wb.Window.Excel.Macros[name] = args => { ran.Add(name + "/" + args.Length); return null; };
				}
				Assert.Equal("Button 3", wb.OnUi(() => wb.Field<Office.CommandBarButton>("commandButton3").Caption));

				// The order is shuffled, so the log proves each button runs its own macro.
				foreach (int n in new[] { 3, 1, 5, 2, 4 })
					wb.Press("commandButton" + n);

				Assert.Equal(new[] { "Macro3/0", "Macro1/0", "Macro5/0", "Macro2/0", "Macro4/0" }, ran);
			}
		}

		[Fact]
		public void Close_StopsTheReadersAndTheWorkbooksThreads()
		{
			var wb = new OpenWorkbook(Tr3);
			try
			{
				wb.Press("startButton");
				var tr3 = wb.Field<HandyClass>("_tr3");
				// The threads are read before Close so they can be joined after it.
				var threads = new[] { wb.Field<Thread>("_soundThread"), wb.Field<Thread>("_broadcastThread"),
					OpenWorkbook.Field<Thread>(wb.Field<EventMan>("_eventMan"), "_eventThread") };
				Assert.True(threads.All(t => t.IsAlive));

				wb.Close();

				Assert.Null(OpenWorkbook.Field<Thread>(tr3, "_liveCheckThread"));
				// The Wi-Fi search thread looks at its close flag every 5 seconds.
				Assert.True(threads.All(t => t.Join(8000)));
			}
			finally
			{
				// Close returns at once when the UI thread has ended, so calling it again here
				// does no harm.
				wb.Dispose();
			}
		}
	}
}
