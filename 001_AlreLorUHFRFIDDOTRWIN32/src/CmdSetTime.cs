/*
 * Sends "Time,0" and raises a TimeEventArgs: success when a reply line equals the prompt message,
 * failure on abort.
 */
using System.Text;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// 「Time,0」コマンドを送信します。
    /// </summary>
    internal class CmdSetTime : CommandBase
    {
        /// <summary>
        /// コマンドの作成
        /// </summary>
        /// <returns>コマンド</returns>
        internal override byte[] CreateCommand()
        {
            // The command text is fixed, and there is no property for sending any value other than
            // 0.
            string command = "Time,0" + NewLine;

            return Encoding.ASCII.GetBytes(command);
        }

        /// <summary>
        /// メッセージの解析
        /// </summary>
        /// <param name="message">解析するメッセージ</param>
        internal override void AnalyzeMessage(string message)
        {
            // Lines other than the exact prompt, including OK, raise no event.
            if (message != CST_MESSAGE_PROMPT)
            {
                return;
            }

            TimeEventArgs eventArgs = new TimeEventArgs();
            eventArgs.IsSuccess = true;
            OnCommandEvent(this, eventArgs);
        }

        /// <summary>
        /// コマンドの中止
        /// </summary>
        internal override void AbortCommand()
        {
            // Abort raises the same event type with IsSuccess false.
            TimeEventArgs eventArgs = new TimeEventArgs();
            eventArgs.IsSuccess = false;
            OnCommandEvent(this, eventArgs);
        }

    }
}
