/*
 * Shows which card readers are enabled and connected, and stops and restarts them around PC sleep.
 * Each reader has a fixed number from 0 to 46 that ties three things together: the settings key
 * read in getUseReader, the sender match in getConnectNo, and the index into the paired
 * connectButtonOn and connectButtonOff icon arrays. Connected and disconnected events turn the
 * sender into that number and swap the icon pair, but only for readers enabled in settings.
 * setConnectIcon sets every icon back to the disconnected state. The Dorlatix handlers pass that
 * reader's own events into _eventMan.
 */
namespace SynoLin
{
    using System;
    using System.Drawing;
    using System.IO.Ports;
    using System.Management;
    using System.Net.NetworkInformation;
    using System.Net.Sockets;
    using System.Windows.Forms;
    using Microsoft.Office.Tools.Excel;
    using Microsoft.Win32;
    using FenbeLor;

    [global::Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0)]
    [global::System.Security.Permissions.PermissionSet(global::System.Security.Permissions.SecurityAction.Demand, Name = "FullTrust")]
    public sealed partial class ThisWorkbook : global::Microsoft.Office.Tools.Excel.WorkbookBase
    {
        /// <summary>
        /// PC用Power変更イベント
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void SystemEvents_PowerModeChanged(object sender, PowerModeChangedEventArgs e)
        {
            // Only Suspend and Resume are handled; any other power mode, such as a status change,
            // matches no case and does nothing.
            switch (e.Mode)
            {
                case PowerModes.Suspend:
                    // サスペンド（スリープ）中リーダ通信を停止
                    StopReaders();
                    // Both reader groups are stopped on suspend, whether or not each was running.
                    StopReaders2();
                    break;
                case PowerModes.Resume:
                    // リジューム（起動中）でリーダ通信を復旧
                    StartReaders();
                    // The start button's caption records whether the second group was running. If
                    // it shows the stop caption, the second group had been started and is started
                    // again; otherwise only the first group comes back after resume.
                    if (startButton.Caption.Equals(global::SynoLin.Properties.Resources.startButtonCaptionStop))
                    {
                        StartReaders2();
                    }
                    break;
            }

        }

        /// <summary>
        /// リーダ動作状態のアイコン表示切り替え
        /// </summary>
        private void setConnectIcon()
        {
            // Each pass hides the connected icon and shows the disconnected icon only when that
            // reader is enabled, so a disabled reader shows neither icon. An index that
            // getUseReader has no case for returns false and stays blank.
            for (int i = 0; i < CONNECT_COUNT; i++)
            {
                connectButtonOn[i].Visible = false;
                connectButtonOff[i].Visible = getUseReader(i);
            }
        }

        /// <summary>
        /// リーダの使用・未使用を取得する
        /// </summary>
        /// <param name="readerNo">リーダ番号</param>
        /// <returns>リーダを使用する場合はtrue、それ以外はfalse</returns>
        private bool getUseReader(int readerNo)
        {
            // Starts false so that a reader number with no case, including a negative one, reaches
            // the default branch and is reported as unused.
            Boolean ret = false;

            // Each case passes a settings key string and the matching Properties.Settings.Default
            // value to _clientUtil.GetBoolValue. The case numbers must match the numbers returned
            // by getConnectNo and the icon array indices. For example, DOTR is number 4 in both
            // methods and drives connectButtonOn[4] and connectButtonOff[4].
            switch (readerNo)
            {
                case 0:  // Alien
                    ret = _clientUtil.GetBoolValue("Alien", Properties.Settings.Default.Alien);
                    break;
                case 1:  // トーレジ
                    ret = _clientUtil.GetBoolValue("Dorlatix", Properties.Settings.Default.Dorlatix);
                    break;
                case 2:  // Panasonic
                    ret = _clientUtil.GetBoolValue("Panasonic", Properties.Settings.Default.Panasonic);
                    break;
                case 3:  // METIS AT870
                    ret = _clientUtil.GetBoolValue("AT870", Properties.Settings.Default.AT870);
                    break;
                case 4:  // DOTR (RT600 IT600)
                    ret = _clientUtil.GetBoolValue("DOTR", Properties.Settings.Default.DOTR);
                    break;
                case 5:  // DHT126S
                    ret = _clientUtil.GetBoolValue("DHT126S", Properties.Settings.Default.DHT126S);
                    break;
                case 6:  // KDC200
                    ret = _clientUtil.GetBoolValue("KDC200", Properties.Settings.Default.KDC200);
                    break;
                case 7:  // MRFID
                    ret = _clientUtil.GetBoolValue("MRFID", Properties.Settings.Default.MRFID);
                    break;
                case 8:  // ACS
                    ret = _clientUtil.GetBoolValue("ACS", Properties.Settings.Default.ACS);
                    break;
                case 9:  // Brother
                    ret = _clientUtil.GetBoolValue("Brother", Properties.Settings.Default.Brother);
                    break;
                case 10:  // FeliCa
                    ret = _clientUtil.GetBoolValue("FeliCa", Properties.Settings.Default.FeliCa);
                    break;
                case 11:  // DAG
                    ret = _clientUtil.GetBoolValue("DAG", Properties.Settings.Default.DAG);
                    break;
                case 12:  // ASI
                    // The lookup uses the key string and settings property, not the label in the
                    // case comment: ASI is read with "ASI4300" here.
                    ret = _clientUtil.GetBoolValue("ASI4300", Properties.Settings.Default.ASI4300);
                    break;
                case 13:  // Impinj
                    ret = _clientUtil.GetBoolValue("Impinj", Properties.Settings.Default.Impinj);
                    break;
                case 14:  // Magellan
                    ret = _clientUtil.GetBoolValue("Magellan", Properties.Settings.Default.Magellan);
                    break;
                case 15:  // CIDS
                    ret = _clientUtil.GetBoolValue("CIDS", Properties.Settings.Default.CIDS);
                    break;
                case 16:  // IU9061
                    ret = _clientUtil.GetBoolValue("IU9061", Properties.Settings.Default.IU9061);
                    break;
                case 17:  // DENSO
                    ret = _clientUtil.GetBoolValue("DENSO", Properties.Settings.Default.DENSO);
                    break;
                case 18:  // Welcat
                    ret = _clientUtil.GetBoolValue("Welcat", Properties.Settings.Default.Welcat);
                    break;
                case 19:  // Morphic
                    ret = _clientUtil.GetBoolValue("Morphic", Properties.Settings.Default.Morphic);
                    break;
                case 20:  // TOKIN
                    ret = _clientUtil.GetBoolValue("TOKIN", Properties.Settings.Default.TOKIN);
                    break;
                case 21:  // DTX8
                    ret = _clientUtil.GetBoolValue("DTX8", Properties.Settings.Default.DTX8);
                    break;
                case 22:  // HFPB
                    ret = _clientUtil.GetBoolValue("HFPB", Properties.Settings.Default.HFPB);
                    break;
                case 23:  // BALTECH
                    ret = _clientUtil.GetBoolValue("BALTECH", Properties.Settings.Default.BALTECH);
                    break;
                case 24:  // ATID
                    // As with ASI, the key differs from the label: ATID is read as "Atid2", and
                    // UHF Shield below as "MurataUHF".
                    ret = _clientUtil.GetBoolValue("Atid2", Properties.Settings.Default.Atid2);
                    break;
                case 25:  // UHF Shield
                    ret = _clientUtil.GetBoolValue("MurataUHF", Properties.Settings.Default.MurataUHF);
                    break;
                case 26:  // Blaster
                    ret = _clientUtil.GetBoolValue("Blaster", Properties.Settings.Default.Blaster);
                    break;
                case 27:  // METIS AT388
                    ret = _clientUtil.GetBoolValue("AT388", Properties.Settings.Default.AT388);
                    break;
                case 28:  // Stix
                    ret = _clientUtil.GetBoolValue("Stix", Properties.Settings.Default.Stix);
                    break;
                case 29:  // UNITY UR30 ゲートUHF
                    ret = _clientUtil.GetBoolValue("UR30", Properties.Settings.Default.UR30);
                    break;
                case 30:  // ATD100
                    ret = _clientUtil.GetBoolValue("ATD100", Properties.Settings.Default.ATD100);
                    break;
                case 31:  // MASPRO
                    ret = _clientUtil.GetBoolValue("MASPRO", Properties.Settings.Default.MASPRO);
                    break;
                case 32:  // Android
                    ret = _clientUtil.GetBoolValue("Android", Properties.Settings.Default.Android);
                    break;
                case 33:  // SSC ATS100
                    ret = _clientUtil.GetBoolValue("ATS100", Properties.Settings.Default.ATS100);
                    break;
                case 34:  // SSC SP1
                    ret = _clientUtil.GetBoolValue("SP1", Properties.Settings.Default.SP1);
                    break;
                case 35:  // Amtech RFD2000
                    ret = _clientUtil.GetBoolValue("RFD2000", Properties.Settings.Default.RFD2000);
                    break;
                case 36:  // Amtech RFD8500
                    ret = _clientUtil.GetBoolValue("RFD8500", Properties.Settings.Default.RFD8500);
                    break;
                case 37:  // HID A811
                    ret = _clientUtil.GetBoolValue("a811", Properties.Settings.Default.a811);
                    break;
                case 38:  // NEXTRF NR800QC
                    ret = _clientUtil.GetBoolValue("NR800", Properties.Settings.Default.NR800);
                    break;
                case 39:  // Ramsey RFR900
                    ret = _clientUtil.GetBoolValue("RFR900", Properties.Settings.Default.RFR900);
                    break;
                case 40:  // ATM2000
                    ret = _clientUtil.GetBoolValue("ATM2000", Properties.Settings.Default.ATM2000);
                    break;
                case 41:  // MC3330R
                    ret = _clientUtil.GetBoolValue("MC3330R", Properties.Settings.Default.MC3330R);
                    break;
                case 42:  // KDC470
                    ret = _clientUtil.GetBoolValue("KDC470", Properties.Settings.Default.KDC470);
                    break;
                case 43:  // Check-Point A312
                    ret = _clientUtil.GetBoolValue("A312", Properties.Settings.Default.A312);
                    break;
                case 44:  // 昭和システム UTRSUN
                    ret = _clientUtil.GetBoolValue("UTRSUN", Properties.Settings.Default.UTRSUN);
                    break;
                case 45:  // 昭和システム UTRSHR
                    ret = _clientUtil.GetBoolValue("UTRSHR", Properties.Settings.Default.UTRSHR);
                    break;
                case 46:  // LEDDiamond TR3
                    ret = _clientUtil.GetBoolValue("TR3", Properties.Settings.Default.TR3);
                    break;
                default:
                    break;
            }

            return ret;
        }

        /// <summary>
        /// 連携番号の取得
        /// </summary>
        /// <param name="sender"></param>
        /// <returns>連携番号</returns>
        private int getConnectNo(object sender)
        {
            // A null sender is treated like an unlisted one and maps to reader 1. Each test below
            // calls Equals on the sender with a reader field, which means the same object instance
            // unless the sender's type overrides Equals. Tests run in order and the first match
            // wins, so if two fields held the same object, the earlier number would be returned.
            if (sender == null) return 1;

            // The Dorlatix reader (number 1) has no comparison here. It is reached through the final
            // else, so any sender not listed, including events raised through the DorlatixHandy
            // handlers, is shown on icon 1. A new device that is not added here will also update
            // icon 1, gated by the Dorlatix setting.
            if      (sender.Equals(_alien))         return 0;  // Alien
            else if (sender.Equals(_pana))          return 2;  // Panasonic
            else if (sender.Equals(_at870))         return 3;  // METIS AT870
            else if (sender.Equals(_dotr))          return 4;  // DOTR
            else if (sender.Equals(_dht126s))       return 5;  // DHT126S
            else if (sender.Equals(_kdc200))        return 6;  // KDC200
            else if (sender.Equals(_mrfid))         return 7;  // MRFID
            else if (sender.Equals(_acr122))        return 8;  // ACS
            else if (sender.Equals(_rl700s))        return 9;  // Brother
            else if (sender.Equals(_felica))        return 10; // FeliCa
            else if (sender.Equals(_dag))           return 11; // DAG
            else if (sender.Equals(_asi4300))       return 12;  // ASI
            else if (sender.Equals(_impinj))        return 13; // Impinj
            else if (sender.Equals(_magellan))      return 14; // Magellan
            else if (sender.Equals(_securityLocker)) return 15; // CIDS
            else if (sender.Equals(_iu9061))        return 16; // IU9061
            else if (sender.Equals(_denso))         return 17; // DENSO
            else if (sender.Equals(_xit200))        return 18; // Welcat
            else if (sender.Equals(_morphic))       return 19; // Morphic
            else if (sender.Equals(_tokin))         return 20; // TOKIN
            else if (sender.Equals(_dtx8))          return 21; // DTX8
            else if (sender.Equals(_hfpb))          return 22; // HFPB
            else if (sender.Equals(_baltech))       return 23; // BALTECH
            else if (sender.Equals(_ata100))        return 24; // ATID
            else if (sender.Equals(_murata_uhf))    return 25; // UHF Shield
            else if (sender.Equals(_blaster))       return 26; // Blaster
            else if (sender.Equals(_at388))         return 27; // METIS AT388
            else if (sender.Equals(_stix))          return 28; // Stix
            else if (sender.Equals(_ur30))          return 29; // UNITY UR30 ゲートUHF
            else if (sender.Equals(_atd100))        return 30; // ATD100
            else if (sender.Equals(_maspro))        return 31; // MASPRO
            else if (sender.Equals(_android))       return 32; // Android
            else if (sender.Equals(_ats100))        return 33; // SSC ATS100
            else if (sender.Equals(_sp1))           return 34; // SSC SP1
            else if (sender.Equals(_rfd2000))       return 35; // Amtech RFD2000
            else if (sender.Equals(_rfd8500))       return 36; // Amtech RFD8500
            else if (sender.Equals(_a811))          return 37; // HID A811
            else if (sender.Equals(_nr800))         return 38; // NEXTRF NR800QC
            else if (sender.Equals(_rfr900))        return 39; // Ramsey RFR900
            else if (sender.Equals(_atm2000))       return 40; // ATM2000
            else if (sender.Equals(_mc3330r))       return 41; // MC3330R
            else if (sender.Equals(_kdc470))        return 42; // KDC470
            else if (sender.Equals(_a312))          return 43; // Check-Point A312
            else if (sender.Equals(_utrsun))        return 44; // 昭和システム UTRSUN
            else if (sender.Equals(_utrshr))        return 45; // 昭和システム UTRSHR
            else if (sender.Equals(_tr3))           return 46; // LEDDiamond TR3
            
            else return 1;
        }

        /// <summary>
        /// ゲートリーダの有無
        /// </summary>
        /// <returns>true:あり false:なし</returns>
        private bool existGateReader()
        {
            // A gate reader counts as present when any of readers 0 (Alien), 11 (DAG), 13
            // (Impinj), 31 (MASPRO), 40 (ATM2000), 43 (A312), 44 (UTRSUN) or 46 (TR3) is enabled.
            // Reader 29 (UR30) counts only when its UR30Trigger setting is also false, so UR30
            // enabled with UR30Trigger true adds nothing. The || operator stops at the first true
            // term, so the later settings are not read once a match is found.
            return (getUseReader(0) || getUseReader(11) || getUseReader(13) ||
                    (getUseReader(29) && !_clientUtil.GetBoolValue("UR30Trigger", Properties.Settings.Default.UR30Trigger)) ||
                    getUseReader(31) || getUseReader(40) || getUseReader(43) ||
                    getUseReader(44) || getUseReader(46));
        }

        /// <summary>
        /// プリンタの有無
        /// </summary>
        private bool existPrinter()
        {
            // True when at least one of the three printer settings (Zebra, TELRIVIA, Brother)
            // reads true; the reader settings play no part here.
            return (_clientUtil.GetBoolValue("ZebraPrinter", Properties.Settings.Default.ZebraPrinter) ||
                    _clientUtil.GetBoolValue("TELRIVIAPrinter", Properties.Settings.Default.TELRIVIAPrinter) ||
                    _clientUtil.GetBoolValue("BrotherPrinter", Properties.Settings.Default.BrotherPrinter));
        }

        /// <summary>
        /// 接続処理
        /// </summary>
        /// <param name="sender">送信元オブジェクト</param>
        /// <param name="e">EventArgs</param>
        private void _eventMan_Connected(object sender, EventArgs e)
        {
            // The sender is turned into its reader number, and the event is ignored when that
            // reader is disabled, so a disabled reader's icons stay hidden as setConnectIcon left
            // them. Example: a sender equal to _pana gives 2, the "Panasonic" setting is read, and
            // only if it is true does connectButtonOn[2] become visible.
            if (getUseReader(getConnectNo(sender)) == false) return;

            // getConnectNo is called again on this line and the next. With the same sender and
            // unchanged reader fields, each call picks the same index as the check above.
            this.connectButtonOn[getConnectNo(sender)].Visible = true;
            this.connectButtonOff[getConnectNo(sender)].Visible = false;
        }

        /// <summary>
        /// 未接続処理
        /// </summary>
        /// <param name="sender">送信元オブジェクト</param>
        /// <param name="e">EventArgs</param>
        private void _eventMan_Disconnected(object sender, EventArgs e)
        {
            // Same enabled check as the connected handler, followed by the opposite icon swap: the
            // connected icon is hidden and the disconnected icon shown.
            if (getUseReader(getConnectNo(sender)) == false) return;

            this.connectButtonOn[getConnectNo(sender)].Visible = false;
            this.connectButtonOff[getConnectNo(sender)].Visible = true;
        }

        /// <summary>
        /// トーレジ タグ検出イベント
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void DorlatixHandy_FindTag(object sender, DorlatixHandyEventArgs e)
        {
            // The Dorlatix tag event is handed to _eventMan unchanged, with its original sender and
            // arguments, so tag events go through the same channel as the other readers.
            _eventMan.PutEventFindTag(sender, e);
        }

        /// <summary>
        /// トーレジ 接続イベント
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void DorlatixHandy_Connected(object sender, EventArgs e)
        {
            // Only the sender is passed on; the reader's EventArgs is dropped.
            _eventMan.PutEventConnected(sender);
        }

        /// <summary>
        /// トーレジ 切断イベント
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void DorlatixHandy_Disconnected(object sender, EventArgs e)
        {
            // As with the connected event, e is not passed on and _eventMan receives only the
            // sender.
            _eventMan.PutEventDisconnected(sender);
        }
    }
}
