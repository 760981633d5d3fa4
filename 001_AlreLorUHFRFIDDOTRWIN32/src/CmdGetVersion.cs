/*
 * Sends "Ver" and reports the firmware version text from a reply line that contains the OK message
 * and exactly one comma.
 */
using System;
using System.Text;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// ファームウェアのバージョンを取得します。
    /// </summary>
    internal class CmdGetVersion : CommandBase
    {
        /// <summary>
        /// コマンドの作成
        /// </summary>
        /// <returns>コマンド</returns>
        internal override byte[] CreateCommand()
        {
            // 送信バイト列の形成
            string command = "Ver" + NewLine;

            return Encoding.ASCII.GetBytes(command);
        }

        /// <summary>
        /// メッセージの解析
        /// </summary>
        /// <param name="message">解析するメッセージ</param>
        internal override void AnalyzeMessage(string message)
        {
            if (message.IndexOf(CST_MESSAGE_OK) < 0)
            {
                return;
            }

            string[] splitMessage = message.Split(new char[] { ',' });
            // A line with no comma, or with more than one, is skipped without an event, so a
            // version string that itself contains a comma is never reported.
            if (splitMessage.Length == 2)
            {
                VersionEventArgs eventArgs = new VersionEventArgs();
                eventArgs.IsSuccess = true;
                // Every "ver=" in the second field is removed; for example, "ver=1.2" gives "1.2".
                eventArgs.Version = splitMessage[1].Replace("ver=", string.Empty);
                OnCommandEvent(this, eventArgs);
            }
        }

        /// <summary>
        /// コマンドの中止
        /// </summary>
        internal override void AbortCommand()
        {
            VersionEventArgs eventArgs = new VersionEventArgs();
            eventArgs.IsSuccess = false;
            // Abort reports an empty version with failure.
            eventArgs.Version = string.Empty;
            OnCommandEvent(this, eventArgs);
        }
    }
}
