using System;
using System.Linq;
using System.Threading;
using SerialStubs;
using Xunit;

namespace SynoLin.Tests.FixedReaders
{
	/// <summary>TAKAYA's setup chain, power, tag frames and stop against a fake reader on COM43.</summary>
	public class TakayaTests : IDisposable
	{
		readonly FakeSerialReader _device = new FakeSerialReader(43, b => b.Count < 4 ? 0 : b[3] + 7);
		readonly TAKAYA _reader = new TAKAYA();
		readonly ReaderEvents _events;

		public TakayaTests()
		{
			_events = new ReaderEvents(_reader);
			_device.Answer = m =>
				m[2] == 0x4F || m[2] == 0x55 && m[4] == 0x33 ? Frame(0x30, m[4]) :
				m[2] == 0x55 && m[4] == 0x43 ? Frame(0x30, 0x43, 1, 2, 0, 0, 0xA1, 0xA2, 0xA3, 0xA4, 0xA5, 0xA6) : null;
			SerialEventPump.Start(_reader);
		}

		static byte[] Frame(byte cmd, params byte[] data)
		{
			return FakeSerialReader.Frame(cmd, data);
		}

		static string Hex(byte[] b)
		{
			return FakeSerialReader.Hex(b);
		}

		public void Dispose()
		{
			_reader.Stop();
			SerialEventPump.Stop();
			_device.Dispose();
		}

		[Fact]
		public void SetsPowerStartsInventoryAndReportsEachTagOnceUntilUnseen()
		{
			_reader.Start(43, 4);
			Assert.True(_events.WaitFor("connected"));
			Assert.True(Wait.Until(() => _device.Messages().Length == 5));
			Assert.Equal(new[] {
				Frame(0x4F, 0x90), Frame(0x4F, 0x00), Frame(0x55, 0x43, 1, 2),
				Frame(0x55, 0x33, 1, 1, 0xC8, 0x00, 0xA1, 0xA2, 0xA3, 0xA4, 0xA5, 0xA6), // (24 - 4) x 10, low byte first
				Frame(0x4E, 0x00, 0x65, 0x00, 0x10, 0, 0, 0) }.Select(Hex), _device.Hex());

			byte[] tag = Frame(0x6C, 0x09, 0xFF, 0x38, 0, 6, 0, 0, 0xE2, 0x00, 0x12, 0x34);
			_device.Send(new byte[] { 0xFF, 0x00 }.Concat(tag).Concat(tag).ToArray());
			Assert.True(_events.WaitFor("tag E2001234"));
			Thread.Sleep(4500);
			_device.Send(tag);
			Assert.True(_events.WaitFor("tag E2001234", 2));
			Assert.Equal(2, _events.Tags().Length);

			_reader.Stop();
			Assert.True(Wait.Until(() => _device.Hex().Last() == Hex(Frame(0x4E, 0, 0, 0, 0x10, 0, 0, 0))));
			Assert.Equal("disconnected", _events.All().Last());
		}
	}
}
