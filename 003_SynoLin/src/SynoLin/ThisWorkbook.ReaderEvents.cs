/*
 * Maps reader objects to connection numbers, checks the settings for whether gate readers or
 * printers are in use, and handles device events for the workbook. Connect, disconnect and
 * tag-found events from any device are forwarded unchanged to _eventMan. The _eventMan connect and
 * disconnect handlers turn a sender back into a connection number with getConnectNo. They then
 * switch that reader's pair of on/off connect buttons, but only when getUseReader says the reader
 * is in use.
 */
using System;
using System.Windows.Forms;
using Microsoft.Office.Interop.Excel;
using Microsoft.Office.Tools.Excel;
using SynoLin.Common;

namespace SynoLin
{
    [System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name = "FullTrust")]
    public sealed partial class ThisWorkbook : Microsoft.Office.Tools.Excel.WorkbookBase
    {
        #region サブルーチン

        /// <summary>
        /// 各リーダに対応した接続番号を返す
        /// </summary>
        /// <param name="sender">各リーダの格納されたオブジェクト</param>
        /// <returns>各リーダに対応した接続番号 なければ１</returns>
        private int getConnectNo(object sender)
        {
            // A null sender cannot be matched to any reader field, so it falls back to the same
            // UNIFHF number used when nothing matches.
            if(sender == null)return (int)ConnectDeviceNo.UNIFHF;

            // The checks run top to bottom and the first match wins, so if two fields held the
            // same object, the earlier field's number would be returned. Matching uses the
            // sender's Equals, not a direct type test.
            if (sender.Equals(_alien     )) return (int)ConnectDeviceNo.ALIEN;
            if (sender.Equals(_at870     )) return (int)ConnectDeviceNo.AT870;
            if (sender.Equals(_kdc200    )) return (int)ConnectDeviceNo.KDC200lib;
            if (sender.Equals(_mrfid     )) return (int)ConnectDeviceNo.MRFID;
            if (sender.Equals(_acr122    )) return (int)ConnectDeviceNo.ACR122;
            if (sender.Equals(_felica    )) return (int)ConnectDeviceNo.FGREAD;
            if (sender.Equals(_asi4300   )) return (int)ConnectDeviceNo.ASI4300;
            if (sender.Equals(_impinj    )) return (int)ConnectDeviceNo.IMPINJ;
            if (sender.Equals(_denso     )) return (int)ConnectDeviceNo.DENSO;
            if (sender.Equals(_morphic   )) return (int)ConnectDeviceNo.MORPHIC;
            if (sender.Equals(_tokin     )) return (int)ConnectDeviceNo.TOKIN;
            if (sender.Equals(_baltech   )) return (int)ConnectDeviceNo.BALTECH;
            if (sender.Equals(_murata_uhf)) return (int)ConnectDeviceNo.MURATA;
            if (sender.Equals(_blaster   )) return (int)ConnectDeviceNo.BLASTER;
            if (sender.Equals(_at388     )) return (int)ConnectDeviceNo.AT388;
            if (sender.Equals(_stix      )) return (int)ConnectDeviceNo.STIXlib;
            if (sender.Equals(_ur30      )) return (int)ConnectDeviceNo.UR30lib;
            if (sender.Equals(_atd100    )) return (int)ConnectDeviceNo.ATD100;
            if (sender.Equals(_maspro    )) return (int)ConnectDeviceNo.MASPRO;
            if (sender.Equals(_android   )) return (int)ConnectDeviceNo.ANDROID;
            if (sender.Equals(_nr800     )) return (int)ConnectDeviceNo.NURAPI;
            if (sender.Equals(_atm2000   )) return (int)ConnectDeviceNo.ATM2000;
            if (sender.Equals(_a312      )) return (int)ConnectDeviceNo.A312;
            if (sender.Equals(_utrsun    )) return (int)ConnectDeviceNo.UTRSUN;
            if (sender.Equals(_utrshr    )) return (int)ConnectDeviceNo.UTRSHR;
            if (sender.Equals(_tr3       )) return (int)ConnectDeviceNo.UART;
            if (sender.Equals(_mr11      )) return (int)ConnectDeviceNo.MR11;
            if (sender.Equals(_v780      )) return (int)ConnectDeviceNo.V780;

            // Any sender that equals none of the fields above is treated as UNIFHF, so callers
            // always get a valid enum value and never an error.
            return (int)ConnectDeviceNo.UNIFHF;
        }

        /// <summary>
        /// ゲートリーダーが1つ以上使用される設定になっているかを判定
        /// </summary>
        /// <returns>利用リーダに1つでもゲートリーダ設定のリーダが含まれていたらTrue</returns>
        private bool existGateReader()
        {
            // && binds tighter than ||, so the UR30Trigger setting only qualifies the UR30 term.
            // For example, UR30 in use with UR30Trigger false counts as a gate reader, but with
            // UR30Trigger true it does not. The || chain stops at the first reader that is in use.
            if (getUseReader((int)ConnectDeviceNo.ALIEN) ||
                getUseReader(11) ||
                getUseReader((int)ConnectDeviceNo.IMPINJ) ||
                getUseReader((int)ConnectDeviceNo.UR30lib) && !_clientUtil.GetBoolValue("UR30Trigger", Properties.Settings.Default.UR30Trigger) ||
                getUseReader((int)ConnectDeviceNo.MASPRO) ||
                getUseReader((int)ConnectDeviceNo.ATM2000) ||
                getUseReader((int)ConnectDeviceNo.A312) ||
                getUseReader((int)ConnectDeviceNo.UTRSUN) ||
                getUseReader((int)ConnectDeviceNo.UART) ||
                getUseReader((int)ConnectDeviceNo.V780))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// プリンタが1つ以上使用される設定になっているかを判定
        /// </summary>
        /// <returns>プリンタ設定状態</returns>
        private bool existPrinter()
        {
            // Each printer flag is read through _clientUtil, with the matching Properties.Settings
            // value passed as the default. Any single true flag is enough, and evaluation stops
            // there.
            if (_clientUtil.GetBoolValue("ZebraPrinter"  , Properties.Settings.Default.ZebraPrinter    ) ||
                _clientUtil.GetBoolValue("TELRIVIAPrinter"   , Properties.Settings.Default.TELRIVIAPrinter     ) ||
                _clientUtil.GetBoolValue("BrotherPrinter", Properties.Settings.Default.BrotherPrinter  ) ||
                _clientUtil.GetBoolValue("D81RPrinter"   , Properties.Settings.Default.D81RPrinter     ))
            {
                return true;
            }

            return false;
        }

        #endregion

        #region イベント ※各デバイスとは疎結合

        /// <summary>
        /// 任意のリーダへの接続処理イベントを受け取る
        /// </summary>
        /// <param name="sender">eventleaderオブジェクト</param>
        /// <param name="e"></param>
        private void _eventMan_Connected(object sender, EventArgs e)
        {
            // Events from readers that the settings mark as unused are ignored, so their buttons
            // keep whatever state they already have.
            if (!getUseReader(getConnectNo(sender)))
            {
                return;
            }

            // The connection number is used directly as the index into both button arrays, so each
            // array must cover every number getConnectNo can return. For example, a sender equal
            // to _impinj that is in use shows connectButtonOn[IMPINJ] and hides
            // connectButtonOff[IMPINJ].
            connectButtonOn[getConnectNo(sender)].Visible = true;
            connectButtonOff[getConnectNo(sender)].Visible = false;
        }

        /// <summary>
        /// 任意のリーダからの切断処理イベントを受け取る
        /// </summary>
        /// <param name="sender">eventleaderオブジェクト</param>
        /// <param name="e"></param>
        private void _eventMan_Disconnected(object sender, EventArgs e)
        {
            if (!getUseReader(getConnectNo(sender)))
            {
                return;
            }

            // This is the mirror of the connect handler: the on button is hidden and the off
            // button shown, so exactly one of the pair stays visible.
            connectButtonOn[getConnectNo(sender)].Visible = false;
            connectButtonOff[getConnectNo(sender)].Visible = true;
        }

        #endregion

        #region トヨファイ ※トヨファイ自体には一切依存しない疎結合（フォルダに関しては要）

        /// <summary>
        /// 任意のデバイスでタグを発見したイベントを受け取り、イベント管理プラグインへ渡す
        /// </summary>
        /// <param name="sender">イベント発生元送信オブジェクト</param>
        /// <param name="e">イベント引数、送信者本体を含む</param>
        private void DorlatixHandy_FindTag(object sender, FenbeLor.DorlatixHandyEventArgs e)
        {
            // The original sender is passed along with the event arguments, so _eventMan can still
            // tell which device found the tag.
            _eventMan.PutEventFindTag(sender, e);
        }

        /// <summary>
        /// 任意のデバイスが接続されたイベントを受け取り、イベント管理プラグインへ渡す
        /// </summary>
        /// <param name="sender">イベント発生元送信オブジェクト</param>
        /// <param name="e">空</param>
        private void DorlatixHandy_Connected(object sender, EventArgs e)
        {
            // Only the sender is forwarded. The empty EventArgs are dropped, because the sender
            // alone identifies the device.
            _eventMan.PutEventConnected(sender);
        }

        /// <summary>
        /// 任意のデバイスが切断されたイベントを受け取り、イベント管理プラグインへ渡す
        /// </summary>
        /// <param name="sender">イベント発生元送信オブジェクト</param>
        /// <param name="e">空</param>
        private void DorlatixHandy_Disconnected(object sender, EventArgs e)
        {
            // As with connect, only the sender is forwarded to _eventMan to identify the device
            // that disconnected.
            _eventMan.PutEventDisconnected(sender);
        }

        #endregion

    }
}
