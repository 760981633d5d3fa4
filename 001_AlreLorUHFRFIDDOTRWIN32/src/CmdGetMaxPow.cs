/*
 * Sends "Maxp" and reports the maximum radio output taken from the second comma field of the
 * reply; abort reports -1 with failure.
 */
using System;
using System.Text;
using System.Globalization;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// 最大のRF（無線周波数）出力電力を取得します。
    /// </summary>
    internal class CmdGetMaxPow : CommandBase
    {
        /// <summary>
        /// コマンドの作成
        /// </summary>
        /// <returns>コマンド</returns>
        internal override byte[] CreateCommand()
        {
            // 送信バイト列の形成
            string command = "Maxp" + NewLine;

            return Encoding.ASCII.GetBytes(command);
        }

        /// <summary>
        /// メッセージの解析
        /// </summary>
        /// <param name="message">解析するメッセージ</param>
        internal override void AnalyzeMessage(string message)
        {
            // Lines without the OK message are skipped.
            if (message.IndexOf(CST_MESSAGE_OK) < 0)
            {
                return;
            }

            GetMaxRadioPowEventArgs eventArgs = new GetMaxRadioPowEventArgs();
            eventArgs.IsSuccess = true;
            string[] splitMessage = message.Split(new char[] { ',' });
            // AllowDecimalPoint lets a value such as "30.0" parse to 30, but a nonzero fraction
            // such as "30.5" throws OverflowException. A sign or surrounding whitespace is not
            // allowed and throws FormatException.
            eventArgs.MaxPower = int.Parse(splitMessage[1], NumberStyles.AllowDecimalPoint);
            OnCommandEvent(this, eventArgs);
        }

        /// <summary>
        /// コマンドの中止
        /// </summary>
        internal override void AbortCommand()
        {
            GetMaxRadioPowEventArgs eventArgs = new GetMaxRadioPowEventArgs();
            eventArgs.IsSuccess = false;
            // -1 marks the aborted case; no parsed value can produce it, because signs are
            // rejected.
            eventArgs.MaxPower = -1;
            OnCommandEvent(this, eventArgs);
        }
    }
}
