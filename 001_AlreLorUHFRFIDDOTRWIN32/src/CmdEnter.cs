/*
 * Sends a bare line ending to the reader and raises an EnterEventArgs for the reply.
 */
using System.Text;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// 「Enter」入力指示制御クラス
    /// </summary>
    internal class CmdEnter : CommandBase
    {
        /// <summary>
        /// コマンドの作成
        /// </summary>
        /// <returns>コマンド</returns>
        internal override byte[] CreateCommand()
        {
            // 送信バイト列の形成
            string command = NewLine;

            return Encoding.ASCII.GetBytes(command);
        }

        /// <summary>
        /// メッセージの解析
        /// </summary>
        /// <param name="message">解析するメッセージ</param>
        internal override void AnalyzeMessage(string message)
        {
            // The reply is not checked: every line passed in raises a success event whatever its
            // text, so a multi-line reply raises one event per line.
            EnterEventArgs eventArgs = new EnterEventArgs();
            eventArgs.IsSuccess = true;
            OnCommandEvent(this, eventArgs);
        }

        /// <summary>
        /// コマンドの中止
        /// </summary>
        internal override void AbortCommand()
        {
            // Abort raises the same event type with IsSuccess false.
            EnterEventArgs eventArgs = new EnterEventArgs();
            eventArgs.IsSuccess = false;
            OnCommandEvent(this, eventArgs);
        }
    }
}
