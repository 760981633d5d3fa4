/*
 * Builds an "M" command that sets a tag mask from a memory bank, a bit length, a bit offset and
 * mask bytes, and reports success on an exact OK reply or failure on abort. These four values are
 * set through write-only properties before CreateCommand runs. The defaults are the EPC bank, an
 * empty pattern and zero for both the bit count and the offset.
 */
using System;
using System.Linq;
using System.Text;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// 不正なタグの検出を防止するために、特定のIDのみを反応させるタグマスクを設定します。
    /// </summary>
    internal class CmdSetMask : CommandBase
    {
        private enMemoryBank _memoryBank = enMemoryBank.EPC;    //!< メモリバンク
        /// <summary>
        /// An empty pattern yields an empty field, which gives "M,0,0,1,0,,4,4" with all the
        /// defaults.
        /// </summary>
        private byte[] _maskPattern = new byte[0];              //!< Mask値
        private uint _maskBits = 0;                             //!< ビット数
        private uint _maskOffset = 0;                           //!< オフセット位置

        /// <summary>
        /// コマンドの作成
        /// </summary>
        /// <returns>コマンド</returns>
        internal override byte[] CreateCommand()
        {
            string command = "M";
            string mbank1 = "0";    //必ず0
            string bitLength = this._maskBits.ToString();
            // The bank is sent as its enum number: RESERVED 0, EPC 1, TID 2, USER 3.
            string mbank2 = ((int)this._memoryBank).ToString();
            string bitOffset = this._maskOffset.ToString();
            // BitConverter.ToString gives upper-case hex pairs joined by dashes, so {0xAB,0xCD}
            // gives "AB-CD" and then "ABCD". The bit length is not checked against the pattern
            // length.
            string maskPattern = BitConverter.ToString(this._maskPattern).Replace("-", string.Empty);
            string stateBank = "4"; //必ず4
            string objBank = "4"; //必ず4（ClassⅠのみなので）

            // For example, 16 bits at offset 32 of the EPC bank with the pattern ABCD give
            // "M,0,16,1,32,ABCD,4,4".
            command = string.Join(",", command, mbank1, bitLength, mbank2, bitOffset, maskPattern, stateBank, objBank) + NewLine;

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

            SetMaskEventArgs eventArgs = new SetMaskEventArgs();
            eventArgs.IsSuccess = true;
            OnCommandEvent(this, eventArgs);
        }

        /// <summary>
        /// コマンドの中止
        /// </summary>
        internal override void AbortCommand()
        {
            SetMaskEventArgs eventArgs = new SetMaskEventArgs();
            eventArgs.IsSuccess = false;
            OnCommandEvent(this, eventArgs);
        }

        #region プロパティ
        /// <summary>
        /// ビット数
        /// </summary>
        internal uint MaskBits
        {
            set { this._maskBits = value; }
        }

        /// <summary>
        /// メモリバンク
        /// </summary>
        internal enMemoryBank MemoryBank
        {
            set { this._memoryBank = value; }
        }

        /// <summary>
        /// オフセット位置
        /// </summary>
        internal uint MaskOffset
        {
            set { this._maskOffset = value; }
        }

        /// <summary>
        /// Mask値
        /// </summary>
        internal byte[] MaskPattern
        {
            set { this._maskPattern = value; }
        }

        #endregion
    }
}
