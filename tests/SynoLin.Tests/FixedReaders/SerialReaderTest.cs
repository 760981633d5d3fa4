using System;
using SerialStubs;

namespace SynoLin.Tests.FixedReaders
{
	/// <summary>A reader class driven on its own against its fake device, with the serial event pump over it.</summary>
	public abstract class SerialReaderTest<T> : IDisposable where T : HandyClass
	{
		internal readonly FakeSerialReader _device;
		internal readonly T _reader;
		internal readonly ReaderEvents _events;

		internal SerialReaderTest(FakeSerialReader device, T reader)
		{
			_device = device;
			_reader = reader;
			_events = new ReaderEvents(reader);
			SerialEventPump.Start(reader);
		}

		public void Dispose()
		{
			try
			{
				_reader.Stop();
			}
			finally
			{
				SerialEventPump.Stop();
				_device.Dispose();
			}
		}
	}
}
