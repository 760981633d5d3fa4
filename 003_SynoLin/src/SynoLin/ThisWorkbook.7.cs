/*
 * Startup handler for the workbook that prepares the program's tag-reading setup. It deletes the
 * per-user configuration file, adds the toolbar and stops at once if that fails. It then marks
 * matching Excel add-ins installed, hooks power-mode events, starts the event manager and two
 * background threads, and builds a long series of reader objects. Every reader object sends its
 * Connected, Disconnected and FindTag events to the same three DorlatixHandy_* handlers, and it is
 * started only when its configuration flag is on, using port, power, IP or hash settings from
 * `_clientUtil`. The Wi-Fi handhelds are collected into `_wifiHandyList` last.
 */
using System;
using Microsoft.Office.Tools.Excel;
using Excel = Microsoft.Office.Interop.Excel;
using Office = Microsoft.Office.Core;
using System.Windows.Forms;
using System.Management;
using System.Threading;
using System.Configuration;
using System.IO;
using FenbeLor;
using Impinj.OctaneSdk;
using gegeTMS;
using System.Media;
using Microsoft.Win32;
using Com.Nurit.Nurapi;

namespace SynoLin
{
    [Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObject(0)]
    [System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name = "FullTrust")]
    public sealed partial class ThisWorkbook : Microsoft.Office.Tools.Excel.WorkbookBase
    {
        /// <summary>
        /// Runs once when the workbook starts. It fills the reader fields of this partial class in
        /// a fixed order, so code elsewhere that reads those fields sees them set only after this
        /// method has passed their lines. The exception is the ones built only under a flag, which
        /// may never be assigned here.
        /// </summary>
        void ThisWorkbook_Startup(object sender, System.EventArgs e)
        {
            // Opening the configuration with `PerUserRoamingAndLocal` resolves the path of the
            // per-user local settings file. Deleting that file when it exists means user-scoped
            // values saved there in an earlier session are not found in that file on this run.
            Configuration conf = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.PerUserRoamingAndLocal);
            if (File.Exists(conf.FilePath)) File.Delete(conf.FilePath);

            // When `AddToolbar` reports failure, startup ends here. No power handler, event
            // manager, thread or reader below is set up, and `_wifiHandyList` receives nothing
            // from this method.
            if (!AddToolbar()) return;

            // `PowerModeChanged` is a static event, so subscribing keeps a reference to this
            // workbook for as long as the handler stays attached.
            SystemEvents.PowerModeChanged += new PowerModeChangedEventHandler(SystemEvents_PowerModeChanged);

            //アドインを全部選択したようにする
            for (int i = 0; i < this.Application.AddIns.Count; i++)
                if (this.Application.AddIns[i + 1].Name.Length > 20 && this.Application.AddIns[i + 1].Name.Substring(0, 20).ToUpper().Equals("SYNOLINADDIN"))
                    this.Application.AddIns[i + 1].Installed = true;

            // `_eventMan` gets its own handlers rather than the shared DorlatixHandy_* ones. Its
            // FindTag still uses the `DorlatixHandyEventHandler` delegate type.
            _eventMan.Connected += new EventHandler(_eventMan_Connected);
            _eventMan.Disconnected += new EventHandler(_eventMan_Disconnected);
            _eventMan.FindTag += new DorlatixHandyEventHandler(_eventMan_FindTag);
            // `_eventMan` is started right away, unlike the static DorlatixHandy monitor, which
            // starts only at the end of the reader setup.
            _eventMan.Start();

            // DorlatixHandy is used through static members. Its handlers are attached here, but
            // monitoring only begins later through MonitorStart, after AcquireMode has been set.
            DorlatixHandy.Connected += new EventHandler(DorlatixHandy_Connected);
            // The same three handler methods are attached here as to every reader instance below.
            // Detaching them from DorlatixHandy therefore does not stop events that come from the
            // other readers.
            DorlatixHandy.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            DorlatixHandy.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            // The sound thread is marked as a background thread so it cannot keep the process
            // alive after Excel's foreground threads end. It is started before any reader below is
            // started.
            _soundThread = new Thread(this.SoundThread);
            _soundThread.IsBackground = true;
            _soundThread.Start();

            // The broadcast thread follows the same background rule as the sound thread and also
            // runs alongside the rest of this method from this point on.
            _broadcastThread = new Thread(this.broadcastThread);
            _broadcastThread.IsBackground = true;
            _broadcastThread.Start();

            // Called before any reader below has been created or started in this method.
            setConnectIcon();

            // Every reader routes its events to the same DorlatixHandy_* handlers, so those handlers
            // receive events from many devices, possibly on different threads, and must not depend
            // on which reader raised them.
            _alien = new ALRReader();
            // `_alien` is created and wired but not started anywhere in this method.
            _alien.Connected += new EventHandler(DorlatixHandy_Connected);
            _alien.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _alien.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            // Two `TAKAYA` instances are kept. `_utrsun` is wired but not started in this method,
            // while `_utrshr` is started below when its flag is on.
            _utrsun = new TAKAYA();
            _utrsun.Connected += new EventHandler(DorlatixHandy_Connected);
            _utrsun.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _utrsun.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            _utrshr = new TAKAYA();
            _utrshr.Connected += new EventHandler(DorlatixHandy_Connected);
            _utrshr.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _utrshr.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            // Each `GetBoolValue`, `GetIntValue` and `GetStrValue` call pairs a key with the
            // `Properties.Settings` value of the same name. Here the port and the power are both
            // passed into `TAKAYA.Start`.
            if (_clientUtil.GetBoolValue("UTRSHR", Properties.Settings.Default.UTRSHR))
                _utrshr.Start(_clientUtil.GetIntValue("UTRSHRPort", Properties.Settings.Default.UTRSHRPort), _clientUtil.GetIntValue("UTRSHRPow", Properties.Settings.Default.UTRSHRPow));

            // `_tr3` and `_a312` are created and wired like the others but not started in this
            // method.
            _tr3 = new TR3();
            _tr3.Connected += new EventHandler(DorlatixHandy_Connected);
            _tr3.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _tr3.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            _a312 = new A312();
            _a312.Connected += new EventHandler(DorlatixHandy_Connected);
            _a312.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _a312.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            // `_dotr` is wired but not started here.
            _dotr = new DOTRReader();
            _dotr.Connected += new EventHandler(DorlatixHandy_Connected);
            _dotr.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _dotr.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            // Unlike most readers, `_felica` is constructed only when the `FeliCa` flag is true.
            // When the flag is false this method leaves the field unassigned, so code that reads
            // `_felica` cannot assume it was set here.
            if (_clientUtil.GetBoolValue("FeliCa", Properties.Settings.Default.FeliCa))
            {
                // The same `ACR122` class is used again below for `_acr122`, told apart only by
                // the string passed to its constructor.
                _felica = new ACR122("PaSoRi");
                _felica.Connected += new EventHandler(DorlatixHandy_Connected);
                _felica.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
                _felica.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
                // `Start` receives a hash on/off flag and a hash key string, both read from
                // configuration.
                _felica.Start(_clientUtil.GetBoolValue("FeliCaHash", Properties.Settings.Default.FeliCaHash), _clientUtil.GetStrValue("FeliCaHashKey", Properties.Settings.Default.FeliCaHashKey));
            }

            // `_mrfid` is always constructed, but it is started with a port only when `MRFID` is
            // enabled.
            _mrfid = new MRFID();
            _mrfid.Connected += new EventHandler(DorlatixHandy_Connected);
            _mrfid.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _mrfid.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("MRFID", Properties.Settings.Default.MRFID))
                _mrfid.Start(_clientUtil.GetIntValue("MRFIDPort", Properties.Settings.Default.MRFIDPort));

            // `_acr122` is constructed only when `ACS` is true, so, like `_felica`, it may be left
            // unassigned by this method.
            if (_clientUtil.GetBoolValue("ACS", Properties.Settings.Default.ACS))
            {
                _acr122 = new ACR122("ACR122");
                // Here FindTag is subscribed before Connected. The order does not matter, because
                // all three handlers are attached before `Start` is called on the next lines.
                _acr122.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
                _acr122.Connected += new EventHandler(DorlatixHandy_Connected);
                _acr122.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
                _acr122.Start(_clientUtil.GetBoolValue("ACSHash", Properties.Settings.Default.ACSHash), _clientUtil.GetStrValue("ACSHashKey", Properties.Settings.Default.ACSHashKey));
            }

            // `_tokin` is likewise constructed only when its flag is on, and it is started without
            // any port or power argument.
            if (_clientUtil.GetBoolValue("TOKIN", Properties.Settings.Default.TOKIN))
            {
                _tokin = new ICT3153();
                _tokin.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
                _tokin.Connected += new EventHandler(DorlatixHandy_Connected);
                _tokin.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
                _tokin.Start();
            }

            // `_dag` is wired but not started in this method.
            _dag = new DAG();
            _dag.Connected += new EventHandler(DorlatixHandy_Connected);
            _dag.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _dag.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            _asi4300 = new ASI4300();
            _asi4300.Connected += new EventHandler(DorlatixHandy_Connected);
            _asi4300.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _asi4300.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("ASI4300", Properties.Settings.Default.ASI4300))
                _asi4300.Start(_clientUtil.GetIntValue("ASI4300Port", Properties.Settings.Default.ASI4300Port));

            // `_impinj` is created and wired but has no `Start` call in this method.
            _impinj = new Revolution();
            _impinj.Connected += new EventHandler(DorlatixHandy_Connected);
            _impinj.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _impinj.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            _magellan = new MagellanReader();
            _magellan.Connected += new EventHandler(DorlatixHandy_Connected);
            _magellan.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _magellan.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            // This reader and `_securityLocker` below are started with an IP string taken from
            // configuration and a second argument of 0, rather than with a port number.
            if (_clientUtil.GetBoolValue("Magellan", Properties.Settings.Default.Magellan))
                _magellan.Start(_clientUtil.GetStrValue("MagellanIP", Properties.Settings.Default.MagellanIP), 0);

            _securityLocker = new SecurityLocker();
            _securityLocker.Connected += new EventHandler(DorlatixHandy_Connected);
            _securityLocker.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _securityLocker.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("CIDS", Properties.Settings.Default.CIDS))
                _securityLocker.Start(_clientUtil.GetStrValue("CIDSIP", Properties.Settings.Default.CIDSIP), 0);

            _rl700s = new RL700SReader();
            _rl700s.Connected += new EventHandler(DorlatixHandy_Connected);
            _rl700s.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _rl700s.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            // `Start` is called with fixed arguments, false and an empty string, rather than
            // values from configuration.
            if (_clientUtil.GetBoolValue("Brother", Properties.Settings.Default.Brother))
                _rl700s.Start(false, "");

            // `_kdc200` is a `PanasonicHandy2`, the same class that `_pana` uses when `PanaKind`
            // is 3.
            _kdc200 = new PanasonicHandy2();
            _kdc200.Connected += new EventHandler(DorlatixHandy_Connected);
            _kdc200.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _kdc200.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("KDC200", Properties.Settings.Default.KDC200))
                _kdc200.Start(_clientUtil.GetIntValue("KDC200Port", Properties.Settings.Default.KDC200Port));

            _dht126s = new DHT126S();
            _dht126s.Connected += new EventHandler(DorlatixHandy_Connected);
            _dht126s.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _dht126s.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("DHT126S", Properties.Settings.Default.DHT126S))
                _dht126s.Start(_clientUtil.GetIntValue("DHT126SPort", Properties.Settings.Default.DHT126SPort));

            // The constructor string `"AT880"` is used as written, even though the field is named
            // `_at870`. The `AT870Handy` class is reused below under many other strings.
            _at870 = new AT870Handy("AT880");
            _at870.Connected += new EventHandler(DorlatixHandy_Connected);
            _at870.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _at870.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("AT870", Properties.Settings.Default.AT870))
            {
                // `IsWifi` and `WifiIPAddress` are set before `Start`, so they are already in
                // place when `Start` runs. The port goes to `Start` itself. The same order is kept
                // for every `AT870Handy`-style handheld below.
                _at870.IsWifi = _clientUtil.GetBoolValue("AT870Wifi", Properties.Settings.Default.AT870Wifi);
                _at870.WifiIPAddress = _clientUtil.GetStrValue("AT870WifiIP", Properties.Settings.Default.AT870WifiIP);
                _at870.Start(_clientUtil.GetIntValue("AT870Port", Properties.Settings.Default.AT870Port));
            }

            _iu9061 = new AT870Handy("IU9061");
            _iu9061.Connected += new EventHandler(DorlatixHandy_Connected);
            _iu9061.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _iu9061.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("IU9061", Properties.Settings.Default.IU9061))
            {
                _iu9061.IsWifi = _clientUtil.GetBoolValue("IU9061Wifi", Properties.Settings.Default.IU9061Wifi);
                _iu9061.WifiIPAddress = _clientUtil.GetStrValue("IU9061WifiIP", Properties.Settings.Default.IU9061WifiIP);
                _iu9061.Start(_clientUtil.GetIntValue("IU9061Port", Properties.Settings.Default.IU9061Port));
            }

            _morphic = new AT870Handy("MORPHIC");
            _morphic.Connected += new EventHandler(DorlatixHandy_Connected);
            _morphic.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _morphic.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("Morphic", Properties.Settings.Default.Morphic))
            {
                _morphic.IsWifi = _clientUtil.GetBoolValue("MorphicWifi", Properties.Settings.Default.MorphicWifi);
                _morphic.WifiIPAddress = _clientUtil.GetStrValue("MorphicWifiIP", Properties.Settings.Default.MorphicWifiIP);
                _morphic.Start(_clientUtil.GetIntValue("MorphicPort", Properties.Settings.Default.MorphicPort));
            }

            // `_denso` is a `BHT1281`, but it is configured in the same way as the `AT870Handy`
            // handhelds and later joins `_wifiHandyList`.
            _denso = new BHT1281();
            _denso.Connected += new EventHandler(DorlatixHandy_Connected);
            _denso.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _denso.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("DENSO", Properties.Settings.Default.DENSO))
            {
                _denso.IsWifi = _clientUtil.GetBoolValue("DENSOWifi", Properties.Settings.Default.DENSOWifi);
                _denso.WifiIPAddress = _clientUtil.GetStrValue("DENSOWifiIP", Properties.Settings.Default.DENSOWifiIP);
                _denso.Start(_clientUtil.GetIntValue("DENSOPort", Properties.Settings.Default.DENSOPort));
            }

            _dtx8 = new AT870Handy("DTX8");
            _dtx8.Connected += new EventHandler(DorlatixHandy_Connected);
            _dtx8.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _dtx8.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("DTX8", Properties.Settings.Default.DTX8))
            {
                _dtx8.IsWifi = _clientUtil.GetBoolValue("DTX8Wifi", Properties.Settings.Default.DTX8Wifi);
                _dtx8.WifiIPAddress = _clientUtil.GetStrValue("DTX8WifiIP", Properties.Settings.Default.DTX8WifiIP);
                _dtx8.Start(_clientUtil.GetIntValue("DTX8Port", Properties.Settings.Default.DTX8Port));
            }

            // `_xit200` is started with a port taken from the `Welcat` settings keys, used as
            // written.
            _xit200 = new XITHandy();
            _xit200.Connected += new EventHandler(DorlatixHandy_Connected);
            _xit200.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _xit200.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("Welcat", Properties.Settings.Default.Welcat))
                _xit200.Start(_clientUtil.GetIntValue("WelcatPort", Properties.Settings.Default.WelcatPort));

            _hfpb = new HFPB2();
            _hfpb.Connected += new EventHandler(DorlatixHandy_Connected);
            _hfpb.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _hfpb.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("HFPB", Properties.Settings.Default.HFPB))
                _hfpb.Start(_clientUtil.GetIntValue("HFPBPort", Properties.Settings.Default.HFPBPort));

            _baltech = new BALTECH();
            _baltech.Connected += new EventHandler(DorlatixHandy_Connected);
            _baltech.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _baltech.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            // `BALTECH.Start` takes a port and two separate boolean flags, each read from its own
            // key.
            if (_clientUtil.GetBoolValue("BALTECH", Properties.Settings.Default.BALTECH))
                _baltech.Start(_clientUtil.GetIntValue("BALTECHPort", Properties.Settings.Default.BALTECHPort), _clientUtil.GetBoolValue("BALTECH15693", Properties.Settings.Default.BALTECH15693), _clientUtil.GetBoolValue("BALTECH14443", Properties.Settings.Default.BALTECH14443));

            _ata100 = new ATA100();
            _ata100.Connected += new EventHandler(DorlatixHandy_Connected);
            _ata100.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _ata100.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("Atid2", Properties.Settings.Default.Atid2))
                _ata100.Start(_clientUtil.GetIntValue("Atid2Port", Properties.Settings.Default.Atid2Port));

            // `_murata_uhf` is started with a power value only, and no port.
            _murata_uhf = new RED4();
            _murata_uhf.Connected += new EventHandler(DorlatixHandy_Connected);
            _murata_uhf.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _murata_uhf.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("MurataUHF", Properties.Settings.Default.MurataUHF))
                _murata_uhf.Start(_clientUtil.GetIntValue("MurataUHFPow", Properties.Settings.Default.MurataUHFPow));

            // `_blaster` and `_at388` are built with `Atid2(true)` and `_atd100` with
            // `Atid2(false)`. Only `_atd100` gets a third, buzzer argument in `Start`.
            _blaster = new Atid2(true);
            _blaster.Connected += new EventHandler(DorlatixHandy_Connected);
            _blaster.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _blaster.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("Blaster", Properties.Settings.Default.Blaster))
                _blaster.Start(_clientUtil.GetIntValue("BlasterPort", Properties.Settings.Default.BlasterPort), _clientUtil.GetIntValue("BlasterPow", Properties.Settings.Default.BlasterPow));

            _at388 = new Atid2(true);
            _at388.Connected += new EventHandler(DorlatixHandy_Connected);
            _at388.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _at388.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("AT388", Properties.Settings.Default.AT388))
                _at388.Start(_clientUtil.GetIntValue("AT388Port", Properties.Settings.Default.AT388Port), _clientUtil.GetIntValue("AT388Pow", Properties.Settings.Default.AT388Pow));

            _atd100 = new Atid2(false);
            _atd100.Connected += new EventHandler(DorlatixHandy_Connected);
            _atd100.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _atd100.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("ATD100", Properties.Settings.Default.ATD100))
                _atd100.Start(_clientUtil.GetIntValue("ATD100Port", Properties.Settings.Default.ATD100Port), _clientUtil.GetIntValue("ATD100Pow", Properties.Settings.Default.ATD100Pow), _clientUtil.GetBoolValue("ATD100Buzzer", Properties.Settings.Default.ATD100Buzzer));

            // `_stix` is started with a power setting only.
            _stix = new NordicNur();
            _stix.Connected += new EventHandler(DorlatixHandy_Connected);
            _stix.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _stix.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("Stix", Properties.Settings.Default.Stix))
                _stix.Start(_clientUtil.GetIntValue("StixPow", Properties.Settings.Default.StixPow));

            _ur30 = new UR30();
            _ur30.Connected += new EventHandler(DorlatixHandy_Connected);
            _ur30.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _ur30.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            // `UR30.Start` takes a port, a power value and a trigger flag.
            if (_clientUtil.GetBoolValue("UR30", Properties.Settings.Default.UR30))
                _ur30.Start(_clientUtil.GetIntValue("UR30Port", Properties.Settings.Default.UR30Port), _clientUtil.GetIntValue("UR30Pow", Properties.Settings.Default.UR30Pow), _clientUtil.GetBoolValue("UR30Trigger", Properties.Settings.Default.UR30Trigger));

            // `_maspro` is wired but not started in this method.
            _maspro = new MASPRO();
            _maspro.Connected += new EventHandler(DorlatixHandy_Connected);
            _maspro.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _maspro.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            // `PanaKind` picks the class behind `_pana`, and the key is read again for each test.
            // A value of 4 gives `AT870Handy("JT-H320")` and 3 gives `PanasonicHandy2`. Any other
            // value, such as 0, 1, 2 or 5, falls through to `PanasonicHandy`.
            if (_clientUtil.GetIntValue("PanaKind", Properties.Settings.Default.PanaKind) == 4)
            {
                _pana = new AT870Handy("JT-H320");
            }
            else if (_clientUtil.GetIntValue("PanaKind", Properties.Settings.Default.PanaKind) == 3)
            {
                _pana = new PanasonicHandy2();
            }
            else
            {
                _pana = new PanasonicHandy();
            }

            // The handlers are attached after the branch, so whichever class was chosen gets the
            // same wiring.
            _pana.Connected += new EventHandler(DorlatixHandy_Connected);
            _pana.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _pana.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            // The Panasonic handheld reads its port from the `Port2` key, whatever class
            // `PanaKind` selected.
            if (_clientUtil.GetBoolValue("Panasonic", Properties.Settings.Default.Panasonic))
                _pana.Start(_clientUtil.GetIntValue("Port2", Properties.Settings.Default.Port2));

            // A `Mode` of 0 selects `GLOBALSCROLL`. Every other value, 1 or negative included,
            // selects `INVENTORY`.
            if (_clientUtil.GetIntValue("Mode", Properties.Settings.Default.Mode) == 0)
                DorlatixHandy.AcquireMode = DorlatixHandy.ACQUIREMODE.GLOBALSCROLL;
            else
                DorlatixHandy.AcquireMode = DorlatixHandy.ACQUIREMODE.INVENTORY;

            // The configured `Power` is inverted before it is passed on: 0 becomes 255, and 55
            // becomes 200. Values from 0 to 255 therefore map to 255 down to 0, while a setting
            // above 255 would produce a negative number.
            if (_clientUtil.GetBoolValue("Dorlatix", Properties.Settings.Default.Dorlatix))
                DorlatixHandy.MonitorStart(_clientUtil.GetIntValue("Port", Properties.Settings.Default.Port), 255 - _clientUtil.GetIntValue("Power", Properties.Settings.Default.Power), _clientUtil.GetIntValue("Polling", Properties.Settings.Default.Polling), 2000);

            // `_android` and the handhelds that follow are created after the static monitor has
            // started. They repeat the Wi-Fi-then-`Start` pattern used for `_at870`.
            _android = new AT870Handy("ANDROID");
            _android.Connected += new EventHandler(DorlatixHandy_Connected);
            _android.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _android.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("Android", Properties.Settings.Default.Android))
            {
                _android.IsWifi = _clientUtil.GetBoolValue("AndroidWifi", Properties.Settings.Default.AndroidWifi);
                _android.WifiIPAddress = _clientUtil.GetStrValue("AndroidWifiIP", Properties.Settings.Default.AndroidWifiIP);
                _android.Start(_clientUtil.GetIntValue("AndroidPort", Properties.Settings.Default.AndroidPort));
            }

            _ats100 = new AT870Handy("ATS100");
            _ats100.Connected += new EventHandler(DorlatixHandy_Connected);
            _ats100.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _ats100.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("ATS100", Properties.Settings.Default.ATS100))
            {
                _ats100.IsWifi = _clientUtil.GetBoolValue("ATS100Wifi", Properties.Settings.Default.ATS100Wifi);
                _ats100.WifiIPAddress = _clientUtil.GetStrValue("ATS100WifiIP", Properties.Settings.Default.ATS100WifiIP);
                _ats100.Start(_clientUtil.GetIntValue("ATS100Port", Properties.Settings.Default.ATS100Port));
            }

            _sp1 = new AT870Handy("SP1");
            _sp1.Connected += new EventHandler(DorlatixHandy_Connected);
            _sp1.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _sp1.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("SP1", Properties.Settings.Default.SP1))
            {
                _sp1.IsWifi = _clientUtil.GetBoolValue("SP1Wifi", Properties.Settings.Default.SP1Wifi);
                _sp1.WifiIPAddress = _clientUtil.GetStrValue("SP1WifiIP", Properties.Settings.Default.SP1WifiIP);
                _sp1.Start(_clientUtil.GetIntValue("SP1Port", Properties.Settings.Default.SP1Port));
            }

            _rfd2000 = new AT870Handy("RFD2000");
            _rfd2000.Connected += new EventHandler(DorlatixHandy_Connected);
            _rfd2000.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _rfd2000.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("RFD2000", Properties.Settings.Default.RFD2000))
            {
                _rfd2000.IsWifi = _clientUtil.GetBoolValue("RFD2000Wifi", Properties.Settings.Default.RFD2000Wifi);
                _rfd2000.WifiIPAddress = _clientUtil.GetStrValue("RFD2000WifiIP", Properties.Settings.Default.RFD2000WifiIP);
                _rfd2000.Start(_clientUtil.GetIntValue("RFD2000Port", Properties.Settings.Default.RFD2000Port));
            }

            _rfd8500 = new AT870Handy("RFD8500");
            _rfd8500.Connected += new EventHandler(DorlatixHandy_Connected);
            _rfd8500.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _rfd8500.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("RFD8500", Properties.Settings.Default.RFD8500))
            {
                _rfd8500.IsWifi = _clientUtil.GetBoolValue("RFD8500Wifi", Properties.Settings.Default.RFD8500Wifi);
                _rfd8500.WifiIPAddress = _clientUtil.GetStrValue("RFD8500WifiIP", Properties.Settings.Default.RFD8500WifiIP);
                _rfd8500.Start(_clientUtil.GetIntValue("RFD8500Port", Properties.Settings.Default.RFD8500Port));
            }

            _a811 = new AT870Handy("A811");
            _a811.Connected += new EventHandler(DorlatixHandy_Connected);
            _a811.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _a811.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("a811", Properties.Settings.Default.a811))
            {
                _a811.IsWifi = _clientUtil.GetBoolValue("a811Wifi", Properties.Settings.Default.a811Wifi);
                _a811.WifiIPAddress = _clientUtil.GetStrValue("a811WifiIP", Properties.Settings.Default.a811WifiIP);
                _a811.Start(_clientUtil.GetIntValue("a811Port", Properties.Settings.Default.a811Port));
            }

            // `_nr800` is started with a port and a power value, unlike the `AT870Handy` instances
            // around it.
            _nr800 = new NR800();
            _nr800.Connected += new EventHandler(DorlatixHandy_Connected);
            _nr800.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _nr800.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("NR800", Properties.Settings.Default.NR800))
                _nr800.Start(_clientUtil.GetIntValue("NR800Port", Properties.Settings.Default.NR800Port), _clientUtil.GetIntValue("NR800Pow", Properties.Settings.Default.NR800Pow));

            _rfr900 = new AT870Handy("RFR900");
            _rfr900.Connected += new EventHandler(DorlatixHandy_Connected);
            _rfr900.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _rfr900.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("RFR900", Properties.Settings.Default.RFR900))
            {
                _rfr900.IsWifi = _clientUtil.GetBoolValue("RFR900Wifi", Properties.Settings.Default.RFR900Wifi);
                _rfr900.WifiIPAddress = _clientUtil.GetStrValue("RFR900WifiIP", Properties.Settings.Default.RFR900WifiIP);
                _rfr900.Start(_clientUtil.GetIntValue("RFR900Port", Properties.Settings.Default.RFR900Port));
            }

            // `_atm2000` is created and wired but not started in this method.
            _atm2000 = new ATM2000();
            _atm2000.Connected += new EventHandler(DorlatixHandy_Connected);
            _atm2000.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _atm2000.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            _mc3330r = new AT870Handy("MC3330R");
            _mc3330r.Connected += new EventHandler(DorlatixHandy_Connected);
            _mc3330r.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _mc3330r.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("MC3330R", Properties.Settings.Default.MC3330R))
            {
                _mc3330r.IsWifi = _clientUtil.GetBoolValue("MC3330RWifi", Properties.Settings.Default.MC3330RWifi);
                _mc3330r.WifiIPAddress = _clientUtil.GetStrValue("MC3330RWifiIP", Properties.Settings.Default.MC3330RWifiIP);
                _mc3330r.Start(_clientUtil.GetIntValue("MC3330RPort", Properties.Settings.Default.MC3330RPort));
            }

            _kdc470 = new AT870Handy("KDC470");
            _kdc470.Connected += new EventHandler(DorlatixHandy_Connected);
            _kdc470.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _kdc470.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("KDC470", Properties.Settings.Default.KDC470))
            {
                _kdc470.IsWifi = _clientUtil.GetBoolValue("KDC470Wifi", Properties.Settings.Default.KDC470Wifi);
                _kdc470.WifiIPAddress = _clientUtil.GetStrValue("KDC470WifiIP", Properties.Settings.Default.KDC470WifiIP);
                _kdc470.Start(_clientUtil.GetIntValue("KDC470Port", Properties.Settings.Default.KDC470Port));
            }

            // `_soundOff` is assigned only after the readers above have been started. Any event
            // handled before this line sees whatever value the field held before.
            _soundOff = _clientUtil.GetBoolValue("PlaySound", Properties.Settings.Default.PlaySound);

            // The fourteen handhelds added here are all constructed without conditions above, so
            // the list gets non-null entries whether or not each one was started. The list order
            // differs from the creation order, with `_dtx8` placed before `_morphic`. The
            // `AT870Handy` that `_pana` may hold is not added to it.
            _wifiHandyList.Add(_at870);
            _wifiHandyList.Add(_iu9061);
            _wifiHandyList.Add(_dtx8);
            _wifiHandyList.Add(_morphic);
            _wifiHandyList.Add(_denso);
            _wifiHandyList.Add(_android);
            _wifiHandyList.Add(_ats100);
            _wifiHandyList.Add(_sp1);
            _wifiHandyList.Add(_rfd2000);
            _wifiHandyList.Add(_rfd8500);
            _wifiHandyList.Add(_a811);
            _wifiHandyList.Add(_rfr900);
            _wifiHandyList.Add(_mc3330r);
            _wifiHandyList.Add(_kdc470);
        }
    }
}
