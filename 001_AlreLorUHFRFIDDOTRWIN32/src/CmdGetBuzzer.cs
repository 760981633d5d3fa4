/*
 * Queries the buzzer setting with "G,Br.vol" and reports it as an enBuzzerVolume, or as Unknown
 * with failure on abort.
 */
using System;
using System.Text;
using System.Globalization;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// Beep?が出力するかどうか、及びそのボリュームを取得します。
    /// </summary>
    internal class CmdGetBuzzer : CommandBase
    {
        /// <summary>
        /// コマンドの作成
        /// </summary>
        /// <returns>コマンド</returns>
        internal override byte[] CreateCommand()
        {
            string command = "G,Br.vol" + NewLine;
            return Encoding.ASCII.GetBytes(command);
        }

        /// <summary>
        /// メッセージの解析
        /// </summary>
        /// <param name="message">解析するメッセージ</param>
        internal override void AnalyzeMessage(string message)
        {
            // Lines that do not contain the OK message are ignored without an event.
            if (message.IndexOf(CST_MESSAGE_OK) < 0)
            {
                return;
            }

            BuzzerVolumeEventArgs eventArgs = new BuzzerVolumeEventArgs();
            eventArgs.IsSuccess = true;

            string[] splitMessage = message.Split(new char[] { ',' });
            // NumberStyles.Integer accepts surrounding whitespace and a leading sign, so a field
            // such as " 2" parses to 2.
            int num = int.Parse(splitMessage[1], NumberStyles.Integer);
            // The cast does not validate its input: 0, 1 and 2 map to Mute, Low and High, and any
            // other number is kept as an unnamed enum value.
            eventArgs.BuzzerVolume = (enBuzzerVolume)num;
            OnCommandEvent(this, eventArgs);
        }

        /// <summary>
        /// コマンドの中止
        /// </summary>
        internal override void AbortCommand()
        {
            BuzzerVolumeEventArgs eventArgs = new BuzzerVolumeEventArgs();
            eventArgs.IsSuccess = false;
            eventArgs.BuzzerVolume = enBuzzerVolume.Unknown;
            OnCommandEvent(this, eventArgs);
        }
    }
}
