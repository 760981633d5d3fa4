using System;
using System.Linq;
using System.Threading;
using SerialStubs;
using Xunit;

namespace SynoLin.Tests.FixedReaders
{
	/// <summary>Atid2's setup chain, power and tag rules against a fake reader on COM41 (CRLF lines).</summary>
	public class Atid2Tests : IDisposable
	{
		readonly FakeSerialReader _device = Fakes.Atid2(41);
		Atid2 _reader;
		ReaderEvents _events;

		void Start(bool useButton, Action<Atid2> start)
		{
			_reader = new Atid2(useButton);
			_events = new ReaderEvents(_reader);
			SerialEventPump.Start(_reader);
			start(_reader);
			Assert.True(_events.WaitFor("connected"));
			Assert.True(Wait.Until(() => _device.Lines().Length == 4));
		}

		public void Dispose()
		{
			try
			{
				_reader?.Stop(); // Stop throws when called again
			}
			finally
			{
				SerialEventPump.Stop();
				_device.Dispose();
			}
		}

		[Fact]
		public void ButtonReaderSetsPowerAndKeyThenReportsEachTagOnceUntilUnseen()
		{
			Start(true, r => r.Start(41, 10));
			Assert.Equal(new[] { "~rv", "~wp200", "~wk1", "~af" }, _device.Lines());

			_device.Say(">T0000E2001234\r\n~eT0000E2001234\r\n~eC00ABCD\r\n");
			Assert.True(_events.WaitFor("tag ABCD"));
			Assert.Equal(new[] { "tag E2001234", "tag ABCD" }, _events.Tags());

			Thread.Sleep(6500);
			_device.Say(">T0000E2001234\r\n");
			Assert.True(_events.WaitFor("tag E2001234", 2));
			_reader.Stop();
			_reader = null;
			Assert.Equal("disconnected", _events.All().Last());
		}

		[Fact]
		public void HandheldWithoutButtonSetsLowPowerRangeAndBuzzer()
		{
			Start(false, r => r.Start(41, 20, true));
			Assert.Equal(new[] { "~rv", "~wp20", "~wb1", "~af" }, _device.Lines());
		}
	}
}
