/*
 * Runs a TAKAYA reader class against the fake on COM43. It checks the five setup frames Start
 * writes, that tags in a burst are reported once and again only after a pause, and the inventory
 * stop frame Stop writes last.
 */
using System.Linq;
using System.Threading;
using Xunit;

namespace SynoLin.Tests.FixedReaders
{
	/// <summary>TAKAYA's setup chain, power, tag frames and stop against a fake reader on COM43.</summary>
	public class TakayaTests : SerialReaderTest<TAKAYA>
	{
		public TakayaTests() : base(Fakes.Takaya(43), new TAKAYA())
		{
		}

		static byte[] Frame(byte cmd, params byte[] data)
		{
			return FakeSerialReader.Frame(cmd, data);
		}

		static string Hex(byte[] b)
		{
			return FakeSerialReader.Hex(b);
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

			byte[] tag = Fakes.TakayaTag;
			// The leading FF 00 is no frame start, and two copies of the tag frame follow it.
			_device.Send(new byte[] { 0xFF, 0x00 }.Concat(tag).Concat(tag).ToArray());
			Assert.True(_events.WaitFor("tag E2001234"));
			Thread.Sleep(4500);
			_device.Send(tag);
			Assert.True(_events.WaitFor("tag E2001234", 2));
			Assert.Equal(2, _events.Tags().Length);

			_reader.Stop();
			// The stop frame matches the start frame's 4E command except that its 65 becomes 00.
			Assert.True(Wait.Until(() => _device.Hex().Last() == Hex(Frame(0x4E, 0, 0, 0, 0x10, 0, 0, 0))));
			Assert.Equal("disconnected", _events.All().Last());
		}
	}
}
