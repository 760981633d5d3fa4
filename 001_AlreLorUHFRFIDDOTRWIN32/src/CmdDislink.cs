/*
 * Ends the session: CreateCommand sends "Bye" followed by the current NewLine, an "ok" reply
 * raises a successful DislinkEventArgs, and AbortCommand raises a failed one.
 */
using System.Text;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// Tell the appliance the command is completed and to be closed.
    /// </summary>
    class CmdDislink : CommandBase
    {
        #region CommandBase Members

        internal override byte[] CreateCommand()
        {
            return System.Text.Encoding.ASCII
                .GetBytes("Bye" + this.NewLine);
        }

        internal override void AnalyzeMessage(string message)
        {
            // Any reply other than exactly "ok" is ignored, so no event fires until the appliance
            // confirms.
            if (message == CST_MESSAGE_OK)
            {
                DislinkEventArgs e = new DislinkEventArgs();
                e.IsSuccess = true;
                OnCommandEvent(this, e);
            }
        }

        internal override void AbortCommand()
        {
            DislinkEventArgs e = new DislinkEventArgs();
            e.IsSuccess = false;
            OnCommandEvent(this, e);
        }

        #endregion
    }
}
