/*
 * Asks the reader to clear its stored tag list by sending "Br.clrlist" and raises a
 * ClearMemoryTagEventArgs. The event reports success when a reply line equals the OK message
 * exactly, and failure when the command is aborted.
 */
using System.Text;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// リーダのメモリ登録しているタグリストをクリアします。
    /// </summary>
    internal class CmdClearMemoryTag : CommandBase
    {
        /// <summary>
        /// コマンドの作成
        /// </summary>
        /// <returns>コマンド</returns>
        internal override byte[] CreateCommand()
        {
            // 送信バイト列の形成
            string command = "Br.clrlist" + NewLine;

            return Encoding.ASCII.GetBytes(command);
        }

        /// <summary>
        /// メッセージの解析
        /// </summary>
        /// <param name="message">解析するメッセージ</param>
        internal override void AnalyzeMessage(string message)
        {
            // Any other line, including one that merely contains the OK text, is ignored and
            // raises no event.
            if (message != CST_MESSAGE_OK)
            {
                return;
            }

            ClearMemoryTagEventArgs eventArgs = new ClearMemoryTagEventArgs();
            eventArgs.IsSuccess = true;
            OnCommandEvent(this, eventArgs);
        }

        /// <summary>
        /// コマンドの中止
        /// </summary>
        internal override void AbortCommand()
        {
            // Abort reports failure through the same event type, so a waiting caller gets an
            // answer either way.
            ClearMemoryTagEventArgs eventArgs = new ClearMemoryTagEventArgs();
            eventArgs.IsSuccess = false;
            OnCommandEvent(this, eventArgs);
        }
    }
}
