/*
 * Turns one channel on or off with "Chs" followed by the channel number and state, and reports
 * success on an exact OK reply, failure on abort.
 */
using System.Linq;
using System.Text;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// チャネルの利用可否を設定します。
    /// </summary>
    internal class CmdSetChannel : CommandBase
    {
        /// <summary>
        /// Sent as a plain decimal with no range check; CmdGetChannel reads the numbers 1 to 7 back
        /// as Ch08 to Ch14.
        /// </summary>
        private int _channelNo = 0;          //!< チャネル番号
        /// <summary>
        /// true is sent as "1" and false as "0".
        /// </summary>
        private bool _channelState = false;  //!< ON/OFF

        /// <summary>
        /// コマンドの作成
        /// </summary>
        /// <returns>コマンド</returns>
        internal override byte[] CreateCommand()
        {
            string command = "Chs";
            string no = this._channelNo.ToString();
            string state = this._channelState ? "1" : "0";
            // For example, channel 3 switched on gives "Chs,3,1"; with the defaults the command is
            // "Chs,0,0".
            command = string.Join(",", command, no, state) + NewLine;

            return Encoding.ASCII.GetBytes(command);
        }

        /// <summary>
        /// メッセージの解析
        /// </summary>
        /// <param name="message">解析するメッセージ</param>
        internal override void AnalyzeMessage(string message)
        {
            // Other lines, including ones that contain OK among other text, raise no event.
            if (message != CST_MESSAGE_OK)
            {
                return;
            }

            SetChannelEventArgs eventArgs = new SetChannelEventArgs();
            eventArgs.IsSuccess = true;
            OnCommandEvent(this, eventArgs);
        }

        /// <summary>
        /// コマンドの中止
        /// </summary>
        internal override void AbortCommand()
        {
            // Abort reports the same event type with IsSuccess false.
            SetChannelEventArgs eventArgs = new SetChannelEventArgs();
            eventArgs.IsSuccess = false;
            OnCommandEvent(this, eventArgs);
        }

        #region プロパティ

        /// <summary>
        /// チャネル番号
        /// </summary>
        internal int ChannelNo
        {
            set { this._channelNo = value; }
        }

        /// <summary>
        /// チャネルの利用可否
        /// </summary>
        internal bool ChannelState
        {
            set { this._channelState = value; }
        }
        #endregion
    }
}
