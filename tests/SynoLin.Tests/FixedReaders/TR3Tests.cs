/*
 * Runs a TR3 reader class against a fake on COM44 that answers only the second open command, so
 * the constructor's Start sends the open frame twice before connecting. One test checks the tag
 * ID's reversed byte order and repeat rules; the other holds the class's private _lock.
 */
using System.Linq;
using System.Reflection;
using System.Threading;
using Xunit;

namespace SynoLin.Tests.FixedReaders
{
	/// <summary>TR3's open command, tag frames and tag list against a fake reader on COM44.</summary>
	public class TR3Tests : SerialReaderTest<TR3>
	{
		static readonly byte[] Open = FakeSerialReader.Frame(0x4E, 0x00, 0x50, 0x00, 0x0C);
		static readonly byte[] Tag = Fakes.TR3Tag;

		// The first open command goes unanswered; the host sends it again.
		public TR3Tests() : base(Fakes.TR3(44, answered: 2), new TR3())
		{
			_reader.Start(44);
			Assert.True(_events.WaitFor("connected"));
		}

		[Fact]
		public void OpensUntilAnsweredThenReportsEachTagReversedOnceUntilUnseen()
		{
			Assert.Equal(new[] { Open, Open }.Select(FakeSerialReader.Hex), _device.Hex());
			_device.Send(Tag.Concat(Tag).ToArray());
			Assert.True(_events.WaitFor("tag 8877665544332211"));
			Thread.Sleep(4000);
			_device.Send(Tag);
			Assert.True(_events.WaitFor("tag 8877665544332211", 2));
			Assert.Equal(2, _events.Tags().Length);
			_reader.Stop();
			Assert.Equal("disconnected", _events.All().Last());
		}

		[Fact]
		public void ATagIsAddedUnderTheLockTheMonitorExpiresTagsUnder()
		{
			object monitorLock = typeof(TR3).GetField("_lock", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(_reader);
			lock (monitorLock)
			{
				_device.Send(Tag);
				// With the lock held for 1.5 s and no tag reported, the report path is shown to
				// wait on that same lock.
				Thread.Sleep(1500);
				Assert.Empty(_events.Tags());
			}
			Assert.True(_events.WaitFor("tag 8877665544332211"));
		}
	}
}
