using System.Text;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// Set information in inventory report to output.
    /// </summary>
    class CmdSetInvReport : CommandBase
    {
        private bool _isReportTime;
        private bool _isReportRSSI;

        #region CommandBase Members

        /// <summary>
        /// Create the actual command to be send to the appliance.
        /// </summary>
        /// <returns></returns>
        internal override byte[] CreateCommand()
        {
            string cmdString = "Ireport";
            // The reader takes flags as "1" or "0", so true and false become digits.
            string reportTime = _isReportTime ? "1" : "0";
            string reportRSSI = _isReportRSSI ? "1" : "0";

            // Gives e.g. "Ireport,1,0" plus the line ending when time is on and RSSI off.
            cmdString = string.Join(",",
                                    new string[]{
                                        cmdString, 
                                        reportTime, 
                                        reportRSSI
                                    }) + this.NewLine;

            // ASCII only; all parts are digits and a fixed keyword.
            return System.Text.Encoding.ASCII.GetBytes(cmdString);
        }

        /// <summary>
        /// Analyze messages sent by the appliance.
        /// </summary>
        /// <param name="message"></param>
        internal override void AnalyzeMessage(string message)
        {
            // Only an exact "ok" counts as success; any other reply leaves the caller waiting
            // until abort.
            if (message == CST_MESSAGE_OK)
            {
                SetInvReportEventArgs e = new SetInvReportEventArgs();
                e.IsSuccess = true;
                OnCommandEvent(this, e);
            }
        }

        /// <summary>
        /// Raises failure so the caller is not left waiting.
        /// </summary>
        internal override void AbortCommand()
        {
            SetInvReportEventArgs e = new SetInvReportEventArgs();
            e.IsSuccess = false;
            OnCommandEvent(this, e);
        }

        #endregion
        #region Friend Properties

        /// <summary>
        /// Time information is or not displayed in inventory report.
        /// </summary>
        internal bool IsReportTime
        {
            set { _isReportTime = value; }
        }

        /// <summary>
        /// Value of RSSI is or not displayed in inventory report.
        /// </summary>
        internal bool IsReportRSSI
        {
            set { _isReportRSSI = value; }
        }
        #endregion
    }
}
