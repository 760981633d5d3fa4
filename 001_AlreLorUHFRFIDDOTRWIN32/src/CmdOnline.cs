/*
 * Sends "Online" with a timeout field and raises an OnlineEventArgs: success when the prompt line
 * arrives, failure on abort.
 */
using System.Linq;
using System.Text;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// 「Online」コマンドを送信します。
    /// </summary>
    internal class CmdOnline : CommandBase
    {
        /// <summary>
        /// Timeout defaults to 0, which gives "Online,0". The value is written in decimal exactly
        /// as set, with no range check; a timeout of 30 gives "Online,30".
        /// </summary>
        private uint _timeout = 0;

        /// <summary>
        /// コマンドの作成
        /// </summary>
        /// <returns>コマンド</returns>
        internal override byte[] CreateCommand()
        {
            string command = "Online";
            string time = this._timeout.ToString();
            command = string.Join(",", command, time) + NewLine;

            return Encoding.ASCII.GetBytes(command);
        }

        /// <summary>
        /// メッセージの解析
        /// </summary>
        /// <param name="message">解析するメッセージ</param>
        internal override void AnalyzeMessage(string message)
        {
            // Only the exact prompt counts; OK lines and all other lines are ignored, so the event
            // waits for the prompt line.
            if (message != CST_MESSAGE_PROMPT)
            {
                return;
            }

            OnlineEventArgs eventArgs = new OnlineEventArgs();
            eventArgs.IsSuccess = true;
            OnCommandEvent(this, eventArgs);
        }

        /// <summary>
        /// コマンドの中止
        /// </summary>
        internal override void AbortCommand()
        {
            // This is the failure event for an aborted command.
            OnlineEventArgs eventArgs = new OnlineEventArgs();
            eventArgs.IsSuccess = false;
            OnCommandEvent(this, eventArgs);
        }

        #region プロパティ

        /// <summary>
        /// Online時間
        /// </summary>
        internal uint Timeout
        {
            set { this._timeout = value; }
        }
        #endregion
    }
}
