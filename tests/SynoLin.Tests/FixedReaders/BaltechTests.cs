using System;
using System.Linq;
using System.Threading;
using SerialStubs;
using Xunit;

namespace SynoLin.Tests.FixedReaders
{
	/// <summary>BALTECH's handshake, card search and tag rules against a fake reader on COM40.</summary>
	public class BaltechTests : IDisposable
	{
		// Requests are unframed: 0C, two command bytes, a length at [3], a byte, then [3] more bytes.
		readonly FakeSerialReader _device = new FakeSerialReader(40, b => b.Count < 5 ? 0 : 5 + b[3]);
		readonly BALTECH _reader = new BALTECH();
		readonly ReaderEvents _events;
		volatile bool _card;
		int _infoRequests;

		public BaltechTests()
		{
			_events = new ReaderEvents(_reader);
			_device.Answer = Answer;
			SerialEventPump.Start(_reader);
		}

		byte[] Answer(byte[] m)
		{
			if (m[1] == 0x00 && m[2] == 0x08) // information request: [5] = 03 accepts it, the first one is refused
				return Interlocked.Increment(ref _infoRequests) == 1 ? new byte[] { 0x0C, 0, 0, 0, 0, 0 } : new byte[] { 0x0C, 0, 0, 3, 0, 3, 0xF0, 0 };
			if (m[1] == 0x01 && m[2] == 0x00) // card search: 6 bytes starting 0C when a card is there
				return _card ? new byte[] { 0x0C, 1, 0, 1, 0, 0 } : new byte[] { 0x0C, 1, 0, 0, 0 };
			if (m[1] == 0x01 && m[2] == 0x01) // card ID: 4 bytes from [5]
				return new byte[] { 0x0C, 1, 1, 4, 0, 0x11, 0x22, 0x33, 0x44 };
			return new byte[] { 0x0C, 0, 0, 0, 0, 0 };
		}

		public void Dispose()
		{
			_reader.Stop();
			SerialEventPump.Stop();
			_device.Dispose();
		}

		[Fact]
		public void HandshakeRestartsOnABadInfoReplyThenACardIsReportedOncePerPresence()
		{
			_reader.Start(40, true, false);
			Assert.True(_events.WaitFor("connected"));
			Assert.Equal(new[] { "0C 00 00 00 00", "0C 00 08 03 00 03 F0 00", "0C 00 00 00 00", "0C 00 08 03 00 03 F0 00", "0C 00 04 00 00", "0C 00 05 00 00" },
				_device.Hex());

			_card = true;
			Assert.True(_events.WaitFor("tag 44332211"));
			Thread.Sleep(1500);
			Assert.Single(_events.Tags());
			Assert.Contains("0C 01 00 04 00 FF FC 01 00", _device.Hex()); // ISO 15693 only: F8 | 04

			_card = false;
			Thread.Sleep(4000);
			_card = true;
			Assert.True(_events.WaitFor("tag 44332211", 2));

			_reader.Stop();
			Assert.Equal("disconnected", _events.All().Last());
		}
	}
}
