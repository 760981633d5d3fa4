/*
 * Starts a tag inventory with an "I" command built from the single-tag flag, the mask flag and the
 * timeout. Each tag line of the reply becomes an InventoryEventArgs whose EPC text has optional
 * TIME and RSSI parts appended. ConnectedTime is the base to which the ",t=" millisecond offsets
 * are added, so it must be set before tag lines with a time arrive. Abort raises a failure event
 * with an empty EPC.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// 在庫取得
    /// </summary>
    internal class CmdInventoryTag : CommandBase
    {
        private bool _isSingleTag = false;
        private enMaskFlag _maskFlag = enMaskFlag.None;
        private uint _timeout = 0;
        private DateTime _connectedTime;

        /// <summary>
        /// コマンドの作成
        /// </summary>
        /// <returns>コマンド</returns>
        internal override byte[] CreateCommand()
        {
            // With the defaults the command is "I,0,0,0"; a single tag, SelectMask and a timeout
            // of 500 give "I,1,2,500".
            string command = "I";
            string flag = this._isSingleTag ? "1" : "0";
            string mask = ((int)this._maskFlag).ToString();
            string time = this._timeout.ToString();
            command = string.Join(",", command, flag, mask, time) + NewLine;
            return Encoding.ASCII.GetBytes(command);
        }

        /// <summary>
        /// メッセージの解析
        /// </summary>
        /// <param name="message">解析するメッセージ</param>
        internal override void AnalyzeMessage(string message)
        {
            // Exact OK lines and prompt lines are status lines, not tags, and are skipped.
            if (message == CST_MESSAGE_OK ||
                message == CST_MESSAGE_PROMPT)
            {
                return;
            }

            InventoryEventArgs eventArgs = new InventoryEventArgs();
            eventArgs.IsSuccess = true;

            // RSSIの取得
            string rssiMessage = string.Empty;
            // RSSI is cut off first because the time step below takes all text after ",t=" to the
            // end of the line. A trailing ",s=" part must already be gone for double.Parse to
            // succeed.
            int startIndexRSSI = message.IndexOf(",s=");
            if (startIndexRSSI >= 0)
            {
                rssiMessage = ",RSSI=" + message.Substring(startIndexRSSI + ",s=".Length);
                message = message.Remove(startIndexRSSI, message.Length - startIndexRSSI);
            }

            // Timeの取得
            string timeMessage = string.Empty;
            int startIndexTime = message.IndexOf(",t=");
            if (startIndexTime >= 0)
            {
                string time = message.Substring(startIndexTime + ",t=".Length);
                // The offset is read as milliseconds, so ",t=1500" adds 1.5 seconds to
                // ConnectedTime.
                DateTime addTime = this._connectedTime.AddMilliseconds(double.Parse(time));
                DateTime unixStartTime = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
                var timeSpan = (addTime - unixStartTime);
                // DateTime subtraction ignores Kind, so TIME is a count of milliseconds since the
                // Unix epoch only when ConnectedTime holds a UTC time. The cast truncates any
                // fraction.
                var elapsedMillSec = (long)timeSpan.TotalMilliseconds;
                timeMessage = ",TIME=" + elapsedMillSec.ToString();
                message = message.Remove(startIndexTime, message.Length - startIndexTime);
            }

            // The last 4 characters are removed from the remaining text; a line shorter than 4
            // characters is dropped with no event.
            if (message.Length < 4)
            {
                return;
            }
            string mainMessage = message.Substring(0, message.Length - 4);
            // The final text keeps the order EPC, TIME, RSSI; for example,
            // "ABCD1234WXYZ,t=1500,s=-60" gives "ABCD1234,TIME=...,RSSI=-60".
            eventArgs.EPC = mainMessage + (timeMessage) + (rssiMessage);

            OnCommandEvent(this, eventArgs);
        }


        /// <summary>
        /// コマンドの中止
        /// </summary>
        internal override void AbortCommand()
        {
            InventoryEventArgs eventArgs = new InventoryEventArgs();
            eventArgs.IsSuccess = false;
            eventArgs.EPC = string.Empty;
            OnCommandEvent(this, eventArgs);
        }

        #region プロパティ
        /// <summary>
        /// シングルタグモードフラグ
        /// </summary>
        internal bool IsSingleTag
        {
            set { this._isSingleTag = value; }
        }

        /// <summary>
        /// マスクフラグ
        /// </summary>
        internal enMaskFlag MaskFlag
        {
            set { this._maskFlag = value; }
        }

        /// <summary>
        /// タイムアウト
        /// </summary>
        internal uint Timeout
        {
            set { this._timeout = value; }
        }

        /// <summary>
        /// 接続開始時間
        /// </summary>
        internal DateTime ConnectedTime
        {
            set { this._connectedTime = value; }
        }
        #endregion
    }
}
