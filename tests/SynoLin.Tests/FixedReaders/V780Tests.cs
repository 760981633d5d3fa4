/*
 * Runs a V780 reader class against FakeV780 over TCP. The constructor starts it with power 7,
 * requests polling before the link is up, and waits for a first inventory command. The tests cover
 * setup, tag repeats, PollingStop, the heartbeat, reconnecting, a throwing handler and the
 * _tagList lock.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Threading;
using Xunit;

namespace SynoLin.Tests.FixedReaders
{
	/// <summary>V780's link, polling and tag rules against a fake reader on 127.0.0.1:502.</summary>
	public class V780Tests : IDisposable
	{
		/// <summary>
		/// The inventory command as the fake logs it; counting it measures polling.
		/// </summary>
		const string Inventory = "64 00 03 00 02";
		static readonly byte[] Epc = { 0xE2, 0x00, 0x00, 0x17, 0x22, 0x11, 0x01, 0x23, 0x45, 0x67, 0x89, 0xAB };
		readonly FakeV780 _device = new FakeV780();
		readonly V780 _reader = new V780();
		readonly ReaderEvents _events;

		public V780Tests()
		{
			_events = new ReaderEvents(_reader);
			_reader.Start("127.0.0.1", 7);
			_reader.PollingStart(); // before the link is up: kept until it is
			Assert.True(_events.WaitFor("connected"));
			Assert.True(Wait.Until(() => _device.Count(Inventory) > 0));
		}

		public void Dispose()
		{
			_reader.Stop();
			_device.Dispose();
		}

		[Fact]
		public void SetsPowerPollsAndReportsEachTagOnceUntilUnseenUntilPollingStops()
		{
			Assert.Equal(new[] { "03 D0 00 00 10", "10 C1 00 00 02 04 00 14 00 1B", Inventory }, _device.Commands().Take(3)); // 27 - 7 = 0x14
			_device.Tags = new[] { Epc };
			Assert.True(_events.WaitFor("tag E200001722110123456789AB"));
			// The tag stays in view for 1 s, then is gone for 4.5 s, so its return counts as a new
			// sighting.
			Thread.Sleep(1000);
			_device.Tags = new byte[0][];
			Thread.Sleep(4500);
			_device.Tags = new[] { Epc };
			Assert.True(_events.WaitFor("tag E200001722110123456789AB", 2));
			Assert.Equal(2, _events.Tags().Length);

			_reader.PollingStop();
			Thread.Sleep(300);
			// The count is taken after a 300 ms settle and must not grow over the next second.
			int polls = _device.Count(Inventory);
			Thread.Sleep(1000);
			Assert.Equal(polls, _device.Count(Inventory));
		}

		[Fact]
		public void AnswersTheHeartbeatAndAfterALostLinkReconnectsAndPollsAgain()
		{
			// The fake's E4 heartbeat must be answered exactly once with 03 D9 00 00 0C.
			_device.Send(0xE4);
			Assert.True(Wait.Until(() => _device.Count("03 D9 00 00 0C") == 1));

			_device.Drop();
			Assert.True(_events.WaitFor("disconnected"));
			Assert.True(_events.WaitFor("connected", 2));
			int polls = _device.Count(Inventory);
			Assert.True(Wait.Until(() => _device.Count(Inventory) > polls + 2));
		}

		[Fact]
		public void AReaderThatDoesNotAnswerIsPingedAgainOnTheSameConnection()
		{
			_device.Silent = true;
			_device.Drop();
			Assert.True(_events.WaitFor("disconnected"));
			Thread.Sleep(3500);
			// Two accepted connections after 3.5 s of silence show the reader kept pinging its
			// second link instead of opening a third.
			Assert.Equal(2, _device.Accepted);
			_device.Silent = false;
			Assert.True(_events.WaitFor("connected", 2));
		}

		[Fact]
		public void ATagHandlerThatThrowsDropsTheLinkWhichComesBackAndReportsTheTagAgain()
		{
			int thrown = 0;
			_reader.FindTag += (sender, e) => { if (thrown++ == 0) throw new InvalidOperationException(); };
			_device.Tags = new[] { Epc };
			Assert.True(_events.WaitFor("disconnected"));
			Assert.True(_events.WaitFor("connected", 2));
			Assert.True(_events.WaitFor("tag E200001722110123456789AB", 2));
		}

		[Fact]
		public void PollingStopClearsTheTagListUnderTheLockTheMonitorExpiresTagsUnder()
		{
			var tagList = typeof(V780).GetField("_tagList", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(_reader);
			var held = new ManualResetEvent(false);
			var holder = new Thread(() => { lock (tagList) { held.Set(); Thread.Sleep(1000); } });
			holder.Start();
			held.WaitOne();
			var watch = System.Diagnostics.Stopwatch.StartNew();
			_reader.PollingStop();
			// PollingStop blocking for over 500 ms of the holder's 1 s shows it takes the _tagList
			// lock.
			Assert.True(watch.ElapsedMilliseconds > 500);
			holder.Join();
		}
	}
}
