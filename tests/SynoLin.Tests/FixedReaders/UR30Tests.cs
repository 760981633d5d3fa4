/*
 * Runs a UR30 reader class against the fake on COM42 in both modes. With the trigger flag, Start
 * sends five lines ending in RFUI. Without it, Start stops after four setup lines, and RFUI and
 * RFUS come only from StartPolling and StopPolling.
 */
using System.Linq;
using System.Threading;
using Xunit;

namespace SynoLin.Tests.FixedReaders
{
	/// <summary>UR30's setup chain, trigger and polling modes and tag rules against a fake reader on COM42 (CR lines).</summary>
	public class UR30Tests : SerialReaderTest<UR30>
	{
		public UR30Tests() : base(Fakes.UR30(42), new UR30())
		{
		}

		[Fact]
		public void TriggerModeSetsPowerStartsReadingAndReportsEachTagOnceUntilUnseen()
		{
			_reader.Start(42, 10, true);
			Assert.True(_events.WaitFor("connected"));
			Assert.True(Wait.Until(() => _device.Lines().Length == 5));
			// Power 10 is written as 008C = 140 = (24 - 10) x 10; the polling test's power 0 gives
			// 00F0 = 240.
			Assert.Equal(new[] { "ID", "RFUU2", "RFUPS,01#008C,23#00", "RFURF,00,00", "RFUI" }, _device.Lines());

			_device.Say("RFUGI,E2001234,01\rRFUGI,E2001234,01\rRFUGI\r");
			Assert.True(_events.WaitFor("tag E2001234"));
			Thread.Sleep(6500);
			_device.Say("RFUGI,E2001234,01\r");
			Assert.True(_events.WaitFor("tag E2001234", 2));
			Assert.Equal(2, _events.Tags().Length);

			_reader.Stop();
			Assert.True(Wait.Until(() => _device.Lines().Last() == "RFUS"));
			Assert.Equal("disconnected", _events.All().Last());
		}

		[Fact]
		public void PollingModeReadsOnlyBetweenStartAndStopPolling()
		{
			_reader.Start(42, 0, false);
			Assert.True(Wait.Until(() => _device.Lines().Length == 4));
			// The pause shows that no RFUI follows the setup lines before StartPolling is called.
			Thread.Sleep(300);
			Assert.Equal(new[] { "ID", "RFUU4", "RFUPS,01#00F0,23#00", "RFURF,00,00" }, _device.Lines());
			_reader.StartPolling();
			_reader.StopPolling();
			Assert.True(Wait.Until(() => _device.Lines().Length == 6));
			Assert.Equal(new[] { "RFUI", "RFUS" }, _device.Lines().Skip(4));
		}
	}
}
