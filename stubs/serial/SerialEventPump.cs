// Stands in for the Windows serial driver's event delivery, which Mono lacks: Mono never
// raises SerialPort.DataReceived or SerialPort.PinChanged. Under Mono this helper does it instead.
//
//   SerialEventPump.Start(params object[] roots)  starts one background thread that, five
//       times a second, looks through the instance fields of the given objects (and of the objects,
//       lists and arrays they hold, a few levels deep, skipping framework types) for open
//       SerialPort objects. Each port it finds gets a thread of its own, as the driver's event
//       thread of that port, which every 10 ms, without allocating (so that Mono's own read
//       timeouts, which restart after each garbage collection, still run out):
//       - calls the port's internal OnDataReceived(SerialDataReceivedEventArgs) when new bytes
//         have come since it last looked, or a handler read a part of them (bytes that a
//         handler leaves wholly unread raise no second event until more come); with
//         stubs/serial's shim preloaded, bytes read plus bytes waiting tell new bytes apart
//         from old ones, so a reply of the same length as the one a handler has just read
//         raises an event too;
//       - raises PinChanged (CtsChanged, DsrChanged, CDChanged) when CTS, DSR or CD change, as
//         they do when the far end of a pseudo-terminal goes away (see ptyshim.c).
//       A port that is no longer found loses its thread.
//   SerialEventPump.Stop()  ends the threads. Start again replaces the roots.
//
// Example: var util = new DOTR_Util(); SerialEventPump.Start(util); util.Connect("COM3");
// Handlers of one port run one at a time on that port's thread; an exception from one is
// written to stderr.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO.Ports;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;

namespace SerialStubs
{
	public static class SerialEventPump
	{
		const BindingFlags Fields = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly;
		const BindingFlags Internal = BindingFlags.Instance | BindingFlags.NonPublic;
		static readonly Action<SerialPort, SerialDataReceivedEventArgs> RaiseData = Raiser<SerialDataReceivedEventArgs>();
		static readonly Action<SerialPort, SerialPinChangedEventArgs> RaisePin = Raiser<SerialPinChangedEventArgs>();
		static readonly SerialDataReceivedEventArgs Chars = (SerialDataReceivedEventArgs)Activator.CreateInstance(
			typeof(SerialDataReceivedEventArgs), Internal, null, new object[] { SerialData.Chars }, null);
		static readonly SerialPinChangedEventArgs[] PinEvents = {
			PinEvent(SerialPinChange.CtsChanged), PinEvent(SerialPinChange.DsrChanged), PinEvent(SerialPinChange.CDChanged) };
		// Mono's SerialPort keeps its open stream in "stream", and that stream its descriptor in "fd".
		static readonly FieldInfo StreamField = typeof(SerialPort).GetField("stream", Internal);
		const int LookForPorts = 200;   // ms between two looks for new ports
		static Thread _thread;
		static volatile bool _stop;
		static readonly AutoResetEvent _wake = new AutoResetEvent(false);
		static bool _noShim;
		static readonly Dictionary<Type, FieldInfo[]> FieldCache = new Dictionary<Type, FieldInfo[]>();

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
			_wake.Set();
			if (_thread != null && _thread != Thread.CurrentThread)
				_thread.Join(5000);
			_thread = null;
		}

		static Action<SerialPort, T> Raiser<T>()
		{
			// Mono names both raisers OnDataReceived; the argument type tells them apart.
			MethodInfo method = typeof(SerialPort).GetMethod("OnDataReceived", Internal, null, new[] { typeof(T) }, null);
			return (Action<SerialPort, T>)Delegate.CreateDelegate(typeof(Action<SerialPort, T>), method);
		}

		static SerialPinChangedEventArgs PinEvent(SerialPinChange change)
		{
			return (SerialPinChangedEventArgs)Activator.CreateInstance(typeof(SerialPinChangedEventArgs), Internal, null, new object[] { change }, null);
		}

		static void Run(object[] roots)
		{
			var watched = new Dictionary<SerialPort, PortThread>();
			var ports = new List<SerialPort>();
			var seen = new HashSet<object>(new ReferenceComparer());
			while (!_stop)
			{
				ports.Clear();
				seen.Clear();
				foreach (object root in roots)
					Find(root, 0, ports, seen);
				foreach (SerialPort port in ports)
					if (!watched.ContainsKey(port) && port.IsOpen)
						watched.Add(port, new PortThread(port));
				List<SerialPort> gone = null;
				foreach (SerialPort port in watched.Keys)
					if (!ports.Contains(port))
						(gone = gone ?? new List<SerialPort>()).Add(port);
				if (gone != null)
					foreach (SerialPort port in gone)
					{
						watched[port].Stop = true;
						watched.Remove(port);
					}
				_wake.WaitOne(LookForPorts);
			}
			foreach (PortThread watch in watched.Values)
				watch.Stop = true;
			foreach (PortThread watch in watched.Values)
				watch.Thread.Join(5000);
		}

		/// <summary>The event thread of one port.</summary>
		sealed class PortThread
		{
			public readonly Thread Thread;
			public volatile bool Stop;
			readonly SerialPort _port;
			object _stream;         // the open stream last looked at; a new one starts afresh
			int _fd = -1;
			bool _failed;           // its stream failed (its device has gone); watched again once reopened
			int _lines;             // CTS, DSR, CD as bits 0 to 2
			long _arrived;          // bytes read plus bytes waiting, when last looked
			int _waiting;           // bytes waiting, when last looked

			public PortThread(SerialPort port)
			{
				_port = port;
				Thread = new Thread(Run) { IsBackground = true, Name = "SerialEventPump " + port.PortName };
				Thread.Start();
			}

			void Run()
			{
				while (!Stop && !_stop)
				{
					try
					{
						if (_port.IsOpen)
							Look();
					}
					catch (Exception ex)
					{
						if (_port.IsOpen)
							Console.Error.WriteLine("SerialEventPump: " + _port.PortName + ": " + ex.Message);
						_failed = true;
					}
					Thread.Sleep(10);
				}
			}

			void Look()
			{
				object stream = StreamField.GetValue(_port);
				if (stream != _stream)
				{
					_stream = stream;
					_fd = (int)stream.GetType().GetField("fd", Internal).GetValue(stream);
					_failed = false;
					_lines = Lines();
					_arrived = -1;
				}
				if (_failed)
					return;

				RaisePins();

				// New bytes, or bytes a handler read a part of, raise an event; bytes that a
				// handler left wholly unread wait for more.
				int waiting = _port.BytesToRead;
				long arrived = ReadCount(_fd) + waiting;
				bool raise = waiting > 0 && (arrived != _arrived || waiting != _waiting);
				_arrived = arrived;
				_waiting = waiting;
				if (raise)
				{
					Raise(RaiseData, Chars);
					// The driver raises pin events apart from data events, so a line that changed
					// while a handler ran (its read failing as the device went) is raised at once.
					if (_port.IsOpen)
						RaisePins();
				}
			}

			void RaisePins()
			{
				int lines = Lines();
				for (int i = 0; i < PinEvents.Length; i++)
					if (((lines ^ _lines) & (1 << i)) != 0)
					{
						_lines ^= 1 << i;
						Raise(RaisePin, PinEvents[i]);
					}
			}

			int Lines()
			{
				return (_port.CtsHolding ? 1 : 0) | (_port.DsrHolding ? 2 : 0) | (_port.CDHolding ? 4 : 0);
			}

			void Raise<T>(Action<SerialPort, T> raiser, T args)
			{
				try
				{
					raiser(_port, args);
				}
				catch (Exception ex)
				{
					Console.Error.WriteLine("SerialEventPump: " + ex);
				}
			}
		}

		/// <summary>Bytes read so far from the descriptor, as the preloaded shim counts them; 0 without it.</summary>
		static long ReadCount(int fd)
		{
			if (!_noShim)
				try
				{
					return ptyshim_read_count(fd);
				}
				catch (Exception ex) when (ex is EntryPointNotFoundException || ex is DllNotFoundException)
				{
					_noShim = true;
				}
			return 0;
		}

		[DllImport("__Internal")]
		static extern long ptyshim_read_count(int fd);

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
			foreach (FieldInfo f in FieldsOf(o.GetType()))
				Find(f.GetValue(o), depth + 1, ports, seen);
		}

		/// <summary>The fields of a type that may lead to a port (none for framework types), kept so that a round allocates little.</summary>
		static FieldInfo[] FieldsOf(Type type)
		{
			if (FieldCache.TryGetValue(type, out FieldInfo[] fields))
				return fields;
			var list = new List<FieldInfo>();
			string assembly = type.Assembly.GetName().Name;
			if (!(assembly == "mscorlib" || assembly.StartsWith("System") || assembly.StartsWith("Microsoft")))
				for (Type t = type; t != null && t != typeof(object); t = t.BaseType)
					foreach (FieldInfo f in t.GetFields(Fields))
						if (!f.FieldType.IsValueType)
							list.Add(f);
			return FieldCache[type] = list.ToArray();
		}

		class ReferenceComparer : IEqualityComparer<object>
		{
			bool IEqualityComparer<object>.Equals(object a, object b) { return ReferenceEquals(a, b); }
			public int GetHashCode(object o) { return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(o); }
		}
	}
}
