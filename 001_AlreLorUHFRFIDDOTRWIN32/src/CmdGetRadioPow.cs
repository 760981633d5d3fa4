/*
 * Reads the transmit attenuation with "G,Txp" and reports it as a positive decibel count. Both a
 * parse failure and an abort give -1 with IsSuccess false.
 */
using System;
using System.Text;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// 送信出力値の取得を行います。
    /// </summary>
    internal class CmdGetRadioPow : CommandBase
    {
        /// <summary>
        /// コマンドの作成
        /// </summary>
        /// <returns>コマンド</returns>
        internal override byte[] CreateCommand()
        {
            string command = "G,Txp" + NewLine;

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

            GetRadioPowEventArgs eventArgs = new GetRadioPowEventArgs();

            string[] splitMessage = message.Split(new char[] { ',' });
            // Every minus sign is removed so that the attenuation comes back positive; for
            // example, a field "-10" becomes "10". This matches the unsigned value that
            // CmdSetRadioPow sends with a "-" prefix.
            splitMessage[1] = splitMessage[1].Replace("-", string.Empty);
            // Unlike the other getters, this one catches a bad number and still raises an event,
            // marked as a failure.
            try
            {
                eventArgs.CurrentDecreaseDecibel = int.Parse(splitMessage[1]);
                eventArgs.IsSuccess = true;
            }
            catch
            {
                eventArgs.CurrentDecreaseDecibel = -1;
                eventArgs.IsSuccess = false;
            }

            OnCommandEvent(this, eventArgs);
        }

        /// <summary>
        /// コマンドの中止
        /// </summary>
        internal override void AbortCommand()
        {
            GetRadioPowEventArgs eventArgs = new GetRadioPowEventArgs();
            eventArgs.IsSuccess = false;
            eventArgs.CurrentDecreaseDecibel = -1;
            OnCommandEvent(this, eventArgs);
        }
    }
}
