/*
 * Starts the workbook customization. It deletes the per-user configuration file and builds the
 * toolbar, returning early if that fails. It then hooks power-mode events, starts the background
 * sound and broadcast threads, and creates one reader object per supported device. Every reader,
 * including the static DorlatixHandy API, reports through the same three handlers for connect,
 * disconnect and tag found, and most are started only when a flag read through _clientUtil (with
 * the matching Settings.Default value as second argument) is true. Before the static monitor
 * starts, the Mode setting picks the acquire mode (0 gives GLOBALSCROLL, any other value
 * INVENTORY), and the Power setting is passed inverted, so Power 55 becomes 255 - 55 = 200.
 * setConnectIcon and getUseReader turn the same flags into per-index connection icons, and the
 * power handler stops and restarts readers around suspend.
 */
using System;
using System.Configuration;
using System.IO;
using System.Threading;
using SynoLin;
using SynoLin.Properties;
using FenbeLor;
using Microsoft.Win32;
using SynoLin.Common;

namespace SynoLin
{
    public partial class ThisWorkbook
    {
        /// <summary>
        /// 起動処理
        /// </summary>	
        private void ThisWorkbook_Startup(object sender, EventArgs e)
        {
            //構成ファイルを全部削除
            Configuration configUser =
            ConfigurationManager.OpenExeConfiguration(
                ConfigurationUserLevel.PerUserRoamingAndLocal);
            // Deleting the user.config at the roaming-and-local level discards user-scoped values
            // saved by an earlier run; File.Exists covers the case where no such file has been
            // written yet.
            if (File.Exists(configUser.FilePath)) File.Delete(configUser.FilePath);

            // Add a control to the document-level customization.
            if (AddToolbar() == false)
                return;

            // SystemEvents is static, so this subscription stays in place for the life of the
            // process unless it is removed; it is attached only when AddToolbar succeeded.
            SystemEvents.PowerModeChanged += SystemEvents_PowerModeChanged;
 
            //アドインの各メニューを隠す
            for (int i = 0; i < this.Application.AddIns.Count; i++)
            {
                // The AddIns collection is indexed from 1, hence Item(i + 1) with i running from 0
                // to Count - 1.
                if (this.Application.AddIns.Item(i + 1).Name.Length > 20 && 
                    this.Application.AddIns.Item(i + 1).Name.Substring(0, 20).ToUpper().Equals("SYNOLINADDIN"))
                {
                    this.Application.AddIns.Item(i + 1).Installed = true;                   
                }

            }

            //イベント通知を取得する
            _eventMan.Connected += new EventHandler(_eventMan_Connected);
            _eventMan.Disconnected += new EventHandler(_eventMan_Disconnected);
            _eventMan.FindTag += new DorlatixHandyEventHandler(_eventMan_FindTag);
            // Start is called only after all three handlers are attached, so an event raised as
            // soon as the manager starts already has a subscriber.
            _eventMan.Start();

            // These are static events on DorlatixHandy. They are attached here, before the Dorlatix
            // monitor is started further down.
            DorlatixHandy.Connected += new EventHandler(DorlatixHandy_Connected);
            DorlatixHandy.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            // These three handlers are reused by every reader object created below, making them
            // the single entry point for connection and tag events from all of them.
            DorlatixHandy.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            //サウンド再生用
            _soundThread = new Thread(new ThreadStart(SoundThread));
            // A background thread does not keep the process alive, so closing the workbook is not
            // held up by this thread.
            _soundThread.IsBackground = true;
            _soundThread.Start();

            //L4S通知用
            _broadcastThread = new Thread(new ThreadStart(broadcastThread));
            // Also a background thread, started before any reader so it is already running when
            // the readers below are started.
            _broadcastThread.IsBackground = true;
            _broadcastThread.Start();

            //接続状態アイコンを無効な状態に設定 
            setConnectIcon();

            //Alien
            _alien = new ALRReader();
            // This reader is created and wired but not started in this method; getUseReader still
            // reads a setting for it, so its off icon can appear without a start here.
            _alien.Connected += new EventHandler(DorlatixHandy_Connected);
            _alien.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _alien.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            //UTRSUN
            _utrsun = new TAKAYA();
            // Two separate instances of the same class are made; only the second one is started in
            // this method, and the first is only wired.
            _utrsun.Connected += new EventHandler(DorlatixHandy_Connected);
            _utrsun.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _utrsun.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            //UTRSHR
            _utrshr = new TAKAYA();
            _utrshr.Connected += new EventHandler(DorlatixHandy_Connected);
            _utrshr.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _utrshr.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            // As with most readers below, the object exists and is subscribed whether or not the
            // flag is true; only the Start call is conditional.
            if (_clientUtil.GetBoolValue("UTRSHR", Settings.Default.UTRSHR))
            {
                // Passes a port number and a power value, both read the same way as the flag.
                _utrshr.Start(_clientUtil.GetIntValue("UTRSHRPort", Settings.Default.UTRSHRPort), 
                    _clientUtil.GetIntValue("UTRSHRPow", Settings.Default.UTRSHRPow));
            }            
            //TR3
            _tr3 = new TR3();
            // Created and wired but not started here; getUseReader tracks it under the UART index
            // with the TR3 key.
            _tr3.Connected += new EventHandler(DorlatixHandy_Connected);
            _tr3.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _tr3.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            //MR11
            _mr11 = new MR11A7();
            _mr11.Connected += new EventHandler(DorlatixHandy_Connected);
            _mr11.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _mr11.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("MR11", Settings.Default.MR11))
                _mr11.Start(_clientUtil.GetIntValue("MR11Port", Settings.Default.MR11Port));
            //A312
            _a312 = new A312();
            // Wired but not started in this method.
            _a312.Connected += new EventHandler(DorlatixHandy_Connected);
            _a312.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _a312.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            //FeliCa
            if (_clientUtil.GetBoolValue("FeliCa", Settings.Default.FeliCa))
            {
                // Unlike most readers, this one is constructed only when its flag is true, so when
                // the flag is false this method leaves _felica unassigned.
                _felica = new ACR122("PaSoRi");
                _felica.Connected += new EventHandler(DorlatixHandy_Connected);
                _felica.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
                _felica.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
                // Start takes a hash flag and a hash key string from settings instead of a port.
                _felica.Start(_clientUtil.GetBoolValue("FeliCaHash", Settings.Default.FeliCaHash),
                    _clientUtil.GetStrValue("FeliCaHashKey", Settings.Default.FeliCaHashKey));
            }

            //MRFID
            _mrfid = new MRFID();
            _mrfid.Connected += new EventHandler(DorlatixHandy_Connected);
            _mrfid.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _mrfid.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("MRFID", Settings.Default.MRFID))
                _mrfid.Start(_clientUtil.GetIntValue("MRFIDPort", Settings.Default.MRFIDPort));
            //ACS
            if (_clientUtil.GetBoolValue("ACS", Settings.Default.ACS))
            {
                // Same class as the block above, told apart by its constructor string. It is also
                // built only when its flag is on, and that ACS key is the one getUseReader reads
                // for the ACR122 index.
                _acr122 = new ACR122("ACR122");
                _acr122.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
                _acr122.Connected += new EventHandler(DorlatixHandy_Connected);
                _acr122.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
                _acr122.Start(
                    _clientUtil.GetBoolValue("ACSHash", Settings.Default.ACSHash),
                    _clientUtil.GetStrValue("ACSHashKey", Settings.Default.ACSHashKey));
            }
            //TOKIN
            if (_clientUtil.GetBoolValue("TOKIN", Settings.Default.TOKIN))
            {
                // Built only when enabled, like the two blocks above, and started with no
                // arguments.
                _tokin = new ICT3153();
                _tokin.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
                _tokin.Connected += new EventHandler(DorlatixHandy_Connected);
                _tokin.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
                _tokin.Start();
            }
            //ASI4300
            _asi4300 = new ASI4300();
            _asi4300.Connected += new EventHandler(DorlatixHandy_Connected);
            _asi4300.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _asi4300.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("ASI4300", Settings.Default.ASI4300))
                _asi4300.Start(_clientUtil.GetIntValue("ASI4300Port", Settings.Default.ASI4300Port));
            //Impinj
            _impinj = new Revolution();
            // Wired but not started in this method.
            _impinj.Connected += new EventHandler(DorlatixHandy_Connected);
            _impinj.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _impinj.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            //KDC200
            _kdc200 = new PanasonicHandy2();
            _kdc200.Connected += new EventHandler(DorlatixHandy_Connected);
            _kdc200.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _kdc200.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("KDC200", Settings.Default.KDC200))
                _kdc200.Start(_clientUtil.GetIntValue("KDC200Port", Settings.Default.KDC200Port));
            //AT870 and EMP030
            //コードは共通
            _at870 = new AT870Handy("AT880");
            // Three fields share this class and differ only by constructor string: this one, the
            // next block and the later Android block. All three end up in _wifiHandyList.
            _at870.Connected += new EventHandler(DorlatixHandy_Connected);
            _at870.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _at870.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("AT870", Settings.Default.AT870))
            {
                // IsWifi and WifiIPAddress are assigned only when the reader is enabled, and
                // always before Start, so a disabled instance keeps whatever values the class
                // gives them.
                _at870.IsWifi = _clientUtil.GetBoolValue("AT870Wifi", Settings.Default.AT870Wifi);
                _at870.WifiIPAddress = _clientUtil.GetStrValue("AT870WifiIP", Settings.Default.AT870WifiIP);
                _at870.Start(_clientUtil.GetIntValue("AT870Port", Settings.Default.AT870Port));
            }
            //Morphic
            _morphic = new AT870Handy("MORPHIC");
            _morphic.Connected += new EventHandler(DorlatixHandy_Connected);
            _morphic.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _morphic.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("Morphic", Settings.Default.Morphic))
            {
                // Same order as the block above: the Wi-Fi properties are set first, then Start is
                // called with the port.
                _morphic.IsWifi = _clientUtil.GetBoolValue("MorphicWifi", Settings.Default.MorphicWifi);
                _morphic.WifiIPAddress = _clientUtil.GetStrValue("MorphicWifiIP", Settings.Default.MorphicWifiIP);
                _morphic.Start(_clientUtil.GetIntValue("MorphicPort", Settings.Default.MorphicPort));
            }
            //DENSO
            _denso = new BHT1281();
            _denso.Connected += new EventHandler(DorlatixHandy_Connected);
            _denso.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _denso.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("DENSO", Settings.Default.DENSO))
            {
                // A different class with the same IsWifi and WifiIPAddress properties, set in the
                // same order before Start; this instance is also added to _wifiHandyList.
                _denso.IsWifi = _clientUtil.GetBoolValue("DENSOWifi", Settings.Default.DENSOWifi);
                _denso.WifiIPAddress = _clientUtil.GetStrValue("DENSOWifiIP", Settings.Default.DENSOWifiIP);
                _denso.Start(_clientUtil.GetIntValue("DENSOPort", Settings.Default.DENSOPort));
            }
            //BALTECH
            _baltech = new BALTECH();
            _baltech.Connected += new EventHandler(DorlatixHandy_Connected);
            _baltech.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _baltech.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            // Start gets a port and two boolean flags, each read under its own key.
            if (_clientUtil.GetBoolValue("BALTECH", Settings.Default.BALTECH))
                _baltech.Start(_clientUtil.GetIntValue("BALTECHPort", Settings.Default.BALTECHPort),
                    _clientUtil.GetBoolValue("BALTECH15693", Settings.Default.BALTECH15693),
                    _clientUtil.GetBoolValue("BALTECH14443", Settings.Default.BALTECH14443));
            //Murata UHF
            _murata_uhf = new RED4();
            _murata_uhf.Connected += new EventHandler(DorlatixHandy_Connected);
            _murata_uhf.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _murata_uhf.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            // Start takes only a power value, with no port.
            if (_clientUtil.GetBoolValue("MurataUHF", Settings.Default.MurataUHF))
                _murata_uhf.Start(_clientUtil.GetIntValue("MurataUHFPow", Settings.Default.MurataUHFPow));

            // BLASTER
            _blaster = new Atid2(true);
            // Atid2 serves three readers. The constructor argument is true here and in the next
            // block, and false for the third, whose Start is the only one given an extra buzzer
            // flag.
            _blaster.Connected += new EventHandler(DorlatixHandy_Connected);
            _blaster.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _blaster.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("Blaster", Settings.Default.Blaster))
                _blaster.Start(_clientUtil.GetIntValue("BlasterPort", Settings.Default.BlasterPort),
                    _clientUtil.GetIntValue("BlasterPow", Settings.Default.BlasterPow));

            // AT388
            _at388 = new Atid2(true);
            _at388.Connected += new EventHandler(DorlatixHandy_Connected);
            _at388.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _at388.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("AT388", Settings.Default.AT388))
                _at388.Start(_clientUtil.GetIntValue("AT388Port", Settings.Default.AT388Port),
                    _clientUtil.GetIntValue("AT388Pow", Settings.Default.AT388Pow));

            // ATD100
            _atd100 = new Atid2(false);
            _atd100.Connected += new EventHandler(DorlatixHandy_Connected);
            _atd100.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _atd100.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("ATD100", Settings.Default.ATD100))
                _atd100.Start(_clientUtil.GetIntValue("ATD100Port", Settings.Default.ATD100Port),
                    _clientUtil.GetIntValue("ATD100Pow", Settings.Default.ATD100Pow),
                    _clientUtil.GetBoolValue("ATD100Buzzer", Settings.Default.ATD100Buzzer));

            // NURAPI
            _stix = new NordicNur();
            // Gated by the Stix key, which getUseReader reads under the STIXlib index.
            _stix.Connected += new EventHandler(DorlatixHandy_Connected);
            _stix.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _stix.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("Stix", Settings.Default.Stix))
                _stix.Start(_clientUtil.GetIntValue("StixPow", Settings.Default.StixPow));

            // UR30
            _ur30 = new UR30();
            _ur30.Connected += new EventHandler(DorlatixHandy_Connected);
            _ur30.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _ur30.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            // Start takes a port, a power value and a trigger flag.
            if (_clientUtil.GetBoolValue("UR30", Settings.Default.UR30))
                _ur30.Start(_clientUtil.GetIntValue("UR30Port", Settings.Default.UR30Port),
                    _clientUtil.GetIntValue("UR30Pow", Settings.Default.UR30Pow),
                    _clientUtil.GetBoolValue("UR30Trigger", Settings.Default.UR30Trigger));

            // MASPRO
            _maspro = new MASPRO();
            // Wired but not started in this method.
            _maspro.Connected += new EventHandler(DorlatixHandy_Connected);
            _maspro.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _maspro.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);

            //スキャンモードの設定
            if (_clientUtil.GetIntValue("Mode", Settings.Default.Mode) == 0)
                DorlatixHandy.AcquireMode = DorlatixHandy.ACQUIREMODE.GLOBALSCROLL;
            else
                DorlatixHandy.AcquireMode = DorlatixHandy.ACQUIREMODE.INVENTORY;
            //Dorlatix
            if (_clientUtil.GetBoolValue("Dorlatix", Settings.Default.Dorlatix))
            {
                //Port, Power(反転), CommandCount, Timeout
                DorlatixHandy.MonitorStart(
                    _clientUtil.GetIntValue("Port", Settings.Default.Port),
                    255 - _clientUtil.GetIntValue("Power", Settings.Default.Power),
                    _clientUtil.GetIntValue("Polling", Settings.Default.Polling), 2000);
            }
            //Android
            _android = new AT870Handy("ANDROID");
            // Created after the static monitor start above. Like the other Wi-Fi capable
            // instances, it is added to _wifiHandyList whether or not it is enabled.
            _android.Connected += new EventHandler(DorlatixHandy_Connected);
            _android.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _android.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("Android", Settings.Default.Android))
            {
                _android.IsWifi = _clientUtil.GetBoolValue("AndroidWifi", Settings.Default.AndroidWifi);
                _android.WifiIPAddress = _clientUtil.GetStrValue("AndroidWifiIP", Settings.Default.AndroidWifiIP);
                _android.Start(_clientUtil.GetIntValue("AndroidPort", Settings.Default.AndroidPort));
            }
            //Cheetah Alpha
            _nr800 = new NR800();
            _nr800.Connected += new EventHandler(DorlatixHandy_Connected);
            _nr800.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _nr800.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            // Gated by the NR800 key, which getUseReader reads under the NURAPI index.
            if (_clientUtil.GetBoolValue("NR800", Settings.Default.NR800))
            {
                _nr800.Start(_clientUtil.GetIntValue("NR800Port", Settings.Default.NR800Port), 
                    _clientUtil.GetIntValue("NR800Pow", Settings.Default.NR800Pow));
            }
            //ATM2000
            _atm2000 = new SynoLin.ATM2000();
            // Wired but not started here, though getUseReader reads an ATM2000 key for its icon.
            _atm2000.Connected += new EventHandler(DorlatixHandy_Connected);
            _atm2000.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _atm2000.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            //V780
            _v780 = new V780();
            _v780.Connected += new EventHandler(DorlatixHandy_Connected);
            _v780.Disconnected += new EventHandler(DorlatixHandy_Disconnected);
            _v780.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
            if (_clientUtil.GetBoolValue("V780", Settings.Default.V780))
            { 
                // Takes an address string and a power value instead of a port.
                _v780.Start(_clientUtil.GetStrValue("V780IP", Settings.Default.V780IP), 
                    _clientUtil.GetIntValue("V780Pow", Settings.Default.V780Pow));
            }

            //音

            _soundOff = _clientUtil.GetBoolValue("SoundOff", Settings.Default.SoundOff);

            // These additions come last because _android is assigned only a few steps earlier. The
            // list receives all four instances even when their flags are false and they were never
            // started, so it holds unstarted readers as well.
            _wifiHandyList.Add(_at870);
            _wifiHandyList.Add(_morphic);
            _wifiHandyList.Add(_denso);
            _wifiHandyList.Add(_android);
        }

        /// <summary>
        /// Only Resume and Suspend are handled; any other PowerModes value passes through the
        /// switch with no action.
        /// </summary>
        private void SystemEvents_PowerModeChanged(object sender, PowerModeChangedEventArgs e)
        {
            switch (e.Mode)
            {
                // サスペンドモードから復帰時
                case PowerModes.Resume:
                    StartReaders();
                    // The start button's caption is the only record consulted here of whether gate
                    // reading was running. If it shows the stop text, gate readers are restarted;
                    // otherwise they stay stopped after resume.
                    if (startButton.Caption.Equals(SynoLin.Properties.Resources.startButtonCaptionStop)) StartGateReaders();
                    break;
                // サスペンドモードへ移行時
                case PowerModes.Suspend:
                    // Both reader groups are stopped on suspend regardless of the caption, so on
                    // resume the caption, not reader state, decides whether gate readers come
                    // back.
                    StopReaders();
                    StopGateReaders();
                    break;
            }
        }

        /// <summary>
        /// 接続状態アイコンを無効な状態に設定
        /// </summary>
        private void setConnectIcon()
        {
            // Both icon arrays need an entry for every index below CONNECT_COUNT, or indexing
            // throws. Each on icon is hidden and each off icon is shown only when getUseReader
            // reports that reader as enabled, so every enabled reader starts out shown as not
            // connected.
            for (int i = 0; i < CONNECT_COUNT; i++)
            {                
                connectButtonOn[i].Visible = false;                 
                connectButtonOff[i].Visible = getUseReader(i);
            }
        }

        /// <summary>
        /// リーダーの設定状態を判断する
        /// </summary>
        /// <returns></returns>
        private bool getUseReader(int readerNo)
        {
            // Maps an icon index to the setting that enables that reader. ConnectDeviceNo members
            // and bare numbers are mixed, and because C# rejects duplicate case labels, no enum
            // member used here can share a value with one of the literals. An index outside the
            // listed cases, such as -1, returns false, as does a listed index whose setting is
            // off.
            switch (readerNo)
            {
                case (int)ConnectDeviceNo.ALIEN:
                    return _clientUtil.GetBoolValue("Alien", Settings.Default.Alien);
                // The UNIFHF index reads the same Dorlatix key that gates the static monitor start
                // in ThisWorkbook_Startup.
                case (int)ConnectDeviceNo.UNIFHF:
                    return _clientUtil.GetBoolValue("Dorlatix", Settings.Default.Dorlatix);
                // Every bare-number case reads a key that ThisWorkbook_Startup never uses to start
                // a reader, so for those indexes the flag only decides whether the off icon is
                // shown.
                case 2:
                    return _clientUtil.GetBoolValue("Panasonic", Settings.Default.Panasonic);
                case (int)ConnectDeviceNo.AT870:
                    return _clientUtil.GetBoolValue("AT870", Settings.Default.AT870);
                case 4:
                    return _clientUtil.GetBoolValue("DOTR", Settings.Default.DOTR);
                case 5:
                    return _clientUtil.GetBoolValue("DHT126S", Settings.Default.DHT126S);
                // Reads the KDC200 key, the same one that gates the reader started with
                // KDC200Port.
                case (int)ConnectDeviceNo.KDC200lib:
                    return _clientUtil.GetBoolValue("KDC200", Settings.Default.KDC200);
                case (int)ConnectDeviceNo.MRFID:
                    return _clientUtil.GetBoolValue("MRFID", Settings.Default.MRFID);
                // The ACR122 index reads the ACS key, which also decides whether _acr122 is
                // constructed at all.
                case (int)ConnectDeviceNo.ACR122:
                    return _clientUtil.GetBoolValue("ACS", Settings.Default.ACS);
                case 9:
                    return _clientUtil.GetBoolValue("Brother", Settings.Default.Brother);
                // FGREAD reads the key that also decides whether _felica is constructed at all.
                case (int)ConnectDeviceNo.FGREAD:
                    return _clientUtil.GetBoolValue("FeliCa", Settings.Default.FeliCa);
                case 11:
                    return _clientUtil.GetBoolValue("DAG", Settings.Default.DAG);
                case (int)ConnectDeviceNo.ASI4300:
                    return _clientUtil.GetBoolValue("ASI4300", Settings.Default.ASI4300);
                case (int)ConnectDeviceNo.IMPINJ:
                    return _clientUtil.GetBoolValue("Impinj", Settings.Default.Impinj);
                case 14:
                    return _clientUtil.GetBoolValue("Magellan", Settings.Default.Magellan);
                case 15:
                    return _clientUtil.GetBoolValue("CIDS", Settings.Default.CIDS);
                case 16:
                    return _clientUtil.GetBoolValue("IU9061", Settings.Default.IU9061);
                case (int)ConnectDeviceNo.DENSO:
                    return _clientUtil.GetBoolValue("DENSO", Settings.Default.DENSO);
                case 18:
                    return _clientUtil.GetBoolValue("Welcat", Settings.Default.Welcat);
                case (int)ConnectDeviceNo.MORPHIC:
                    return _clientUtil.GetBoolValue("Morphic", Settings.Default.Morphic);
                case (int)ConnectDeviceNo.TOKIN:
                    return _clientUtil.GetBoolValue("TOKIN", Settings.Default.TOKIN);
                case 21:
                    return _clientUtil.GetBoolValue("DTX8", Settings.Default.DTX8);
                case 22:
                    return _clientUtil.GetBoolValue("HFPB", Settings.Default.HFPB);
                case (int)ConnectDeviceNo.BALTECH:
                    return _clientUtil.GetBoolValue("BALTECH", Settings.Default.BALTECH);
                case 24:
                    return _clientUtil.GetBoolValue("Atid2", Settings.Default.Atid2);
                case (int)ConnectDeviceNo.MURATA:
                    return _clientUtil.GetBoolValue("MurataUHF", Settings.Default.MurataUHF);
                case (int)ConnectDeviceNo.BLASTER:
                    return _clientUtil.GetBoolValue("Blaster", Settings.Default.Blaster);
                case (int)ConnectDeviceNo.AT388:
                    return _clientUtil.GetBoolValue("AT388", Settings.Default.AT388);
                // STIXlib reads the Stix key, the one that gates the NordicNur reader at startup.
                case (int)ConnectDeviceNo.STIXlib:
                    return _clientUtil.GetBoolValue("Stix", Settings.Default.Stix);
                case (int)ConnectDeviceNo.UR30lib:
                    return _clientUtil.GetBoolValue("UR30", Settings.Default.UR30);
                case (int)ConnectDeviceNo.ATD100:
                    return _clientUtil.GetBoolValue("ATD100", Settings.Default.ATD100);
                // The MASPRO reader is wired but not started at startup, yet its key still
                // controls its icon.
                case (int)ConnectDeviceNo.MASPRO:
                    return _clientUtil.GetBoolValue("MASPRO", Settings.Default.MASPRO);
                case (int)ConnectDeviceNo.ANDROID:
                    return _clientUtil.GetBoolValue("Android", Settings.Default.Android);
                case 33:
                    return _clientUtil.GetBoolValue("ATS100", Settings.Default.ATS100);
                case 34:
                    return _clientUtil.GetBoolValue("SP1", Settings.Default.SP1);
                case 35:
                    return _clientUtil.GetBoolValue("RFD2000", Settings.Default.RFD2000);
                case 36:
                    return _clientUtil.GetBoolValue("RFD8500", Settings.Default.RFD8500);
                case 37:
                    return _clientUtil.GetBoolValue("a811", Settings.Default.a811);
                // NURAPI reads the NR800 key, the one that gates the NR800 reader, not the Stix
                // key.
                case (int)ConnectDeviceNo.NURAPI:
                    return _clientUtil.GetBoolValue("NR800", Settings.Default.NR800);
                case 39:
                    return _clientUtil.GetBoolValue("RFR900", Settings.Default.RFR900);
                case (int)ConnectDeviceNo.ATM2000:
                    return _clientUtil.GetBoolValue("ATM2000", Settings.Default.ATM2000);
                case 41:
                    return _clientUtil.GetBoolValue("MC3330R", Settings.Default.MC3330R);
                case 42:
                    return _clientUtil.GetBoolValue("KDC470", Settings.Default.KDC470);
                case (int)ConnectDeviceNo.A312:
                    return _clientUtil.GetBoolValue("A312", Settings.Default.A312);
                case (int)ConnectDeviceNo.UTRSUN:
                    return _clientUtil.GetBoolValue("UTRSUN", Settings.Default.UTRSUN);
                case (int)ConnectDeviceNo.UTRSHR:
                    return _clientUtil.GetBoolValue("UTRSHR", Settings.Default.UTRSHR);
                // UART reads the TR3 key; the TR3 reader is wired but not started in
                // ThisWorkbook_Startup.
                case (int)ConnectDeviceNo.UART:
                    return _clientUtil.GetBoolValue("TR3", Settings.Default.TR3);
                case (int)ConnectDeviceNo.MR11:
                    return _clientUtil.GetBoolValue("MR11", Settings.Default.MR11);
                case (int)ConnectDeviceNo.V780:
                    return _clientUtil.GetBoolValue("V780", Settings.Default.V780);
                // Any index without a case, including one at or beyond CONNECT_COUNT, counts as
                // not in use.
                default:
                    return false;
            }
        }        
    }
}
