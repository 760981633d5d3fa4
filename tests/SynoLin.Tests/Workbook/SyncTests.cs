using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using NORTEZA.Progress;
using Xunit;
using Office = Microsoft.Office.Core;

namespace SynoLin.Tests.Workbook
{
	/// <summary>
	/// The sync button with the handheld in a folder (the rapi stand-in's RAPI_DEVICE_DIR): the
	/// workbook macro MakeDownloadFile fills the app-data folder, its files go to the handheld,
	/// and each line of the handheld's result file is searched for in the sheet.
	/// </summary>
	public class SyncTests
	{
		// Mode 3 only reports a tag as found or missing: these macros tell which; a found one also shows a box (FindMsgBox, on by default).
		const string SearchMacros = "<add key=\"ExecMacro2\" value=\"True\" /><add key=\"ExecMacro2Name\" value=\"Found\" />" +
			"<add key=\"ExecMacro4\" value=\"True\" /><add key=\"ExecMacro4Name\" value=\"Missing\" />";

		static string Handheld(bool myDocuments)
		{
			string dir = Path.Combine(Path.GetTempPath(), "synolin-handheld-" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(myDocuments ? Path.Combine(dir, "My Documents") : dir);
			Environment.SetEnvironmentVariable("RAPI_DEVICE_DIR", dir);
			return dir;
		}

		/// <summary>Registers MakeDownloadFile: when it succeeds it writes master.dat into the folder it gets.</summary>
		static EventLog Macros(OpenWorkbook wb, bool result)
		{
			var ran = new EventLog();
			wb.Window.Excel.Macros["MakeDownloadFile"] = args =>
			{
				if (result) File.WriteAllText(Path.Combine((string)args[0], "master.dat"), "T1,T3");
				ran.Add("MakeDownloadFile");
				return result;
			};
			wb.Window.Excel.Macros["Found"] = args => { ran.Add("Found " + args[0]); return null; };
			wb.Window.Excel.Macros["Missing"] = args => { ran.Add("Missing " + args[0]); return null; };
			return ran;
		}

		/// <summary>Presses the sync button in the given mode and waits until its click has returned.</summary>
		static void Sync(OpenWorkbook wb, int mode)
		{
			IAsyncResult click = wb.Window.BeginInvoke((Action)(() =>
			{
				wb.Field<Office.CommandBarComboBox>("combo1").ListIndex = mode;
				wb.Field<Office.CommandBarButton>("syncButton").Execute();
			}));
			Assert.True(click.AsyncWaitHandle.WaitOne(30000), "the sync did not end");
			Assert.Empty(wb.OnUi(() => Application.OpenForms.OfType<ProgressWindow>().ToArray()));
		}

		[Fact]
		public void Sync_CopiesTheDownloadFilesToTheHandheldAndSearchesTheSheetForEachLineItSendsBack()
		{
			string handheld = Handheld(true);
			File.WriteAllLines(Path.Combine(handheld, "My Documents", "manicaet.dat"), new[] { "T3", "T7", "T1" });
			using (var wb = new OpenWorkbook(SearchMacros))
			using (var boxes = new MessageBoxes())
			{
				var ran = Macros(wb, true);
				wb.Window.Sheet.SetText(1, 1, "T1");
				wb.Window.Sheet.SetText(4, 2, "T3");

				Sync(wb, 3);

				Assert.True(Wait.Until(() => ran.Items().Length == 4, 15000));
				Assert.Equal(new[] { "MakeDownloadFile", "Found T3", "Missing T7", "Found T1" }, ran.Items());
				Assert.Equal(new[] { "LoadMasterFlag.dat", "master.dat" },
					Directory.GetFiles(Path.Combine(handheld, "My Documents")).Select(Path.GetFileName).OrderBy(n => n));
				Assert.Equal("T1,T3", File.ReadAllText(Path.Combine(handheld, "My Documents", "master.dat")));
				Assert.Empty(Directory.GetFiles(new ZENNOLIOClientUtil("ClientSetting").GetAppDataFolderPath()));
				Assert.Equal(new[] { "Search: The tag was found in the sheet.", "Search: The tag was found in the sheet." }, boxes.Shown);
			}
		}

		[Fact]
		public void Sync_RefusesOutsideSearchModeWithoutAHandheldOrWhenTheMacroFails()
		{
			using (var wb = new OpenWorkbook(""))
			using (var boxes = new MessageBoxes())
			{
				var ran = Macros(wb, false);
				Environment.SetEnvironmentVariable("RAPI_DEVICE_DIR", null);
				Sync(wb, 1);
				Sync(wb, 3);
				string handheld = Handheld(true);
				Sync(wb, 3);

				Assert.Equal(new[] { "同期: 同期は「セルを探す」モードで実施してください。", "同期: ハンディが接続されていません。" }, boxes.Shown);
				Assert.Equal(new[] { "MakeDownloadFile" }, ran.Items());
				Assert.Empty(Directory.GetFiles(Path.Combine(handheld, "My Documents")));
			}
		}

		[Fact]
		public void Sync_ReportsAnErrorWhenAFileCannotBeCopiedToTheHandheld()
		{
			// The handheld has no My Documents folder to copy into.
			Handheld(false);
			using (var wb = new OpenWorkbook(""))
			using (var boxes = new MessageBoxes())
			{
				Macros(wb, true);
				Sync(wb, 3);

				Assert.Equal(new[] { "同期エラー: 同期中にエラーが発生しました。" }, boxes.Shown);
				Assert.Empty(Directory.GetFiles(new ZENNOLIOClientUtil("ClientSetting").GetAppDataFolderPath()));
			}
		}
	}
}
