/*
 * Sends "Br.batt" and reports the battery level from the reply, or -1 with failure on abort.
 */
using System;
using System.Text;
using System.Globalization;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// バッテリ残量を取得します。
    /// </summary>
    internal class CmdGetBatteryLevel : CommandBase
    {
        /// <summary>
        /// コマンドの作成
        /// </summary>
        /// <returns>コマンド</returns>
        internal override byte[] CreateCommand()
        {
            string command = "Br.batt" + NewLine;

            return Encoding.ASCII.GetBytes(command);
        }

        /// <summary>
        /// メッセージの解析
        /// </summary>
        /// <param name="message">解析するメッセージ</param>
        internal override void AnalyzeMessage(string message)
        {
            // The OK message only has to appear somewhere in the line, so a line that carries the
            // OK text together with comma-separated values passes this check.
            if (message.IndexOf(CST_MESSAGE_OK) < 0)
            {
                return;
            }

            BatteryLevelEventArgs eventArgs = new BatteryLevelEventArgs();
            eventArgs.IsSuccess = true;

            string[] splitMessage = message.Split(new char[] { ',' });
            // The second comma field is parsed as an integer; for example, a field "85" gives 85.
            // A line with no comma throws IndexOutOfRangeException, and a field that is not a
            // number throws FormatException.
            eventArgs.BetteryLevel = int.Parse(splitMessage[1], NumberStyles.Integer);
            OnCommandEvent(this, eventArgs);
        }

        /// <summary>
        /// コマンドの中止
        /// </summary>
        internal override void AbortCommand()
        {
            BatteryLevelEventArgs eventArgs = new BatteryLevelEventArgs();
            eventArgs.IsSuccess = false;
            eventArgs.BetteryLevel = -1;
            OnCommandEvent(this, eventArgs);
        }
    }
}
