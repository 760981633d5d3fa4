/*
 * Carries an event's kind and tag ID from the monitor to subscribers; tag events set TagID, while
 * connect and disconnect pass "".
 */
using System;

namespace FenbeLor
{
	public class DorlatixHandyEventArgs : EventArgs
	{
		internal enum EventType
		{
			CONNECTED = 1,
			DISCONNECTED = 2,
			FINDTAG = 3,
            LOSTTAG = 4
		}

		EventType _eventType;

		string _tagID;

		/// <summary>
		/// Leaves the kind at 0, which matches no EventType, so EventThread would not dispatch it.
		/// </summary>
		public DorlatixHandyEventArgs(string tagID)
		{
			_tagID = tagID;
		}

		internal DorlatixHandyEventArgs(EventType eventType, string tagID)
		{
			_eventType = eventType;
			_tagID = tagID;
		}

        public string TagID{
            get{ return _tagID; }
        }
        internal EventType EventTypeValue{
            get { return _eventType; }
        }

	}
}
