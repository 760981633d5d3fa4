/*
 * Connects a set of tag and code readers to the open workbook and turns each read into sheet
 * edits, macro calls and replies to the device. Startup builds every reader object and wires its
 * Connected, Disconnected and FindTag events to small forwarding handlers. Those handlers pass
 * each event to _eventMan through PutEvent*, and _eventMan raises its own events back into
 * _eventMan_Connected, _eventMan_Disconnected and _eventMan_FindTag, where the toolbar icons and
 * the active sheet are changed. Readers are started in two groups: StartReaders for most devices,
 * and StartReaders2 for the three that startButton toggles. Both groups are stopped on suspend,
 * shutdown and a connection-settings change. Sounds go through a SoundChannel queue to a
 * background thread, and the sync button copies files to and from a handheld and replays returned
 * lines as tag reads.
 */
namespace SynoLin {
    using System;
    using System.Reflection;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Configuration;
    using System.IO;
    using System.Text;
    using System.Threading;
    using System.Windows.Forms;
    using FenbeLor;
    using Excel = Microsoft.Office.Interop.Excel;
    using Office = Microsoft.Office.Core;
    using Microsoft.Office.Tools.Excel;
    using Microsoft.VisualStudio.Tools.Applications.Runtime;

    public partial class ThisWorkbook {
        /// <summary>
        /// Every setting in this class is read through this shared instance by key, with the
        /// matching Properties.Settings.Default value passed alongside. A setting is therefore
        /// re-read on each use, so a change saved by SettingForm takes effect on the next read
        /// without a restart.
        /// </summary>
        private static ZENNOLIOClientUtil _clientUtil = new SynoLin.ZENNOLIOClientUtil("ClientSetting");
        /// <summary>
        /// Reader numbers 0 to 16 index CONNECT_NAME, both icon arrays, the cases in getUseReader
        /// and the results of getConnectNo. All five must keep the same order and size, or icons
        /// light up for the wrong reader or an index falls outside an array.
        /// </summary>
        private const int CONNECT_COUNT = 17;
        /// <summary>
        /// The position of each name here is its reader number. For example, index 13 is the reader
        /// that getUseReader checks under "Impinj" and that getConnectNo returns for _impinj.
        /// </summary>
        private string[] CONNECT_NAME = new string[] { "Alienリーダ", "Torayハンディ", "Panasonicハンディ", "Atidハンディ", "DOTRハンディ", "ディジテックハンディ", "KDC200リーダ", "NECマルチリーダ", "ACR122リーダ", "RL700Sリーダ", "パソリ", "DAG System", "ASI4300リーダ", "SPEEDWAY", "マゼランリーダ", "セキュリティロッカー", "IU9061リーダ" };
        private Office.CommandBar commandBar;
        private Office.CommandBarButton iconButton;
        /// <summary>
        /// ListIndex selects what a plain tag read does in _eventMan_FindTag: 1 writes the tag down
        /// a column, 2 compares it with the selected cell, 3 searches the whole sheet. The "&gt;MD"
        /// command cycles it, and "&gt;ST" sends its value to the handheld.
        /// </summary>
        private Office.CommandBarComboBox combo1;
        /// <summary>
        /// Its caption shows the most recent tag ID that reached the ordinary tag path in
        /// _eventMan_FindTag.
        /// </summary>
        private Office.CommandBarButton tagButton;
        private Office.CommandBarButton settingButton;
        /// <summary>
        /// commandButton_Click tells these five buttons apart only by caption. A click is matched
        /// against button 1 first, then 2, and so on, so buttons with equal captions all route to
        /// the first one whose macro name is set.
        /// </summary>
        private Office.CommandBarButton commandButton1;
        private Office.CommandBarButton commandButton2;
        private Office.CommandBarButton commandButton3;
        private Office.CommandBarButton commandButton4;
        private Office.CommandBarButton commandButton5;
        private Office.CommandBarButton syncButton;
        /// <summary>
        /// Its caption doubles as the on/off state of the second reader group. "開始" means
        /// StartReaders2 has not run or was stopped; "停止" means it is running. The resume handler
        /// reads this caption to decide whether to restart that group.
        /// </summary>
        private Office.CommandBarButton startButton;
        /// <summary>
        /// Indexed by reader number. _eventMan_Connected and _eventMan_Disconnected make one
        /// element of this pair visible and the other hidden. setConnectIcon hides every "on" icon
        /// and shows an "off" icon only for enabled readers.
        /// </summary>
        private Office.CommandBarButton[] connectButtonOn = new Office.CommandBarButton[CONNECT_COUNT];
        private Office.CommandBarButton[] connectButtonOff = new Office.CommandBarButton[CONNECT_COUNT];
        private Thread _soundThread;
        /// <summary>
        /// Written by ThisWorkbook_Shutdown and read by the SoundThread loop on another thread.
        /// volatile makes the loop see the new value without a lock.
        /// </summary>
        private volatile bool _soundThreadClose = false;
        private SoundChannel _soundChannel = new SoundChannel();
        /// <summary>
        /// Holds a different class depending on the PanaKind setting: AT870Handy for 4,
        /// PanasonicHandy2 for 3, PanasonicHandy otherwise. StartReaders replaces this object each
        /// time it runs with that reader enabled.
        /// </summary>
        private HandyClass _pana;
        /// <summary>
        /// Created at startup only when its setting is on. StopReaders disposes it and sets it to
        /// null, and StartReaders creates it again when it is null. Code that touches it must
        /// therefore allow for a null value.
        /// </summary>
        private FeliCaReader _felica;
        private RL700SReader _rl700s;
        private HandyClass _at870;
        /// <summary>
        /// Holds an AT870Handy, the same class as _at870. The two are told apart only by reference
        /// comparison with the sender.
        /// </summary>
        private HandyClass _iu9061;
        private HandyClass _dht126s;
        /// <summary>
        /// Holds a PanasonicHandy2 instance, not a class of its own, so type checks cannot single
        /// it out; only reference comparison with this field identifies it.
        /// </summary>
        private HandyClass _kdc200;
        private HandyClass _dag;
        private HandyClass _asi4300;
        private HandyClass _impinj;
        private HandyClass _mrfid;
        private HandyClass _magellan;
        private HandyClass _securityLocker;
        private HandyClass _alien;
        private HandyClass _dotr;
        /// <summary>
        /// Like _felica, it exists only while its setting is on: StopReaders disposes it and sets
        /// it to null, and StartReaders recreates it.
        /// </summary>
        private ACR122 _acr122;
        /// <summary>
        /// True while the settings dialog from ButtonClick is open. _eventMan_FindTag drops every
        /// read that arrives during that time; reads are not kept for later.
        /// </summary>
        private bool _nowSetting = false;
        private EventMan _eventMan = new EventMan();
        private object _lock = new object();

        /// <summary>
        /// Passed for the optional arguments of Range.Find and Range.get_Address.
        /// </summary>
        private object missing = Type.Missing;

        private void ThisWorkbook_Startup(object sender, System.EventArgs e) {
            // The per-user roaming-and-local configuration file is deleted at each start when it
            // exists, so any user-scoped values saved there are discarded. Values read through
            // _clientUtil are not touched by this step.
            Configuration config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.PerUserRoamingAndLocal);
            if (File.Exists(config.FilePath)) {
                File.Delete(config.FilePath);
            }

            // AddToolbar has to succeed before anything else runs here. When it returns false, no
            // power handler, event routing, sound thread or reader is set up for this session.
            if (!AddToolbar()) return;

            // ThisWorkbook_Shutdown removes this handler, so the subscription lasts only while the
            // workbook is loaded.
            Microsoft.Win32.SystemEvents.PowerModeChanged += new Microsoft.Win32.PowerModeChangedEventHandler(SystemEvents_PowerModeChanged);

            // Application.AddIns is 1-based, so index i + 1 walks items 1 through Count. The name
            // is upper-cased before comparing, so any letter case matches. Every matching entry is
            // marked installed, not only the first.
            for (int i = 0; i < Application.AddIns.Count; i++) {
                if (Application.AddIns[i + 1].Name.ToUpper().Equals("SYNOLINADDIN.XLA")) {
                    Application.AddIns[i + 1].Installed = true;
                }
            }

            // The handlers are attached before _eventMan.Start, so no event can be raised before a
            // handler is in place.
            _eventMan.Connected += new EventHandler(_eventMan_Connected);
            _eventMan.Disconnected += new EventHandler(_eventMan_Disconnected);
            _eventMan.FindTag += new DorlatixHandyEventHandler(_eventMan_FindTag);

            _eventMan.Start();

            // DorlatixHandy is used through static members, and its events are routed through the
            // same forwarding handlers as the instance readers. getConnectNo maps its senders to
            // reader number 1.
            DorlatixHandy.Connected += new EventHandler(DorlatixHandy_Connected);
            DorlatixHandy.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            DorlatixHandy.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            // IsBackground lets the process exit even while the thread is blocked in takeRequest.
            // Shutdown also wakes the thread so it can leave its loop.
            _soundThread = new Thread(new ThreadStart(SoundThread));
            _soundThread.IsBackground = true;
            _soundThread.Start();

            // Requires the icon arrays that AddToolbar fills, and sets the initial icon state from
            // the settings, not from actual connections.
            setConnectIcon();

            /* Alienリーダー初期設定 */
            _alien = new ALRReader();
            // _alien is created and wired here but not started. Like _dag and _impinj, it starts
            // only through StartReaders2, when startButton is clicked or on resume.
            _alien.Connected += new EventHandler(DorlatixHandy_Connected);
            _alien.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _alien.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            /* DOTRハンディ初期設定 */
            _dotr = new DOTRReader(); ;
            _dotr.Connected += new EventHandler(DorlatixHandy_Connected);
            _dotr.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _dotr.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            // The DOTR reader is started with a port number and a power value, both read from
            // settings.
            if (_clientUtil.GetBoolValue("DOTR", global::SynoLin.Properties.Settings.Default.DOTR)) {
                ((DOTRReader)_dotr).Start(_clientUtil.GetIntValue("DOTRPort", global::SynoLin.Properties.Settings.Default.DOTRPort)
                    , _clientUtil.GetIntValue("DOTRPow", global::SynoLin.Properties.Settings.Default.DOTRPow));
            }

            /* FeliCaリーダー初期設定 */
            if (_clientUtil.GetBoolValue("FeliCa", global::SynoLin.Properties.Settings.Default.FeliCa)) {
                // When this setting is off, _felica stays null here, and getConnectNo can never
                // return 10 for it.
                _felica = new FeliCaReader();
                _felica.Connected += new EventHandler(DorlatixHandy_Connected);
                _felica.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
                _felica.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

                // Start takes a flag and a key string from settings, the same argument shape that
                // _acr122.Start receives.
                _felica.Start(_clientUtil.GetBoolValue("FeliCaHash", global::SynoLin.Properties.Settings.Default.FeliCaHash)
                    , _clientUtil.GetStrValue("FeliCaHashKey", global::SynoLin.Properties.Settings.Default.FeliCaHashKey));
            }

            /* MRFIDリーダー初期設定 */
            _mrfid = new MRFID();
            _mrfid.Connected += new EventHandler(DorlatixHandy_Connected);
            _mrfid.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _mrfid.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("MRFID", global::SynoLin.Properties.Settings.Default.MRFID)) {
                _mrfid.Start(_clientUtil.GetIntValue("MRFIDPort", global::SynoLin.Properties.Settings.Default.MRFIDPort));
            }

            /* ACR122リーダー初期設定 */
            if (_clientUtil.GetBoolValue("ACS", global::SynoLin.Properties.Settings.Default.ACS)) {
                // Created only when enabled, like _felica. The same creation code appears again in
                // StartReaders for the case where StopReaders has set the field to null.
                _acr122 = new ACR122();
                _acr122.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
                _acr122.Connected += new EventHandler(DorlatixHandy_Connected);
                _acr122.Disconnected += new EventHandler(DorlatixHandy_Disconnected);

                _acr122.Start(_clientUtil.GetBoolValue("ACSHash", global::SynoLin.Properties.Settings.Default.ACSHash)
                    , _clientUtil.GetStrValue("ACSHashKey", global::SynoLin.Properties.Settings.Default.ACSHashKey));
            }

            /* DAG Systemリーダー初期設定 */
            _dag = new DAG();
            _dag.Connected += new EventHandler(DorlatixHandy_Connected);
            _dag.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _dag.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            /* ASI4300リーダー初期設定 */
            _asi4300 = new ASI4300();
            _asi4300.Connected += new EventHandler(DorlatixHandy_Connected);
            _asi4300.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _asi4300.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("ASI4300", global::SynoLin.Properties.Settings.Default.ASI4300)) {
                _asi4300.Start(_clientUtil.GetIntValue("ASI4300Port", global::SynoLin.Properties.Settings.Default.ASI4300Port));
            }

            /* SPEEDWAYリーダー初期設定 */
            _impinj = new Mach1Reader();
            _impinj.Connected += new EventHandler(DorlatixHandy_Connected);
            _impinj.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _impinj.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            /* マゼランリーダ初期設定 */
            _magellan = new MagellanReader();
            _magellan.Connected += new EventHandler(DorlatixHandy_Connected);
            _magellan.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _magellan.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            // Started with an IP string from settings and a fixed second argument of 0.
            if (_clientUtil.GetBoolValue("Magellan", global::SynoLin.Properties.Settings.Default.Magellan)) {
                ((MagellanReader)_magellan).Start(_clientUtil.GetStrValue("MagellanIP", global::SynoLin.Properties.Settings.Default.MagellanIP), 0);
            }

            /* セキュリティロッカー初期設定 */
            _securityLocker = new SecurityLocker();
            _securityLocker.Connected += new EventHandler(DorlatixHandy_Connected);
            _securityLocker.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _securityLocker.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            // The security locker is started with an IP string. _eventMan_FindTag gives its reads
            // that begin with "DAC" their own macro and reply path.
            if (_clientUtil.GetBoolValue("CIDS", global::SynoLin.Properties.Settings.Default.CIDS)) {
                ((SecurityLocker)_securityLocker).Start(_clientUtil.GetStrValue("CIDSIP", global::SynoLin.Properties.Settings.Default.CIDSIP), 0);
            }

            /* Brother RL700Sリーダ初期設定 */
            _rl700s = new RL700SReader();
            _rl700s.Connected += new EventHandler(DorlatixHandy_Connected);
            _rl700s.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _rl700s.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            if (_clientUtil.GetBoolValue("Brother", global::SynoLin.Properties.Settings.Default.Brother)) {
                // Unlike _felica and _acr122, this reader gets a fixed false and an empty string
                // instead of values read from settings.
                _rl700s.Start(false, "");
            }

            /* KDC200リーダ初期設定 */
            _kdc200 = new PanasonicHandy2();
            _kdc200.Connected += new EventHandler(DorlatixHandy_Connected);
            _kdc200.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _kdc200.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            if (_clientUtil.GetBoolValue("KDC200", global::SynoLin.Properties.Settings.Default.KDC200)) {
                _kdc200.Start(_clientUtil.GetIntValue("KDC200Port", global::SynoLin.Properties.Settings.Default.KDC200Port));
            }

            /* DHT126Sハンディ初期設定 */
            _dht126s = new DHT126S();
            _dht126s.Connected += new EventHandler(DorlatixHandy_Connected);
            _dht126s.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _dht126s.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            if (_clientUtil.GetBoolValue("DHT126S", global::SynoLin.Properties.Settings.Default.DHT126S)) {
                _dht126s.Start(_clientUtil.GetIntValue("DHT126SPort", global::SynoLin.Properties.Settings.Default.DHT126SPort));
            }

            /* AT870リーダ初期設定 */
            _at870 = new AT870Handy();
            _at870.Connected += new EventHandler(DorlatixHandy_Connected);
            _at870.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _at870.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            if (_clientUtil.GetBoolValue("AT870", global::SynoLin.Properties.Settings.Default.AT870)) {
                _at870.Start(_clientUtil.GetIntValue("AT870Port", global::SynoLin.Properties.Settings.Default.AT870Port));
            }

            /* IU9061リーダ初期設定 */
            _iu9061 = new AT870Handy();
            _iu9061.Connected += new EventHandler(DorlatixHandy_Connected);
            _iu9061.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _iu9061.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            if (_clientUtil.GetBoolValue("IU9061", global::SynoLin.Properties.Settings.Default.IU9061)) {
                _iu9061.Start(_clientUtil.GetIntValue("IU9061Port", global::SynoLin.Properties.Settings.Default.IU9061Port));
            }

            /* Panasonicハンディ初期設定 */
            switch (_clientUtil.GetIntValue("PanaKind", global::SynoLin.Properties.Settings.Default.PanaKind)) {
                case 4: _pana = new AT870Handy(); break;
                case 3: _pana = new PanasonicHandy2(); break;
                default: _pana = new PanasonicHandy(); break;
            }
            _pana.Connected += new EventHandler(DorlatixHandy_Connected);
            _pana.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _pana.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            if (_clientUtil.GetBoolValue("Panasonic", global::SynoLin.Properties.Settings.Default.Panasonic)) {
                _pana.Start(_clientUtil.GetIntValue("Port2", global::SynoLin.Properties.Settings.Default.Port2));
            }

            /* Torayハンディ初期設定 */
            if (_clientUtil.GetIntValue("Mode", global::SynoLin.Properties.Settings.Default.Mode) == 0) {
                DorlatixHandy.AcquireMode = DorlatixHandy.ACQUIREMODE.ACQUIRE2;
            } else {
                DorlatixHandy.AcquireMode = DorlatixHandy.ACQUIREMODE.ACQUIRE3;
            }

            if (_clientUtil.GetBoolValue("Dorlatix", global::SynoLin.Properties.Settings.Default.Dorlatix)) {
                // The second argument is 255 minus the stored Power value; for example, a stored
                // 55 is passed as 200. The port and polling values come straight from settings.
                DorlatixHandy.MonitorStart(_clientUtil.GetIntValue("Port", global::SynoLin.Properties.Settings.Default.Port)
                    , 255 - _clientUtil.GetIntValue("Power", global::SynoLin.Properties.Settings.Default.Power)
                    , _clientUtil.GetIntValue("Polling", global::SynoLin.Properties.Settings.Default.Polling), 2000);
            }
        }

        /// <summary>
        /// On Suspend both groups stop, and StopReaders disposes _felica and _acr122 and sets them
        /// to null. On Resume, StartReaders rebuilds them. The second group restarts only when
        /// startButton reads "停止", which means it was running before the suspend. Other power modes
        /// are ignored.
        /// </summary>
        private void SystemEvents_PowerModeChanged(object sender, Microsoft.Win32.PowerModeChangedEventArgs e) {
            switch (e.Mode) {
                case Microsoft.Win32.PowerModes.Suspend:
                    StopReaders();
                    StopReaders2();
                    break;
                case Microsoft.Win32.PowerModes.Resume:
                    StartReaders();
                    if (startButton.Caption.Equals("停止")) {
                        StartReaders2();
                    }
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Reflects settings, not live connections. After this call every reader shows neither icon
        /// when disabled, or its "off" icon when enabled, until _eventMan_Connected reports it.
        /// </summary>
        private void setConnectIcon() {
            for (int i = 0; i < CONNECT_COUNT; i++) {
                connectButtonOn[i].Visible = false;
                connectButtonOff[i].Visible = getUseReader(i);
            }
        }

        /// <summary>
        /// Maps a reader number to its on/off setting. Any number outside 0 to 16 returns false.
        /// For example, getUseReader(11) reads "DAG", and getUseReader(20) is false.
        /// </summary>
        private bool getUseReader(int readerNo) {
            switch (readerNo) {
                case 0: //"Alienリーダ"
                    return _clientUtil.GetBoolValue("Alien", global::SynoLin.Properties.Settings.Default.Alien);
                case 1: //"Torayハンディ"
                    return _clientUtil.GetBoolValue("Dorlatix", global::SynoLin.Properties.Settings.Default.Dorlatix);
                case 2: //"Panasonicハンディ"
                    return _clientUtil.GetBoolValue("Panasonic", global::SynoLin.Properties.Settings.Default.Panasonic);
                case 3: //"Atidハンディ"
                    return _clientUtil.GetBoolValue("AT870", global::SynoLin.Properties.Settings.Default.AT870);
                case 4: //"DOTRハンディ"
                    return _clientUtil.GetBoolValue("DOTR", global::SynoLin.Properties.Settings.Default.DOTR);
                case 5: //"ディジテックハンディ"
                    return _clientUtil.GetBoolValue("DHT126S", global::SynoLin.Properties.Settings.Default.DHT126S);
                case 6: //"KDC200リーダ"
                    return _clientUtil.GetBoolValue("KDC200", global::SynoLin.Properties.Settings.Default.KDC200);
                case 7: //"NECマルチリーダ"
                    return _clientUtil.GetBoolValue("MRFID", global::SynoLin.Properties.Settings.Default.MRFID);
                case 8: //"ACR122リーダ"
                    return _clientUtil.GetBoolValue("ACS", global::SynoLin.Properties.Settings.Default.ACS);
                case 9: //"RL700Sリーダ"
                    return _clientUtil.GetBoolValue("Brother", global::SynoLin.Properties.Settings.Default.Brother);
                case 10: //"パソリ"
                    return _clientUtil.GetBoolValue("FeliCa", global::SynoLin.Properties.Settings.Default.FeliCa);
                case 11: //"DAG System"
                    return _clientUtil.GetBoolValue("DAG", global::SynoLin.Properties.Settings.Default.DAG);
                case 12: //"ASI4300リーダ"
                    return _clientUtil.GetBoolValue("ASI4300", global::SynoLin.Properties.Settings.Default.ASI4300);
                case 13: //"SPEEDWAY"
                    return _clientUtil.GetBoolValue("Impinj", global::SynoLin.Properties.Settings.Default.Impinj);
                case 14: //"マゼランリーダ"
                    return _clientUtil.GetBoolValue("Magellan", global::SynoLin.Properties.Settings.Default.Magellan);
                case 15: //"セキュリティロッカー"
                    return _clientUtil.GetBoolValue("CIDS", global::SynoLin.Properties.Settings.Default.CIDS);
                case 16: //"IU9061リーダ"
                    return _clientUtil.GetBoolValue("IU9061", global::SynoLin.Properties.Settings.Default.IU9061);
                default:
                    break;
            }
            return false;
        }

        /// <summary>
        /// Maps a sender to its index in CONNECT_NAME and the icon arrays. A null sender and any
        /// sender that matches no field both map to 1 (Dorlatix); this includes the static DorlatixHandy
        /// events and the plain object used for sync replays. Fields left null (_felica, _acr122
        /// when disabled) never match.
        /// </summary>
        private int getConnectNo(Object sender) {
            if (sender == null) return 1;       //Dorlatix
            if (sender.Equals(_alien)) {
                return 0;         //Alienリーダ
            } else if (sender.Equals(_pana)) {
                return 2;      //Panasonicハンディ
            } else if (sender.Equals(_at870)) {
                return 3;      //Atidハンディ
            } else if (sender.Equals(_dotr)) {
                return 4;      //DOTRハンディ
            } else if (sender.Equals(_dht126s)) {
                return 5;      //ディジテックハンディ
            } else if (sender.Equals(_kdc200)) {
                return 6;      //KDC200リーダ
            } else if (sender.Equals(_mrfid)) {
                return 7;      //NECマルチリーダ
            } else if (sender.Equals(_acr122)) {
                return 8;      //ACR122リーダ
            } else if (sender.Equals(_rl700s)) {
                return 9;      //RL700Sリーダ
            } else if (sender.Equals(_felica)) {
                return 10;      //パソリ
            } else if (sender.Equals(_dag)) {
                return 11;      //DAG System
            } else if (sender.Equals(_asi4300)) {
                return 12;      //ASI4300リーダ
            } else if (sender.Equals(_impinj)) {
                return 13;      //SPEEDWAY
            } else if (sender.Equals(_magellan)) {
                return 14;      //マゼランリーダ
            } else if (sender.Equals(_securityLocker)) {
                return 15;      //セキュリティロッカー
            } else if (sender.Equals(_iu9061)) {
                return 16;      //IU9061リーダ
            } else {
                return 1;       //Dorlatix
            }
        }

        /// <summary>
        /// Readers 0, 11 and 13 are exactly the three that StartReaders2 starts. startButton is
        /// shown only when at least one of them is enabled.
        /// </summary>
        private bool existGateReader() {
            return getUseReader(0) || getUseReader(11) || getUseReader(13);
        }

        private void _eventMan_Connected(object sender, EventArgs e) {
            // Events from a reader whose setting is now off are ignored, so its icons stay hidden.
            // For example, a Connected event arriving from _dag while "DAG" is off changes
            // nothing. getConnectNo returns the same number on each of its three calls here.
            if (!getUseReader(getConnectNo(sender))) return;
            connectButtonOn[getConnectNo(sender)].Visible = true;
            connectButtonOff[getConnectNo(sender)].Visible = false;
        }

        private void _eventMan_Disconnected(object sender, EventArgs e) {
            // Mirrors the Connected handler: for an enabled reader it shows the "off" icon and
            // hides the "on" icon at that reader's number.
            if (!getUseReader(getConnectNo(sender))) return;
            connectButtonOn[getConnectNo(sender)].Visible = false;
            connectButtonOff[getConnectNo(sender)].Visible = true;
        }

        private void DorlatixHandy_FindTag(object sender, DorlatixHandyEventArgs e) {
            // The three forwarding handlers do no work of their own. They pass the original sender
            // on, which is what lets getConnectNo and the sender checks in _eventMan_FindTag tell
            // devices apart later.
            _eventMan.PutEventFindTag(sender, e);
        }

        private void DorlatixHandy_Connected(object sender, EventArgs e) {
            _eventMan.PutEventConnected(sender);
        }

        /// <summary>
        /// リーダーが切断された
        /// </summary>
        private void DorlatixHandy_Disconnected(object sender, EventArgs e) {
            // Forwards the disconnect to _eventMan with the original sender, so
            // _eventMan_Disconnected can find the right icon pair.
            _eventMan.PutEventDisconnected(sender);
        }

        /// <summary>
        /// リーダーがタグを感知した
        /// </summary>
        private void _eventMan_FindTag(object sender, DorlatixHandyEventArgs e) {
            // Reads are discarded while the settings dialog is open, because ButtonClick may be
            // stopping and restarting readers and _eventMan at that time.
            if (_nowSetting) return;

            // An empty ID is dropped here. This check also has to stay ahead of the command check
            // further down, whose Substring(0, 1) would throw on an empty string.
            if (e.TagID.Length == 0) return;

            // One timestamp per read. The same string goes to every macro call and every time cell
            // written for this read.
            string now = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss");
            object missingValue = Missing.Value;
            Excel._Worksheet worksheet = null;
            object selection = null;
            int currentRow = 0;
            int currentColumn = 0;
            // Captures the sheet and the top-left cell of the selection once, up front. When the
            // selection is not a Range, or reading it throws, selection (and in the failure case
            // worksheet) becomes null, and each branch below that needs the sheet checks for that.
            try {
                worksheet = (Excel._Worksheet)Application.ActiveSheet;
                selection = Application.Selection;
                if (selection is Excel.Range) {
                    currentRow = ((Excel.Range)selection).Row;
                    currentColumn = ((Excel.Range)selection).Column;
                } else {
                    selection = null;
                }
            } catch {
                worksheet = null;
                selection = null;
            }

            //画像ファイル転送
            if ( sender is AT870Handy && e.TagID.Length > 3 && e.TagID.Substring(0, 3).Equals(">PI")) {
                if (worksheet == null || selection == null) return;
                byte[] imageByte = Convert.FromBase64String(e.TagID.Substring(4));
                System.IO.MemoryStream memoryStream = new System.IO.MemoryStream(imageByte);
                Bitmap mapImage = new Bitmap(memoryStream);

                StringBuilder image = new StringBuilder(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData));
                image.Append("\\MyImage.jpg");
                mapImage.Save(image.ToString(), System.Drawing.Imaging.ImageFormat.Jpeg);
                mapImage.Dispose();
                memoryStream.Dispose();
                // LinkToFile is msoFalse and SaveWithDocument is msoTrue, so the picture is
                // embedded in the workbook. That is why the temporary file can be deleted right
                // after.
                worksheet.Shapes.AddPicture(image.ToString(), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue
                    , Convert.ToSingle(((Excel.Range)selection).Left), Convert.ToSingle(((Excel.Range)selection).Top)
                    , Convert.ToSingle(((Excel.Range)selection).Width), Convert.ToSingle(((Excel.Range)selection).Height));
                File.Delete(image.ToString());
                return;
            }

            object returnValue;
            //セキュリティロッカーデータ
            if (sender is SecurityLocker && e.TagID.Length > 3 && e.TagID.Substring(0, 3).Equals("DAC")) {
                if (!_clientUtil.GetStrValue("CIDSMacro", global::SynoLin.Properties.Settings.Default.CIDSMacro).Length.Equals(0)) {
                    // Application.Run takes the macro name followed by 30 optional arguments. Only
                    // the first two carry data, and the rest are filled with Missing.Value, a
                    // pattern repeated for every macro call in this class.
                    returnValue = Application.Run(_clientUtil.GetStrValue("CIDSMacro", global::SynoLin.Properties.Settings.Default.CIDSMacro), e.TagID, now, missingValue, missingValue, missingValue, missingValue, missingValue
                        , missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue
                        , missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue);
                    if (returnValue != null && ((string)returnValue).Length > 0) {
                        ((SecurityLocker)sender).SendData((string)returnValue);
                    }
                }
                return;
            }

            //Atidデータアップロード
            if (e.TagID.Length > 3 && e.TagID.Substring(0, 3).Equals(">DU")) {
                if (sender is AT870Handy) {
                    byte[] bytes = System.Convert.FromBase64String(e.TagID.Substring(3));
                    string text = System.Text.Encoding.GetEncoding(932).GetString(bytes, 0, bytes.Length);
                    Application.Run("DataUpload", text, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue);
                }
                return;
            }

            //シリアルコマンド
            if (e.TagID.Substring(0, 1).Equals(">") && e.TagID.Length == 3) {
                // Any exception raised while handling a command, whether from COM, a macro or a
                // device, is caught by the empty catch below, and the method returns without sound
                // or tagButton update.
                try {
                    switch (e.TagID) {
                        // Pulls lines from the DataDownload macro and sends each one to the
                        // handheld until the macro returns null, an empty string or "END". "END"
                        // itself is sent before stopping. For example, the returns "A", "B", "END"
                        // send three lines.
                        case ">DD":
                            if (sender is AT870Handy) {
                                // The loop variable starts as a non-null placeholder so that the
                                // while test passes on the first pass.
                                returnValue = new Object();
                                while (returnValue != null) {
                                    returnValue = Application.Run("DataDownload", missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue);
                                    if (returnValue != null && ((string)returnValue).Length == 0) break;
                                    if (returnValue != null) {
                                        ((AT870Handy)sender).SendDownloadData((string)returnValue);
                                        if (((string)returnValue).Equals("END")) break;
                                    }
                                }
                            }
                            break;
                        case ">DE":
                            if (sender is AT870Handy) {
                                Application.Run("DataDownloadEnd", missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue);
                            }
                            break;
                        // For an AT870Handy sender with a Range selected, walks every row of every
                        // selected area. From each row it sends the trimmed text of the area's
                        // first column, plus up to two extra columns set by the Disp1 and Disp2
                        // settings for that device, then finishes with "SIEND".
                        case ">SI":
                            if (worksheet != null && selection != null && sender is AT870Handy) {
                                // Areas is 1-based, and each area uses its own first column.
                                // Example: with A2:A4 and C7 selected, rows 2, 3 and 4 are read
                                // from column 1, then row 7 from column 3.
                                for (int i = 1; i <= ((Excel.Range)selection).Areas.Count; i++) {
                                    for (int n = ((Excel.Range)selection).Areas[i].Row; n < ((Excel.Range)selection).Areas[i].Row + ((Excel.Range)selection).Areas[i].Rows.Count; n++) {
                                        string displayText1 = ((Excel.Range)worksheet.Cells[n, ((Excel.Range)selection).Areas[i].Column]).Text.ToString();
                                        string displayText2 = "";
                                        string displayText3 = "";
                                        // Rows whose first-column text is blank after trimming are
                                        // skipped. A Disp setting of 0 or less leaves that extra
                                        // field as an empty string.
                                        if (displayText1.Trim().Length > 0) {
                                            if (sender.Equals(_at870)) {
                                                if (_clientUtil.GetIntValue("AT870Disp1", global::SynoLin.Properties.Settings.Default.AT870Disp1) > 0)
                                                    displayText2 = ((Excel.Range)worksheet.Cells[n, _clientUtil.GetIntValue("AT870Disp1", global::SynoLin.Properties.Settings.Default.AT870Disp1)]).Text.ToString();
                                                if (_clientUtil.GetIntValue("AT870Disp2", global::SynoLin.Properties.Settings.Default.AT870Disp2) > 0)
                                                    displayText3 = ((Excel.Range)worksheet.Cells[n, _clientUtil.GetIntValue("AT870Disp2", global::SynoLin.Properties.Settings.Default.AT870Disp2)]).Text.ToString();
                                                ((AT870Handy)_at870).SendDataEx(displayText1.Trim(), displayText2, displayText3);
                                            }
                                            // _pana reaches this point only when it is the sender
                                            // and is an AT870Handy, which happens only with
                                            // PanaKind 4, so the cast to AT870Handy matches that
                                            // case.
                                            if (sender.Equals(_pana)) {
                                                if (_clientUtil.GetIntValue("H300Disp1", global::SynoLin.Properties.Settings.Default.H300Disp1) > 0)
                                                    displayText2 = ((Excel.Range)worksheet.Cells[n, _clientUtil.GetIntValue("H300Disp1", global::SynoLin.Properties.Settings.Default.H300Disp1)]).Text.ToString();
                                                if (_clientUtil.GetIntValue("H300Disp2", global::SynoLin.Properties.Settings.Default.H300Disp2) > 0)
                                                    displayText3 = ((Excel.Range)worksheet.Cells[n, _clientUtil.GetIntValue("H300Disp2", global::SynoLin.Properties.Settings.Default.H300Disp2)]).Text.ToString();
                                                ((AT870Handy)_pana).SendDataEx(displayText1.Trim(), displayText2, displayText3);
                                            }
                                            if (sender.Equals(_iu9061)) {
                                                if (_clientUtil.GetIntValue("IU9061Disp1", global::SynoLin.Properties.Settings.Default.IU9061Disp1) > 0)
                                                    displayText2 = ((Excel.Range)worksheet.Cells[n, _clientUtil.GetIntValue("IU9061Disp1", global::SynoLin.Properties.Settings.Default.IU9061Disp1)]).Text.ToString();
                                                if (_clientUtil.GetIntValue("IU9061Disp2", global::SynoLin.Properties.Settings.Default.IU9061Disp2) > 0)
                                                    displayText3 = ((Excel.Range)worksheet.Cells[n, _clientUtil.GetIntValue("IU9061Disp2", global::SynoLin.Properties.Settings.Default.IU9061Disp2)]).Text.ToString();
                                                ((AT870Handy)_iu9061).SendDataEx(displayText1.Trim(), displayText2, displayText3);
                                            }
                                        }
                                    }
                                }
                                if (sender.Equals(_at870)) {
                                    ((AT870Handy)_at870).SendData("SIEND");
                                } else if (sender.Equals(_pana)) {
                                    ((AT870Handy)_pana).SendData("SIEND");
                                } else if (sender.Equals(_iu9061)) {
                                    ((AT870Handy)_iu9061).SendData("SIEND");
                                }
                            }

                            break;
                        default:
                            // The remaining commands act on the cell captured at entry and need
                            // both a sheet and a Range selection. ">UP" and ">LF" stop at row or
                            // column 1; ">DW" and ">RH" check no upper bound.
                            if (worksheet != null && selection != null) {
                                switch (e.TagID) {
                                    case ">UP":
                                        if (currentRow > 1) {
                                            ((Excel.Range)worksheet.Cells[currentRow - 1, currentColumn]).Select();
                                        }
                                        break;
                                    case ">DW":
                                        ((Excel.Range)worksheet.Cells[currentRow + 1, currentColumn]).Select();
                                        break;
                                    case ">LF":
                                        if (currentColumn > 1) {
                                            ((Excel.Range)worksheet.Cells[currentRow, currentColumn - 1]).Select();
                                        }
                                        break;
                                    case ">RH":
                                        ((Excel.Range)worksheet.Cells[currentRow, currentColumn + 1]).Select();
                                        break;
                                    // Clears the contents of the top-left cell of the selection,
                                    // not of the whole selection.
                                    case ">CL":
                                        ((Excel.Range)worksheet.Cells[currentRow, currentColumn]).ClearContents();
                                        break;
                                    // ">F6" and ">F7" run the configured macro with no data
                                    // arguments. An empty macro name makes the command do nothing.
                                    case ">F6":
                                        if (!_clientUtil.GetStrValue("PanaMacroF6", global::SynoLin.Properties.Settings.Default.PanaMacroF6).Length.Equals(0)) {
                                            Application.Run(_clientUtil.GetStrValue("PanaMacroF6", global::SynoLin.Properties.Settings.Default.PanaMacroF6), missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue);
                                        }
                                        break;
                                    case ">F7":
                                        if (!_clientUtil.GetStrValue("PanaMacroF7", global::SynoLin.Properties.Settings.Default.PanaMacroF7).Length.Equals(0)) {
                                            Application.Run(_clientUtil.GetStrValue("PanaMacroF7", global::SynoLin.Properties.Settings.Default.PanaMacroF7), missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue);
                                        }
                                        break;
                                    // Cycles the mode 1, 2, 3, 1. Any other current value, for
                                    // example 0 or -1, jumps to 1.
                                    case ">MD":
                                        switch (combo1.ListIndex) {
                                            case 1:
                                                combo1.ListIndex = 2;
                                                break;
                                            case 2:
                                                combo1.ListIndex = 3;
                                                break;
                                            case 3:
                                                combo1.ListIndex = 1;
                                                break;
                                            default:
                                                combo1.ListIndex = 1;
                                                break;
                                        }
                                        break;
                                    case ">ST":
                                        // Replies with the current mode number. Only senders that
                                        // are HandyClass objects get the reply.
                                        if (sender is HandyClass) {
                                            ((HandyClass)sender).SendIndex(combo1.ListIndex);
                                        }
                                        break;
                                    default:
                                        // A command ">I" followed by one character appends that
                                        // character to the active cell's displayed text. For
                                        // example, ">I5" on a cell showing "12" stores "125".
                                        if (e.TagID.Substring(0, 2).Equals(">I")) {
                                            ((Excel.Range)worksheet.Cells[currentRow, currentColumn]).set_Value(Type.Missing, ((Excel.Range)worksheet.Cells[currentRow, currentColumn]).Text.ToString() + e.TagID.Substring(2, 1));
                                        }
                                        break;
                                }
                            }
                            break;
                    }
                } catch (Exception) {
                }
                return;
            }

            // Every read that reaches this point updates the tagButton caption, including reads
            // that find no usable sheet below.
            tagButton.Caption = e.TagID;
            tagButton.Visible = false;
            tagButton.Visible = true;
            try {
                // Without a sheet or a Range selection only the read sound plays, and the ID is
                // not written anywhere.
                if (worksheet == null || selection == null) {
                    PlaySound(1);
                    return;
                }
                switch (combo1.ListIndex) {
                    case 1://入荷入力
                        PlaySound(1);
                        // The duplicate check runs when either flag is on. xlPart lets a partial
                        // match count, so the ID "AB" matches an existing cell holding "XABY".
                        // "Duplicate" shows a warning, and "DuplicateIgnore" skips the write; with
                        // only the warning flag on, the ID is still written.
                        if (_clientUtil.GetBoolValue("Duplicate", global::SynoLin.Properties.Settings.Default.Duplicate) ||
                             _clientUtil.GetBoolValue("DuplicateIgnore", global::SynoLin.Properties.Settings.Default.DuplicateIgnore)) {
                            // Starting after cell A1 in the xlNext direction makes Find cover the
                            // whole sheet and wrap around.
                            if (worksheet.Cells.Find(e.TagID, worksheet.Cells[1, 1], Excel.XlFindLookIn.xlValues
                                , Excel.XlLookAt.xlPart, missing, Excel.XlSearchDirection.xlNext, false, missing, missing) != null) {
                                if (_clientUtil.GetBoolValue("Duplicate", global::SynoLin.Properties.Settings.Default.Duplicate)) {
                                    MessageBox.Show("入力されたタグは既に存在しています。\r\n" + e.TagID, "重複"
                                        , MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                                }
                                if (_clientUtil.GetBoolValue("DuplicateIgnore", global::SynoLin.Properties.Settings.Default.DuplicateIgnore)) {
                                    break;
                                }
                            }
                        }
                        // Unless "Replace" is on, the write moves down to the first empty cell in
                        // the column. Example: with B3 selected and B3 and B4 filled, the ID goes
                        // to B5. With "Replace" on, it overwrites B3.
                        int offsetRow = 0;
                        if (!_clientUtil.GetBoolValue("Replace", global::SynoLin.Properties.Settings.Default.Replace)) {
                            while (((Excel.Range)worksheet.Cells[currentRow + offsetRow, currentColumn]).Text.ToString().Length > 0) {
                                offsetRow = offsetRow + 1;
                            }
                        }
                        ((Excel.Range)worksheet.Cells[currentRow + offsetRow, currentColumn]).Select();
                        ((Excel.Range)worksheet.Cells[currentRow + offsetRow, currentColumn]).set_Value(Type.Missing, e.TagID);
                        if (_clientUtil.GetBoolValue("AutoCellWidth", global::SynoLin.Properties.Settings.Default.AutoCellWidth)) {
                            ((Excel.Range)worksheet.Cells[currentRow + offsetRow, currentColumn]).EntireColumn.AutoFit();
                        }
                        // For _mrfid, a write command string is built from the ID and the
                        // displayed text of the cell just right of the written cell, and sent back
                        // to the reader.
                        if (sender.Equals(_mrfid)) {
                            _mrfid.SendData("RFI writelrdata proid=01,tagid=3000" + e.TagID + ",addr=0002,len=000E,data=3000" + ((Excel.Range)worksheet.Cells[currentRow + offsetRow, currentColumn + 1]).Text.ToString() + ",area=02");
                        }
                        // For _acr122 with a column set in ACRNDEF, the text comes from that
                        // column on currentRow, the row selected when the read arrived, not on
                        // currentRow + offsetRow. Blank text skips the write.
                        if (sender.Equals(_acr122) && _clientUtil.GetIntValue("ACRNDEF", global::SynoLin.Properties.Settings.Default.ACRNDEF) > 0) {
                            string text = ((Excel.Range)worksheet.Cells[currentRow, _clientUtil.GetIntValue("ACRNDEF", global::SynoLin.Properties.Settings.Default.ACRNDEF)]).Text.ToString();
                            if (text.Trim().Length > 0) {
                                // A failed NDEF write only shows a message box; the macro call and
                                // the selection move below still run.
                                try {
                                    _acr122.WriteNDEF(text.Trim(), _clientUtil.GetBoolValue("ACRNDEFLock", global::SynoLin.Properties.Settings.Default.ACRNDEFLock));
                                } catch (Exception ex) {
                                    MessageBox.Show(ex.Message, "書込失敗", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                                }
                            }
                        }
                        // The first macro runs only when it is both enabled and named, and
                        // receives the ID and timestamp.
                        if (_clientUtil.GetBoolValue("ExecMacro1", global::SynoLin.Properties.Settings.Default.ExecMacro1) &&
                            !_clientUtil.GetStrValue("ExecMacro1Name", global::SynoLin.Properties.Settings.Default.ExecMacro1Name).Length.Equals(0)) {
                            Application.Run(_clientUtil.GetStrValue("ExecMacro1Name", global::SynoLin.Properties.Settings.Default.ExecMacro1Name), e.TagID, now, missingValue, missingValue, missingValue, missingValue, missingValue
                                , missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue
                                , missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue);
                        }
                        // Moves the selection one row past the cell just written, then, unless
                        // "Replace" is on, further down to the next empty cell. Continuing the
                        // example: after writing B5 with B6 empty, B6 is selected; with "Replace"
                        // on after writing B3, B4 is selected.
                        offsetRow = offsetRow + 1;
                        if (!_clientUtil.GetBoolValue("Replace", global::SynoLin.Properties.Settings.Default.Replace)) {
                            while (((Excel.Range)worksheet.Cells[currentRow + offsetRow, currentColumn]).Text.ToString().Length > 0) {
                                offsetRow = offsetRow + 1;
                            }
                        }
                        ((Excel.Range)worksheet.Cells[currentRow + offsetRow, currentColumn]).Select();
                        break;
                    case 2://発送入力
                        // Mode 2 compares the selected cell's displayed text with the ID, exactly
                        // and case-sensitively. A match plays sound 2, may show a message and runs
                        // macro 2; a mismatch plays sound 1 and runs macro 4.
                        if (((Excel.Range)worksheet.Cells[currentRow, currentColumn]).Text.ToString().Equals(e.TagID)) {
                            PlaySound(2);
                            if (_clientUtil.GetBoolValue("FindMsgBox", global::SynoLin.Properties.Settings.Default.FindMsgBox)) {
                                MessageBox.Show("ＩＣタグが見つかりました。", "発見", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                            }
                            if (_clientUtil.GetBoolValue("ExecMacro2", global::SynoLin.Properties.Settings.Default.ExecMacro2) &&
                                !_clientUtil.GetStrValue("ExecMacro2Name", global::SynoLin.Properties.Settings.Default.ExecMacro2Name).Length.Equals(0)) {
                                Application.Run(_clientUtil.GetStrValue("ExecMacro2Name", global::SynoLin.Properties.Settings.Default.ExecMacro2Name), e.TagID, now, missingValue, missingValue, missingValue, missingValue, missingValue
                                    , missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue
                                    , missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue);
                            }
                        } else {
                            PlaySound(1);
                            if (_clientUtil.GetBoolValue("ExecMacro4", global::SynoLin.Properties.Settings.Default.ExecMacro4) &&
                                !_clientUtil.GetStrValue("ExecMacro4Name", global::SynoLin.Properties.Settings.Default.ExecMacro4Name).Length.Equals(0)) {
                                Application.Run(_clientUtil.GetStrValue("ExecMacro4Name", global::SynoLin.Properties.Settings.Default.ExecMacro4Name), e.TagID, now, missingValue, missingValue, missingValue, missingValue, missingValue
                                    , missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue
                                    , missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue);
                            }
                        }
                        break;
                    case 3://検索
                        // Mode 3 searches the whole sheet with the same partial-match rule as the
                        // duplicate check. When nothing is found, macro 5 runs, and a non-empty
                        // string it returns is sent to a HandyClass sender.
                        Excel.Range targetRange = worksheet.Cells.Find(e.TagID, worksheet.Cells[1, 1], Excel.XlFindLookIn.xlValues
                            , Excel.XlLookAt.xlPart, missing, Excel.XlSearchDirection.xlNext, false, missing, missing);
                        if (targetRange == null) {
                            PlaySound(1);
                            if (_clientUtil.GetBoolValue("ExecMacro5", global::SynoLin.Properties.Settings.Default.ExecMacro5) &&
                                !_clientUtil.GetStrValue("ExecMacro5Name", global::SynoLin.Properties.Settings.Default.ExecMacro5Name).Length.Equals(0)) {
                                returnValue = Application.Run(_clientUtil.GetStrValue("ExecMacro5Name", global::SynoLin.Properties.Settings.Default.ExecMacro5Name), e.TagID, now, missingValue, missingValue, missingValue, missingValue, missingValue
                                    , missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue
                                    , missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue);
                                if (returnValue != null && sender is HandyClass && ((string)returnValue).Length > 0) {
                                    ((HandyClass)sender).SendData((string)returnValue);
                                }
                            }
                        } else {
                            // The absolute A1 address of the first match, such as "$C$5", marks
                            // where FindNext has wrapped around, which ends the loop below.
                            string foundCell = targetRange.get_Address(true, true, Excel.XlReferenceStyle.xlA1, missing, missing);

                            targetRange.Select();
                            // The optional fill uses the FillColor setting converted to an OLE
                            // color value.
                            if (_clientUtil.GetBoolValue("ChangeBackColor", global::SynoLin.Properties.Settings.Default.ChangeBackColor)) {
                                targetRange.Interior.Color = System.Drawing.ColorTranslator.ToOle(_clientUtil.GetColorValue("FillColor", global::SynoLin.Properties.Settings.Default.FillColor));
                            }
                            // "InputTimeReplace" writes the timestamp in the next column to the
                            // right, unless the match sits in column 65535 or beyond. Otherwise
                            // the first empty cell to the right, up to column 65535, is used.
                            // Example: match in C5, D5 filled, E5 empty gives offset 2, so the
                            // time goes to E5.
                            if (_clientUtil.GetBoolValue("InputTime", global::SynoLin.Properties.Settings.Default.InputTime)) {
                                int offsetColumn = -1;
                                if (_clientUtil.GetBoolValue("InputTimeReplace", global::SynoLin.Properties.Settings.Default.InputTimeReplace)) {
                                    if (targetRange.Column < 65535) {
                                        offsetColumn = 1;
                                    }
                                } else {
                                    for (int columnCount = targetRange.Column + 1; columnCount < 65536; columnCount++) {
                                        if (((Excel.Range)worksheet.Cells[targetRange.Row, columnCount]).Text.ToString().Length == 0) {
                                            offsetColumn = columnCount - targetRange.Column;
                                            break;
                                        }
                                    }
                                }
                                // When no empty column was found, offsetColumn stays at -1 and no
                                // timestamp is written.
                                if (offsetColumn > 0) {
                                    ((Excel.Range)worksheet.Cells[targetRange.Row, targetRange.Column + offsetColumn]).set_Value(Type.Missing, now);
                                }
                            }

                            // _dht126s and _kdc200 each get one reply: the text of the column set
                            // by their Disp1 setting on the matched row. A setting of 0 or less
                            // sends nothing.
                            if (sender.Equals(_dht126s)) {
                                if (_clientUtil.GetIntValue("DHT126SDisp1", global::SynoLin.Properties.Settings.Default.DHT126SDisp1) > 0) {
                                    _dht126s.SendData(((Excel.Range)worksheet.Cells[targetRange.Row, _clientUtil.GetIntValue("DHT126SDisp1", global::SynoLin.Properties.Settings.Default.DHT126SDisp1)]).Text.ToString());
                                }
                            }
                            if (sender.Equals(_kdc200)) {
                                if (_clientUtil.GetIntValue("KDC200Disp1", global::SynoLin.Properties.Settings.Default.KDC200Disp1) > 0) {
                                    _kdc200.SendData(((Excel.Range)worksheet.Cells[targetRange.Row, _clientUtil.GetIntValue("KDC200Disp1", global::SynoLin.Properties.Settings.Default.KDC200Disp1)]).Text.ToString());
                                }
                            }
                            // AT870Handy senders get the ID plus two extra columns from the
                            // matched row, using the Disp1 and Disp2 settings of whichever field
                            // the sender is.
                            if (sender is AT870Handy) {
                                string displayText2 = "";
                                string displayText3 = "";
                                if (sender.Equals(_at870)) {
                                    if (_clientUtil.GetIntValue("AT870Disp1", global::SynoLin.Properties.Settings.Default.AT870Disp1) > 0)
                                        displayText2 = ((Excel.Range)worksheet.Cells[targetRange.Row, _clientUtil.GetIntValue("AT870Disp1", global::SynoLin.Properties.Settings.Default.AT870Disp1)]).Text.ToString();
                                    if (_clientUtil.GetIntValue("AT870Disp2", global::SynoLin.Properties.Settings.Default.AT870Disp2) > 0)
                                        displayText3 = ((Excel.Range)worksheet.Cells[targetRange.Row, _clientUtil.GetIntValue("AT870Disp2", global::SynoLin.Properties.Settings.Default.AT870Disp2)]).Text.ToString();
                                    ((AT870Handy)_at870).SendDataEx(e.TagID, displayText2, displayText3);
                                }
                                if (sender.Equals(_pana)) {
                                    if (_clientUtil.GetIntValue("H300Disp1", global::SynoLin.Properties.Settings.Default.H300Disp1) > 0)
                                        displayText2 = ((Excel.Range)worksheet.Cells[targetRange.Row, _clientUtil.GetIntValue("H300Disp1", global::SynoLin.Properties.Settings.Default.H300Disp1)]).Text.ToString();
                                    if (_clientUtil.GetIntValue("H300Disp2", global::SynoLin.Properties.Settings.Default.H300Disp2) > 0)
                                        displayText3 = ((Excel.Range)worksheet.Cells[targetRange.Row, _clientUtil.GetIntValue("H300Disp2", global::SynoLin.Properties.Settings.Default.H300Disp2)]).Text.ToString();
                                    ((AT870Handy)_pana).SendDataEx(e.TagID, displayText2, displayText3);
                                }
                                if (sender.Equals(_iu9061)) {
                                    if (_clientUtil.GetIntValue("IU9061Disp1", global::SynoLin.Properties.Settings.Default.IU9061Disp1) > 0)
                                        displayText2 = ((Excel.Range)worksheet.Cells[targetRange.Row, _clientUtil.GetIntValue("IU9061Disp1", global::SynoLin.Properties.Settings.Default.IU9061Disp1)]).Text.ToString();
                                    if (_clientUtil.GetIntValue("IU9061Disp2", global::SynoLin.Properties.Settings.Default.IU9061Disp2) > 0)
                                        displayText3 = ((Excel.Range)worksheet.Cells[targetRange.Row, _clientUtil.GetIntValue("IU9061Disp2", global::SynoLin.Properties.Settings.Default.IU9061Disp2)]).Text.ToString();
                                    ((AT870Handy)_iu9061).SendDataEx(e.TagID, displayText2, displayText3);
                                }
                            }
                            // Macro 3 runs once for each match. A non-empty string it returns is
                            // sent back only to HandyClass senders.
                            if (_clientUtil.GetBoolValue("ExecMacro3", global::SynoLin.Properties.Settings.Default.ExecMacro3) &&
                                !_clientUtil.GetStrValue("ExecMacro3Name", global::SynoLin.Properties.Settings.Default.ExecMacro3Name).Length.Equals(0)) {
                                returnValue = Application.Run(_clientUtil.GetStrValue("ExecMacro3Name", global::SynoLin.Properties.Settings.Default.ExecMacro3Name), e.TagID, now, missingValue, missingValue, missingValue, missingValue, missingValue
                                    , missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue
                                    , missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue);
                                if (returnValue != null && sender is HandyClass && ((string)returnValue).Length > 0) {
                                    ((HandyClass)sender).SendData((string)returnValue);
                                }
                            }
                            // A DHT126SWrite cell whose text is wrapped in square brackets sends
                            // the inner text. For example, "[ABC]" sends "ABC", and "[]" sends an
                            // empty string. Text without both brackets, or a single "[", sends
                            // nothing.
                            if (sender.Equals(_dht126s)) {
                                if (_clientUtil.GetIntValue("DHT126SWrite", global::SynoLin.Properties.Settings.Default.DHT126SWrite) > 0) {
                                    string text = ((Excel.Range)worksheet.Cells[targetRange.Row, _clientUtil.GetIntValue("DHT126SWrite", global::SynoLin.Properties.Settings.Default.DHT126SWrite)]).Text.ToString();
                                    if (text.Length > 1 && text.Substring(0, 1).Equals("[") && text.Substring(text.Length - 1).Equals("]")) {
                                        ((DHT126S)_dht126s).SendDataEx(text.Substring(1, text.Length - 2));
                                    }
                                }
                            }
                            // The found sound plays once per read, after the first match, not once
                            // for each match.
                            PlaySound(2);

                            // Walks the remaining matches with FindNext, repeating the same steps
                            // for each one, until the address comes back to the first match.
                            // Example: an ID in C5 and F9 processes C5, then F9, then stops when
                            // FindNext returns C5.
                            targetRange = worksheet.Cells.FindNext(targetRange);
                            string cell = targetRange.get_Address(true, true, Excel.XlReferenceStyle.xlA1, missing, missing);
                            while (!cell.Equals(foundCell)) {
                                targetRange.Select();
                                if (_clientUtil.GetBoolValue("ChangeBackColor", global::SynoLin.Properties.Settings.Default.ChangeBackColor)) {
                                    targetRange.Interior.Color = System.Drawing.ColorTranslator.ToOle(_clientUtil.GetColorValue("FillColor", global::SynoLin.Properties.Settings.Default.FillColor));
                                }
                                if (_clientUtil.GetBoolValue("InputTime", global::SynoLin.Properties.Settings.Default.InputTime)) {
                                    int offsetColumn = -1;
                                    if (_clientUtil.GetBoolValue("InputTimeReplace", global::SynoLin.Properties.Settings.Default.InputTimeReplace)) {
                                        if (targetRange.Column < 65535) {
                                            offsetColumn = 1;
                                        }
                                    } else {
                                        for (int columnCount = targetRange.Column + 1; columnCount < 65536; columnCount++) {
                                            if (((Excel.Range)worksheet.Cells[targetRange.Row, columnCount]).Text.ToString().Length == 0) {
                                                offsetColumn = columnCount - targetRange.Column;
                                                break;
                                            }
                                        }
                                    }
                                    if (offsetColumn > 0) {
                                        ((Excel.Range)worksheet.Cells[targetRange.Row, targetRange.Column + offsetColumn]).set_Value(Type.Missing, now);
                                    }
                                }

                                if (sender.Equals(_dht126s)) {
                                    if (_clientUtil.GetIntValue("DHT126SDisp1", global::SynoLin.Properties.Settings.Default.DHT126SDisp1) > 0) {
                                        _dht126s.SendData(((Excel.Range)worksheet.Cells[targetRange.Row, _clientUtil.GetIntValue("DHT126SDisp1", global::SynoLin.Properties.Settings.Default.DHT126SDisp1)]).Text.ToString());
                                    }
                                }
                                if (sender.Equals(_kdc200)) {
                                    if (_clientUtil.GetIntValue("KDC200Disp1", global::SynoLin.Properties.Settings.Default.KDC200Disp1) > 0) {
                                        _kdc200.SendData(((Excel.Range)worksheet.Cells[targetRange.Row, _clientUtil.GetIntValue("KDC200Disp1", global::SynoLin.Properties.Settings.Default.KDC200Disp1)]).Text.ToString());
                                    }
                                }
                                if (sender is AT870Handy) {
                                    string displayText2 = "";
                                    string displayText3 = "";
                                    if (sender.Equals(_at870)) {
                                        if (_clientUtil.GetIntValue("AT870Disp1", global::SynoLin.Properties.Settings.Default.AT870Disp1) > 0)
                                            displayText2 = ((Excel.Range)worksheet.Cells[targetRange.Row, _clientUtil.GetIntValue("AT870Disp1", global::SynoLin.Properties.Settings.Default.AT870Disp1)]).Text.ToString();
                                        if (_clientUtil.GetIntValue("AT870Disp2", global::SynoLin.Properties.Settings.Default.AT870Disp2) > 0)
                                            displayText3 = ((Excel.Range)worksheet.Cells[targetRange.Row, _clientUtil.GetIntValue("AT870Disp2", global::SynoLin.Properties.Settings.Default.AT870Disp2)]).Text.ToString();
                                        ((AT870Handy)_at870).SendDataEx(e.TagID, displayText2, displayText3);
                                    }
                                    if (sender.Equals(_pana)) {
                                        if (_clientUtil.GetIntValue("H300Disp1", global::SynoLin.Properties.Settings.Default.H300Disp1) > 0)
                                            displayText2 = ((Excel.Range)worksheet.Cells[targetRange.Row, _clientUtil.GetIntValue("H300Disp1", global::SynoLin.Properties.Settings.Default.H300Disp1)]).Text.ToString();
                                        if (_clientUtil.GetIntValue("H300Disp2", global::SynoLin.Properties.Settings.Default.H300Disp2) > 0)
                                            displayText3 = ((Excel.Range)worksheet.Cells[targetRange.Row, _clientUtil.GetIntValue("H300Disp2", global::SynoLin.Properties.Settings.Default.H300Disp2)]).Text.ToString();
                                        ((AT870Handy)_pana).SendDataEx(e.TagID, displayText2, displayText3);
                                    }
                                    if (sender.Equals(_iu9061)) {
                                        if (_clientUtil.GetIntValue("IU9061Disp1", global::SynoLin.Properties.Settings.Default.IU9061Disp1) > 0)
                                            displayText2 = ((Excel.Range)worksheet.Cells[targetRange.Row, _clientUtil.GetIntValue("IU9061Disp1", global::SynoLin.Properties.Settings.Default.IU9061Disp1)]).Text.ToString();
                                        if (_clientUtil.GetIntValue("IU9061Disp2", global::SynoLin.Properties.Settings.Default.IU9061Disp2) > 0)
                                            displayText3 = ((Excel.Range)worksheet.Cells[targetRange.Row, _clientUtil.GetIntValue("IU9061Disp2", global::SynoLin.Properties.Settings.Default.IU9061Disp2)]).Text.ToString();
                                        ((AT870Handy)_iu9061).SendDataEx(e.TagID, displayText2, displayText3);
                                    }
                                }
                                if (_clientUtil.GetBoolValue("ExecMacro3", global::SynoLin.Properties.Settings.Default.ExecMacro3) &&
                                    !_clientUtil.GetStrValue("ExecMacro3Name", global::SynoLin.Properties.Settings.Default.ExecMacro3Name).Length.Equals(0)) {
                                    returnValue = Application.Run(_clientUtil.GetStrValue("ExecMacro3Name", global::SynoLin.Properties.Settings.Default.ExecMacro3Name), e.TagID, now, missingValue, missingValue, missingValue, missingValue, missingValue
                                        , missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue
                                        , missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue);
                                    if (returnValue != null && sender is HandyClass && ((string)returnValue).Length > 0) {
                                        ((HandyClass)sender).SendData((string)returnValue);
                                    }
                                }

                                targetRange = worksheet.Cells.FindNext(targetRange);
                                cell = targetRange.get_Address(true, true, Excel.XlReferenceStyle.xlA1, missing, missing);
                            }
                            // After the loop, targetRange is the first match again, so the
                            // selection ends on the first found cell.
                            targetRange.Select();
                        }
                        break;
                    default:
                        // Any mode other than 1 to 3 only plays the read sound.
                        PlaySound(1);
                        break;
                }
            } catch (Exception ex) {
                // Failures in the sheet work for an ordinary read are caught and dropped, so the
                // read is lost without a message.
                String errMsg = ex.Message;
            }
            return;
        }

        /// <summary>
        /// 終了時
        /// </summary>
        private void ThisWorkbook_Shutdown(object sender, System.EventArgs e) {
            // _eventMan stops first so no more reads reach the sheet. Setting the close flag
            // before queuing request 0 lets the sound thread, woken from takeRequest, see the flag
            // and leave its loop. 0 matches no sound, so nothing plays.
            _eventMan.Stop();
            _soundThreadClose = true;
            PlaySound(0);

            // Unhooks the power handler added at startup, so a suspend or resume after shutdown no
            // longer touches the readers.
            Microsoft.Win32.SystemEvents.PowerModeChanged -= new Microsoft.Win32.PowerModeChangedEventHandler(SystemEvents_PowerModeChanged);

            StopReaders();
            StopReaders2();
        }

        /// <summary>
        /// リーダ開始処理
        /// </summary>
        private void StartReaders() {
            //Dorlatix
            if (_clientUtil.GetIntValue("Mode", global::SynoLin.Properties.Settings.Default.Mode) == 0) {
                // Starts the first reader group from current settings. It is used on resume and
                // after a connection-settings change, not at startup. The second group (_alien,
                // _dag, _impinj) is left to StartReaders2.
                DorlatixHandy.AcquireMode = DorlatixHandy.ACQUIREMODE.ACQUIRE2;
            } else {
                DorlatixHandy.AcquireMode = DorlatixHandy.ACQUIREMODE.ACQUIRE3;
            }

            //Brother
            if (_clientUtil.GetBoolValue("Brother", global::SynoLin.Properties.Settings.Default.Brother)) {
                _rl700s.Start(false, "");
            }

            //ACR122
            if (_clientUtil.GetBoolValue("ACS", global::SynoLin.Properties.Settings.Default.ACS)) {
                // Rebuilds _acr122 when StopReaders has disposed it and set it to null. A reader
                // stopped by ButtonClick keeps its object and is started again as is.
                if (_acr122 == null) {
                    _acr122 = new ACR122();
                    _acr122.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
                    _acr122.Connected += new EventHandler(DorlatixHandy_Connected);
                    _acr122.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
                }
                _acr122.Start(_clientUtil.GetBoolValue("ACSHash", global::SynoLin.Properties.Settings.Default.ACSHash)
                    , _clientUtil.GetStrValue("ACSHashKey", global::SynoLin.Properties.Settings.Default.ACSHashKey));
            }

            //Felica
            if (_clientUtil.GetBoolValue("FeliCa", global::SynoLin.Properties.Settings.Default.FeliCa)) {
                if (_felica == null) {
                    _felica = new FeliCaReader();
                    _felica.Connected += new EventHandler(DorlatixHandy_Connected);
                    _felica.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
                    _felica.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
                }
                _felica.Start(_clientUtil.GetBoolValue("FeliCaHash", global::SynoLin.Properties.Settings.Default.FeliCaHash)
                    , _clientUtil.GetStrValue("FeliCaHashKey", global::SynoLin.Properties.Settings.Default.FeliCaHashKey));
            }

            //Panasonic
            if (_clientUtil.GetBoolValue("Panasonic", global::SynoLin.Properties.Settings.Default.Panasonic)) {
                // A new _pana object of the kind chosen by PanaKind is created and wired each time
                // this runs with that reader enabled. The earlier object is not reused.
                switch (_clientUtil.GetIntValue("PanaKind", global::SynoLin.Properties.Settings.Default.PanaKind)) {
                    case 4: _pana = new AT870Handy(); break;
                    case 3: _pana = new PanasonicHandy2(); break;
                    default: _pana = new PanasonicHandy(); break;
                }
                _pana.Connected += new EventHandler(DorlatixHandy_Connected);
                _pana.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
                _pana.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
                _pana.Start(_clientUtil.GetIntValue("Port2", global::SynoLin.Properties.Settings.Default.Port2));
            }

            // Same acquire mode and MonitorStart arguments as at startup, including the
            // 255-minus-Power value.
            if (_clientUtil.GetBoolValue("Dorlatix", global::SynoLin.Properties.Settings.Default.Dorlatix)) {
                DorlatixHandy.MonitorStart(_clientUtil.GetIntValue("Port", global::SynoLin.Properties.Settings.Default.Port)
                    , 255 - _clientUtil.GetIntValue("Power", global::SynoLin.Properties.Settings.Default.Power)
                    , _clientUtil.GetIntValue("Polling", global::SynoLin.Properties.Settings.Default.Polling), 2000);
            }
            if (_clientUtil.GetBoolValue("AT870", global::SynoLin.Properties.Settings.Default.AT870)) {
                _at870.Start(_clientUtil.GetIntValue("AT870Port", global::SynoLin.Properties.Settings.Default.AT870Port));
            }
            if (_clientUtil.GetBoolValue("IU9061", global::SynoLin.Properties.Settings.Default.IU9061)) {
                _iu9061.Start(_clientUtil.GetIntValue("IU9061Port", global::SynoLin.Properties.Settings.Default.IU9061Port));
            }
            if (_clientUtil.GetBoolValue("DHT126S", global::SynoLin.Properties.Settings.Default.DHT126S)) {
                _dht126s.Start(_clientUtil.GetIntValue("DHT126SPort", global::SynoLin.Properties.Settings.Default.DHT126SPort));
            }
            if (_clientUtil.GetBoolValue("KDC200", global::SynoLin.Properties.Settings.Default.KDC200)) {
                _kdc200.Start(_clientUtil.GetIntValue("KDC200Port", global::SynoLin.Properties.Settings.Default.KDC200Port));
            }
            if (_clientUtil.GetBoolValue("MRFID", global::SynoLin.Properties.Settings.Default.MRFID)) {
                _mrfid.Start(_clientUtil.GetIntValue("MRFIDPort", global::SynoLin.Properties.Settings.Default.MRFIDPort));
            }
            if (_clientUtil.GetBoolValue("ASI4300", global::SynoLin.Properties.Settings.Default.ASI4300)) {
                _asi4300.Start(_clientUtil.GetIntValue("ASI4300Port", global::SynoLin.Properties.Settings.Default.ASI4300Port));
            }
            if (_clientUtil.GetBoolValue("Magellan", global::SynoLin.Properties.Settings.Default.Magellan)) {
                ((MagellanReader)_magellan).Start(_clientUtil.GetStrValue("MagellanIP", global::SynoLin.Properties.Settings.Default.MagellanIP), 0);
            }
            if (_clientUtil.GetBoolValue("CIDS", global::SynoLin.Properties.Settings.Default.CIDS)) {
                ((SecurityLocker)_securityLocker).Start(_clientUtil.GetStrValue("CIDSIP", global::SynoLin.Properties.Settings.Default.CIDSIP), 0);
            }
            if (_clientUtil.GetBoolValue("DOTR", global::SynoLin.Properties.Settings.Default.DOTR)) {
                ((DOTRReader)_dotr).Start(_clientUtil.GetIntValue("DOTRPort", global::SynoLin.Properties.Settings.Default.DOTRPort)
                    , _clientUtil.GetIntValue("DOTRPow", global::SynoLin.Properties.Settings.Default.DOTRPow));
            }
        }

        /// <summary>
        /// リーダ開始処理 その２
        /// </summary>
        private void StartReaders2() {
            // Starts the second group: _alien and _impinj with an IP string and a power value, and
            // _dag with a port number. Only startButton_Click and the resume handler call it.
            if (_clientUtil.GetBoolValue("Alien", global::SynoLin.Properties.Settings.Default.Alien)) {
                ((ALRReader)_alien).Start(_clientUtil.GetStrValue("AlienIP", global::SynoLin.Properties.Settings.Default.AlienIP), _clientUtil.GetIntValue("AlienPow", global::SynoLin.Properties.Settings.Default.AlienPow));
            }
            if (_clientUtil.GetBoolValue("DAG", global::SynoLin.Properties.Settings.Default.DAG)) {
                _dag.Start(_clientUtil.GetIntValue("DAGPort", global::SynoLin.Properties.Settings.Default.DAGPort));
            }
            if (_clientUtil.GetBoolValue("Impinj", global::SynoLin.Properties.Settings.Default.Impinj)) {
                ((Mach1Reader)_impinj).Start(_clientUtil.GetStrValue("ImpinjIP", global::SynoLin.Properties.Settings.Default.ImpinjIP), _clientUtil.GetIntValue("ImpinjPow", global::SynoLin.Properties.Settings.Default.ImpinjPow));
            }
        }

        /// <summary>
        /// リーダ停止処理
        /// </summary>
        private void StopReaders() {
            //FeliCa
            if (_clientUtil.GetBoolValue("FeliCa", global::SynoLin.Properties.Settings.Default.FeliCa)) {
                // Whether a reader is stopped depends on its current setting, not on whether it
                // was started. _felica and _acr122 are also disposed and set to null so that
                // StartReaders builds new objects.
                _felica.Stop();
                _felica.Dispose();
                _felica = null;
            }
            //Acr122
            if (_clientUtil.GetBoolValue("ACS", global::SynoLin.Properties.Settings.Default.ACS)) {
                _acr122.Stop();
                _acr122.Dispose();
                _acr122 = null;
            }
            //MRFID
            if (_clientUtil.GetBoolValue("MRFID", global::SynoLin.Properties.Settings.Default.MRFID)) {
                // The other readers here are only stopped and keep their objects and handlers, so
                // StartReaders can start them again.
                _mrfid.Stop();
            }
            //Panasonic
            if (_clientUtil.GetBoolValue("Panasonic", global::SynoLin.Properties.Settings.Default.Panasonic)) {
                _pana.Stop();
            }
            //Dorlatix
            if (_clientUtil.GetBoolValue("Dorlatix", global::SynoLin.Properties.Settings.Default.Dorlatix)) {
                DorlatixHandy.MonitorStop();
            }
            //ATID
            if (_clientUtil.GetBoolValue("AT870", global::SynoLin.Properties.Settings.Default.AT870)) {
                _at870.Stop();
            }
            if (_clientUtil.GetBoolValue("IU9061", global::SynoLin.Properties.Settings.Default.IU9061)) {
                _iu9061.Stop();
            }
            //DHT126S
            if (_clientUtil.GetBoolValue("DHT126S", global::SynoLin.Properties.Settings.Default.DHT126S)) {
                _dht126s.Stop();
            }
            //KDC200
            if (_clientUtil.GetBoolValue("KDC200", global::SynoLin.Properties.Settings.Default.KDC200)) {
                _kdc200.Stop();
            }
            //ASI4300
            if (_clientUtil.GetBoolValue("ASI4300", global::SynoLin.Properties.Settings.Default.ASI4300)) {
                _asi4300.Stop();
            }
            //Magellan
            if (_clientUtil.GetBoolValue("Magellan", global::SynoLin.Properties.Settings.Default.Magellan)) {
                _magellan.Stop();
            }
            //CIDS
            if (_clientUtil.GetBoolValue("CIDS", global::SynoLin.Properties.Settings.Default.CIDS)) {
                _securityLocker.Stop();
            }
            //DOTR
            if (_clientUtil.GetBoolValue("DOTR", global::SynoLin.Properties.Settings.Default.DOTR)) {
                _dotr.Stop();
            }
        }

        /// <summary>
        /// リーダ停止処理その2
        /// </summary>
        private void StopReaders2() {
            // Stops the second group for each reader whose setting is on. The objects stay in
            // place for the next StartReaders2.
            if (_clientUtil.GetBoolValue("Alien", global::SynoLin.Properties.Settings.Default.Alien)) {
                _alien.Stop();
            }
            if (_clientUtil.GetBoolValue("DAG", global::SynoLin.Properties.Settings.Default.DAG)) {
                _dag.Stop();
            }
            if (_clientUtil.GetBoolValue("Impinj", global::SynoLin.Properties.Settings.Default.Impinj)) {
                _impinj.Stop();
            }
        }

        /// <summary>
        /// ブックを閉じる前に実行
        /// </summary>
        private void ThisWorkbook_BeforeClose(ref bool Cancel) {
        }

        /// <summary>
        /// 読み取り開始/停止
        /// </summary>
        private void startButton_Click(Microsoft.Office.Core.CommandBarButton Ctrl, ref bool CancelDefault) {
            // The caption is both the label and the state. "開始" starts the second group and
            // changes the caption to "停止"; any other caption stops it and changes the caption
            // back.
            if (startButton.Caption.Equals("開始")) {
                StartReaders2();
                startButton.Caption = "停止";
            } else {
                StopReaders2();
                startButton.Caption = "開始";
            }
        }

        /// <summary>
        /// コマンドボタンのハンドラ
        /// </summary>
        private void commandButton_Click(Microsoft.Office.Core.CommandBarButton Ctrl, ref bool CancelDefault) {

            //Excelキック
            object missingValue = Missing.Value;

            // The clicked caption is compared with buttons 1 to 5 in order, and a button runs only
            // when its macro name is set. A button with no macro does nothing unless a later
            // button has the same caption and a macro.
            if (Ctrl.Caption.Equals(commandButton1.Caption) && !_clientUtil.GetStrValue("Command1Macro", global::SynoLin.Properties.Settings.Default.Command1Macro).Length.Equals(0)) {
                Application.Run(_clientUtil.GetStrValue("Command1Macro", global::SynoLin.Properties.Settings.Default.Command1Macro), missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue);
            } else if (Ctrl.Caption.Equals(commandButton2.Caption) && !_clientUtil.GetStrValue("Command2Macro", global::SynoLin.Properties.Settings.Default.Command2Macro).Length.Equals(0)) {
                Application.Run(_clientUtil.GetStrValue("Command2Macro", global::SynoLin.Properties.Settings.Default.Command2Macro), missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue);
            } else if (Ctrl.Caption.Equals(commandButton3.Caption) && !_clientUtil.GetStrValue("Command3Macro", global::SynoLin.Properties.Settings.Default.Command3Macro).Length.Equals(0)) {
                Application.Run(_clientUtil.GetStrValue("Command3Macro", global::SynoLin.Properties.Settings.Default.Command3Macro), missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue);
            } else if (Ctrl.Caption.Equals(commandButton4.Caption) && !_clientUtil.GetStrValue("Command4Macro", global::SynoLin.Properties.Settings.Default.Command4Macro).Length.Equals(0)) {
                Application.Run(_clientUtil.GetStrValue("Command4Macro", global::SynoLin.Properties.Settings.Default.Command4Macro), missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue);
            } else if (Ctrl.Caption.Equals(commandButton5.Caption) && !_clientUtil.GetStrValue("Command5Macro", global::SynoLin.Properties.Settings.Default.Command5Macro).Length.Equals(0)) {
                Application.Run(_clientUtil.GetStrValue("Command5Macro", global::SynoLin.Properties.Settings.Default.Command5Macro), missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue);
            }
        }

        /// <summary>
        /// ハンディ同期ボタン
        /// </summary>
        private void syncButton_Click(Microsoft.Office.Core.CommandBarButton ctrl, ref bool cancel) {
            //ハンディ存在チェック
            if (RAPI.ActiveSyncCheck() != 0) {
                // Any non-zero result from RAPI.ActiveSyncCheck is treated as no handheld
                // connected, and sync stops before any file is made.
                MessageBox.Show("ハンディが接続されていません。", "同期", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return;
            }

            //AppFolderの単票部分をダウンロードに
            object missingValue;
            bool retValue;
            try {
                missingValue = Missing.Value;
                // The MakeDownloadFile macro prepares files in the app data folder. A false result
                // cancels the sync. An exception, including a return value that is not a bool, is
                // swallowed and the sync carries on.
                retValue = (bool) Application.Run("MakeDownloadFile", _clientUtil.GetAppDataFolderPath()
                    , missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue 
                    , missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue
                    , missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue, missingValue);
                if (!retValue) {
                    return;
                }
            } catch {
            }
            
            //プログレスダイアログ表示
            NORTEZA.Progress.ProgressWindow progWin = new NORTEZA.Progress.ProgressWindow();
            // The same progress window is passed to the pool thread as its IProgressCallback.
            // ShowDialog keeps this handler waiting while HandySyncWork runs.
            progWin.Text = "ハンディ同期";
            ThreadPool.QueueUserWorkItem(new WaitCallback(HandySyncWork), progWin);
            progWin.ShowDialog();
        }

        /// <summary>
        /// ハンディ同期
        /// </summary>
        private void HandySyncWork(object progress) {

            // iRet tracks the outcome: 0 means continue, -1 means aborted by the user, 9 means a
            // copy failed. Each stage runs only while iRet is 0. Progress moves 10, then 10 to 40
            // during the copy, then 45, 50 and 90.
            NORTEZA.Progress.IProgressCallback prog = progress as NORTEZA.Progress.IProgressCallback;
            try {
                int iRet = 0;
                prog.Begin(0, 100);
                prog.SetText("ハンディ同期処理中．．．");
                string[] files;
                string appPath = _clientUtil.GetAppDataFolderPath();
                prog.StepTo(10);
                if (prog.IsAborting) iRet = -1;
                if (iRet == 0) {//ダウンフォルダにファイルコピー
                    int cntFile = 0;
                    files = Directory.GetFiles(appPath, "*", SearchOption.TopDirectoryOnly);
                    int r;
                    foreach (string file in files) {
                        r = RAPI.FileCopy_PcToPda( file
                            , Path.Combine("\\My Documents", Path.GetFileName(file)));
                        // Copy results 0 and -205 are both accepted. Any other result sets the
                        // error state, but the loop keeps copying the remaining files.
                        if (r != 0 && r != -205) {
                            iRet = 9;
                        }
                        cntFile++;
                        // Integer progress: with 3 files the bar moves to 20, 30, then 40. An
                        // empty folder skips the loop, so the division by files.Length never runs.
                        prog.StepTo(10 + (30 * cntFile / files.Length));
                        if (prog.IsAborting) {
                            iRet = -1;
                            break;
                        }
                    }
                }//ダウンフォルダにファイルコピー
                if (iRet == 0) {//LoadMasterFlag.datを作ってダウンフォルダに
                    // Creates or truncates an empty LoadMasterFlag.dat in the app folder and
                    // copies it to the handheld.
                    StreamWriter writer = new StreamWriter(Path.Combine(appPath, "LoadMasterFlag.dat"), false);
                    writer.Close();
                    int r = RAPI.FileCopy_PcToPda( Path.Combine(appPath, "LoadMasterFlag.dat")
                        , Path.Combine("\\My Documents", "LoadMasterFlag.dat"));
                    if (r != 0 && r != -205) {
                        iRet = 9;
                    }
                    prog.StepTo(45);
                    if (prog.IsAborting) {
                        iRet = -1;
                    }
                }//LoadMasterFlag.datを作ってダウンフォルダに
                if (iRet == 0) {//結果ファイルをアップフォルダから
                    // Copies manicaet.dat from the handheld. Results 0 and -201 are both accepted.
                    int r = RAPI.FileCopy_PdaToPc( Path.Combine("\\My Documents", "manicaet.dat")
                        , Path.Combine(appPath, "manicaet.dat"));
                    if (r != 0 && r != -201) {
                        iRet = 9;
                    }
                    prog.StepTo(50);
                    if (prog.IsAborting) {
                        iRet = -1;
                    }
                }//結果ファイルをアップフォルダから
                if (iRet == 0) {//データ取り込みと削除
                    // When the result file arrived, each line is read as code page 932 text and
                    // replayed as a read. The handheld copy is then erased through RAPI.
                    if (File.Exists(Path.Combine(appPath, "manicaet.dat"))) {
                        StreamReader reader = new StreamReader(Path.Combine(appPath, "manicaet.dat"), Encoding.GetEncoding(932));
                        while (reader.Peek() > -1) {
                            // Each line of manicaet.dat is replayed as a tag read with a fresh
                            // object as sender. getConnectNo maps such a sender to index 1
                            // (Dorlatix), and because it is not a HandyClass, no macro reply is ever
                            // sent back for these reads.
                            _eventMan.PutEventFindTag(new object(), new DorlatixHandyEventArgs(reader.ReadLine()));
                        }
                        reader.Close();
                        RAPI.FileErase_PdaFile( Path.Combine("\\My Documents", "manicaet.dat")
                            , Path.Combine(appPath, "manicaet.dat"));
                    }
                    prog.StepTo(90);
                }//データ取り込みと削除
                // Every file in the app data folder is deleted at the end, whether the sync
                // worked, failed or was aborted, as long as no exception escaped earlier.
                files = Directory.GetFiles(appPath, "*", SearchOption.TopDirectoryOnly);
                foreach (string file in files) {
                    File.Delete(file);
                }
                // Only copy failures show this message; a user abort ends silently.
                if (iRet == 9) {
                    MessageBox.Show("同期中にエラーが発生しました。", "同期エラー", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
            } catch (ThreadAbortException) {
            } catch (ThreadInterruptedException) {
            } catch (Exception) {
                // Thread abort and interrupt end silently. Any other exception shows the error
                // message, and the finally block always calls End on the progress window.
                MessageBox.Show("同期中にエラーが発生しました。", "同期エラー", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            } finally {
                if (prog != null) prog.End();
            }
        }

        /// <summary>
        /// 設定ボタンのハンドラ
        /// </summary>
        private void ButtonClick(Microsoft.Office.Core.CommandBarButton ctrl, ref bool cancel) {
            // Reads are blocked from here until the end of the method, covering the dialog and any
            // reader restart.
            _nowSetting = true;

            // Collects the names of procedures in standard modules of every loaded VBA project,
            // for the macro choices in SettingForm. Any failure while reading them is swallowed,
            // so the list can be partial or empty.
            List<string> macroDictionary = new List<string>();
            string procName;
            int procLine;
            Microsoft.Vbe.Interop.vbext_ProcKind procKind;
            try {
                // マクロプロシージャの定義の取得
                foreach (Microsoft.Vbe.Interop.VBProject project in Application.VBE.VBProjects) {
                    foreach (Microsoft.Vbe.Interop.VBComponent component in project.VBComponents) {
                        if (component.Type == Microsoft.Vbe.Interop.vbext_ComponentType.vbext_ct_StdModule) {
                            // 現在読み取り中の行 : 'Option Explicit' 宣言等をスキップ
                            // (※ これ以前の行に宣言してはならない)
                            int n = component.CodeModule.CountOfDeclarationLines + 1;
                            // Jumps from procedure to procedure by line count. Example: 3
                            // declaration lines start n at 4; a 5-line procedure there moves n to
                            // 9. The same name found in two modules is added twice.
                            while (n < component.CodeModule.CountOfLines) {
                                procName = component.CodeModule.get_ProcOfLine(n, out procKind);
                                // ProcCountLines() の結果だけ現在行(=n)を進める
                                n += component.CodeModule.get_ProcCountLines(procName, procKind);
                                macroDictionary.Add(procName);
                            }
                        }
                    }
                }
            } catch {
            }
            SettingForm form = new SettingForm(macroDictionary, Application.Version, _clientUtil);
            form.ShowDialog();
            // When connection settings changed, _eventMan is cleared and stopped, and each reader
            // that was enabled before the change is stopped. Icons are then reset from the new
            // settings, _eventMan is cleared and restarted, startButton is set back to "開始" with
            // the second group left stopped, and StartReaders starts the first group.
            if (form.ChangeConnectSetting) {
                _eventMan.Clear();
                _eventMan.Stop();
                // These calls only stop the readers and do not dispose them or set them to null.
                // StartReaders finds _acr122 and _felica non-null and starts the same objects
                // again.
                if (form.PrevUseACS) _acr122.Stop();
                if (form.PrevUseFeliCa) _felica.Stop();
                if (form.PrevUseBrother) _rl700s.Stop();
                if (form.PrevUsePanasonic) _pana.Stop();
                if (form.PrevUseDorlatix) DorlatixHandy.MonitorStop();
                if (form.PrevUseAT870) _at870.Stop();
                if (form.PrevUseIU9061) _iu9061.Stop();
                if (form.PrevUseDHT126S) _dht126s.Stop();
                if (form.PrevUseKDC200) _kdc200.Stop();
                if (form.PrevUseMRFID) _mrfid.Stop();
                if (form.PrevUseDAG) _dag.Stop();
                if (form.PrevUseASI4300) _asi4300.Stop();
                if (form.PrevUseImpinj) _impinj.Stop();
                if (form.PrevUseMagellan) _magellan.Stop();
                if (form.PrevUseCIDS) _securityLocker.Stop();
                if (form.PrevUseAlien) _alien.Stop();
                if (form.PrevUseDOTR) _dotr.Stop();
                setConnectIcon();
                _eventMan.Clear();
                _eventMan.Start();

                startButton.Caption = "開始";
                StartReaders();
            }
            // Button captions and visibility are refreshed after every close of the dialog,
            // whether or not connection settings changed.
            commandButton1.Caption = _clientUtil.GetStrValue("Command1Name", global::SynoLin.Properties.Settings.Default.Command1Name);
            commandButton1.Visible = _clientUtil.GetBoolValue("Command1", global::SynoLin.Properties.Settings.Default.Command1);
            commandButton2.Caption = _clientUtil.GetStrValue("Command2Name", global::SynoLin.Properties.Settings.Default.Command2Name);
            commandButton2.Visible = _clientUtil.GetBoolValue("Command2", global::SynoLin.Properties.Settings.Default.Command2);
            commandButton3.Caption = _clientUtil.GetStrValue("Command3Name", global::SynoLin.Properties.Settings.Default.Command3Name);
            commandButton3.Visible = _clientUtil.GetBoolValue("Command3", global::SynoLin.Properties.Settings.Default.Command3);
            commandButton4.Caption = _clientUtil.GetStrValue("Command4Name", global::SynoLin.Properties.Settings.Default.Command4Name);
            commandButton4.Visible = _clientUtil.GetBoolValue("Command4", global::SynoLin.Properties.Settings.Default.Command4);
            commandButton5.Caption = _clientUtil.GetStrValue("Command5Name", global::SynoLin.Properties.Settings.Default.Command5Name);
            commandButton5.Visible = _clientUtil.GetBoolValue("Command5", global::SynoLin.Properties.Settings.Default.Command5);

            //ゲートリーダーが必要かどうかで開始ボタンの有効/無効を設定
            startButton.Visible = existGateReader();
            // Reads are accepted again only after readers and buttons reflect the new settings.
            _nowSetting = false;
        }

        /// <summary>
        /// サウンドを再生するスレッド
        /// </summary>
        private void SoundThread() {
            // Loads two embedded sound resources, then waits for requests. Request 1 plays sndF
            // and request 2 plays sndR. PlaySync blocks, so queued sounds play one after another
            // in order. Any other value, such as 0 at shutdown or -1 from an empty queue, plays
            // nothing.
            Assembly thisExe = System.Reflection.Assembly.GetExecutingAssembly();
            System.Media.SoundPlayer sndF = new System.Media.SoundPlayer(thisExe.GetManifestResourceStream("SynoLin.Sound.ジョン(2).wav"));
            System.Media.SoundPlayer sndR = new System.Media.SoundPlayer(thisExe.GetManifestResourceStream("SynoLin.Sound.ピポーン.wav"));
            // The close flag is checked only between requests, so Shutdown queues one more request
            // to wake this loop.
            while (!_soundThreadClose) {
                int playWav = _soundChannel.takeRequest();
                switch (playWav) {
                    case 1:
                        sndF.PlaySync();
                        break;
                    case 2:
                        sndR.PlaySync();
                        break;
                }
            }
        }

        /// <summary>
        /// 要求されたサウンドを鳴らす
        /// </summary>
        /// <param name="number">1:読み取り音、2：発見音</param>
        private void PlaySound(int number) {
            // Returns at once; the sound plays later on SoundThread. Shutdown passes 0 only to
            // wake that thread.
            _soundChannel.putRequest(number);
        }

        /// <summary>
        /// サウンドの再生要求状況を破棄する。（この後に再生した音は止めることができない）
        /// </summary>
        private void StopSound() {
            _soundChannel.clearRequest();
        }

        /// <summary>
        /// 画像をIPictureDispに変換する
        /// </summary>
        private class AxHost2 : System.Windows.Forms.AxHost {
            public AxHost2() : base(null) {
            }

            /// <summary>
            /// AxHost.GetIPictureDispFromPicture is protected. This public static wrapper in a
            /// subclass makes it callable from the workbook and casts the result to
            /// stdole.IPictureDisp.
            /// </summary>
            public static new stdole.IPictureDisp GetIPictureDispFromPicture(System.Drawing.Image image) {
                return (stdole.IPictureDisp)AxHost.GetIPictureDispFromPicture(image);
            }
        }

        private class SoundChannel {

            /// <summary>
            /// The queue is guarded by lockObject. autoEvent wakes the single consumer in
            /// takeRequest when a request is added.
            /// </summary>
            private readonly Queue<int> requestQueue = new Queue<int>();
            private readonly object lockObject = new object();
            private AutoResetEvent autoEvent = new AutoResetEvent(false);
            /// <summary>
            /// サウンドの再生要求を破棄する。
            /// </summary>
            public void clearRequest() {
                // Empties the queue but leaves autoEvent as it is. If it is still signaled, the
                // next takeRequest does not block, finds the queue empty, and returns -1.
                System.Threading.Monitor.Enter(this.lockObject);
                try {
                    try {
                        this.requestQueue.Clear();
                    } catch {
                    }
                } finally {
                    System.Threading.Monitor.Exit(this.lockObject);
                }
            }
            /// <summary>
            /// サウンドの再生要求を追加する。（音の再生はしない）
            /// </summary>
            public void putRequest(int request) {
                System.Threading.Monitor.Enter(this.lockObject);
                try {
                    try {
                        this.requestQueue.Enqueue(request);
                    } catch {
                    }
                } finally {
                    System.Threading.Monitor.Exit(this.lockObject);
                }
                // Set is called after the lock is released. AutoResetEvent folds several Sets into
                // one signal, but takeRequest waits only when the queue is empty, so two quick
                // requests, 1 and 2, are still both taken in order.
                this.autoEvent.Set();
            }

            /// <summary>
            /// サウンドの再生要求を取り出す。（要求が無ければ putRequest メソッドが追加するまでブロックする）
            /// </summary>
            public int takeRequest() {
                // Waits only when the queue looks empty; otherwise it goes straight to taking the
                // next item.
                if (this.requestQueue.Count <= 0) {
                    this.autoEvent.WaitOne();
                }

                System.Threading.Monitor.Enter(this.lockObject);
                // -1 is returned when Dequeue fails, for example on an empty queue after
                // clearRequest. SoundThread plays nothing for it.
                int ret = -1;
                try {
                    try {
                        ret = this.requestQueue.Dequeue();
                    } catch {
                    }
                } finally {
                    System.Threading.Monitor.Exit(this.lockObject);
                }
                return ret;
            }

        }
    }
}
