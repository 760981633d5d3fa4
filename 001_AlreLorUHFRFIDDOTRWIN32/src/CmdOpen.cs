/*
 * Wakes the appliance link by sending eight line terminators and reports success once the
 * appliance answers with its prompt; AbortCommand reports failure instead.
 */
namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// Open the communication with appliance.
    /// </summary>
    class CmdOpen : CommandBase
    {
        #region CommandBase Members

        internal override byte[] CreateCommand()
        {
            // Eight CR LF pairs when the terminator is CR LF, otherwise eight bare CR bytes,
            // whatever NewLine actually holds.
            if (NewLine == "\r\n")
            {
                return new byte[] { 13, 10, 13, 10, 13, 10, 13, 10 };
            }
            else
            {
                return new byte[] { 13, 13, 13, 13, 13, 13, 13, 13 };
            }
        }

        internal override void AnalyzeMessage(string message)
        {
            if (message == CST_MESSAGE_PROMPT)
            {
                if (_eventRaised)
                {
                    // Only response to one prompt.
                    return;
                }

                // Set before raising so that a later prompt reaching this same instance is
                // ignored; AbortCommand does not check the flag.
                _eventRaised = true;
                OpenEventArgs e = new OpenEventArgs();
                e.IsSuccess = true;

                OnCommandEvent(this, e);
            }
        }

        internal override void AbortCommand()
        {
            OpenEventArgs e = new OpenEventArgs();
            e.IsSuccess = false;
            OnCommandEvent(this, e);
        }

        #endregion
    }
}
