/*
 * Reads tag data: the setters store access parameters, CreateCommand turns them into one
 * comma-separated ASCII "R" line, and AnalyzeMessage parses each reply line into a
 * ReadTagEventArgs. Replies "ok" and the prompt are skipped, each line with a comma and an "e="
 * marker raises a success event, and AbortCommand raises a failure with empty Data and EPC. The
 * fields are read only when CreateCommand runs, so the setters must be called before it.
 */
using System;
using System.Text;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// Read the tag which is in range of the appliance.
    /// </summary>
    class CmdReadTag : CommandBase
    {
        private TagAccessParameter _accessParam;
        private bool _isSingleTag;
        private enMaskFlag _maskFlag;
        private uint _timeout;

        #region CommandBase Members

        /// <summary>
        /// Create the actual command to be send to the appliance.
        /// </summary>
        /// <returns>Bytes of the command.</returns>
        internal override byte[] CreateCommand()
        {
            string cmdString = "R";
            string wordCount;
            string memBank;
            string wordOffset;
            string password;
            string isSingleTag;
            string maskFlag;
            string timeout;

            wordCount = _accessParam.WordCount.ToString();
            // GetHashCode on an int returns the int itself, so this is the enum's numeric value as
            // decimal text; the same holds for maskFlag.
            memBank = ((int)_accessParam.MemoryBank).GetHashCode().ToString();
            wordOffset = _accessParam.WordOffset.ToString();
            password = _accessParam.Password.ToString();
            isSingleTag = _isSingleTag ? "1" : "0";
            maskFlag = ((int)_maskFlag).GetHashCode().ToString();
            timeout = _timeout.ToString();


            // Field order is fixed: R, word count, bank, offset, password, single flag, mask flag,
            // timeout; e.g. 4 words, bank 3, offset 2, single, mask 0, timeout 500 yields
            // "R,4,3,2,<password>,1,0,500" followed by NewLine.
            cmdString = string.Join(",",
                                    new string[]{
                                        cmdString,
                                        wordCount,
                                        memBank,
                                        wordOffset,
                                        password,
                                        isSingleTag,
                                        maskFlag,
                                        timeout})
                        + this.NewLine;

            return System.Text.Encoding.ASCII.GetBytes(cmdString);

        }

        /// <summary>
        /// Analyze messages sent by the appliance.
        /// </summary>
        /// <param name="message"></param>
        internal override void AnalyzeMessage(string message)
        {
            if (message == CST_MESSAGE_OK || message == CST_MESSAGE_PROMPT)
            {
                return;
            }

            ReadTagEventArgs e = new ReadTagEventArgs();
            e.IsSuccess = true;

            int commaIndex; 
            
            // Only lines with both a comma and an "e=" marker count as tag reports; anything else
            // returns without raising an event.
            commaIndex = message.IndexOf(",");
            if (commaIndex < 0)
            {
                return;
            }

            int epcIndex;
            epcIndex = message.IndexOf("e=");
            if (epcIndex < 0)
            {
                return;
            }
            epcIndex += "e=".Length;

            string data;
            string epc;
            
            // Data is the text before the first comma and the EPC text starts right after the
            // first "e=", so "12AB,e=3000XYZ9" gives Data "12AB" and raw EPC "3000XYZ9".
            data = message.Substring(0, commaIndex);
            epc = message.Substring(epcIndex);

            // Drops the last four characters after "e="; a line with a shorter tail is dropped
            // with no event. For "e=ABCD1234" the EPC is "ABCD".
            if (epc.Length < 4)
            {
                return;
            }
            e.Data = data;
            e.EPC = epc.Substring(0, epc.Length - 4);
            
            OnCommandEvent(this, e);
        }

        internal override void AbortCommand()
        {
            ReadTagEventArgs e = new ReadTagEventArgs();
            e.IsSuccess = false;
            e.Data = string.Empty;
            e.EPC = string.Empty;
            OnCommandEvent(this, e);
        }

        #endregion

        #region Friend Properties

        internal TagAccessParameter AccessParam
        {
            set { _accessParam = value; }
        }

        internal bool IsSingleTag
        {
            set { _isSingleTag = value; }
        }

        internal enMaskFlag MaskFlag
        {
            set { _maskFlag = value; }
        }

        internal uint Timeout
        {
            set { _timeout = value; }
        }

        #endregion
    }
}
