using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using SynoLin.Properties;
using Office = Microsoft.Office.Core;

namespace SynoLin
{
	public sealed partial class ThisWorkbook
	{
		// Ports of the Wi-Fi handheld search in broadcastThread: the query goes out to the broadcast
		// port and replies come back to the listen port. The repository holds no value for either,
		// so they are settings (client.config) whose defaults, 7723 and 7724, are taken next to the
		// handhelds' TCP port 7722 (HandyClass).
		private readonly int UDP_LISTEN_PORT = _clientUtil.GetIntValue("UDPListenPort", Settings.Default.UDPListenPort);
		private readonly int UDP_BROADCAST_PORT = _clientUtil.GetIntValue("UDPBroadcastPort", Settings.Default.UDPBroadcastPort);

		private Office.CommandBar commandBar;
		private Office.CommandBarComboBox combo1;
		private Office.CommandBarButton tagButton;
		private Office.CommandBarButton settingButton;
		private Office.CommandBarButton commandButton1;
		private Office.CommandBarButton commandButton2;
		private Office.CommandBarButton commandButton3;
		private Office.CommandBarButton commandButton4;
		private Office.CommandBarButton commandButton5;
		private Office.CommandBarButton syncButton;
		private Office.CommandBarButton startButton;
		private Office.CommandBarButton printButton;

		private Thread _soundThread;
		private volatile bool _soundThreadClose = false;
		private SoundChannel _soundChannel = new SoundChannel();
		private volatile bool _soundOff = false;
		private Thread _broadcastThread;
		private volatile bool _broadcastThreadClose = false;
		private List<HandyClass> _wifiHandyList = new List<HandyClass>();
		// Made by a field initializer, so its hidden control belongs to the thread that creates the
		// workbook (Excel's UI thread), on which every reader event is then handled.
		private EventMan _eventMan = new EventMan();

		private HandyClass _alien;
		private HandyClass _utrsun;
		private TAKAYA _utrshr;
		private HandyClass _tr3;
		private HandyClass _mr11;
		private HandyClass _a312;
		private ACR122 _felica;
		private HandyClass _mrfid;
		private ACR122 _acr122;
		private ICT3153 _tokin;
		private HandyClass _asi4300;
		private HandyClass _impinj;
		private HandyClass _kdc200;
		private AT870Handy _at870;
		private AT870Handy _morphic;
		private BHT1281 _denso;
		private BALTECH _baltech;
		private HandyClass _murata_uhf;
		private Atid2 _blaster;
		private Atid2 _at388;
		private Atid2 _atd100;
		private HandyClass _stix;
		private UR30 _ur30;
		private HandyClass _maspro;
		private AT870Handy _android;
		private NR800 _nr800;
		private HandyClass _atm2000;
		private V780 _v780;
		// Handhelds that startup no longer builds. The tag and display code still names them, so
		// they stay null and their branches are never taken.
		private HandyClass _dht126s;
		private AT870Handy _pana, _iu9061, _dtx8, _ats100, _sp1, _rfd2000, _rfd8500, _a811, _rfr900, _mc3330r, _kdc470;

		/// <summary>
		/// Hooks the workbook's events, as the VSTO designer does.
		/// </summary>
		private void InternalStartup()
		{
			this.Startup += new EventHandler(ThisWorkbook_Startup);
			this.Shutdown += new EventHandler(ThisWorkbook_Shutdown);
			this.BeforeClose += new Microsoft.Office.Interop.Excel.WorkbookEvents_BeforeCloseEventHandler(ThisWorkbook_BeforeClose);
		}

		/// <summary>
		/// 解放時のイベント処理
		/// </summary>
		private void ThisWorkbook_Shutdown(object sender, System.EventArgs e)
		{
			//システムイベントを停止
			_eventMan.Stop();

			//終了指示
			_soundThreadClose = true;
			// Both close flags are set before PlaySound(0) and StopReaders, so the loops that
			// watch them can exit while the readers shut down.
			_broadcastThreadClose = true;

			//LEDとブザーをOFFに
			PlaySound(0);

			//スリープ通知を停止.
			Microsoft.Win32.SystemEvents.PowerModeChanged -= new Microsoft.Win32.PowerModeChangedEventHandler(SystemEvents_PowerModeChanged);

			//すべてのリーダを解放
			StopReaders();
			// Every reader is stopped after the power-mode handler is removed, so no sleep or
			// resume event can act on a reader that is being released.
			StopGateReaders();
		}

		/// <summary>
		/// ツールバーの作成: the mode box, the tag, settings, command, sync, start and print buttons,
		/// and an On and an Off icon for every connection slot. Returns false when the bar cannot be made.
		/// </summary>
		private bool AddToolbar()
		{
			try
			{
				// A bar left from an earlier session is replaced.
				try { this.Application.CommandBars[Resources.CommandBarName].Delete(); } catch { }
				commandBar = this.Application.CommandBars.Add(Resources.CommandBarName, Office.MsoBarPosition.msoBarTop, false, true);

				// Mode 1 records, 2 checks against the list, 3 searches (see _eventMan_FindTag).
				combo1 = (Office.CommandBarComboBox)commandBar.Controls.Add(Office.MsoControlType.msoControlComboBox, Type.Missing, Type.Missing, Type.Missing, true);
				combo1.AddItem("現在位置情報入力", 1);
				combo1.AddItem("構成情報突合せ", 2);
				combo1.AddItem("セルを探す", 3);
				// The mode at start (StartSelect, 1 to 3 as the settings dialog stores it); any other value starts in mode 1.
				int startSelect = _clientUtil.GetIntValue("StartSelect", Settings.Default.StartSelect);
				combo1.ListIndex = startSelect >= 1 && startSelect <= 3 ? startSelect : 1;

				tagButton = AddButton(Resources.TagButton, "", null);
				settingButton = AddButton(Resources.settingButtonCaption, Resources.settingButtonTooltipText, ButtonClick);
				commandButton1 = AddButton(_clientUtil.GetStrValue("Command1Name", Settings.Default.Command1Name), "", commandButton_Click);
				commandButton1.Visible = _clientUtil.GetBoolValue("Command1", Settings.Default.Command1);
				commandButton2 = AddButton(_clientUtil.GetStrValue("Command2Name", Settings.Default.Command2Name), "", commandButton_Click);
				commandButton2.Visible = _clientUtil.GetBoolValue("Command2", Settings.Default.Command2);
				commandButton3 = AddButton(_clientUtil.GetStrValue("Command3Name", Settings.Default.Command3Name), "", commandButton_Click);
				commandButton3.Visible = _clientUtil.GetBoolValue("Command3", Settings.Default.Command3);
				commandButton4 = AddButton(_clientUtil.GetStrValue("Command4Name", Settings.Default.Command4Name), "", commandButton_Click);
				commandButton4.Visible = _clientUtil.GetBoolValue("Command4", Settings.Default.Command4);
				commandButton5 = AddButton(_clientUtil.GetStrValue("Command5Name", Settings.Default.Command5Name), "", commandButton_Click);
				commandButton5.Visible = _clientUtil.GetBoolValue("Command5", Settings.Default.Command5);
				syncButton = AddButton(Resources.Sync1, Resources.Sync2, syncButton_Click);
				startButton = AddButton(Resources.startButtonCaption, Resources.startButtonTooltipText, startButton_Click);
				startButton.Visible = existGateReader();
				printButton = AddButton(Resources.printButtonCaption, Resources.printButtonTooltipText, printButton_Click);
				printButton.Visible = existPrinter();

				// The pictures of slots 0 to 48 (CONNECT_NAME); slot 14 has none.
				Bitmap[] icons = {
					Resources.ALR_F800_JP3, Resources.TIR_2450H, Resources.JT_H252HT, Resources.AT880, Resources.DOTR_920J,
					Resources.DHT_126S, Resources.KDC200, Resources.nec, Resources.ACR122, Resources.RL_700S,
					Resources.RC_S380, Resources.dag, Resources.ASI4300, Resources.SPEEDWAY_REVOLUTION, null,
					Resources.locker, Resources.IU9061, Resources.BHT1281, Resources.XIT_200, Resources.Morphic,
					Resources.ICT_3153, Resources.DT_X8_21J, Resources.HF_14PB2, Resources.Baltech, Resources.AT_A100,
					Resources.murata_030, Resources.RFBlaster, Resources.AT388, Resources.STIX, Resources.UR30,
					Resources.ATD100, Resources.maspro, Resources.Android, Resources.ATS100, Resources.SP1,
					Resources.RFD2000, Resources.RFD8500, Resources.α811, Resources.NR800, Resources.RFR900,
					Resources.psrwu_9000, Resources.mc3330r, Resources.kdc470, Resources.a312, Resources.UTR_SUN02_4CH,
					Resources.UTR_SHR201, Resources.TR3XM, Resources.mr11a7j, Resources.v780 };
				for (int i = 0; i < CONNECT_COUNT; i++)
				{
					string name = i < CONNECT_NAME.Length ? CONNECT_NAME[i] : "";
					Bitmap icon = i < icons.Length ? icons[i] : null;
					connectButtonOn[i] = AddIcon(name, Resources.IsConnected, icon);
					connectButtonOff[i] = AddIcon(name, Resources.IsNotConnected, icon);
				}
				commandBar.Visible = true;
				return true;
			}
			catch (Exception ex)
			{
				MessageBox.Show(ex.Message, Resources.CommandBarName, MessageBoxButtons.OK, MessageBoxIcon.Error);
				return false;
			}
		}

		private Office.CommandBarButton AddButton(string caption, string tooltipText, Office._CommandBarButtonEvents_ClickEventHandler click)
		{
			Office.CommandBarButton button = (Office.CommandBarButton)commandBar.Controls.Add(Office.MsoControlType.msoControlButton, Type.Missing, Type.Missing, Type.Missing, true);
			button.Style = Office.MsoButtonStyle.msoButtonCaption;
			button.Caption = caption;
			button.TooltipText = tooltipText;
			if (click != null) button.Click += click;
			return button;
		}

		/// <summary>
		/// A connection icon; setConnectIcon and the connect events show and hide it.
		/// </summary>
		private Office.CommandBarButton AddIcon(string name, string state, Bitmap icon)
		{
			Office.CommandBarButton button = AddButton(name, name + " " + state, null);
			button.Style = Office.MsoButtonStyle.msoButtonIcon;
			button.Visible = false;
			try
			{
				if (icon != null) button.Picture = AxHost2.GetIPictureDispFromPicture(icon);
			}
			catch (NotImplementedException)
			{
				// Mono has no COM pictures; the button keeps its caption.
			}
			return button;
		}
	}
}
