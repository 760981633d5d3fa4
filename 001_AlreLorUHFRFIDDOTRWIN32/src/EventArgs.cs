using System;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    #region DOTR EventArgs
    /// <summary>
    /// Exposed as base class for all event args in this library.
    /// </summary>
    class DOTREventArgs : EventArgs
    {
        /// <summary>
        /// Empty rather than null until the raising command sets it; nothing in these command
        /// classes assigns it.
        /// </summary>
        private string _portNo = string.Empty;
        /// <summary>
        /// Defaults to false, so args raised without setting it read as a failure.
        /// </summary>
        private bool _isSuccess;

        #region Constructors

        /// <summary>
        /// Default constrctor.
        /// </summary>
        public DOTREventArgs()
            : base()
        {
        }

        #endregion

        #region Friend Properties

        /// <summary>
        /// COM port no of retater.
        /// </summary>
        internal string PortNo
        {
            get { return _portNo; }
            set { _portNo = value; }
        }

        /// <summary>
        /// Indicates if it is successful to excute command, 
        /// set by the class which raise this event.
        /// </summary>
        internal bool IsSuccess
        {
            get { return _isSuccess; }
            set { _isSuccess = value; }
        }

        #endregion
    }

    /// <summary>
    /// EventArgs which throw by CmdSetInvReport.
    /// </summary>
    class SetInvReportEventArgs : DOTREventArgs
    {
        #region Constructors

        /// <summary>
        /// Default constructor.
        /// </summary>
        public SetInvReportEventArgs()
            : base()
        {
        }

        #endregion
    }

    /// <summary>
    /// EventArgs which throw by CmdReadTag.
    /// </summary>
    class ReadTagEventArgs : DOTREventArgs
    {
        /// <summary>
        /// Starts empty so handlers can read it even when a read is aborted.
        /// </summary>
        private string _epc = string.Empty;

        /// <summary>
        /// Holds the text before the first comma of the reply, and may be empty if the reply begins
        /// with a comma.
        /// </summary>
        private string _data = string.Empty;

        #region Constructors

        /// <summary>
        /// Default constructor.
        /// </summary>
        public ReadTagEventArgs()
            : base()
        {
        }

        #endregion

        #region Friend Properties

        /// <summary>
        /// EPC of the transmitting tag.
        /// </summary>
        internal string EPC
        {
            // The value stored is already trimmed by CmdReadTag, which drops the last four
            // characters of the text after "e=".
            set { _epc = value; }
            get { return _epc; }
        }

        /// <summary>
        /// Data in the transmitting tag, and data can be empty.
        /// </summary>
        internal string Data
        {
            set { _data = value; }
            get { return _data; }
        }

        #endregion
    }

    /// <summary>
    /// EventArgs which throw by CmdOpen.
    /// </summary>
    class OpenEventArgs : DOTREventArgs
    {
        #region Constructors

        /// <summary>
        /// Default constructor.
        /// </summary>
        public OpenEventArgs()
            : base()
        {
        }

        #endregion
    }

    /// <summary>
    /// EventArgs which throw by CmdDislink.
    /// </summary>
    class DislinkEventArgs : DOTREventArgs
    {
        #region Constructors

        /// <summary>
        /// Default constructor.
        /// </summary>
        public DislinkEventArgs()
            : base()
        {
        }

        #endregion

    }

    /// <summary>
    /// Throws when the trigger is pressed or released.
    /// </summary>
    class TriggerChangedEventArgs : DOTREventArgs
    {
        /// <summary>
        /// True or false as the raising class reports it; nothing here says which value means
        /// pressed.
        /// </summary>
        private bool _trigger;

        #region Friend Properties

        /// <summary>
        /// Indicates the state of the trigger of the appliance.
        /// </summary>
        internal bool Trigger
        {
            get { return _trigger; }
            set { _trigger = value; }
        }
        
        #endregion
    }

    /// <summary>
    /// Throws when the link with the appliance is lost accidentially.
    /// </summary>
    class LinkLostEventArgs : DOTREventArgs
    {
        #region Constructors

        /// <summary>
        /// Default constructor.
        /// </summary>
        public LinkLostEventArgs()
            : base()
        {
        }

        #endregion
    }
	
    /// <summary>
    /// Throws when the command send to the appliance is time out.
    /// </summary>
    class CommandTimeoutEventArgs : DOTREventArgs
    {
        /// <summary>
        /// Lets a handler tell which command ran out of time, since all commands share one event
        /// type.
        /// </summary>
        CommandBase _timeoutCommand;

        #region Friend Properties

        /// <summary>
        /// Indicates the command excuted is time out.
        /// </summary>
        internal CommandBase TimeoutCommand
        {
            // Null until the raiser assigns it.
            get { return _timeoutCommand; }
            set { _timeoutCommand = value; }
        }
 
        #endregion
    }

    #endregion

}
