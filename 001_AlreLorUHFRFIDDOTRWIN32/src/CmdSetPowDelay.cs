/*
 * Sets the idle time before automatic power-off with "Br.autooff" followed by the seconds and a
 * flush flag, and reports success on an exact OK reply, failure on abort.
 */
using System.Linq;
using System.Text;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// 自動電源ＯＦＦまでの無操作時間を設定します。
    /// </summary>
    internal class CmdSetPowDelay : CommandBase
    {
        /// <summary>
        /// Written in decimal with no range check; 0 is sent as "0" like any other value.
        /// </summary>
        private uint _waitSec = 0;
        /// <summary>
        /// When true the command ends in "1"; otherwise it ends in "0".
        /// </summary>
        private bool _writeFlushMemory = false;

        /// <summary>
        /// コマンドの作成
        /// </summary>
        /// <returns>コマンド</returns>
        internal override byte[] CreateCommand()
        {
            string command = "Br.autooff";
            string sec = this._waitSec.ToString();
            string flush = this._writeFlushMemory ? "1" : "0";
            // For example, 300 seconds without flush give "Br.autooff,300,0"; CmdGetPowDelay reads
            // the value back with "G,Br.autooff".
            command = string.Join(",", command, sec, flush) + NewLine;

            return Encoding.ASCII.GetBytes(command);
        }

        /// <summary>
        /// メッセージの解析
        /// </summary>
        /// <param name="message">解析するメッセージ</param>
        internal override void AnalyzeMessage(string message)
        {
            // Only an exact match counts; a line that contains OK plus other text is ignored like
            // any other line.
            if (message != CST_MESSAGE_OK)
            {
                return;
            }

            SetPowDelayEventArgs eventArgs = new SetPowDelayEventArgs();
            eventArgs.IsSuccess = true;
            OnCommandEvent(this, eventArgs);
        }

        /// <summary>
        /// コマンドの中止
        /// </summary>
        internal override void AbortCommand()
        {
            // This is the failure event for abort.
            SetPowDelayEventArgs eventArgs = new SetPowDelayEventArgs();
            eventArgs.IsSuccess = false;
            OnCommandEvent(this, eventArgs);
        }

        #region プロパティ

        /// <summary>
        /// 電源ＯＦＦを行う無操作時間(秒)
        /// </summary>
        internal uint WaitSec
        {
            set { this._waitSec = value; }
        }

        /// <summary>
        /// デフォルト設定の書込み可否
        /// </summary>
        internal bool WriteFlushMemory
        {
            set { this._writeFlushMemory = value; }
        }
        #endregion
    }
}
