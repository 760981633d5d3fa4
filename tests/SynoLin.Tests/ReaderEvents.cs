using System.Collections.Generic;
using System.Linq;

namespace SynoLin.Tests
{
	/// <summary>Records a reader's events in order: "connected", "disconnected", "tag &lt;ID&gt;".</summary>
	sealed class ReaderEvents
	{
		readonly List<string> _events = new List<string>();

		public ReaderEvents(HandyClass reader)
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

		public string[] All()
		{
			lock (_events)
				return _events.ToArray();
		}

		public string[] Tags()
		{
			return All().Where(e => e.StartsWith("tag ")).ToArray();
		}

		/// <summary>Waits until <paramref name="e"/> has been recorded <paramref name="times"/> times.</summary>
		public bool WaitFor(string e, int times = 1, int milliseconds = 8000)
		{
			return Wait.Until(() => All().Count(x => x == e) >= times, milliseconds);
		}
	}
}
