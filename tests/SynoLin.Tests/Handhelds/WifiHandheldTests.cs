/*
 * Drives the reader classes directly, without the workbook. A reader set to Wi-Fi is started, then
 * given the loopback fake's address through BroadcastReply. ReaderEvents logs its events as
 * "connected", "tag …" and "disconnected", and the tests check them in order. The checksum is
 * reached through reflection, because calcrc is non-public.
 */
using System;
using System.Reflection;
using System.Text;
using Xunit;

namespace SynoLin.Tests.Handhelds
{
	/// <summary>HandyClass's Wi-Fi link (TCP 7722) and checksum, driven directly.</summary>
	public class WifiHandheldTests
	{
		[Fact]
		public void AWifiLineLongerThanTheFirstBufferArrivesWhole()
		{
			using (var handheld = new FakeWifiHandheld())
			{
				var reader = new AT870Handy("AT880") { IsWifi = true };
				var events = new ReaderEvents(reader);
				reader.Start(0);
				reader.BroadcastReply("127.0.0.1");
				Assert.True(events.WaitFor("connected") && handheld.WaitLinks(1));
				// The line is over 6000 characters long, so it spans several reads and must be
				// joined before it raises one tag event.
				string photo = ">PI " + new string('A', 6000);
				handheld.Links[0].SendLine(photo);
				Assert.True(events.WaitFor("tag " + photo));
				reader.SendIndex(3);
				Assert.True(handheld.Links[0].WaitText(">ST3\r\n"));
				handheld.Links[0].Hang();
				Assert.True(events.WaitFor("disconnected"));
				Assert.Equal(new[] { "connected", "tag " + photo, "disconnected" }, events.All());
			}
		}

		[Fact]
		public void AStoppedWifiReaderIsNotConnectedAgain()
		{
			using (var handheld = new FakeWifiHandheld())
			{
				var reader = new BHT1281 { IsWifi = true };
				var events = new ReaderEvents(reader);
				reader.Start(0);
				reader.BroadcastReply("127.0.0.1");
				Assert.True(events.WaitFor("connected"));
				reader.Stop();
				Assert.True(events.WaitFor("disconnected"));
				// Comes after Stop, so no second link may open within 1 s.
				reader.BroadcastReply("127.0.0.1");        // the broadcast thread's next round
				Assert.False(handheld.WaitLinks(2, 1000));
				Assert.Equal(new[] { "connected", "disconnected" }, events.All());
			}
		}

		[Fact]
		public void TheDownloadChecksumIsSixteenBits()
		{
			byte[] data = Encoding.ASCII.GetBytes("REQ6QQ==");
			object crc = typeof(HandyClass).GetMethod("calcrc", BindingFlags.Instance | BindingFlags.NonPublic)
				.Invoke(new BHT1281(), new object[] { data, data.Length });
			// calcrc must return a boxed int equal to 0xEA90; a value of another integer type
			// would not compare equal.
			Assert.Equal(0xEA90, crc);
		}
	}
}
