// Stands in for the Windows serial driver's event delivery, which Mono lacks: Mono never
// raises SerialPort.DataReceived. Under Mono this helper does it instead.
//
//   SerialEventPump.Start(params object[] roots)  starts one background thread that, every
//       10 ms, looks through the instance fields of the given objects (and of the objects,
//       lists and arrays they hold, a few levels deep, skipping framework types) for open
//       SerialPort objects, and when new bytes wait on one calls that port's internal
//       OnDataReceived(SerialDataReceivedEventArgs), as the driver's event thread would
//       (bytes that a handler leaves wholly unread raise no second event until more come).
//       Ports created after Start (e.g. on Connect) are found on the next round.
//   SerialEventPump.Stop()  ends the thread. Start again replaces the roots.
//
// Example: var util = new DOTR_Util(); SerialEventPump.Start(util); util.Connect("COM3");
// Handlers run one at a time on the pump thread; an exception from one is written to stderr.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO.Ports;
using System.Reflection;
using System.Threading;

namespace SerialStubs
{
	public static class SerialEventPump
	{
		const BindingFlags Fields = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly;
		static readonly MethodInfo OnDataReceived = typeof(SerialPort).GetMethod("OnDataReceived",
			BindingFlags.Instance | BindingFlags.NonPublic, null, new[] { typeof(SerialDataReceivedEventArgs) }, null);
		static readonly ConstructorInfo ArgsCtor = typeof(SerialDataReceivedEventArgs).GetConstructor(
			BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, new[] { typeof(SerialData) }, null);
		static Thread _thread;
		static volatile bool _stop;

		public static void Start(params object[] roots)
		{
			Stop();
			_stop = false;
			_thread = new Thread(() => Run(roots)) { IsBackground = true, Name = "SerialEventPump" };
			_thread.Start();
		}

		public static void Stop()
		{
			_stop = true;
			if (_thread != null && _thread != Thread.CurrentThread)
				_thread.Join(5000);
			_thread = null;
		}

		static void Run(object[] roots)
		{
			var waiting = new Dictionary<SerialPort, int>();
			while (!_stop)
			{
				var ports = new List<SerialPort>();
				var left = new Dictionary<SerialPort, int>();
				var seen = new HashSet<object>(new ReferenceComparer());
				foreach (object root in roots)
					Find(root, 0, ports, seen);
				foreach (SerialPort port in ports)
				{
					try
					{
						int count = port.IsOpen ? port.BytesToRead : 0;
						if (count > 0 && (!waiting.TryGetValue(port, out int before) || count != before))
						{
							OnDataReceived.Invoke(port, new[] { ArgsCtor.Invoke(new object[] { SerialData.Chars }) });
							// A handler that read bytes may have written a request whose reply has come
							// meanwhile: only what a handler left wholly unread waits for more bytes.
							count = port.IsOpen && port.BytesToRead == count ? count : -1;
						}
						left[port] = count;
					}
					catch (Exception ex)
					{
						if (port.IsOpen)
							Console.Error.WriteLine("SerialEventPump: " + (ex.InnerException ?? ex));
					}
				}
				waiting = left;
				Thread.Sleep(10);
			}
		}

		static void Find(object o, int depth, List<SerialPort> ports, HashSet<object> seen)
		{
			if (o == null || depth > 4 || o is string || o.GetType().IsPrimitive || !seen.Add(o))
				return;
			if (o is SerialPort port)
			{
				ports.Add(port);
				return;
			}
			try
			{
				if (o is IEnumerable items)
				{
					foreach (object item in items)
						Find(item, depth + 1, ports, seen);
					return;
				}
			}
			catch (InvalidOperationException)
			{
				return; // changed while looked at; seen again next round
			}
			string assembly = o.GetType().Assembly.GetName().Name;
			if (assembly == "mscorlib" || assembly.StartsWith("System") || assembly.StartsWith("Microsoft"))
				return;
			for (Type t = o.GetType(); t != null && t != typeof(object); t = t.BaseType)
				foreach (FieldInfo f in t.GetFields(Fields))
					if (!f.FieldType.IsPrimitive && !f.FieldType.IsEnum)
						Find(f.GetValue(o), depth + 1, ports, seen);
		}

		class ReferenceComparer : IEqualityComparer<object>
		{
			bool IEqualityComparer<object>.Equals(object a, object b) { return ReferenceEquals(a, b); }
			public int GetHashCode(object o) { return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(o); }
		}
	}
}
