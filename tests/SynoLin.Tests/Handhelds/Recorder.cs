using System.Collections.Generic;
using System.Linq;

namespace SynoLin.Tests.Handhelds
{
	/// <summary>Records a reader's events in order: "connected", "disconnected", "tag &lt;id&gt;".</summary>
	sealed class Recorder
	{
		readonly List<string> _events = new List<string>();

		public Recorder(HandyClass reader)
		{
			reader.Connected += (s, e) => Add("connected");
			reader.Disconnected += (s, e) => Add("disconnected");
			reader.FindTag += (s, e) => Add("tag " + e.TagID);
		}

		void Add(string e)
		{
			lock (_events)
				_events.Add(e);
		}

		public string[] All
		{
			get { lock (_events) return _events.ToArray(); }
		}

		public string[] Tags => All.Where(e => e.StartsWith("tag ")).ToArray();

		public bool WaitFor(string e, int milliseconds = 8000) => Wait.Until(() => All.Contains(e), milliseconds);
	}
}
