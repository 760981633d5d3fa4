/*
 * Reads the auto power-off idle time with "G,Br.autooff" and reports it as WaitSec through
 * GetPowDelayEventArgs; abort reports -1 with failure.
 */
using System;
using System.Text;
using System.Globalization;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// 自動電源ＯＦＦまでの無操作時間を取得します。
    /// </summary>
    internal class CmdGetPowDelay : CommandBase
    {
        /// <summary>
        /// コマンドの作成
        /// </summary>
        /// <returns>コマンド</returns>
        internal override byte[] CreateCommand()
        {
            string command = "G,Br.autooff" + NewLine;

            return Encoding.ASCII.GetBytes(command);
        }

        /// <summary>
        /// メッセージの解析
        /// </summary>
        /// <param name="message">解析するメッセージ</param>
        internal override void AnalyzeMessage(string message)
        {
            // The OK message may appear anywhere in the line; all other lines are ignored.
            if (message.IndexOf(CST_MESSAGE_OK) < 0)
            {
                return;
            }

            GetPowDelayEventArgs eventArgs = new GetPowDelayEventArgs();
            eventArgs.IsSuccess = true;

            string[] splitMessage = message.Split(new char[] { ',' });
            // The second comma field becomes WaitSec; for example, a field "300" gives 300. With
            // fewer than two fields this throws IndexOutOfRangeException before any event is
            // raised.
            eventArgs.WaitSec = int.Parse(splitMessage[1], NumberStyles.Integer);
            OnCommandEvent(this, eventArgs);
        }

        /// <summary>
        /// コマンドの中止
        /// </summary>
        internal override void AbortCommand()
        {
            GetPowDelayEventArgs eventArgs = new GetPowDelayEventArgs();
            eventArgs.IsSuccess = false;
            // -1 is the failure marker, so IsSuccess must be checked before WaitSec is used.
            eventArgs.WaitSec = -1;
            OnCommandEvent(this, eventArgs);
        }
    }
}
