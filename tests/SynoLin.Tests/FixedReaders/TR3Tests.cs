using System;
using System.Linq;
using System.Reflection;
using System.Threading;
using SerialStubs;
using Xunit;

namespace SynoLin.Tests.FixedReaders
{
	/// <summary>TR3's open command, tag frames and tag list against a fake reader on COM44.</summary>
	public class TR3Tests : IDisposable
	{
		readonly FakeSerialReader _device = new FakeSerialReader(44, b => b.Count < 4 ? 0 : b[3] + 7);
		readonly TR3 _reader = new TR3();
		readonly ReaderEvents _events;
		static readonly byte[] Open = FakeSerialReader.Frame(0x4E, 0x00, 0x50, 0x00, 0x0C);
		static readonly byte[] Tag = FakeSerialReader.Frame(0x64, 0x11, 0x22, 0x33, 0x44, 0x55, 0x66, 0x77, 0x88);
		int _opens;

		public TR3Tests()
		{
			_events = new ReaderEvents(_reader);
			// The first open command goes unanswered; the host sends it again.
			_device.Answer = m => m[2] == 0x4E && ++_opens == 2 ? FakeSerialReader.Frame(0x30) : null;
			SerialEventPump.Start(_reader);
			_reader.Start(44);
			Assert.True(_events.WaitFor("connected"));
		}

		public void Dispose()
		{
			_reader.Stop();
			SerialEventPump.Stop();
			_device.Dispose();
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
			Assert.Equal(2, _opens);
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
				Thread.Sleep(1500);
				Assert.Empty(_events.Tags());
			}
			Assert.True(_events.WaitFor("tag 8877665544332211"));
		}
	}
}
