using System.Collections.Generic;

namespace SynoLin.Tests
{
	/// <summary>What event handlers saw, in order; handlers may run on any thread.</summary>
	sealed class EventLog
	{
		readonly List<string> _items = new List<string>();

		public void Add(string item)
		{
			lock (_items)
				_items.Add(item);
		}

		public string[] Items()
		{
			lock (_items)
				return _items.ToArray();
		}
	}
}
