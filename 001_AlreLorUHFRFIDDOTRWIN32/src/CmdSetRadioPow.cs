/*
 * Sets the transmit attenuation with "Txp" and a negative decibel field, and on an exact OK reply
 * it reports the value it sent; abort reports -1 with failure.
 */
using System.Linq;
using System.Text;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// 送信出力の減衰量を設定します。
    /// </summary>
    internal class CmdSetRadioPow : CommandBase
    {
        /// <summary>
        /// The attenuation in decibels, kept positive; it is 0 by default.
        /// </summary>
        private uint _decreaseDecibel = 0;

        /// <summary>
        /// コマンドの作成
        /// </summary>
        /// <returns>コマンド</returns>
        internal override byte[] CreateCommand()
        {
            string command = "Txp";
            // The stored value is unsigned and the minus sign is added here, so 10 gives "Txp,-10"
            // and 0 gives "Txp,-0".
            string decibel = "-" + this._decreaseDecibel.ToString();
            command = string.Join(",", command, decibel) + NewLine;

            return Encoding.ASCII.GetBytes(command);
        }

        /// <summary>
        /// メッセージの解析
        /// </summary>
        /// <param name="message">解析するメッセージ</param>
        internal override void AnalyzeMessage(string message)
        {
            if (message != CST_MESSAGE_OK)
            {
                return;
            }

            SetRadioPowEventArgs eventArgs = new SetRadioPowEventArgs();
            eventArgs.IsSuccess = true;
            // SettingDecibel echoes the value that was sent, not a value read from the reply.
            eventArgs.SettingDecibel = (int)this._decreaseDecibel;
            OnCommandEvent(this, eventArgs);
        }

        /// <summary>
        /// コマンドの中止
        /// </summary>
        internal override void AbortCommand()
        {
            SetRadioPowEventArgs eventArgs = new SetRadioPowEventArgs();
            eventArgs.IsSuccess = false;
            // -1 marks the aborted case.
            eventArgs.SettingDecibel = -1;
            OnCommandEvent(this, eventArgs);
        }

        #region プロパティ

        /// <summary>
        /// 減衰量 (デシベル)
        /// </summary>
        internal uint DecreaseDecibel
        {
            set { this._decreaseDecibel = value; }
        }
        #endregion
    }
}
