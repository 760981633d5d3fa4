/*
 * Opens the settings dialog through the toolbar's settings button and drives its controls on the
 * UI thread. The tests check what OK saves to client.config, what Cancel leaves alone, and how the
 * readers and the toolbar follow. Open fires the button with BeginInvoke, so its handler can wait
 * in ShowDialog while the test thread works. Each test presses OK or Cancel and calls
 * WaitForTheSettingButton before it reads the file. Modal message boxes are caught by a UI-thread
 * timer, and the X11 helper sends real mouse and key events where only real input will do.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Linq;
using SynoLin.Tests.FixedReaders;
using SynoLin.Tests.Workbook;
using Xunit;
using Office = Microsoft.Office.Core;

namespace SynoLin.Tests.Settings
{
	/// <summary>
	/// The settings dialog as the toolbar's settings button opens it in the Excel host stand-in,
	/// on a client.config that each test writes.
	/// </summary>
	public class SettingFormTests : IDisposable
	{
		/// <summary>
		/// Set by Open, and set again when a test reopens the dialog; it stays null until then.
		/// </summary>
		OpenWorkbook _wb;
		SettingForm _form;

		public void Dispose()
		{
			if (_wb == null) return;
			// A dialog still open is cancelled first, as the person would before closing Excel.
			if (_form != null && _wb.OnUi(() => _form.Visible)) Click("button1");
			WaitForTheSettingButton();
			_wb.Dispose();
		}

		/// <summary>
		/// XDG_CONFIG_HOME must be set, because Path.Combine throws on a null part.
		/// </summary>
		static string ConfigPath => Path.Combine(Environment.GetEnvironmentVariable("XDG_CONFIG_HOME"), "Talnevik Information", "SYNOLIN", "client.config");

		/// <summary>
		/// Each pair becomes one add element, and XElement escapes the value. For example, ("TR3",
		/// "True") gives &lt;add key="TR3" value="True" /&gt;.
		/// </summary>
		static string Settings(params (string key, string value)[] values) =>
			string.Concat(values.Select(v => new XElement("add", new XAttribute("key", v.key), new XAttribute("value", v.value)).ToString()));

		/// <summary>
		/// ToDictionary throws if a key is saved twice.
		/// </summary>
		static Dictionary<string, string> ReadConfig() =>
			XDocument.Load(ConfigPath).Root.Element("ClientSetting").Elements("add")
				.ToDictionary(e => (string)e.Attribute("key"), e => (string)e.Attribute("value"));

		/// <summary>Opens the workbook, with the macros Macro1 and Macro2 given to the host, then the dialog from its settings button; the button's handler waits in ShowDialog.</summary>
		void Open(params (string key, string value)[] values)
		{
			string macros = Path.Combine(Path.GetTempPath(), "synolin-macros-" + Guid.NewGuid().ToString("N") + ".txt");
			File.WriteAllLines(macros, new[] { "Macro1", "Macro2" });
			_wb = new OpenWorkbook(Settings(values), "", macros);
			// The handler blocks in ShowDialog on the UI thread, so only a non-blocking
			// BeginInvoke lets the test go on.
			_wb.Window.BeginInvoke((Action)(() => _wb.Field<Office.CommandBarButton>("settingButton").Execute()));
			// The assignment sits inside the lambda, so _form holds the visible dialog once the
			// wait succeeds, which may take up to 20 s.
			Assert.True(Wait.Until(() => (_form = _wb.OnUi(() => System.Windows.Forms.Application.OpenForms.OfType<SettingForm>().FirstOrDefault(f => f.Visible))) != null, 20000));
		}

		/// <summary>The settings button's handler has returned once the workbook is out of its setting state.</summary>
		void WaitForTheSettingButton()
		{
			// The wait allows up to 20 s, because OK can stop and start readers before the handler
			// returns.
			Assert.True(Wait.Until(() => !_wb.Field<bool>("_nowSetting"), 20000));
			// The host enables its window again once the dialog has gone.
			Assert.True(Wait.Until(() => _wb.OnUi(() => _wb.Window.Enabled)));
		}

		T On<T>(Func<T> read) => _wb.OnUi(read);

		void Do(Action action) => _wb.OnUi(() => { action(); return 0; });

		/// <summary>
		/// Searches nested controls too; Single throws unless exactly one control has the name.
		/// </summary>
		T Control<T>(string name) where T : Control => (T)_form.Controls.Find(name, true).Single();

		void Click(string button) => Do(() => Control<Button>(button).PerformClick());

		/// <summary>
		/// Reads the app's own resource string by reflection, so captions are compared with the
		/// text the app shows.
		/// </summary>
		static string Resource(string name) => (string)typeof(SettingForm).Assembly.GetType("SynoLin.Properties.Resources")
			.GetProperty(name, BindingFlags.Static | BindingFlags.NonPublic | BindingFlags.Public).GetValue(null);

		static IEnumerable<Control> AllControls(Control parent) =>
			parent.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(AllControls(c)));

		/// <summary>Clicks a button of the dialog; a dialog that it opens is closed by close, and its caption is returned.</summary>
		string ClickAndCloseDialog(string button, Action<Form> close)
		{
			// Everything here runs on the UI thread. PerformClick blocks inside the modal box's
			// message loop, where the WinForms timer still ticks every 50 ms and finds the box. If
			// no box opens, the click returns and the caption stays null.
			return On(() =>
			{
				string caption = null;
				var timer = new System.Windows.Forms.Timer { Interval = 50 };
				timer.Tick += (s, e) =>
				{
					// The settings dialog is itself modal, so it is left out of the search.
					Form dialog = System.Windows.Forms.Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Modal && !(f is SettingForm));
					if (dialog == null) return;
					// The timer is stopped first so that the same box is never handled twice.
					timer.Stop();
					caption = dialog.Text;
					close(dialog);
				};
				timer.Start();
				Control<Button>(button).PerformClick();
				timer.Dispose();
				return caption;
			});
		}

		[Fact]
		public void OkSavesEveryKeyToClientConfigAndTheWorkbookReconnectsAndRefreshesItsToolbar()
		{
			// ZebraZPL holds a literal backslash-n, which the box shows as CRLF and OK saves back
			// as backslash-n. StartSelect "2" shows as index 1 and is saved as "2" again.
			Open(("TR3", "True"), ("TR3Port", "7351"), ("AT870Disp1", "2"), ("AlienIP", "127.0.0.1"), ("ImpinjPow", "5"),
				("ZebraZPL", @"^XA\n^XZ"), ("FillColor", "255,0,0"), ("AndroidDisp1", "3"), ("AndroidDisp2", "4"),
				("StartSelect", "2"), ("Command1Macro", "Macro2"));
			HandyClass tr3 = _wb.Field<HandyClass>("_tr3"), mr11 = _wb.Field<HandyClass>("_mr11");
			Office.CommandBarButton start = _wb.Field<Office.CommandBarButton>("startButton");
			// Starting gives TR3 a live-check thread; after OK that thread is gone, while MR11,
			// newly checked, has one running.
			_wb.Press("startButton");
			Assert.NotNull(OpenWorkbook.Field<Thread>(tr3, "_liveCheckThread"));

			Do(() =>
			{
				Assert.True(Control<CheckBox>("checkBoxTR3").Checked);
				Assert.Equal(2, Control<ComboBox>("comboBox5").SelectedIndex);
				Assert.Equal("127.0.0.1", Control<TextBox>("textBoxAlienIP").Text);
				Assert.Equal(5, Control<ComboBox>("comboBoxImpinjPow").SelectedIndex);
				Assert.Equal("^XA\r\n^XZ", Control<TextBox>("textBoxZPL").Text);
				Assert.Equal(System.Drawing.Color.FromArgb(255, 0, 0).ToArgb(), Control<Label>("label5").BackColor.ToArgb());
				Assert.Equal(4, Control<ComboBox>("comboBoxAndroidDisp2").SelectedIndex);
				Assert.Equal(1, Control<ComboBox>("comboBoxStartUp").SelectedIndex);
				// The macro list comes from the file that Open gave the host.
				Assert.Equal(new[] { "Macro1", "Macro2" }, Control<ComboBox>("comboBoxButton1").Items.Cast<string>());
				Assert.Equal("Macro2", Control<ComboBox>("comboBoxButton1").Text);

				Control<CheckBox>("checkBoxMR11").Checked = true;
				Control<ComboBox>("comboBoxa312Pow").SelectedIndex = 3;
				Control<CheckBox>("checkBoxButton1").Checked = true;
				Control<TextBox>("textBoxButton1").Text = "Go";
				Control<TextBox>("textBoxZPL").Text = "^XA\r\n^FD[[A]]^FS\r\n^XZ";
				Control<CheckBox>("checkBoxZebraPrinter").Checked = true;
				// button2 is OK. Clicking it ends ShowDialog, and the handler's remaining work is
				// waited for next.
				Control<Button>("button2").PerformClick();
			});
			WaitForTheSettingButton();

			Dictionary<string, string> saved = ReadConfig();
			Assert.Equal("True", saved["MR11"]);
			Assert.Equal("3", saved["A312Pow"]);
			Assert.Equal("True", saved["Command1"]);
			Assert.Equal("Go", saved["Command1Name"]);
			Assert.Equal("Macro2", saved["Command1Macro"]);
			Assert.Equal(@"^XA\n^FD[[A]]^FS\n^XZ", saved["ZebraZPL"]);
			Assert.Equal("True", saved["TR3"]);
			Assert.Equal("4", saved["AndroidDisp2"]);
			Assert.Equal("2", saved["StartSelect"]);
			Assert.Equal("255,0,0", saved["FillColor"]);
			Assert.Equal("True", saved["ZebraPrinter"]);
			// The readers that were on are stopped, those now on are started, and the toolbar follows.
			Assert.Null(OpenWorkbook.Field<Thread>(tr3, "_liveCheckThread"));
			Assert.True(OpenWorkbook.Field<Thread>(mr11, "_liveCheckThread").IsAlive);
			Do(() =>
			{
				// After OK the start button reads Start again, although it was pressed before.
				Assert.Equal("Start", start.Caption);
				Assert.True(start.Visible);
				Assert.True(_wb.Field<Office.CommandBarButton>("printButton").Visible);
				Assert.Equal("Go", _wb.Field<Office.CommandBarButton>("commandButton1").Caption);
				Assert.True(_wb.Field<Office.CommandBarButton>("commandButton1").Visible);
				Assert.True(_wb.Field<Office.CommandBarButton[]>("connectButtonOff")[47].Visible);
			});
			var log = new List<string>();
			// Subscribed before the press so that the macro call is logged.
			_wb.Window.Excel.Log += log.Add;
			_wb.Press("commandButton1");
			// The button runs Macro2, the macro chosen for Command1.
			Assert.Equal(new[] { "Run: Macro2()" }, log);
		}

		[Fact]
		public void OkWithAChangedConnectionStopsAndStartsTheReadersAndASI4300PollsAgain()
		{
			// Off Windows OK saves no port, so ASI4300 starts again on its default, COM0.
			using (var asi4300 = Fakes.ASI4300(0))
			{
				Open(("ASI4300", "True"));
				// Two polls show the device is answering before the dialog is touched.
				Assert.True(Wait.Until(() => Fakes.Polls(asi4300) >= 2));
				Do(() =>
				{
					// Turning the box off and on leaves the setting as it was but marks the
					// connection changed, so OK restarts ASI4300.
					Control<CheckBox>("checkBoxASI4300").Checked = false;
					Control<CheckBox>("checkBoxASI4300").Checked = true;
					Control<Button>("button2").PerformClick();
				});
				WaitForTheSettingButton();
				// Four polls beyond this count show that polling resumed after the restart.
				int polls = Fakes.Polls(asi4300);
				Assert.True(Wait.Until(() => Fakes.Polls(asi4300) >= polls + 4), "ASI4300 polls after OK");
			}
		}

		/// <summary>
		/// The rows cover a blank button name, an impossible Impinj address, and an Alien address
		/// rejected although Alien stays unchecked. The last row is a Wi-Fi address that passes
		/// because its box is cleared. caption names the resource of the expected message, or is
		/// null when none is expected.
		/// </summary>
		[Theory]
		[InlineData("checkBoxButton3", "textBoxButton3", "  ", "CommandButton1")]
		[InlineData("checkBoxImpinj", "textBoxImpinjIP", "300.1.2.3", "IPAddress1")]
		[InlineData(null, "textBoxAlienIP", "reader", "IPAddress1")]
		[InlineData("checkBoxAndroid", "textBoxAndroidWifiIP", "x", null)]
		public void OkRejectsAMissingButtonNameOrABadAddressWithAMessageAndFocus(string check, string box, string text, string caption)
		{
			Open(("AndroidWifi", "True"));
			// Kept to show that a rejected OK writes nothing.
			byte[] before = File.ReadAllBytes(ConfigPath);
			Do(() =>
			{
				if (check != null) Control<CheckBox>(check).Checked = true;
				// With the Wi-Fi box cleared, its address goes unchecked, so "x" is saved.
				if (check == "checkBoxAndroid") Control<CheckBox>("checkBoxAndroidWifi").Checked = false;
				// The person types into the field on its own page.
				if (Control<TextBox>(box).Parent is TabPage page) Control<TabControl>("tabControl1").SelectedTab = page;
				Control<TextBox>(box).Text = text;
			});

			// The message box is closed and its caption is returned; null means OK went through
			// with no message.
			string shown = ClickAndCloseDialog("button2", dialog => dialog.Close());

			if (caption == null)
			{
				Assert.Null(shown);
				WaitForTheSettingButton();
				Assert.Equal(text, ReadConfig()["AndroidWifiIP"]);
				return;
			}
			Assert.Equal(Resource(caption), shown);
			Do(() =>
			{
				Assert.True(_form.Visible);
				// The dialog stays open, with focus on the rejected field.
				Assert.Same(Control<TextBox>(box), _form.ActiveControl);
			});
			Assert.Equal(before, File.ReadAllBytes(ConfigPath));
		}

		[Fact]
		public void CancelLeavesClientConfigAndTheRunningReadersAsTheyWere()
		{
			Open(("TR3", "True"), ("TR3Port", "7351"), ("Alien", "False"));
			HandyClass tr3 = _wb.Field<HandyClass>("_tr3");
			_wb.Press("startButton");
			byte[] before = File.ReadAllBytes(ConfigPath);
			// Checking one reader box is enough to set ChangeConnectSetting.
			Do(() => Control<CheckBox>("checkBoxAlien").Checked = true);
			Assert.True(_form.ChangeConnectSetting);

			// button1 is Cancel. It must clear the flag, write nothing, and leave TR3 running with
			// the start button still at Stop.
			Click("button1");
			WaitForTheSettingButton();

			Assert.False(_form.ChangeConnectSetting);
			Assert.Equal(before, File.ReadAllBytes(ConfigPath));
			Assert.True(OpenWorkbook.Field<Thread>(tr3, "_liveCheckThread").IsAlive);
			Assert.Equal("Stop", On(() => _wb.Field<Office.CommandBarButton>("startButton").Caption));
		}

		[Fact]
		public void TheColourButtonPicksTheFillColourThatOkSaves()
		{
			Open(("ChangeBackColor", "True"), ("FillColor", "255,255,0"));

			// button3 opens a colour dialog whose OK is pressed with no colour picked. Black,
			// 0,0,0, must then be saved in place of 255,255,0.
			ClickAndCloseDialog("button3", dialog => AllControls(dialog).OfType<Button>().Single(b => b.Text == "OK").PerformClick());
			Click("button2");
			WaitForTheSettingButton();

			Assert.Equal("0,0,0", ReadConfig()["FillColor"]);
		}

		[Fact]
		public void AltClickOnAReaderPictureMovesItsTabFirstAndOkSavesTheOrder()
		{
			Open();
			// Each picture's tab is selected first so the picture can be clicked. After each
			// Alt-click, that tab must be first.
			foreach (string picture in new[] { "pictureBox53", "pictureBox1" })
			{
				PictureBox box = On(() => Control<PictureBox>(picture));
				Do(() => Control<TabControl>("tabControl1").SelectedTab = (TabPage)box.Parent);
				X11.AltClick(_form, box);
				Assert.Same(box.Parent, On(() => Control<TabControl>("tabControl1").TabPages[0]));
			}
			Click("button2");
			WaitForTheSettingButton();
			// The pairs are name:index. MR11's tab, moved last, holds index 0, and TR3's holds
			// index 1.
			Assert.Equal("TR3:1,MR11:0", ReadConfig()["TabSEQ"]);

			// Reopening the dialog as Open does reads the saved order back.
			_wb.Window.BeginInvoke((Action)(() => _wb.Field<Office.CommandBarButton>("settingButton").Execute()));
			Assert.True(Wait.Until(() => (_form = On(() => System.Windows.Forms.Application.OpenForms.OfType<SettingForm>().LastOrDefault(f => f.Visible))) != null, 20000));
			Do(() =>
			{
				TabControl tabs = Control<TabControl>("tabControl1");
				Assert.Equal(new[] { "MR11", "TR3" }, tabs.TabPages.Cast<TabPage>().Take(2).Select(p => p.Text));
				Assert.Same(tabs.TabPages[0], tabs.SelectedTab);
			});
		}

		[Fact]
		public void EveryTabHeaderShowsAndAClickOnTheMasproHeaderOpensItsPage()
		{
			Open();
			TabControl tabs = On(() => Control<TabControl>("tabControl1"));
			// Each header's centre must fall inside the tab control's client area, or that header
			// is out of view.
			Point[] centres = On(() => Enumerable.Range(0, tabs.TabCount).Select(i => tabs.GetTabRect(i))
				.Select(r => new Point(r.X + r.Width / 2, r.Y + r.Height / 2)).ToArray());
			Assert.All(centres, c => Assert.True(On(() => tabs.ClientRectangle.Contains(c)), "a tab header at " + c));

			TabPage maspro = On(() => tabs.TabPages.Cast<TabPage>().Single(p => p.Text == "MASPRO"));
			// A real X click on the header, so the header itself is tested rather than selection
			// by code.
			X11.Click(_form, tabs, centres[On(() => tabs.TabPages.IndexOf(maspro))]);

			Assert.Same(maspro, On(() => tabs.SelectedTab));
		}

		/// <summary>Clicks, and Alt held while a control is clicked, sent as X events to the dialog's windows.</summary>
		static class X11
		{
			[DllImport("libX11")] static extern IntPtr XOpenDisplay(IntPtr name);
			[DllImport("libX11")] static extern int XCloseDisplay(IntPtr display);
			[DllImport("libX11")] static extern int XKeysymToKeycode(IntPtr display, IntPtr keysym);
			[DllImport("libX11")] static extern int XSendEvent(IntPtr display, IntPtr window, bool propagate, IntPtr mask, ref XEvent e);
			[DllImport("libX11")] static extern int XFlush(IntPtr display);

			// XKeyEvent and XButtonEvent share this layout; the last field is keycode or button.
			[StructLayout(LayoutKind.Sequential)]
			struct XEvent
			{
				public int type; public IntPtr serial; public bool send_event; public IntPtr display;
				public IntPtr window, root, subwindow, time; public int x, y, x_root, y_root;
				public uint state, detail; public bool same_screen;
				/// <summary>
				/// Xlib's XEvent union is padded to 24 longs, so the marshalled struct is at least
				/// that long and XSendEvent reads nothing past it.
				/// </summary>
				[MarshalAs(UnmanagedType.ByValArray, SizeConst = 24)] public long[] pad;
			}

			// Event times a second apart, so that two clicks never make a double click.
			static long _time = 1000;
			/// <summary>
			/// Xlib's event type numbers and the Mod1 (Alt) modifier bit.
			/// </summary>
			const int KeyPress = 2, KeyRelease = 3, ButtonPress = 4, ButtonRelease = 5, Mod1Mask = 8;

			public static void Click(Form form, Control target, Point at)
			{
				// A control's handle is read on the control's own thread, hence Invoke.
				IntPtr targetWindow = (IntPtr)form.Invoke((Func<IntPtr>)(() => target.Handle));
				IntPtr display = XOpenDisplay(IntPtr.Zero);
				try
				{
					// Button 1 uses ButtonPressMask 4. The release carries Button1Mask 0x100 in
					// its state, because X reports the state from before the event, and uses
					// ButtonReleaseMask 8.
					Send(display, targetWindow, ButtonPress, 0, 1, 4, at);
					Send(display, targetWindow, ButtonRelease, 0x100, 1, 8, at);
				}
				finally
				{
					XCloseDisplay(display);
				}
			}

			public static void AltClick(Form form, Control target)
			{
				IntPtr formWindow = (IntPtr)form.Invoke((Func<IntPtr>)(() => form.Handle));
				IntPtr targetWindow = (IntPtr)form.Invoke((Func<IntPtr>)(() => target.Handle));
				IntPtr display = XOpenDisplay(IntPtr.Zero);
				try
				{
					// The keycode for the keysym Alt_L, 0xffe9.
					uint alt = (uint)XKeysymToKeycode(display, (IntPtr)0xffe9);
					// Alt goes down on the form window and the click carries Mod1Mask. Alt's own
					// release still has Mod1Mask set, since the state is the one before the event.
					Send(display, formWindow, KeyPress, 0, alt, 1);
					Send(display, targetWindow, ButtonPress, Mod1Mask, 1, 4);
					Send(display, targetWindow, ButtonRelease, Mod1Mask | 0x100, 1, 8);
					Send(display, formWindow, KeyRelease, Mod1Mask, alt, 2);
				}
				finally
				{
					XCloseDisplay(display);
				}
			}

			static void Send(IntPtr display, IntPtr window, int type, uint state, uint detail, long mask, Point at = default(Point))
			{
				// An empty point means (5, 5), just inside the control's corner.
				if (at.IsEmpty) at = new Point(5, 5);
				XEvent e = new XEvent { type = type, display = display, window = window, time = (IntPtr)(_time += 1000), x = at.X, y = at.Y, state = state, detail = detail, same_screen = true, pad = new long[24] };
				XSendEvent(display, window, true, (IntPtr)mask, ref e);
				// Flushed so the event is sent before the wait.
				XFlush(display);
				// The dialog's UI thread takes the event in its own message loop.
				Thread.Sleep(200);
			}
		}
	}
}
