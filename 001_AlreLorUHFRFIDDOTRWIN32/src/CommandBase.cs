/*
 * Abstract base for appliance commands: subclasses build outgoing bytes in CreateCommand,
 * interpret each received reply in AnalyzeMessage and report through OnCommandEvent, which
 * forwards to CommandEvent subscribers; AbortCommand lets the caller force a failure result.
 */
using System;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    abstract class CommandBase
    {
        /// <summary>
        /// Replies are compared by exact string equality against these, so surrounding whitespace
        /// or line endings prevent a match.
        /// </summary>
        protected const string CST_MESSAGE_PROMPT = "$>";
        protected const string CST_MESSAGE_OK = "ok";

        private string _newLine = "\r\n";

        protected bool _eventRaised;

        #region Abstract Methods

        internal abstract byte[] CreateCommand();

        internal abstract void AnalyzeMessage(string message);

        internal abstract void AbortCommand();

        #endregion

        #region Control Event

        internal event CommandEventHandler CommandEvent;

        // Execute the command event.
        protected void OnCommandEvent(Object sender, DOTREventArgs e)
        {
            // With no subscribers the event is silently dropped.
            if (CommandEvent != null)
            {
                CommandEvent(sender, e);
            }
        }

        #endregion
        #region Constructors

        /// <summary>
        /// Default constructor.
        /// </summary>
        public CommandBase()
            : base()
        {
        }

        #endregion

        #region Friend Properties

        internal string NewLine
        {

            get 
            {
                return _newLine;
            }
            set
            {
                _newLine = value;
            }
        }

        #endregion

    }
}
