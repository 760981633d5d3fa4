/*
 * Sends the single-letter stop command "s" and raises a StopEventArgs: success once the prompt
 * line arrives, failure on abort.
 */
using System.Text;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// リーダーを停止させます
    /// </summary>
    internal class CmdStop : CommandBase
    {
        private const string CST_COMMAND_STOP = "s";

        /// <summary>
        /// コマンドの作成
        /// </summary>
        /// <returns>コマンド</returns>
        internal override byte[] CreateCommand()
        {
            // 送信バイト列の形成
            string command = CST_COMMAND_STOP + NewLine;

            // The ASCII bytes are one byte for "s" followed by the bytes of NewLine.
            return Encoding.ASCII.GetBytes(command);
        }

        /// <summary>
        /// メッセージの解析
        /// </summary>
        /// <param name="message">解析するメッセージ</param>
        internal override void AnalyzeMessage(string message)
        {
            // 応答メッセージがプロンプトの場合は成功
            if (message != CST_MESSAGE_PROMPT)
            {
                // Any line that is not the prompt, such as OK, is ignored without an event.
                return;
            }

            // One success event is raised for each prompt line received.
            StopEventArgs eventArgs = new StopEventArgs();
            eventArgs.IsSuccess = true;
            OnCommandEvent(this, eventArgs);
        }

        /// <summary>
        /// コマンドの中止
        /// </summary>
        internal override void AbortCommand()
        {
            // Abort raises StopEventArgs with IsSuccess false.
            StopEventArgs eventArgs = new StopEventArgs();
            eventArgs.IsSuccess = false;
            OnCommandEvent(this, eventArgs);
        }
    }
}
