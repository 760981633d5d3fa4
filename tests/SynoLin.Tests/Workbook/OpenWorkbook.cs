using System;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using ExcelHost;
using Xunit;
using Office = Microsoft.Office.Core;

namespace SynoLin.Tests.Workbook
{
	/// <summary>
	/// The workbook opened in the Excel host stand-in as the program starts it, on a UI thread of
	/// its own, with the settings of a client.config this writes first.
	/// </summary>
	sealed class OpenWorkbook : IDisposable
	{
		const BindingFlags Private = BindingFlags.NonPublic | BindingFlags.Instance;
		readonly Thread _ui;

		/// <param name="hostArgs">The host's command line: the cells' CSV file and the file of macro names.</param>
		public OpenWorkbook(string settings, params string[] hostArgs)
		{
			string home = Path.Combine(Path.GetTempPath(), "synolin-workbook-" + Guid.NewGuid().ToString("N"));
			string folder = Path.Combine(home, "Talnevik Information", "SYNOLIN");
			Directory.CreateDirectory(folder);
			File.WriteAllText(Path.Combine(folder, "client.config"),
				"<?xml version=\"1.0\" encoding=\"utf-8\"?><Configuration><ClientSetting>" + settings + "</ClientSetting></Configuration>");
			Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", home);
			// Each test is a new Excel session: the workbook's static state is made anew.
			typeof(ThisWorkbook).GetField("_clientUtil", BindingFlags.NonPublic | BindingFlags.Static)
				.SetValue(null, new ZENNOLIOClientUtil("ClientSetting"));
			foreach (FieldInfo field in typeof(ThisWorkbook).Assembly.GetType("SynoLin.Globals").GetFields(BindingFlags.NonPublic | BindingFlags.Static))
				field.SetValue(null, null);

			var shown = new ManualResetEvent(false);
			_ui = new Thread(() =>
			{
				Window = new HostWindow(hostArgs);
				Window.Shown += (s, e) => shown.Set();
				System.Windows.Forms.Application.Run(Window);
			});
			_ui.SetApartmentState(ApartmentState.STA);
			_ui.Start();
			Assert.True(shown.WaitOne(30000), "the host window did not open");
			Workbook = (ThisWorkbook)Window.Workbook;
		}

		public HostWindow Window { get; private set; }
		public ThisWorkbook Workbook { get; private set; }

		public T Field<T>(string name)
		{
			return (T)typeof(ThisWorkbook).GetField(name, Private).GetValue(Workbook);
		}

		public static T Field<T>(object owner, string name)
		{
			return (T)owner.GetType().GetField(name, Private).GetValue(owner);
		}

		public T OnUi<T>(Func<T> read)
		{
			return (T)Window.Invoke(read);
		}

		/// <summary>Presses a toolbar button as a person would, on the UI thread.</summary>
		public void Press(string button)
		{
			Window.Invoke((Action)(() => Field<Office.CommandBarButton>(button).Execute()));
		}

		/// <summary>Closes the window, which closes the workbook.</summary>
		public void Close()
		{
			if (!_ui.IsAlive) return;
			Window.Invoke((Action)Window.Close);
			Assert.True(_ui.Join(30000), "the host window did not close");
		}

		public void Dispose()
		{
			Close();
		}
	}
}
