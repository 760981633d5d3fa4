using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using FenbeLor;
using Xunit;
using static SynoLin.Tests.FenbeLor.FakeDorlatix;

namespace SynoLin.Tests.FenbeLor
{
	/// <summary>Part 004's jobs against a fake Dorlatix handheld on COM12 to COM15.</summary>
	public class DorlatixHandyTests : IDisposable
	{
		// The ID bytes of one tag: a PC word, then an EPC holding DLE and "DLE EOM".
		static readonly byte[] TagId = { 0x30, 0x00, 0xE2, 0x00, 0x12, 0x34, 0x56, 0x78, 0x9A, 0xBC, 0xDE, 0xF0, 0x10, 0x02 };
		static readonly byte[] Version = { 0, 0, 1, 2, 10 };
		readonly EventLog _events = new EventLog();
		FakeDorlatix _device;
		volatile bool _pressed = true;

		public DorlatixHandyTests()
		{
			DorlatixHandy.Connected += OnConnected;
			DorlatixHandy.FindTag += OnFindTag;
			DorlatixHandy.LostTag += OnLostTag;
		}

		public void Dispose()
		{
			DorlatixHandy.MonitorStop();
			DorlatixHandy.Disconnect();
			DorlatixHandy.Connected -= OnConnected;
			DorlatixHandy.FindTag -= OnFindTag;
			DorlatixHandy.LostTag -= OnLostTag;
			DorlatixHandy.AcquireMode = DorlatixHandy.ACQUIREMODE.GLOBALSCROLL;
			_device.Dispose();
		}

		void OnConnected(object sender, EventArgs e) { _events.Add("connected"); }
		void OnFindTag(object sender, DorlatixHandyEventArgs e) { _events.Add("find " + e.TagID); }
		void OnLostTag(object sender, DorlatixHandyEventArgs e) { _events.Add("lost " + e.TagID); }

		/// <summary>Starts the fake: version, power, 0x16, trigger (held while _pressed) and battery.</summary>
		void StartDevice(int n, Func<byte, byte[], IEnumerable<byte[]>> answer = null)
		{
			_device = new FakeDorlatix(n);
			_device.Answer = (sid, p) => answer?.Invoke(sid, p) ?? (
				p[0] == 0x00 ? new[] { Reply(sid, 0x00, 0, Version) } :
				p[0] == 0x06 ? new[] { Reply(sid, 0x06, 0, (byte)(_pressed ? 0 : 1)) } :
				p[0] == 0x0F ? new[] { Reply(sid, 0x0F, 0, 0x0E, 0x10) } :
				p[0] == 0x09 || p[0] == 0x16 || p[0] == 0x05 || p[0] == 0x04 ? new[] { Reply(sid, p[0], 0) } : null);
		}

		[Fact]
		public void MonitorInGlobalScrollFindsATagAndLosesItWhenTheTriggerIsReleased()
		{
			int scans = 0;
			StartDevice(12, (sid, p) => p[0] != 0x3E ? null :
				scans++ == 0 ? new[] { Reply(sid, 0x3E, 0, 2) } :                       // not ready: asked again
				new[] { Reply(sid, 0x3E, 0, new byte[] { 0, 0, (byte)TagId.Length }.Concat(TagId).ToArray()) });

			DorlatixHandy.MonitorStart(12, 0x10, 50, 300);
			Assert.True(Wait.Until(() => _events.Items().Contains("find E200 1234 5678 9ABC DEF0 1002")));
			_pressed = false;
			Assert.True(Wait.Until(() => _events.Items().Contains("lost E200 1234 5678 9ABC DEF0 1002")));
			DorlatixHandy.MonitorStop();

			Assert.Contains("connected", _events.Items());
			Assert.Equal("1.2.10", DorlatixHandy.ReaderVersion);
			Assert.Equal(new[] { "00", "09 10", "16 01", "06", "3E", "3E" }, _device.Received().Take(6));
			Assert.Contains(_device.RawFrames, f => f.Skip(4).Take(3).SequenceEqual(new byte[] { 0x09, 0x10, 0x10 }));
			Assert.Empty(_device.Errors);
			Assert.Equal(1, _events.Items().Count(e => e.StartsWith("find")));
		}

		[Fact]
		public void MonitorInInventoryModeFindsEveryValidTagOfTheStream()
		{
			DorlatixHandy.AcquireMode = DorlatixHandy.ACQUIREMODE.INVENTORY;
			StartDevice(13, (sid, p) => p[0] != 0x40 ? null : new[]
			{
				Reply(sid, 0x40, 1),
				Reply((byte)(sid - 1), 0x40, 2, 0, 0, 2, 0x77, 0x77),                  // another session: dropped
				Reply(sid, 0x40, 2, new byte[] { 0, 0, (byte)TagId.Length }.Concat(TagId).ToArray()),
				Reply(sid, 0x40, 2, 1, 0, 2, 0x55, 0x55),                                // not valid: skipped
				Reply(sid, 0x40, 2, 0, 0, 4, 0x30, 0x00, 0x11, 0x22),
				Reply(sid, 0x40, 3),
			});

			DorlatixHandy.MonitorStart(13, 0, 50, 2000);
			Assert.True(Wait.Until(() => _events.Items().Count(e => e.StartsWith("find")) >= 2));
			DorlatixHandy.MonitorStop();

			Assert.Contains("40 00 01 05 03 03 01 03", _device.Received());
			Assert.Equal(new[] { "find 3000 E200 1234 5678 9ABC DEF0 1002", "find 3000 1122" },
				_events.Items().Where(e => e.StartsWith("find")));
			Assert.Empty(_device.Errors);
		}

		[Fact]
		public void ConnectFailsOnAVersionReplyWithoutTheVersion()
		{
			StartDevice(15, (sid, p) => p[0] == 0x00 ? new[] { Reply(sid, 0x00, 0) } : null);
			Assert.False(DorlatixHandy.Connect(15, 5));
		}

		[Fact]
		public void DirectCallsBatteryButtonTagListLightRebootAndSessionIds()
		{
			var scans = new Queue<byte>(new byte[] { 1, 1, 3, 3 });
			bool silent = false;
			StartDevice(14, (sid, p) => silent ? new byte[0][] :
				p[0] == 0x3E ? new[] { Reply(sid, 0x3E, 0, scans.Dequeue()) } : null);

			Assert.True(DorlatixHandy.Connect(14, 5));
			Assert.True(DorlatixHandy.IsConnect);
			Assert.Equal(3600, DorlatixHandy.GetVolt());
			Assert.True(DorlatixHandy.IsButtonPushed);
			_pressed = false;
			Assert.False(DorlatixHandy.IsButtonPushed);
			Assert.Equal("", DorlatixHandy.GetTaglist(false));                          // trigger up: no scan
			Assert.Equal("", DorlatixHandy.GetTaglist(true));                           // no tag, twice
			Assert.Equal("Not Ready", DorlatixHandy.GetTaglist(true));
			DorlatixHandy.LightFlash();
			Assert.Equal(new[] { "05 02", "05 00" }, _device.Received().Skip(_device.Received().Length - 2));

			for (int i = 0; i < 256; i++)
				DorlatixHandy.IsButtonPushed.ToString();
			byte[] ids = _device.SessionIds.ToArray();
			for (int i = 1; i < ids.Length; i++)
				Assert.Equal(ids[i - 1] == 0xFF ? 1 : ids[i - 1] + 1, ids[i]);

			silent = true;
			Assert.Equal(-1, DorlatixHandy.GetVolt());                                   // no reply in time
			silent = false;
			DorlatixHandy.Reboot();
			Assert.Equal("04", _device.Received().Last());
			Assert.False(DorlatixHandy.IsConnect);
			Assert.Empty(_device.Errors);
		}
	}
}
