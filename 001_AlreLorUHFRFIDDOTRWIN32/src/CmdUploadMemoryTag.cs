using System;
using System.Collections.Generic;
using System.Text;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// 読込んだタグ情報をリーダのメモリ登録しているタグリストから、送信します。
    /// </summary>
    internal class CmdUploadMemoryTag : CommandBase
    {
        private const string CST_MESSAGE_COLON = ":";

        /// <summary>
        /// コマンドの作成
        /// </summary>
        /// <returns>コマンド</returns>
        internal override byte[] CreateCommand()
        {
            // 送信バイト列の形成
            string command = "Br.upl" + NewLine;

            return Encoding.ASCII.GetBytes(command);
        }

        /// <summary>
        /// メッセージの解析
        /// </summary>
        /// <param name="message">解析するメッセージ</param>
        internal override void AnalyzeMessage(string message)
        {
            if (message == CST_MESSAGE_OK ||
                message == CST_MESSAGE_PROMPT)
            {
                return;
            }

            UploadMemoryTagEventArgs eventArgs = new UploadMemoryTagEventArgs();
            eventArgs.IsSuccess = true;

            //先頭のメッセージを削除
            message = message.Remove(0, message.IndexOf(CST_MESSAGE_COLON) + 1);

            //フォーマットの前処理
            message = message.Replace(",c=", ",COUNT=");
            message = message.Replace(",f=", ",FIRST=");
            message = message.Replace(",l=", ",LAST=");

            // The EPC ends at the first comma, less the last 4 characters before it.
            int firstCammaIndex = message.IndexOf(",");
            // A line with fewer than 4 characters before its first comma, or without ",f=", is
            // dropped with no event, as CmdReadTag drops the lines it cannot parse.
            if (firstCammaIndex < 4 || message.IndexOf(",FIRST", firstCammaIndex) < 0)
            {
                return;
            }
            string epc = message.Substring(0, firstCammaIndex - 4);
            string time = message.Substring(firstCammaIndex);
            // Only the COUNT part is kept; everything from ",FIRST" on is dropped. A reply without
            // ",f=" is dropped above.
            int endIndex = time.IndexOf(",FIRST");
            time = time.Substring(0, endIndex);
            eventArgs.Data = epc + time;

            OnCommandEvent(this, eventArgs);
        }

        /// <summary>
        /// コマンドの中止
        /// </summary>
        internal override void AbortCommand()
        {
            UploadMemoryTagEventArgs eventArgs = new UploadMemoryTagEventArgs();
            eventArgs.IsSuccess = false;
            eventArgs.Data = string.Empty;
            OnCommandEvent(this, eventArgs);
        }
    }
}
