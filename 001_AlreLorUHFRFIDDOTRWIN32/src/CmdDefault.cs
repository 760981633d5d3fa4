/*
 * Sends "Default" to the reader and raises a DefaultEventArgs: success once a reply line equals
 * the prompt message, failure on abort.
 */
using System.Text;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// カレントの設定値を保存します
    /// </summary>
    internal class CmdDefault : CommandBase
    {
        /// <summary>
        /// コマンドの作成
        /// </summary>
        /// <returns>コマンド</returns>
        internal override byte[] CreateCommand()
        {
            // 送信バイト列の形成
            string command = "Default" + NewLine;

            return Encoding.ASCII.GetBytes(command);
        }

        /// <summary>
        /// メッセージの解析
        /// </summary>
        /// <param name="message">解析するメッセージ</param>
        internal override void AnalyzeMessage(string message)
        {
            // Success depends on the prompt, not on the OK message; lines before the prompt are
            // ignored and raise nothing.
            if (message != CST_MESSAGE_PROMPT)
            {
                return;
            }

            DefaultEventArgs eventArgs = new DefaultEventArgs();
            eventArgs.IsSuccess = true;
            OnCommandEvent(this, eventArgs);
        }

        /// <summary>
        /// コマンドの中止
        /// </summary>
        internal override void AbortCommand()
        {
            // The failure path uses the same event type with IsSuccess false.
            DefaultEventArgs eventArgs = new DefaultEventArgs();
            eventArgs.IsSuccess = false;
            OnCommandEvent(this, eventArgs);
        }
    }
}
