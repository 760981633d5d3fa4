/*
 * Queries channel usage with "G,Chs,0" and folds the numbers in the reply into an enChannel bit
 * set, which it reports through ChannelStateEventArgs. Abort reports None with failure.
 */
using System;
using System.Text;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// チャネルの利用状態を取得します。
    /// </summary>
    internal class CmdGetChannel : CommandBase
    {
        /// <summary>
        /// コマンドの作成
        /// </summary>
        /// <returns>コマンド</returns>
        internal override byte[] CreateCommand()
        {
            string command = "G,Chs,0" + NewLine;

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

            ChannelStateEventArgs eventArgs = new ChannelStateEventArgs();
            eventArgs.IsSuccess = true;
            // Starting from None means that a reply listing no channels reports an empty set.
            eventArgs.Channels = enChannel.None;

            string[] splitMessage = message.Split(new char[] { ',' });
            if (splitMessage.Length > 1)
            {
                // Field 0 is skipped, and every later field is read as a channel number.
                for (int i=1; i<splitMessage.Length; i++)
                {
                    // Each number sets one bit: "1" to "7" map to Ch08 to Ch14, so the fields "1"
                    // and "3" give Ch08|Ch10, value 5. Any other text, including a number with
                    // spaces, is ignored, and a repeated number sets the same bit again with no
                    // effect.
                    switch (splitMessage[i])
                    {
                        case "1":
                            eventArgs.Channels |= enChannel.Ch08;
                            break;
                        case "2":
                            eventArgs.Channels |= enChannel.Ch09;
                            break;
                        case "3":
                            eventArgs.Channels |= enChannel.Ch10;
                            break;
                        case "4":
                            eventArgs.Channels |= enChannel.Ch11;
                            break;
                        case "5":
                            eventArgs.Channels |= enChannel.Ch12;
                            break;
                        case "6":
                            eventArgs.Channels |= enChannel.Ch13;
                            break;
                        case "7":
                            eventArgs.Channels |= enChannel.Ch14;
                            break;
                    }
                }
            }

            // The event is raised even when no field matched, and it then carries None.
            OnCommandEvent(this, eventArgs);
        }

        /// <summary>
        /// コマンドの中止
        /// </summary>
        internal override void AbortCommand()
        {
            ChannelStateEventArgs eventArgs = new ChannelStateEventArgs();
            eventArgs.IsSuccess = false;
            eventArgs.Channels = enChannel.None;
            OnCommandEvent(this, eventArgs);
        }
    }
}
