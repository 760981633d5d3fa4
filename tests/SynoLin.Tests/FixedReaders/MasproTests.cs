/*
 * Drives a MASPRO reader class on its own against the fake on COM46. It checks the two setup
 * frames written after Start, that a tag arriving twice in one burst is reported once and again
 * only after a pause, and the stop frame Stop writes last.
 */
using System.Linq;
using System.Threading;
using Xunit;

namespace SynoLin.Tests.FixedReaders
{
	/// <summary>MASPRO's power and start frames, tag frames and stop against a fake reader on COM46.</summary>
	public class MasproTests : SerialReaderTest<MASPRO>
	{
		public MasproTests() : base(Fakes.Maspro(46), new MASPRO())
		{
		}

		[Fact]
		public void SetsPowerStartsReadingReportsEachTagOnceUntilUnseenAndStopsReading()
		{
			_reader.Start(46, 7);
			Assert.True(_events.WaitFor("connected"));
			Assert.True(Wait.Until(() => _device.Messages().Length == 2));
			Assert.Equal(new[] { "BB 00 16 00 02 00 C8 7E 8B 67", "BB 00 36 00 05 02 00 00 00 00 7E 22 0D" }, _device.Hex()); // (27 - 7) x 10 = 200

			// A stray 00 comes ahead of two copies of the tag frame, and the tag must still be
			// found.
			_device.Send(new byte[] { 0x00 }.Concat(Fakes.MasproTag).Concat(Fakes.MasproTag).ToArray());
			Assert.True(_events.WaitFor("tag E2001234"));
			// The 4 s gap lets the tag count as unseen, so its next sighting is reported again.
			Thread.Sleep(4000);
			_device.Send(Fakes.MasproTag);
			Assert.True(_events.WaitFor("tag E2001234", 2));
			Assert.Equal(2, _events.Tags().Length);

			_reader.Stop();
			Assert.True(Wait.Until(() => _device.Hex().Last() == "BB 00 37 00 00 7E F3 91"));
			Assert.Equal("disconnected", _events.All().Last());
		}
	}
}
