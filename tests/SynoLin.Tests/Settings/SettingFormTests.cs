using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Xml.Linq;
using Xunit;

namespace SynoLin.Tests.Settings
{
	/// <summary>
	/// The settings dialog on a client.config that each test writes in a folder of its own
	/// (XDG_CONFIG_HOME, which Mono's ApplicationData follows).
	/// </summary>
	public class SettingFormTests : IDisposable
	{
		readonly string _configHome = Path.Combine(Path.GetTempPath(), "synolin-settings-" + Guid.NewGuid().ToString("N"));
		readonly string _oldConfigHome = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME");
		SettingForm _form;

		public SettingFormTests()
		{
			Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _configHome);
		}

		public void Dispose()
		{
			if (_form != null) _form.Dispose();
			Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _oldConfigHome);
			if (Directory.Exists(_configHome)) Directory.Delete(_configHome, true);
		}

		string ConfigPath => Path.Combine(_configHome, "Talnevik Information", "SYNOLIN", "client.config");

		void WriteConfig(params (string key, string value)[] values)
		{
			Directory.CreateDirectory(Path.GetDirectoryName(ConfigPath));
			new XDocument(new XElement("Configuration", new XElement("ClientSetting",
				values.Select(v => new XElement("add", new XAttribute("key", v.key), new XAttribute("value", v.value)))))).Save(ConfigPath);
		}

		Dictionary<string, string> ReadConfig()
		{
			return XDocument.Load(ConfigPath).Root.Element("ClientSetting").Elements("add")
				.ToDictionary(e => (string)e.Attribute("key"), e => (string)e.Attribute("value"));
		}

		void Open()
		{
			_form = new SettingForm(new List<string> { "Macro1", "Macro2" }, "16.0", new ZENNOLIOClientUtil("ClientSetting"));
			_form.StartPosition = FormStartPosition.Manual;
			_form.Location = new Point(0, 0);
			_form.Show();
			Application.DoEvents();
		}

		T Control<T>(string name) where T : Control => (T)_form.Controls.Find(name, true).Single();

		static string Resource(string name) => (string)typeof(SettingForm).Assembly.GetType("SynoLin.Properties.Resources")
			.GetProperty(name, BindingFlags.Static | BindingFlags.NonPublic | BindingFlags.Public).GetValue(null);

		static IEnumerable<Control> AllControls(Control parent) =>
			parent.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(AllControls(c)));

		/// <summary>Clicks a button; a dialog that it opens is closed by close, and its caption is returned.</summary>
		static string ClickAndCloseDialog(Button button, Action<Form> close)
		{
			string caption = null;
			Timer timer = new Timer { Interval = 50 };
			timer.Tick += (s, e) =>
			{
				Form dialog = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Modal);
				if (dialog == null) return;
				timer.Stop();
				caption = dialog.Text;
				close(dialog);
			};
			timer.Start();
			button.PerformClick();
			timer.Stop();
			timer.Dispose();
			return caption;
		}

		[Fact]
		public void OpensWithTheStoredValuesAndOkSavesEveryKeyToClientConfig()
		{
			WriteConfig(("AT870", "True"), ("AT870Disp1", "2"), ("AlienIP", "127.0.0.1"), ("ImpinjPow", "5"),
				("ZebraZPL", @"^XA\n^XZ"), ("FillColor", "255,0,0"), ("AndroidDisp1", "3"), ("AndroidDisp2", "4"),
				("StartSelect", "2"), ("Command1Macro", "Macro2"));
			Open();

			Assert.True(Control<CheckBox>("checkBoxAT870").Checked);
			Assert.Equal(2, Control<ComboBox>("comboBox5").SelectedIndex);
			Assert.Equal("127.0.0.1", Control<TextBox>("textBoxAlienIP").Text);
			Assert.Equal(5, Control<ComboBox>("comboBoxImpinjPow").SelectedIndex);
			Assert.Equal("^XA\r\n^XZ", Control<TextBox>("textBoxZPL").Text);
			Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), Control<Label>("label5").BackColor.ToArgb());
			Assert.Equal(4, Control<ComboBox>("comboBoxAndroidDisp2").SelectedIndex);
			Assert.Equal(1, Control<ComboBox>("comboBoxStartUp").SelectedIndex);
			Assert.Equal("Macro2", Control<ComboBox>("comboBoxButton1").Text);
			Assert.False(_form.ChangeConnectSetting);

			Control<CheckBox>("checkBoxa312").Checked = true;
			Control<TextBox>("textBoxa312IP").Text = "127.0.0.1";
			Control<ComboBox>("comboBoxa312Pow").SelectedIndex = 3;
			Control<CheckBox>("checkBoxButton1").Checked = true;
			Control<TextBox>("textBoxButton1").Text = "Go";
			Control<TextBox>("textBoxZPL").Text = "^XA\r\n^FD[[A]]^FS\r\n^XZ";
			Control<Button>("button2").PerformClick();

			Assert.False(_form.Visible);
			Assert.True(_form.ChangeConnectSetting);
			Assert.True(_form.PrevUseAT870);
			Assert.False(_form.PrevUseA312);
			Dictionary<string, string> saved = ReadConfig();
			Assert.Equal("True", saved["A312"]);
			Assert.Equal("127.0.0.1", saved["A312IP"]);
			Assert.Equal("3", saved["A312Pow"]);
			Assert.Equal("True", saved["Command1"]);
			Assert.Equal("Go", saved["Command1Name"]);
			Assert.Equal("Macro2", saved["Command1Macro"]);
			Assert.Equal(@"^XA\n^FD[[A]]^FS\n^XZ", saved["ZebraZPL"]);
			Assert.Equal("True", saved["AT870"]);
			Assert.Equal("4", saved["AndroidDisp2"]);
			Assert.Equal("2", saved["StartSelect"]);
			Assert.Equal("255,0,0", saved["FillColor"]);
		}

		[Theory]
		[InlineData("checkBoxButton3", "textBoxButton3", "  ", "CommandButton1")]
		[InlineData("checkBoxImpinj", "textBoxImpinjIP", "300.1.2.3", "IPAddress1")]
		[InlineData(null, "textBoxAlienIP", "reader", "IPAddress1")]
		[InlineData("checkBoxAndroid", "textBoxAndroidWifiIP", "x", null)]
		public void OkRejectsAMissingButtonNameOrABadAddressWithAMessageAndFocus(string check, string box, string text, string caption)
		{
			WriteConfig(("AndroidWifi", "True"));
			Open();
			if (check != null) Control<CheckBox>(check).Checked = true;
			if (check == "checkBoxAndroid") Control<CheckBox>("checkBoxAndroidWifi").Checked = false;
			// The user types into the field on its own page.
			if (Control<TextBox>(box).Parent is TabPage page) Control<TabControl>("tabControl1").SelectedTab = page;
			Control<TextBox>(box).Text = text;
			byte[] before = File.ReadAllBytes(ConfigPath);

			string shown = ClickAndCloseDialog(Control<Button>("button2"), dialog => dialog.Close());

			if (caption == null)
			{
				Assert.Null(shown);
				Assert.False(_form.Visible);
				Assert.Equal(text, ReadConfig()["AndroidWifiIP"]);
				return;
			}
			Assert.Equal(Resource(caption), shown);
			Assert.True(_form.Visible);
			Assert.Same(Control<TextBox>(box), _form.ActiveControl);
			Assert.Equal(before, File.ReadAllBytes(ConfigPath));
		}

		[Fact]
		public void CancelLeavesClientConfigUnchangedAndAsksForNoReconnect()
		{
			WriteConfig(("Alien", "False"));
			Open();
			byte[] before = File.ReadAllBytes(ConfigPath);
			Control<CheckBox>("checkBoxAlien").Checked = true;
			Assert.True(_form.ChangeConnectSetting);

			Control<Button>("button1").PerformClick();

			Assert.False(_form.Visible);
			Assert.False(_form.ChangeConnectSetting);
			Assert.Equal(before, File.ReadAllBytes(ConfigPath));
		}

		[Fact]
		public void TheColourButtonPicksTheFillColourThatOkSaves()
		{
			WriteConfig(("ChangeBackColor", "True"), ("FillColor", "255,255,0"));
			Open();

			ClickAndCloseDialog(Control<Button>("button3"), dialog => AllControls(dialog).OfType<Button>().Single(b => b.Text == "OK").PerformClick());
			Control<Button>("button2").PerformClick();

			Assert.Equal("0,0,0", ReadConfig()["FillColor"]);
		}

		[Fact]
		public void AltClickOnAReaderPictureMovesItsTabFirstAndOkSavesTheOrder()
		{
			WriteConfig();
			Open();
			TabControl tabs = Control<TabControl>("tabControl1");

			foreach (string picture in new[] { "pictureBox53", "pictureBox1" })
			{
				PictureBox box = Control<PictureBox>(picture);
				tabs.SelectedTab = (TabPage)box.Parent;
				Application.DoEvents();
				X11.AltClick(_form, box);
				Assert.Same(box.Parent, tabs.TabPages[0]);
			}
			Control<Button>("button2").PerformClick();
			Assert.Equal("TR3:1,MR11:0", ReadConfig()["TabSEQ"]);

			_form.Dispose();
			Open();
			tabs = Control<TabControl>("tabControl1");
			Assert.Equal(new[] { "MR11", "TR3" }, tabs.TabPages.Cast<TabPage>().Take(2).Select(p => p.Text));
			Assert.Same(tabs.TabPages[0], tabs.SelectedTab);
		}

		/// <summary>Alt held while a control is clicked, sent as X events to the form's windows.</summary>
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
				[MarshalAs(UnmanagedType.ByValArray, SizeConst = 24)] public long[] pad;
			}

			// Event times a second apart, so that two clicks never make a double click.
			static long _time = 1000;
			const int KeyPress = 2, KeyRelease = 3, ButtonPress = 4, ButtonRelease = 5, Mod1Mask = 8;

			public static void AltClick(Form form, Control target)
			{
				IntPtr display = XOpenDisplay(IntPtr.Zero);
				try
				{
					uint alt = (uint)XKeysymToKeycode(display, (IntPtr)0xffe9);
					Send(display, form.Handle, KeyPress, 0, alt, 1);
					Send(display, target.Handle, ButtonPress, Mod1Mask, 1, 4);
					Send(display, target.Handle, ButtonRelease, Mod1Mask | 0x100, 1, 8);
					Send(display, form.Handle, KeyRelease, Mod1Mask, alt, 2);
				}
				finally
				{
					XCloseDisplay(display);
				}
			}

			static void Send(IntPtr display, IntPtr window, int type, uint state, uint detail, long mask)
			{
				XEvent e = new XEvent { type = type, display = display, window = window, time = (IntPtr)(_time += 1000), x = 5, y = 5, state = state, detail = detail, same_screen = true, pad = new long[24] };
				XSendEvent(display, window, true, (IntPtr)mask, ref e);
				XFlush(display);
				for (int i = 0; i < 10; i++) { Application.DoEvents(); System.Threading.Thread.Sleep(20); }
			}
		}
	}
}
